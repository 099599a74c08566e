' Report class for the GoodsIssue.rpt layout, after the pattern of incomingpayment.vb.
Public Class GoodsIssue
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "GoodsIssue.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.GoodsIssue.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
