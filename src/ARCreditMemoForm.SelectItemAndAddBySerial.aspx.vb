' Adds items to the credit memo in two ways: from checked rows of the item grid, or by looking up
' one active sales item by barcode. Both clear the search box; the grid path then refreshes the
' list, while the barcode path saves session state and reloads the page.
Imports System.Web
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each r As Object In gvItemList.Rows
            Dim chk As CheckBox = TryCast(r.Cells(0).FindControl("chkRow"), CheckBox)
            ' Cell text is HTML-encoded, so it is decoded to recover the item code.
            Dim itmCode As String = HttpUtility.HtmlDecode(r.Cells(1).Text)
            If chk.Checked Then
                AddItem(itmCode)
            End If
        Next
        txtSearchItem.Text = ""
        PopulateItems()
    End Sub

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim sql As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable
        sql = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'  " &
              " and isactive =1   " &
              " and salesItem = 1 Order by dtadded Limit 1"
        dt = bp.GetSQLQuery(sql, Session("dbName"))
        ' The query returns at most one row, the earliest added match, so an unknown barcode adds
        ' nothing.
        For Each r As Object In dt.Rows
            AddItem(r("itmcode"))
            Exit For
        Next
        txtSearchItem.Text = ""
        ' The redirect reloads the same URL, so state is saved before it.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

End Class
