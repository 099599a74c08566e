' Adds the first active sales item whose barcode matches the typed serial number, then reloads the
' page.
Imports MySql.Data.MySqlClient

Partial Class APCreditMemoForm
    Inherits System.Web.UI.Page

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim sSQL As String = ""
        Dim bp As New BasePage
        Dim ds As New DataTable

        ' If several items match, ordering by dtadded with Limit 1 picks the earliest-added one.
        sSQL = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'" & _
                "   and isactive =1 " & _
                "   and salesItem = 1 Order by dtadded Limit 1"

        ds = bp.GetSQLQuery(sSQL, Session("dbName"))

        ' With no match, nothing is added; Exit For keeps to a single row.
        For Each drrow In ds.Rows
            AddItem(drrow("itmcode"))
            Exit For
        Next

        txtSearchItem.Text = ""

        ' Must run before the redirect, which ends the current request.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

End Class
