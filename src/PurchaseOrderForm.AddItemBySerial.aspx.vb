' Looks up one active sales item by the entered barcode, adds its item code to the order, then
' saves session state and reloads the page.
Imports QCore.Helpers
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports BeldeTix.modSession
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Linq
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As System.EventArgs) Handles btnAddItemBySerial.Click
        Dim qrySerialOrder As String = ""
        Dim otherSerial As New BasePage
        Dim gSerialOrder As New DataTable
        ' The barcode is trimmed and escaped before being concatenated; the earliest-added match
        ' wins.
        qrySerialOrder = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'   " & _
        "and isactive =1    " & _
        "and salesItem = 1 Order by dtadded Limit 1"
        gSerialOrder = otherSerial.GetSQLQuery(qrySerialOrder, Session("dbName"))
        ' With no matching row nothing is added, but saving and reloading still happen.
        For Each addSerial As Object In gSerialOrder.Rows
            AddItem(addSerial("itmcode"))
            Exit For
        Next
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

End Class
