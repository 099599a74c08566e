Option Strict On
Option Explicit On


Partial Public Class GoodsReceiptForm

End Class
