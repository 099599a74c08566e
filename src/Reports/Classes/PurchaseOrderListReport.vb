' Report class for the PurchaseOrderListReport.rpt layout, after the pattern of incomingpayment.vb.
Public Class PurchaseOrderListReport
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PurchaseOrderListReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PurchaseOrderListReport.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
