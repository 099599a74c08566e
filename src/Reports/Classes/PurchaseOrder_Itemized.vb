' Report class for the PurchaseOrder_Itemized.rpt layout, after the pattern of incomingpayment.vb.
Public Class PurchaseOrder_Itemized
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Return "PurchaseOrder_Itemized.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "BeldeTix.PurchaseOrder_Itemized.rpt"
        End Get
        Set
            ' Do nothing
        End Set
    End Property
End Class
