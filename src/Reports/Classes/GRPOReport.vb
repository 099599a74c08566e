' Report class for the GRPOReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class GRPOReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "GRPOReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.GRPOReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
