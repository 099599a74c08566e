' Adds items to the return form in two ways: from checked rows of the item grid, or from a typed
' serial (barcode). The grid path adds each checked row's name, unchecks it, clears the search and
' refills the list. The serial path adds at most one matching item code, then saves the session
' and reloads the page.
Imports QCore.Utils
Imports System.Data
Imports VBDBHelper
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row In gvItemList.Rows
            Dim chk As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            ' Cell text is HTML-encoded, so "A &amp; B" is decoded to "A & B" before it is passed
            ' to AddItem.
            Dim itemName As String = HttpUtility.HtmlDecode(row.Cells(1).Text)
            If chk.Checked Then
                AddItem(itemName)
                chk.Checked = False
            End If
        Next
        txtSearchItem.Text = ""
        PopulateItems()
    End Sub

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim strSQl As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable

        ' The serial is trimmed and escaped, and the query keeps only active sales items. If
        ' several match, the earliest added one is used.
        strSQl = "Select itmcode From Item" & _
                " where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "' " & _
                "  and isactive =1  " & _
                "  and salesItem = 1 " & _
                "Order by dtadded Limit 1"
        dt = bp.GetSQLQuery(strSQl, Session("dbName"))
        ' With no matching row, nothing is added, but the page still saves and redirects.
        For Each dr In dt.Rows
            AddItem(dr!itmcode)
            Exit For
        Next
        txtSearchItem.Text = ""

        ' The session is saved before the redirect so the reloaded page can read the added item
        ' from it.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

End Class
