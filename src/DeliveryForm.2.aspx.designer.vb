Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page


End Class
