' Adds a layaway item by scanned barcode, then saves session state and reloads the page.
Imports System.Data
Imports System.Data.SqlClient
Imports VBDBHelper
Imports QCore
Imports System.Web.Services
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports MySql.Data.MySqlClient

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

#Region " Add Item "

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click

        Dim sqlstr As String = ""
        Dim oPage As New BasePage
        Dim dt As New DataTable

        ' When several active sales items share a barcode, Order by dtadded Limit 1 picks the
        ' earliest added.
        sqlstr = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'" & _
                "   and isactive =1    and salesItem = 1 Order by dtadded Limit 1"


        dt = oPage.GetSQLQuery(sqlstr, Session("dbName"))

        For Each drw In dt.Rows

            AddItem(drw("itmcode"))
            ' With no matching row nothing is added, yet the page still saves and reloads.
            Exit For
        Next

        'clear the search text
        txtSearchItem.Text = ""

        SaveSession()

        ' Reloads the same URL after SaveSession has stored the change.
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub


#End Region
End Class
