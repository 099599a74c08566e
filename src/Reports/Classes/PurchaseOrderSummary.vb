' Report class for the PurchaseOrderSummary.rpt layout, after the pattern of incomingpayment.vb.
Public Class PurchaseOrderSummary
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PurchaseOrderSummary.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PurchaseOrderSummary.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
