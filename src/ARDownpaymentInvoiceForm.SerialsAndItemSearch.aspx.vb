' Serial/batch selection for item lines of an AR downpayment invoice page, plus an item search
' popup, closing the document and a payment-terms change. Picking a row in gvList fills the serial
' popup and calls PopulateSerialAndBatches. That binds gvSerial from available OSRI stock when
' Session("transNo") is blank, or read-only from saved serialtrans rows otherwise.
' btnAddSerialNoPop_Click checks the ticked rows, then replaces the user's staged serialtrans rows
' for the item. Session keys (transNo, usercd, dbName, fgWarehouseCode, brcode) and the popup text
' boxes carry state across postbacks, and each handler re-opens its popup through a registered
' client script.
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    Protected Sub gvList_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Only the item code is HTML-decoded, because it is reused in SQL and shown in an editable
        ' box; cell 9 is upper-cased so the manage-by checks below ignore case.
        Dim mItemcode As String = HttpUtility.HtmlDecode(gvList.SelectedRow.Cells(1).Text)
        Dim mItemName As String = gvList.SelectedRow.Cells(2).Text
        Dim mItemQty As String = gvList.SelectedRow.Cells(3).Text
        Dim mManageItemBy As String = UCase(gvList.SelectedRow.Cells(9).Text)

        ' Items not managed by serial or batch stop here, before any popup field or grid changes,
        ' so the serial popup never opens for them.
        If mManageItemBy = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        txtItemCodePop.Text = mItemcode
        txtItemNamePop.Text = mItemName
        txtItemQtyPop.Text = mItemQty

        ' Session("transNo") decides which query runs: a blank value loads selectable stock, and a
        ' filled one loads the rows already saved for that transaction.
        PopulateSerialAndBatches(mItemcode, Session("transNo"), mManageItemBy)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub


    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, and MySqlHelper.EscapeString escapes
    ''' quotes and backslashes, so the result can sit inside a single-quoted MySQL literal.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Binds the APRI serialtrans rows of one transaction. It disables the add button once the row
    ''' count reaches the required quantity; for example, a quantity of 3 with 3 rows disables it,
    ''' and 2 rows leave it enabled.
    ''' </summary>
    Public Sub PopulateSerial(ByVal mTransNo As String, mItemCode As String)
        Dim dt As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        mSQL = "select serialNo, " & _
                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate" & _
                " From serialtrans " & _
                " where itemcode = '" & EscapeSql(mItemCode) & "' " & _
                "   and isActive = '1' " & _
                "   and fromModule = 'APRI' " & _
                "   and transNo = '" & EscapeSql(Trim(mTransNo)) & "'" & _
                " Order by serialNo, dtAdded"

        dt = mClass.GetSQLQuery(mSQL, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        ' Grid column 2 is shown only while no transaction number is in session, that is, while
        ' the document is still being created.
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If

        If dt.Rows.Count = txtItemQtyPop.Text Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub

    Public Sub PopulateSerialAndBatches(ByVal mItemCode, ByVal mTransNo, ByVal mManageItemBy)
        Dim dt As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""
        Dim mRFrameSQL As String = ""
        Dim totalQtySelected As Double = 0

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        If Trim(mTransNo) = "" Then
            ' The subquery fetches the quantity this user has already staged for each serial
            ' (transNo blank), so an earlier selection comes back as the row's qty. Only stock in
            ' the session warehouse with status '0' and a positive remaining quantity is listed,
            ' with the earliest expiration first.
            mSQL = "select serialNo, " & _
                  "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                  "       ifNull(remqty, 0) as remqty, " & _
                  "       ifNull((Select qty " & _
                  "               From serialtrans " & _
                  "                where itemcode = '" & EscapeSql(mItemCode) & "' " & _
                  "                  and serialNo = O.serialNo " & _
                  "                  and addedByUser = '" & EscapeSql(Session("usercd")) & "' " & _
                  "                  and isActive = '1' " & _
                  "                  and fromModule = 'APRI' " & _
                  "                  and transNo = '' " & _
                  "              ), 0) as qty " & _
                  "From OSRI O " & _
                  "where itemcode = '" & EscapeSql(mItemCode) & "' " & _
                  "   and `warehousecode` = '" & EscapeSql(Session("fgWarehouseCode")) & "' " & _
                  "   and `status` = '0' " & _
                  "   and  ifNull(remqty, 0) > 0 " & _
                  mRFrameSQL & _
                  "Order by expirationdate, dtAdded"
            ' Picking is allowed only in this branch; the saved-transaction branch hides the add
            ' button and disables the grid, so saved selections can only be viewed.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            mSQL = "select serialNo, " & _
                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                "       ifNull(remqty, 0) as remqty, " & _
                "       ifNull(qty, 0) as qty" & _
                " From serialtrans " & _
                " where itemcode = '" & EscapeSql(mItemCode) & "' " & _
                "   and isActive = '1' " & _
                "   and fromModule = 'APRI' " & _
                "   and transNo = '" & EscapeSql(Trim(mTransNo)) & "'" & _
                " Order by serialNo, dtAdded"

            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If
        dt = mClass.GetSQLQuery(mSQL, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        ' Rows whose selected box holds a positive quantity are re-ticked and summed. For example,
        ' staged quantities of 2 and 1.5 tick two rows and show 3.500000 as the total.
        For Each row As System.Web.UI.WebControls.GridViewRow In gvSerial.Rows
            If row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
                Dim mQtySelected = DirectCast(row.Cells(4).FindControl("txtSelected"), System.Web.UI.WebControls.TextBox).Text

                If mQtySelected > 0 Then
                    Dim chk As CheckBox = DirectCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                    chk.Checked = True

                    totalQtySelected += mQtySelected
                End If

                Dim mTextbox As TextBox = DirectCast(row.Cells(4).FindControl("txtSelected"), System.Web.UI.WebControls.TextBox)

                ' Serial items keep a fixed quantity per row, so their box is locked, while batch
                ' items can take a partial quantity; any other value leaves the box as bound.
                If UCase(mManageItemBy) = "SERIAL" Then
                    mTextbox.Enabled = False
                Else
                    If UCase(mManageItemBy) = "BATCH" Then
                        mTextbox.Enabled = True
                    End If
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(totalQtySelected, 6)
    End Sub

    Protected Sub btnAddSerialNoPop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""
        Dim totalQtySelected As Double = 0
        ' The first pass only validates, and it returns before the delete below, so a rejected
        ' entry leaves the user's earlier staged rows untouched.
        For Each row As System.Web.UI.WebControls.GridViewRow In gvSerial.Rows
            If row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
                Dim itemChk As CheckBox = DirectCast(row.Cells(0).FindControl("chkRow"), CheckBox)

                If itemChk.Checked Then
                    Dim mSerialItemCode As String = row.Cells(1).Text
                    Dim mItemRemQtyLimit As String = row.Cells(3).Text
                    Dim mQtySelected = DirectCast(row.Cells(4).FindControl("txtSelected"), System.Web.UI.WebControls.TextBox).Text

                    If Not IsNumeric(mQtySelected) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerialItemCode
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ' Each ticked row may not exceed the remaining quantity shown in its fourth
                    ' cell; entering 4 against a remaining 3 stops here.
                    If CDbl(mQtySelected) > CDbl(mItemRemQtyLimit) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & mSerialItemCode & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    totalQtySelected += mQtySelected
                End If
            End If
        Next
        lblTotalSelected.Text = FormatNumber(totalQtySelected, 6)

        ' The total must exactly match the required quantity. With 5 required, rows of 3 and 2
        ' pass, 3 and 3 give "Over Selected", and 3 alone falls through to the not-equal message.
        If totalQtySelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf totalQtySelected > txtItemQtyPop.Text Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf totalQtySelected <> txtItemQtyPop.Text Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim dt As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        ' Clearing the user's staged rows for this item, with transNo blank, before inserting
        ' means that resubmitting the popup replaces the earlier selection instead of adding
        ' duplicate rows.
        mSQL = "Delete From serialtrans " & _
                " Where itemcode = '" & EscapeSql(txtItemCodePop.Text) & "' " & _
                "   and addedByUser = '" & EscapeSql(Session("usercd")) & "' " & _
                "   and isActive = '1' " & _
                "   and fromModule = 'APRI' " & _
                "   and transNo = '' "

        mClass.RunSQL(mSQL, Session("dbName"))

        For Each row As System.Web.UI.WebControls.GridViewRow In gvSerial.Rows
            If row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
                Dim itemChk As CheckBox = DirectCast(row.Cells(0).FindControl("chkRow"), CheckBox)

                If itemChk.Checked Then
                    Dim mSerialItemCode As String = row.Cells(1).Text
                    Dim mExpirationDate As Nullable(Of Date)
                    ' A cell without a parsable date, such as an empty grid cell, stores a null
                    ' expiration; a parsed date is written back in yyyy-MM-dd form for MySQL.
                    If IsDate(row.Cells(2).Text) Then
                        mExpirationDate = CDate(row.Cells(2).Text)
                    Else
                        mExpirationDate = Nothing
                    End If
                    Dim mItemRemQtyLimit As String = row.Cells(3).Text
                    Dim mQtySelected = DirectCast(row.Cells(4).FindControl("txtSelected"), System.Web.UI.WebControls.TextBox).Text

                    ' One row is inserted per ticked grid row. It records the chosen quantity
                    ' together with the remaining quantity shown at selection time, tagged with
                    ' the session transaction number and user.
                    mSQL = "Insert Into serialtrans ( " & _
                            "   fromModule, " & _
                            "   transNo, " & _
                            "   itemCode, " & _
                            "   serialNo, " & _
                            "   qty, " & _
                            "   remQty, " & _
                            "   expirationdate, " & _
                            "   isActive, " & _
                            "   addedByUser, " & _
                            "   dtAdded " & _
                            " ) Values ( " & _
                            "    'APRI', " & _
                            "   '" & EscapeSql(Trim(Session("transNo"))) & "', " & _
                            "   '" & EscapeSql(Trim(txtItemCodePop.Text)) & "', " & _
                            "   '" & EscapeSql(Trim(mSerialItemCode)) & "', " & _
                            "   '" & CDbl(mQtySelected) & "', " & _
                            "   '" & CDbl(mItemRemQtyLimit) & "', " & _
                            "    " & IIf(Not IsNothing(mExpirationDate), "'" & Format(mExpirationDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                            "   '1', " & _
                            "   '" & EscapeSql(Trim(Session("usercd"))) & "', " & _
                            "   now() " & _
                            ")"

                    mClass.RunSQL(mSQL, Session("dbName"))

                End If
            End If
        Next

    End Sub

    Protected Sub btnSearchItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""
        ' Backslashes are doubled before escaping because LIKE treats a backslash as its own
        ' escape character. For example, input a\b becomes a\\b, then a\\\\b in the literal, which
        ' MySQL reads back as the pattern a\\b, matching a literal a\b.
        Dim mSearch As String = EscapeSql(Trim(txtSearchItem.Text).Replace("\", "\\"))

        ' The search term is matched against item name, manufacturer description and item code,
        ' limited to sales items.
        mSQL = "select itmnme, " & _
                "       itmcode" & _
                " From Item i" & _
                " Left Join manufacturer mf on i.firmcode = mf.code" & _
                " where (itmnme like '%" & mSearch & "%' " & _
                "   or mf.description like '%" & mSearch & "%' " & _
                "   OR itmcode LIKE '%" & mSearch & "%') " & _
                "   And ( (i.salesItem = 1) )" & _
                " Order by itmnme "

        dt = mClass.GetSQLQuery(mSQL, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvItemList.SelectedIndexChanged
        ' Grid cell text comes back HTML-encoded, so both values are decoded before they go into
        ' the text boxes and the lookup.
        Dim mItemcode As String = gvItemList.SelectedRow.Cells(0).Text
        Dim mDescription As String = gvItemList.SelectedRow.Cells(1).Text

        txtItemCode.Text = HttpUtility.HtmlDecode(mItemcode)
        txtDescription.Text = HttpUtility.HtmlDecode(mDescription)

        Dim dt As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        mSQL = "SELECT  i.itmcode, " & _
                "        i.itmnme, " & _
                "        i.onhold, " & _
                "        i.salesUoM, " & _
                "        ifnull(i.unitprice,0) as unitPrice, " & _
                "        i.invntitem, " & _
                "        i.itmsgrpcod, " & _
                "        i.itmsgrpnam, " & _
                "        i.firmname " & _
                "FROM item i" & _
                " Left Join prclst p on i.itmcode=p.itemcode And listname = 'Regular Selling Price'" & _
                " where i.isActive = 1 " & _
                "   and ( (i.salesItem = 1) ) " & _
                "   and  i.itmcode='" & EscapeSql(Trim(HttpUtility.HtmlDecode(mItemcode))) & "' "

        dt = mClass.GetSQLQuery(mSQL, Session("dbName"))
        ' Only the first matching row fills price, unit of measure and a default quantity of 1. If
        ' no active sales item matches, these boxes keep their previous values.
        For Each dr In dt.Rows
            txtPrice.Text = FormatNumber(CDbl(dr("unitPrice")), 2)
            txtUoM.Text = dr("salesUoM")
            txtQty.Text = 1
            Exit For
        Next

        ' Both scripts go in one block so the search popup closes and the edit popup opens in the
        ' same client pass.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    Protected Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Dim mSQL As String = ""
        Dim mClass As New BasePage

        ' Closing sets the header to Closed and takes each item's total open quantity off the committed
        ' totals for the branch warehouse and for the item, then sets the open quantity to zero.
        ' Left joins keep the header update even when a line has no matching itemBranch or item
        ' row.
        mSQL = "Update ardownpaymentinvoiceh h" & _
                " Left Join ardownpaymentinvoicel l on h.transNo = l.transNo" & _
                " Left Join (select itemcd, sum(openqty) as openqty from ardownpaymentinvoicel where transNo='" & EscapeSql(Trim(txtTransNo.Text)) & "' group by itemcd) s on s.itemcd = l.itemcd" & _
                " Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & EscapeSql(Session("brcode")) & "' and B.warehouse = '" & EscapeSql(Session("fgWarehouseCode")) & "' " & _
                "Left Join item i on i.itmcode = l.itemcd " & _
                "SET " & _
                "   h.`status` = 'Closed', " & _
                "   h.`dtClosed` = now(), " & _
                "   h.`closedByUser` = '" & EscapeSql(Session("usercd")) & "', " & _
                "   h.`closedFromModule` = 'Sales Order', " & _
                "   b.`isComitted` = (b.`isComitted` - s.`openqty`), " & _
                "   i.`isComitted` = (i.`isComitted` - s.`openqty`), " & _
                "   l.`openqty` = '0' " & _
                "Where h.transNo='" & EscapeSql(Trim(txtTransNo.Text)) & "' "
        ' MySQL changes each target row at most once in a multi-table UPDATE. Summing per item in
        ' s means an item on two lines with open quantities 2 and 3 lowers committed stock by 5,
        ' not by one line's amount.
        mClass.RunSQL(mSQL, Session("dbName"))

        ' Response.Redirect ends the current response, so nothing runs on this page after the
        ' close.
        Response.Redirect("ARDownpaymentinvoicelistForm.aspx")
    End Sub

    Protected Sub cboPaymentTerms_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        ' Every change of payment terms passes the newly selected value to PopulateDates.
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

End Class
