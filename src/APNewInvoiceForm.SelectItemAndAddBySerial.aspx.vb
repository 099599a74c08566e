' Adds items to the invoice in two ways: from the checked rows of the item grid, or from one item
' looked up by its barcode. Both paths pass an item code to AddItem.
Imports System.Data
Imports QCore
Imports VBDBHelper
Imports System.Web
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

#Region "Methods"


    Protected Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelect.Click
        ' Cell 1 holds the item code as HTML-encoded text, so it is decoded before being passed to
        ' AddItem.
        For Each row In gvItemList.Rows
            Dim isChecked = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            Dim itemCode = HttpUtility.HtmlDecode(row.Cells(1).Text)
            If isChecked.Checked Then
                AddItem(itemCode)
            End If
        Next
        txtSearchItem.Text = ""
        PopulateItems(Nothing)
    End Sub

    Protected Sub btnAddItemBySerial_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddItemBySerial.Click
        Dim sSQL As String = ""
        Dim objDBEx As New BasePage
        Dim itemCodeSL As New DataTable
        ' Matches the trimmed serial against the barcode of active sales items and keeps only the
        ' one with the earliest dtadded.
        sSQL = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'   and isactive =1    and salesItem = 1 Order by dtadded Limit 1"
        itemCodeSL = objDBEx.GetSQLQuery(sSQL, Session("dbName"))

        For Each row In itemCodeSL.Rows
            Dim itemCode = row("itmcode")
            AddItem(itemCode)
            Exit For
        Next

        txtSearchItem.Text = ""
        ' Saved before the redirect, because Response.Redirect ends the current request and
        ' nothing after it runs.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
#End Region

End Class
