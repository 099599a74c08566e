' Holds page-level fields for a web form: a flag, a table name and a database helper.
Imports VBDBHelper.VBDBHelper.DBTypes
Imports System.Web.UI.WebControls

Partial Public Class CustomerForm
    Inherits System.Web.UI.Page

    Dim IsAutoGenerateCode As Boolean

    Dim g_TableName As String
    Dim db As VBDBHelper.VBDBHelper
End Class
