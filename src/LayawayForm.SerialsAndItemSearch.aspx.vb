' Drives the serial/batch picking popup, the item search popup and invoice closing for the layaway
' page. PopulateSerial and PopulateSerialAndBatches fill gvSerial, either from stock in OSRI or
' from rows already in serialtrans. btnAddSerialNoPop_Click checks the ticked rows against the
' required quantity in txtItemQtyPop, then rewrites the user's pending serialtrans rows. Every
' query is built by string concatenation with values passed through EscapeSql. The methods share
' Session keys dbName, usercd, transNo, fgWarehouseCode and brcode, and each run opens its own
' BasePage to run SQL.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

#Region "Page Number"
    ''' <summary>
    ''' Converts any value to text (Nothing becomes an empty string) and escapes quotes and
    ''' backslashes with MySqlHelper. The result can then sit safely inside a single-quoted literal
    ''' in the concatenated SQL below.
    ''' </summary>
    Private Shared Function EscapeSql(value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Loads the active DEL-module serialtrans rows for one transaction and item, ordered by serial
    ''' number and then by the time each was added. It binds them to gvSerial, then adjusts the
    ''' column and button state from the session and the required quantity.
    ''' </summary>
    Public Sub PopulateSerial(mTransNo As String, mItemCode As String)
        Dim tblItem As New DataTable
        Dim TRX As New BasePage
        Dim strSQL As String = ""

        strSQL = "select serialNo, " &
                 "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " &
                 "From serialtrans " &
                 " where itemcode = '" & EscapeSql(mItemCode) & "' " &
                 "   and isActive = '1' " &
                 "   and fromModule = 'DEL' " &
                 "   and transNo = '" & EscapeSql(Trim(mTransNo)) & "' Order by serialNo, dtAdded"
        tblItem = TRX.GetSQLQuery(strSQL, Session("dbName"))

        gvSerial.DataSource = tblItem
        gvSerial.DataBind()


        ' In VB string comparison Nothing equals "", so a missing session key also shows the third
        ' column.
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If
        ' Once as many serials are listed as the required quantity, no more can be added. For
        ' example, qty "3" with 3 rows disables the button and 2 rows enables it. CDbl throws if
        ' the textbox is not numeric.
        If tblItem.Rows.Count = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' A blank transaction number means a draft, so the grid offers live stock from OSRI and stays
    ''' editable. Any other number shows the saved serialtrans picks read-only, with the add button
    ''' hidden. The parameters are untyped, so they are Object at runtime.
    ''' </summary>
    Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy)
        Dim tblItem As New DataTable
        Dim TRX As New BasePage
        Dim strSQL As String = ""
        ' Stays empty, so it adds nothing when concatenated into the query.
        Dim strSQL2 As String = ""
        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""
        If Trim(mTransNo) = "" Then
            ' Offers status '0' stock with a positive remaining qty in the session warehouse,
            ' earliest expiry first. The subquery brings back this user's pending DEL pick for
            ' each serial (blank transNo), or 0 when there is none.
            strSQL = "select serialNo, " &
                     "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                     "       ifNull(remqty, 0) as remqty, " &
                     "       ifNull((Select qty " &
                     "               From serialtrans " &
                     "                where itemcode = '" & EscapeSql(mItemCode) & "' " &
                     "                  and serialNo = O.serialNo " &
                     "                  and addedByUser = '" & EscapeSql(Session("usercd")) & "' " &
                     "                  and isActive = '1' " &
                     "                  and fromModule = 'DEL' " &
                     "                  and transNo = '' " &
                     "              ), 0) as qty " &
                     "From OSRI O " &
                     "where itemcode = '" & EscapeSql(mItemCode) & "' " &
                     "   and `warehousecode` = '" & EscapeSql(Session("fgWarehouseCode")) & "' " &
                     "   and `status` = '0' " &
                     "   and  ifNull(remqty, 0) > 0 " &
                     strSQL2 &
                     "Order by expirationdate, dtAdded"
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            strSQL = "select serialNo, " &
                     "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                     "       ifNull(remqty, 0) as remqty, " &
                     "       ifNull(qty, 0) as qty " &
                     "From serialtrans " &
                     " where itemcode = '" & EscapeSql(mItemCode) & "' " &
                     "   and isActive = '1' " &
                     "   and fromModule = 'DEL' " &
                     "   and transNo = '" & EscapeSql(Trim(mTransNo)) & "' Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If
        tblItem = TRX.GetSQLQuery(strSQL, Session("dbName"))

        gvSerial.DataSource = tblItem
        gvSerial.DataBind()

        ' After binding, ticks every row whose selected-qty box shows more than zero and adds it
        ' to the total. For example, values 2, 0 and 1.5 tick two rows and give 3.500000. CDbl
        ' throws if a box is blank.
        Dim mTotalSelected As Double = 0
        For Each gvSerr As GridViewRow In gvSerial.Rows
            If gvSerr.RowType = DataControlRowType.DataRow Then
                Dim mSelectedQty As String = TryCast(gvSerr.Cells(4).FindControl("txtSelected"), TextBox).Text

                If CDbl(mSelectedQty) > 0.00 Then
                    Dim chkCB2 As CheckBox = TryCast(gvSerr.Cells(0).FindControl("chkRow"), CheckBox)
                    chkCB2.Checked = True
                    mTotalSelected += CDbl(mSelectedQty)
                End If


                Dim mSelectedQty2 As TextBox = TryCast(gvSerr.Cells(4).FindControl("txtSelected"), TextBox)
                ' UCase makes the match case-insensitive. SERIAL locks the qty box, BATCH unlocks
                ' it, and any other value leaves it as it was rendered.
                Select Case UCase(mManageItemBy)
                    Case "SERIAL"
                        mSelectedQty2.Enabled = False
                    Case "BATCH"
                        mSelectedQty2.Enabled = True
                End Select


            End If
        Next
        ' Shows six decimals, so 3 is displayed as 3.000000.
        lblTotalSelected.Text = FormatNumber(mTotalSelected, 6)
    End Sub

    ''' <summary>
    ''' Checks run in this order: each ticked row must be numeric and not above its remaining qty,
    ''' then the total must be nonzero and equal the required qty at 6 decimals. For example, with 5
    ''' required, picks of 2 and 3 pass, while 2 and 2 give "not equal". Each failure re-registers
    ''' ShowSerialPop because the postback closes the popup.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""
        Dim mTotalSelected As Double = 0
        For Each grow As GridViewRow In gvSerial.Rows
            If grow.RowType = DataControlRowType.DataRow Then
                ' The first pass only validates, so nothing is written unless every ticked row
                ' passes.
                Dim chkCB As CheckBox = TryCast(grow.Cells(0).FindControl("chkRow"), CheckBox)
                If chkCB.Checked = True Then
                    ' Cell 1 holds the serial number and cell 3 the remaining qty, read as
                    ' rendered text. Cell 4 holds the editable textbox.
                    Dim mSerNo As String = grow.Cells(1).Text
                    Dim mRemQty As String = grow.Cells(3).Text
                    Dim mSelectedQty As String = TryCast(grow.Cells(4).FindControl("txtSelected"), TextBox).Text
                    If Not IsNumeric(mSelectedQty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerNo
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    Else
                        If CDbl(mSelectedQty) > CDbl(mRemQty) Then
                            lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & mSerNo & " is greater than the remaining qty."
                            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                            Exit Sub
                        Else
                            mTotalSelected += CDbl(mSelectedQty)
                        End If
                    End If
                End If
            End If
        Next
        lblTotalSelected.Text = FormatNumber(mTotalSelected, 6)
        ' Rounding to six places before comparing keeps float sums equal to the target. For
        ' example, 0.1 + 0.2 gives 0.30000000000000004, which rounds to 0.3 and matches a required
        ' qty of 0.3.
        mTotalSelected = Math.Round(mTotalSelected, 6)
        If mTotalSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        Else
            If mTotalSelected > Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
                lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Exit Sub
            ElseIf mTotalSelected <> Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
                lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Exit Sub
            End If
        End If

        ' Reaching here means the total is nonzero and equals the required qty.
        Dim tblRow As New DataTable
        Dim TRX As New BasePage
        Dim strSQL As String = ""

        ' Clears this user's pending ARI rows that have a blank transNo before inserting.
        ' Confirming the popup again therefore replaces the earlier picks instead of adding to
        ' them.
        strSQL = "Delete From serialtrans " &
                 " Where itemcode = '" & EscapeSql(txtItemCodePop.Text) & "' " &
                 "   and addedByUser = '" & EscapeSql(Session("usercd")) & "' " &
                 "   and isActive = '1' " &
                 "   and fromModule = 'ARI' " &
                 "   and transNo = '' "
        TRX.RunSQL(strSQL, Session("dbName"))


        ' The second pass inserts one serialtrans row for each ticked row. The first pass already
        ' proved every selected qty numeric, so CDbl cannot fail here for that field.
        For Each grow As GridViewRow In gvSerial.Rows
            If grow.RowType = DataControlRowType.DataRow Then
                Dim chkCB As CheckBox = TryCast(grow.Cells(0).FindControl("chkRow"), CheckBox)
                If chkCB.Checked = True Then
                    Dim mSerNo As String = grow.Cells(1).Text
                    Dim mExp As Nullable(Of Date)
                    ' An empty expiry cell renders as non-date text such as "&nbsp;", so it is
                    ' stored as NULL.
                    If IsDate(grow.Cells(2).Text) Then
                        mExp = CDate(grow.Cells(2).Text)
                    Else
                        mExp = Nothing
                    End If

                    Dim mRemQty As String = grow.Cells(3).Text
                    Dim mSelectedQty As String = TryCast(grow.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' Qty values are written as CDbl text and not escaped, and the expiry is
                    ' written as yyyy-MM-dd or the literal null. The row is tagged 'ARI', with the
                    ' session transNo, the current user and now().
                    strSQL = "Insert Into serialtrans ( " &
                             "   fromModule, " &
                             "   transNo, " &
                             "   itemCode, " &
                             "   serialNo, " &
                             "   qty, " &
                             "   remQty, " &
                             "   expirationdate, " &
                             "   isActive, " &
                             "   addedByUser, " &
                             "   dtAdded " &
                             " ) Values ( " &
                             "    'ARI', " &
                             "   '" & EscapeSql(Trim(Session("transNo"))) & "', " &
                             "   '" & EscapeSql(Trim(txtItemCodePop.Text)) & "', " &
                             "   '" & EscapeSql(Trim(mSerNo)) & "', " &
                             "   '" & CDbl(mSelectedQty) & "', " &
                             "   '" & CDbl(mRemQty) & "', " &
                             "    " & IIf(Not IsNothing(mExp), "'" & Format(mExp, "yyyy-MM-dd") & "'", "null") & ", " &
                             "   '1', " &
                             "   '" & EscapeSql(Trim(Session("usercd"))) & "', " &
                             "   now() " &
                             ")"
                    TRX.RunSQL(strSQL, Session("dbName"))
                End If
            End If
        Next
        Exit Sub
    End Sub

    ''' <summary>
    ''' Fills the search popup with at most 20 matches. "Service" searches postable accounts in oact
    ''' (validFor 'N') by code or name. Any other document type searches sales items by name,
    ''' manufacturer description, or exact item code.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim tblItem As New DataTable
        Dim TRX As New BasePage
        Dim strSQL As String = ""
        Dim mReq As String = cboDocType.SelectedValue
        Select Case mReq
            Case "Service"
                ' A backslash is doubled before escaping because LIKE treats it as its own escape
                ' character, so a typed "\" still matches a literal backslash. The exact itmcode
                ' comparison skips this doubling because "=" has no such escape. The characters %
                ' and _ typed by the user still act as wildcards.
                strSQL = "select " &
                         "acctCode as itmcode, " &
                         "       acctName as itmnme From oact " &
                         " where Postable = 'Y' " &
                         "    and validFor = 'N' " &
                         "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " &
                         "    and (acctCode like '%" & EscapeSql(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                         "        or acctName like '%" & EscapeSql(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%') " &
                         "   /*and (cast(left(acctCode,3) as unsigned) < 521 or cast(left(acctCode,3) as unsigned) > 611 ) */ " &
                         "Order by acctCode Limit 20 "

            Case Else
                strSQL = "select " &
                         "itmnme, " &
                         "       itmcode " &
                         "From Item i " &
                         "Left Join manufacturer mf on i.firmcode = mf.code " &
                         "where (itmnme like '%" & EscapeSql(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                         "   or mf.description like '%" & EscapeSql(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                         "        or itmcode = '" & EscapeSql(Trim(txtSearchItem.Text)) & "') " &
                         "   and ( (i.salesItem = 1) ) " &
                         "Order by itmnme Limit 20 "
        End Select

        ' The result columns are aliased to itmcode and itmnme in both branches, so gvItemList
        ' binds the same fields whatever the document type.
        tblItem = TRX.GetSQLQuery(strSQL, Session("dbName"))

        gvItemList.DataSource = tblItem
        gvItemList.DataBind()

        ' The postback hides the popup, so the script shows it again with the new results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Closes the invoice in txtTransNo in a single multi-table UPDATE. It stamps the header with
    ''' Closed, the time, the user and the 'Sales Order' module label, and sets openqty to 0 on
    ''' every line of that invoice. It then sends the user back to the list page.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim strSQL As String = ""
        Dim TRX As New BasePage
        strSQL = "Update invoiceh h " &
                 "Left Join invoicel l on h.transNo = l.transNo " &
                 "Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & EscapeSql(Session("brcode")) & "' and B.warehouse = l.wrhse " &
                 "Left Join item i on i.itmcode = l.itemcd " &
                 "SET " &
                 "   h.`status` = 'Closed', " &
                 "   h.`dtClosed` = now(), " &
                 "   h.`closedByUser` = '" & EscapeSql(Session("usercd")) & "', " &
                 "   h.`closedFromModule` = 'Sales Order', " &
                 "   l.`openqty` = '0' " &
                 "Where h.transNo='" & EscapeSql(Trim(txtTransNo.Text)) & "' "
        TRX.RunSQL(strSQL, Session("dbName"))
        Response.Redirect("LayawayListForm.aspx")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Each change of payment term recomputes the form's dates through PopulateDates, using the
    ''' newly selected value.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub


#End Region
End Class
