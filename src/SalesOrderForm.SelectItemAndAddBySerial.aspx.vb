' Adds items to the sales order in one of two ways: by ticking rows in the item grid, or by
' entering a barcode. Both paths pass item codes to AddItem, then clear the search box and call
' PopulateItems(Nothing) to reload the list.
Imports System.Web
Imports System.Web.Services
Imports BeldeTix.QCore
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Drawing2D
Imports MySql.Data.MySqlClient

Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        Dim chk As CheckBox
        Dim ItemCode As String
        For Each row In gvItemList.Rows
            ' Column 1 holds the item code; it is HTML-decoded so entities such as &amp; become
            ' plain characters. Every checkbox is cleared, checked or not.
            chk = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            ItemCode = HttpUtility.HtmlDecode(row.Cells(1).Text)
            If chk.Checked = True Then AddItem(ItemCode)
            chk.Checked = False
        Next
        txtSearchItem.Text = ""
        PopulateItems(Nothing)
        ' Runs the client-side HideLoader function after the postback.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "HideLoader();", True)
    End Sub

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim SQLString As String = ""
        Dim objBase As New BasePage
        Dim dt As New DataTable
        If Trim(txtItemSerialNo.Text) = "" Then
            ShowPopupMessage("Please enter barcode", "No barcode")
        Else
            ' Matches only active sales items, takes the earliest added, and returns at most one
            ' row.
            SQLString = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'   and isactive =1    and salesItem = 1 Order by dtadded Limit 1"
            dt = objBase.GetSQLQuery(SQLString, Session("dbName"))
            ' If the barcode matches no item, nothing is added and no message is shown.
            For Each row In dt.Rows
                AddItem(row("itmcode"))
                Exit For
            Next
            txtSearchItem.Text = ""
            PopulateItems(Nothing)
        End If
    End Sub

End Class
