' Report class for the GoodsIssue_lcp.rpt layout, after the pattern of incomingpayment.vb.
Public Class GoodsIssue_lcp
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "GoodsIssue_lcp.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.GoodsIssue_lcp.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
