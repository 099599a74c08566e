Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Lets the user build a quotation from an existing open one, pick items or accounts for a
    ''' line, and close a quotation. The copy-from grid is filled here with the current customer's
    ''' Open quotations whose number contains the search text, newest first, with the customer name
    ''' taken from the form. Choosing one inserts its remaining open lines as unsaved lines for this
    ''' branch and user, copies the source header onto the form, stores it with SaveSession and
    ''' reloads the page. Item search fills gvItemList, and choosing an item fills the line editor
    ''' popup. Closing loads the lines through PopulateForClosing, then zeroes each listed line's
    ''' open quantity with the chosen reason and marks the header Closed.
    ''' </summary>
    Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim tmpDataTable As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select transNo, " & _
                    "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                    "       '" & EscapeSqlText(txtCustomerName.Text) & "' as customerName" & _
                    " From salesquotationh " & _
                    " where customerCode = '" & EscapeSqlText(txtCustomerCode.Text) & "' " & _
                    "   and `status` = 'Open'" & _
                    "   and transNo like '%" & EscapeSqlText(Trim(mTransNo).Replace("\", "\\")) & "%'" & _
                    " Order by salesquotationh.transDate desc, transNo desc"

        tmpDataTable = oBase.GetSQLQuery(strSQL, Session("dbName"))

        gvCopyFrom.DataSource = tmpDataTable
        gvCopyFrom.DataBind()
    End Sub

    ''' <summary>
    ''' The chosen quotation's number is read from cell 0 without HTML decoding.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim strSQL As String = ""
        Dim oBase As New BasePage
        Dim tmpDataTable As New DataTable
        Dim tmpSubDataTable As New DataTable

        Dim tmpTransNo As String = gvCopyFrom.SelectedRow.Cells(0).Text


        ' Only lines with open quantity left are copied, oldest first by dtAdded.
        strSQL = "select p.itemcd," & _
                 "       p.itemnm," & _
                 "       p.qty," & _
                 "       p.openqty," & _
                 "       p.UoMCode," & _
                 "       ifnull(p.unitPrice,0) as uprice," & _
                 "       (ifnull(p.unitPrice,0) * p.openqty) as totalPrice, " & _
                 "        ifnull(i.isSalesBom,0) as isSalesBom," & _
                 "        ifnull(p.bomID,0) as bomID," & _
                 "        ifnull(p.bomClass,'') as bomClass" & _
                 " From salesquotationl p" & _
                 " Left Join Item I on p.itemcd = I.itmcode" & _
                 " where p.transno='" & MySqlHelper.EscapeString(tmpTransNo) & "'and p.openqty > 0" & _
                 " Order by p.dtAdded "

        tmpSubDataTable = oBase.GetSQLQuery(strSQL, Session("dbName"))
        For Each tmpRow In tmpSubDataTable.Rows

            ' An item already among this user's unsaved lines in this branch is skipped. If the
            ' source lists item A twice, with open quantities 3 and 2, only the earlier line is
            ' copied, with quantity 3.
            strSQL = "Select * from salesquotationl where transno=''" & _
                     "       and brcode='" & Session("brcode") & "' " & _
                     "       and usercd='" & Session("usercd") & "' " & _
                     "       and itemcd='" & Replace(Trim(tmpRow("itemcd")), "'", "''") & "' "
            tmpDataTable = oBase.GetSQLQuery(strSQL, Session("dbName"))
            If tmpDataTable.Rows.Count = 0 Then
                ' The new line is unsaved, with an empty transno. It takes the source open
                ' quantity as its quantity, uses the item code as serno and the warehouse now
                ' selected on the form, and records basedFrom 'SQ' with the source number as
                ' basedTransNo.
                strSQL = "Insert Into salesquotationl (" & _
                         " transno, " & _
                         " brcode, " & _
                         " usercd, " & _
                         " serno, " & _
                         " itemcd, " & _
                         " itemnm, " & _
                         " UoMCode, " & _
                         " qty, " & _
                         " unitPrice, " & _
                         " lnstatus, " & _
                         " wrhse, " & _
                         " basedFrom, " & _
                         " basedTransNo, " & _
                         " dtAdded, " & _
                         " bomClass, " & _
                         " bomID " & _
                         " ) Values (" & _
                         " '', " & _
                         " '" & Session("brcode") & "', " & _
                         " '" & Session("usercd") & "', " & _
                         " '" & Replace(Trim(tmpRow("itemcd")), "'", "''") & "', " & _
                         " '" & Replace(Trim(tmpRow("itemcd")), "'", "''") & "', " & _
                         " '" & Replace(Trim(tmpRow("itemnm")), "'", "''") & "', " & _
                         " '" & Replace(Trim(tmpRow("UomCode")), "'", "''") & "', " & _
                         " '" & CDbl(tmpRow("openqty")) & "', " & _
                         " '" & CDbl(tmpRow("uprice")) & "', " & _
                         " '', " & _
                         " '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                         " 'SQ', " & _
                         " '" & MySqlHelper.EscapeString(tmpTransNo) & "', " & _
                         " now(), " & _
                         " '" & MySqlHelper.EscapeString(CStr(tmpRow("bomClass"))) & "', " & _
                         " '" & MySqlHelper.EscapeString(CStr(tmpRow("bomID"))) & "' " & _
                         " ) "
                oBase.RunSQL(strSQL, Session("dbName"))
            End If
        Next

        'Populate Header'
        strSQL = "select " & _
                 "   transno, " & _
                 "   brcode, " & _
                 "   status, " & _
                 "   transDate, " & _
                 "   remarks, " & _
                 "   deliveryDate, " & _
                 "   documentDate, " & _
                 "   customerCode, " & _
                 "   ifnull(v.customerName,'') as customerName, " & _
                 "   p.paymentTerms, " & _
                 "   customerRefNo, " & _
                 "   totalBeforeDiscount, " & _
                 "   discount, " & _
                 "   freight, " & _
                 "   tax, " & _
                 "   salesPerson, " & _
                 "   totalPaymentDue" & _
                 " From salesquotationh p" & _
                 " Left Join customer V on p.customerCode = V.code" & _
                 " Where p.transno='" & MySqlHelper.EscapeString(Trim(tmpTransNo)) & "'"
        ' Copies the source header onto the form. The transaction date is not copied, and the
        ' totals come from the source header rather than being recomputed from the lines just
        ' inserted.
        tmpDataTable = oBase.GetSQLQuery(strSQL, Session("dbName"))
        For Each tmpRow In tmpDataTable.Rows
            ' Remarks are replaced with a reference to the source number, not merged with the
            ' source remarks.
            txtRemarks.Text = "Based From SQ: " & tmpTransNo
            txtDeliveryDate.Text = Format(CDate(tmpRow("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(tmpRow("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = tmpRow("customerCode")
            txtCustomerName.Text = tmpRow("customerName")
            txtCustomerRefNo.Text = tmpRow("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(tmpRow("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(tmpRow("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(tmpRow("freight")), 2)
            txtTax.Text = tmpRow("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(tmpRow("totalPaymentDue")), 2)
            cbosalesPerson.SelectedValue = tmpRow("salesPerson")
            cboPaymentTerms.SelectedValue = tmpRow("paymentTerms")
            Exit For
        Next

        ' SaveSession keeps the copied header because the redirect below reloads the page with a
        ' GET and discards posted control values.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim tmpDataTable As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""
        ' A Service document searches postable accounts instead of items. The account code and
        ' name are aliased as itmcode and itmnme so that the same grid columns bind.
        Select Case cboDocType.SelectedValue
            Case "Service"
                strSQL = "select acctCode as itmcode," & _
                         "       acctName as itmnme" & _
                         " From oact " & _
                         " where Postable = 'Y' " & _
                         "    and validFor = 'N' " & _
                         "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " & _
                         "    and (acctCode like '%" & Trim(EscapeSqlText(txtSearchItem.Text.Replace("\", "\\"))) & "%' " & _
                         "        or acctName like '%" & Trim(EscapeSqlText(txtSearchItem.Text.Replace("\", "\\"))) & "%')" & _
                         " Order by acctCode Limit 20 "
            ' Items match on a name or manufacturer description containing the text, or on an
            ' exact item code. Results are limited to active sales items, at most 20, sorted by
            ' name.
            Case Else
                Dim filter As String = ""
                strSQL = "select itmnme, " & _
                         "       itmcode" & _
                         " From Item i Left Join manufacturer mf on i.firmcode = mf.code" & _
                         " where (itmnme like '%" & Trim(EscapeSqlText(txtSearchItem.Text.Replace("\", "\\"))) & "%' " & _
                         "   or mf.description like '%" & Trim(EscapeSqlText(txtSearchItem.Text.Replace("\", "\\"))) & "%' " & _
                         "        or itmcode = '" & Trim(EscapeSqlText(txtSearchItem.Text)) & "') " & _
                         "    and ( (i.salesItem = 1) ) and i.isActive = 1 " & filter & _
                         "Order by itmnme Limit 20 "
        End Select

        tmpDataTable = oBase.GetSQLQuery(strSQL, Session("dbName"))

        gvItemList.DataSource = tmpDataTable
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub


    Protected Sub OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvItemList.SelectedIndexChanged
        ' The code is decoded from the grid's HTML-encoded text, while the description is used as
        ' rendered.
        Dim tmpCode As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(0).Text)
        Dim tmpDescription As String = gvItemList.SelectedRow.Cells(1).Text
        txtItemCode.Text = tmpCode
        txtDescription.Text = tmpDescription

        Dim tmpDataTable As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""
        strSQL = "SELECT " & _
                 " i.itmcode, " & _
                 " i.itmnme, " & _
                 " i.onhold, " & _
                 " ifnull(i.unitPrice,0) as unitPrice, " & _
                 " i.invntitem, " & _
                 " i.itmsgrpcod, " & _
                 " i.salesUoM, " & _
                 " i.itmsgrpnam, " & _
                 " i.firmname" & _
                 " FROM item i" & _
                 " Left Join prclst p on i.itmcode=p.itemcode and listname = 'Regular Purchase Price'" & _
                 " where i.isActive = 1 " & _
                 "    and ( (i.salesItem = 1) ) " & _
                 "    and  i.itmcode='" & Replace(Trim(tmpCode), "'", "''") & "' "

        tmpDataTable = oBase.GetSQLQuery(strSQL, Session("dbName"))
        ' Only the first match is used. With no active sales item for the code, the UoM, price and
        ' quantity keep their previous values. Otherwise the price is shown to two decimals and
        ' the quantity defaults to 1.
        For Each tmpRow In tmpDataTable.Rows
            txtUoM.Text = tmpRow("salesUoM")
            txtPrice.Text = FormatNumber(CDbl(tmpRow("unitPrice")), 2)
            txtQty.Text = 1
            Exit For
        Next


        ' Both calls are in one script block, so the search popup closes and the line editor opens
        ' in the same response.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' PopulateForClosing fills the close grid before the popup is shown.
        PopulateForClosing()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCloseDocument();", True)
    End Sub

    Protected Sub btnCloseDocument_click(sender As Object, e As EventArgs) Handles btnCloseDocument.Click
        Dim strSQL As String = ""
        Dim oBase As New BasePage

        ' Every row in the close grid is closed. Its open quantity is set to 0, its reason comes
        ' from that row's dropdown, and the row is matched by the line id in lblGVLineID.
        For Each tmpRow As GridViewRow In gvCloseDocumentList.Rows
            Dim cboGvReason As DropDownList = tmpRow.Cells(0).FindControl("cboGvReason")
            Dim lblGvLineID As Label = tmpRow.Cells(0).FindControl("lblGVLineID")
            Dim tmpItemcd As String = tmpRow.Cells(1).Text

            strSQL = "Update salesquotationl set " & _
                        "   openQty = '0', " & _
                        "   closedReason = '" & MySqlHelper.EscapeString(cboGvReason.SelectedValue) & "'" & _
                        " Where sqlid = '" & MySqlHelper.EscapeString(lblGvLineID.Text) & "'"
            oBase.RunSQL(strSQL, Session("dbName"))
        Next

        ' After all listed lines are updated, the header is marked Closed with the closing time
        ' and user, and the user returns to the list.
        strSQL = "Update salesquotationh set " & _
                    "   `status` = 'Closed', " & _
                    "   `dtClosed` = now(), " & _
                    "   `closedByUser` = '" & Session("usercd") & "' " & _
                    "Where transNO = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        oBase.RunSQL(strSQL, Session("dbName"))

        Response.Redirect("SalesQuotationListForm.aspx")

    End Sub

    ''' <summary>
    ''' Changing payment terms only refills invalid dates with today, through PopulateDates.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

End Class
