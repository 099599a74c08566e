' Report class for the GRPOListReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class GRPOListReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "GRPOListReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.GRPOListReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
