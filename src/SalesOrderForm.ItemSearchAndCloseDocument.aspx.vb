' Code-behind for the sales order page's item search, document closing and payment terms handling.
' Searching builds a LIKE query on accounts or items, depending on the document type, binds the
' results to gvItemList and reopens the search popup on the client. Closing runs in two steps:
' btnClose fills the closing grid through PopulateForClosing and shows its popup, then
' btnCloseDocument releases each listed line, marks the header closed and redirects to the order
' list.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The search text has backslashes doubled before escaping, so inside MySQL LIKE a typed
    ''' backslash matches itself. A typed % or _ still acts as a wildcard.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dtItem As New DataTable
        Dim ClsBase As New BasePage
        Dim sqlstr As String = ""

        ' For "Service" documents the query searches postable accounts, aliased to itmcode and
        ' itmnme so the grid binds the same column names as for items. Any other type searches
        ' items.
        Select Case cboDocType.SelectedValue
            Case "Service"
                sqlstr = "select acctCode as itmcode, " & _
                        "       acctName as itmnme From oact  where Postable = 'Y' " & _
                        "    and validFor = 'N' " & _
                        "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " & _
                        "    and (acctCode like '%" & Trim(MySqlHelper.EscapeString(txtSearchItem.Text.Replace("\", "\\"))) & "%' " & _
                        "        or acctName like '%" & Trim(MySqlHelper.EscapeString(txtSearchItem.Text.Replace("\", "\\"))) & "%') Order by acctCode Limit 20 "
            Case Else
                Dim strMinus As String = ""

                ' The left join keeps items that have no manufacturer. Matches are on name,
                ' manufacturer description or code, restricted to sales items, and capped at 20
                ' rows ordered by name.
                sqlstr = "select itmnme, " & _
                        "       itmcode From Item i Left Join manufacturer mf on i.firmcode = mf.code where (itmnme like '%" & Trim(MySqlHelper.EscapeString(txtSearchItem.Text.Replace("\", "\\"))) & "%' " & _
                        "   or mf.description like '%" & Trim(MySqlHelper.EscapeString(txtSearchItem.Text.Replace("\", "\\"))) & "%' " & _
                        "        or itmcode LIKE '%" & Trim(MySqlHelper.EscapeString(txtSearchItem.Text.Replace("\", "\\"))) & "%') " & _
                        "   and ( (i.salesItem = 1) ) " & _
                        strMinus & "Order by itmnme Limit 20 "
        End Select

        ' Session("dbName") chooses the database the query runs against.
        dtItem = ClsBase.GetSQLQuery(sqlstr, Session("dbName"))

        gvItemList.DataSource = dtItem
        gvItemList.DataBind()
        ' The registered script calls ShowSearchItem on the client after the postback, so the
        ' rebound list appears in its popup.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' The grid is filled before the script is registered, so the popup opens with the lines to
        ' close.
        PopulateForClosing()
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCloseDocument();", True)
    End Sub

    ''' <summary>
    ''' For each open line: set its open quantity to zero, store the chosen reason, and subtract the
    ''' same quantity, in the base units that posting committed, from committed stock overall and in
    ''' the line's warehouse. Example: open quantity 5 of one item per unit with isComitted 12
    ''' leaves 7 in both tables.
    ''' </summary>
    Protected Sub btnCloseDocument_click(sender As Object, e As EventArgs) Handles btnCloseDocument.Click
        Dim sqlstr As String = ""
        Dim ClsBase As New BasePage
        For Each row As GridViewRow In gvCloseDocumentList.Rows
            ' TryCast yields Nothing when a control is absent, and the later .Text or
            ' SelectedValue access would then throw.
            Dim cboGvReason = TryCast(row.Cells(0).FindControl("cboGvReason"), DropDownList)
            Dim lblGVLineID = TryCast(row.Cells(0).FindControl("lblGVLineID"), Label)
            Dim lblopenQty = TryCast(row.Cells(0).FindControl("lblopenQty"), Label)
            ' The first cell's text is taken as the line's item code for both stock updates.
            Dim itemCode As String = row.Cells(0).Text
            ' The line's openQty is zeroed before the stock updates. Those updates take the
            ' quantity from the label and only ItemsPerUnit and wrhse from the row, so this order
            ' does not change their result.
            sqlstr = "Update salesOrderL set " & _
                        "   openQty = '0', " & _
                        "   closedReason = '" & MySqlHelper.EscapeString(cboGvReason.SelectedValue) & "' Where solid = '" & MySqlHelper.EscapeString(lblGVLineID.Text) & "'"
            ClsBase.RunSQL(sqlstr, Session("dbName"))

            ' The open quantity label must hold a number, or CDbl throws. It counts sales units, so
            ' the line's items per unit turns it into the base units that posting committed.
            sqlstr = "UPDATE item i JOIN salesOrderL l ON l.solid = '" & MySqlHelper.EscapeString(lblGVLineID.Text) & "' SET i.isComitted = i.isComitted - " & CDbl(lblopenQty.Text) & " * ifnull(l.ItemsPerUnit, 1) WHERE i.itmcode = '" & MySqlHelper.EscapeString(itemCode) & "'"
            ClsBase.RunSQL(sqlstr, Session("dbName"))

            ' Each line is released from its own warehouse, where posting committed it.
            sqlstr = "UPDATE itembranch b JOIN salesOrderL l ON l.solid = '" & MySqlHelper.EscapeString(lblGVLineID.Text) & "' AND b.warehouse = l.wrhse SET b.isComitted = b.isComitted - " & CDbl(lblopenQty.Text) & " * ifnull(l.ItemsPerUnit, 1) WHERE b.itemcode = '" & MySqlHelper.EscapeString(itemCode) & "'"
            ClsBase.RunSQL(sqlstr, Session("dbName"))
        Next

        ' The header is closed only after every line, and dtClosed comes from the database
        ' server's clock.
        sqlstr = "Update salesOrderh set " & _
                "   `status` = 'Closed', " & _
                "   `dtClosed` = now(), " & _
                "   `closedByUser` = '" & Session("usercd") & "' " & _
                "Where transNO = '" & Trim(MySqlHelper.EscapeString(txtTransNo.Text)) & "'"
        ClsBase.RunSQL(sqlstr, Session("dbName"))
        Response.Redirect("SalesOrderListForm.aspx")
    End Sub

    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        ' Changing payment terms passes the selected value to PopulateDates.
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

End Class
