' Report class for the CRRRHReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class CRRRHReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "CRRRHReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.CRRRHReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
