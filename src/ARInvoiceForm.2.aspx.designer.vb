Option Strict On
Option Explicit On


Partial Public Class ARInvoiceForm

End Class
