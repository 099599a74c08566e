' Report class for the Goodsreceipt_lcp.rpt layout, after the pattern of incomingpayment.vb.
Public Class Goodsreceipt_lcp
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "Goodsreceipt_lcp.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.Goodsreceipt_lcp.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
