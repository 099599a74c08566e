Option Strict On
Option Explicit On


Partial Public Class CustomerForm
    Inherits System.Web.UI.Page

    Public Sub New()
        IsAutoGenerateCode = False
        g_TableName = "customer"
        db = New VBDBHelper.VBDBHelper()
    End Sub

End Class
