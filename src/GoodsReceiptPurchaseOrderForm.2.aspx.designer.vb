Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

End Class
