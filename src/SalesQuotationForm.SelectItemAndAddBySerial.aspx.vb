' Adds items to the quotation either from rows checked in the item grid or from a typed barcode.
' Both handlers pass item codes to AddItem, then clear the search box and refresh the grid with
' PopulateItems(Nothing).
Imports QCore
Imports VBDBHelper
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI.WebControls
Imports System.Data
Imports System

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row As Object In gvItemList.Rows
            Dim chk As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            ' Grid cell text is HTML-encoded, so decoding keeps codes containing characters like &
            ' intact.
            Dim itemcode As String = HttpUtility.HtmlDecode(row.Cells(1).Text)

            If chk.Checked Then
                AddItem(itemcode)
            End If
        Next
        txtSearchItem.Text = ""
        PopulateItems(Nothing)
    End Sub

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim sqlSelect As String = ""
        Dim GOBJ As New BasePage
        Dim dtItemData As New DataTable
        If Trim(txtItemSerialNo.Text) = "" Then
            ShowPopupMessage("Please enter barcode", "No barcode")
            Exit Sub
        End If
        ' Only active sales items match, and if several share a barcode, the earliest added wins.
        sqlSelect = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'  " & _
        " and isactive =1   " & _
        " and salesItem = 1 Order by dtadded Limit 1"

        dtItemData = GOBJ.GetSQLQuery(sqlSelect, Session("dbName"))

        ' Exit For adds at most one item, and an unmatched barcode adds nothing without any
        ' message.
        For Each dr As Object In dtItemData.Rows
            AddItem(dr("itmcode"))
            Exit For
        Next
        txtSearchItem.Text = ""
        PopulateItems(Nothing)
    End Sub

End Class
