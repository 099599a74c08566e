' Handles a button click that looks up an active sales item by the typed barcode, adds it to the
' invoice, then saves session state and reloads the page.
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports QCore.Helper
Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim sSQLCmd As [String] = ""
        Dim objBaseClass As New BasePage
        Dim dt As New DataTable
        ' The typed text is trimmed and escaped before use; when several items share the barcode,
        ' the earliest added one is returned.
        sSQLCmd = "Select itmcode From Item where barcode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'  " & _
        " and isactive =1   " & _
            " and salesItem = 1" & _
        " Order by dtadded" & _
        " Limit 1"

        dt = objBaseClass.GetSQLQuery(sSQLCmd, Session("dbName"))
        ' An empty result adds nothing.
        For Each row In dt.Rows
            AddItem(row("itmcode"))
            Exit For
        Next
        txtSearchItem.Text = ""
        SaveSession()

        ' The session is saved before the redirect.
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

End Class
