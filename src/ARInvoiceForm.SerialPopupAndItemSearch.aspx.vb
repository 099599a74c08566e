Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs when a row in gvList is selected. It reads the item from fixed cell positions (1 code,
    ''' 2 description, 5 UOM, 9 manage-by) and from template controls, so those positions must
    ''' follow the gvList column layout. It then fills the popup header, loads the serial/batch grid
    ''' and opens the popup on the client.
    ''' </summary>
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim mItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mDesc As String = gvList.SelectedRow.Cells(2).Text
        ' Upper-cased so the checks here and in PopulateSerialAndBatches match "NONE", "SERIAL"
        ' and "BATCH" whatever the cell's casing.
        Dim mManageItemBy As String = UCase(gvList.SelectedRow.Cells(9).Text)
        Dim txtQty As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim lblID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblID"), Label)
        Dim mItemLineID As String = lblID.Text
        Dim lblItemsPerUnit As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblItemsPerUnit"), Label)
        Dim mUOM As String = gvList.SelectedRow.Cells(5).Text
        Dim mWarehouse As String = UCase(CType(gvList.SelectedRow.FindControl("lblWrhse"), Label).Text)

        ' An item managed by NONE never opens the popup: the message is shown and no popup field
        ' is changed.
        If mManageItemBy = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        txtItemCodePop.Text = mItemCode
        txtItemNamePop.Text = mDesc
        ' txtItemQtyPop becomes the required total. btnAddSerialNoPop_Click compares selections
        ' against it, and PopulateSerial compares its row count with it. CDbl fails if the row's
        ' qty box holds no number.
        txtItemQtyPop.Text = DisplayQty(CDbl(txtQty.Text))
        txtItemLineID.Text = mItemLineID
        ' Items per unit is the conversion factor between stock quantities and this line's UOM.
        ' Queries divide by it for display, and the save multiplies by it again.
        txtItemsPerUnitPop.Text = DisplayQty(lblItemsPerUnit.Text)
        lblUOMPop.Text = mUOM

        lblUoMSelected.Text = mUOM
        lblSerialPopStat.Text = ""

        ' Session("transNo") selects the mode. Blank means an unsaved invoice, whose available
        ' stock is read from OSRI. Any other value shows the lines already saved in serialtrans,
        ' read-only.
        PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageItemBy, mItemLineID, mWarehouse)

        ' The popup is reopened by client script after each postback, because the page is rendered
        ' again without it.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Lists the active ARI serialtrans rows for an item in one transaction. Column 2 is shown only
    ''' when no transaction number is in session. The add button is disabled once the row count
    ''' equals the required qty. For example, 3 rows against a popup qty of "3" disable it, and 2
    ''' rows enable it.
    ''' </summary>
    Public Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String)
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim strSQL As String = ""

        strSQL = "select serialNo, " &
                            "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " &
                            "From serialtrans " &
                            " where itemcode = '" & Replace(mItemCode, "'", "''") & "' " &
                            "   and isActive = '1' " &
                            "   and fromModule = 'ARI' " &
                            "   and transNo = '" & Trim(mTransNo) & "' " &
                            "Order by serialNo, dtAdded"

        dt = obj.GetSQLQuery(strSQL, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()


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

    ''' <summary>
    ''' Fills gvSerial in one of two modes and returns quantities in the line's UOM by multiplying
    ''' by 1/itemsPerUnit. For example, a stock remqty of 24 with 12 items per unit shows as 2. It
    ''' also ticks the rows that already hold a quantity and totals them into lblTotalSelected.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(ByVal mItemCode As String, ByVal mTransNo As String, ByVal mManageItemBy As String, ByVal lineID As String, warehousecode As String)
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim strSQL As String = ""
        Dim strSQLAdd As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        If Trim(mTransNo) = "" Then
            ' Draft mode takes OSRI stock with status '0' and a positive remqty, earliest expiry
            ' first. Each row's remqty subtracts what other draft ARI lines (blank transNo,
            ' different LID) have already reserved, so the same stock is not offered twice. The
            ' current line's own reservation is not subtracted. Instead it comes back as qty.
            ' Example, with 1 item per unit: OSRI remqty 10, another line holds 4 and this line
            ' holds 2, so remqty shows 6 and qty shows 2.
            strSQL = "select serialNo, " &
                                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                                "       (ifNull(remqty, 0) - ifnull((Select sum(qty) " &
                                "               From serialtrans  " &
                                "               where itemCode = O.itemCode " &
                                "                  and serialNo = O.serialNo " &
                                "                  and isActive = '1' " &
                                "                  and (fromModule = 'ARI' and LID <> '" & Replace(txtItemLineID.Text, "'", "''") & "') " &
                                "                  and transNo = '' " &
                                "              ),0)) * (1/" & CDbl(txtItemsPerUnitPop.Text) & ") " &
                                " as remqty, " &
                                "       ifNull((Select sum(qty) " &
                                "               From serialtrans  " &
                                "               where lid = '" & Replace(lineID, "'", "''") & "' " &
                                "                  and itemCode = O.itemCode " &
                                "                  and serialNo = O.serialNo " &
                                "                  and isActive = '1' " &
                                "                  and fromModule = 'ARI' " &
                                "                  and transNo = '' " &
                                "              ), 0) * (1/" & CDbl(txtItemsPerUnitPop.Text) & ") as qty " &
                                "From OSRI O " &
                                "where itemcode = '" & Replace(mItemCode, "'", "''") & "' " &
                                "   and `warehousecode` = '" & Replace(warehousecode, "'", "''") & "' " &
                                "   and `status` = '0' " &
                                "   and  ifNull(remqty, 0) > 0 " & strSQLAdd &
                                "Order by expirationdate, dtAdded "

            ' Only draft mode lets the user edit selections and add them.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            ' Saved mode reads this line's rows straight from serialtrans. The grid is disabled
            ' and the add button hidden, so saved allocations can only be viewed.
            strSQL = "select serialNo, " &
                                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                                "       ifNull(remqty, 0) * (1/" & CDbl(txtItemsPerUnitPop.Text) & ") " &
                                " as remqty, " &
                                "       ifNull(qty, 0) * (1/" & CDbl(txtItemsPerUnitPop.Text) & ") " &
                                " as qty " &
                                "From serialtrans " &
                                " where LID = '" & Replace(lineID, "'", "''") & "' " &
                                "   and isActive = '1' " &
                                "   and fromModule = 'ARI' " &
                                "   and transNo = '" & Trim(mTransNo) & "' " &
                                "Order by serialNo, dtAdded"

            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        dt = obj.GetSQLQuery(strSQL, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        Dim mSelectedQty As Double = 0

        ' A row counts as selected only if its txtSelected value is above zero at bind time. Such
        ' rows are ticked and added to the total.
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim mSelected As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                If CDbl(mSelected) > 0 Then
                    Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                    chkRow.Checked = True
                    mSelectedQty += CDbl(mSelected)
                End If

                Dim txtQtyP As TextBox = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox)
                ' Serial rows are forced to "1" and locked after the check above. An unticked
                ' serial row therefore shows 1 but adds nothing until the user ticks it. Batch
                ' rows stay editable for partial quantities.
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtQtyP.Enabled = False
                    txtQtyP.Text = "1"
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    txtQtyP.Enabled = True
                End If
            End If
        Next

        ' Six decimals match the rounding used when the selection is validated on save.
        lblTotalSelected.Text = FormatNumber(mSelectedQty, 6)

    End Sub

    ''' <summary>
    ''' Checks every ticked row, then requires the total to equal the popup qty. It then replaces
    ''' this user's draft serialtrans rows for the line with one row per ticked entry and reloads
    ''' the page. Each validation failure re-registers ShowSerialPop so the popup stays open with
    ''' its message.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""
        Dim mSelectedQty As Double = 0

        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkGrid As CheckBox = CType(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkGrid.Checked = True Then

                    Dim mSerialNo As String = row.Cells(1).Text
                    ' Cell 3 holds remqty already converted to the line's UOM and already net of
                    ' other draft lines' reservations.
                    Dim mRemQty As String = row.Cells(3).Text
                    Dim mSelected As String = CType(row.Cells(4).FindControl("txtSelected"), TextBox).Text

                    If Not IsNumeric(mSelected) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerialNo
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ' One row cannot take more than its own remaining qty, even if the overall
                    ' total would still balance.
                    If CDbl(mSelected) > CDbl(mRemQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & mSerialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    mSelectedQty += CDbl(mSelected)

                End If

            End If
        Next

        lblTotalSelected.Text = FormatNumber(mSelectedQty, 6)

        ' A popup with nothing ticked, or only zeros, is rejected before any database change.
        If mSelectedQty = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' Both sides are rounded to 6 places so floating-point sums compare cleanly. With a
        ' required qty of 2: batches 1.5 + 0.5 pass, 2.5 is over-selected, and 1.5 is not equal.
        If Math.Round(mSelectedQty, 6) > Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        ElseIf Math.Round(mSelectedQty, 6) <> Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim strSQL As String = ""


        ' Deleting first makes a repeated save replace the line's draft allocation instead of
        ' adding to it. Only active ARI rows with a blank transNo, this line's LID and the current
        ' user are removed.
        strSQL = "Delete From serialtrans " &
                    " Where itemcode = '" & Replace(txtItemCodePop.Text, "'", "''") & "' " &
                    "   and addedByUser = '" & Session("usercd") & "' " &
                    "   and isActive = '1' " &
                    "   and lid = '" & Replace(txtItemLineID.Text, "'", "''") & "' " &
                    "   and fromModule = 'ARI' " &
                    "   and transNo = '' "

        obj.RunSQL(strSQL, Session("dbName"))

        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkGrid As CheckBox = CType(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkGrid.Checked = True Then

                    Dim mSerialNo As String = row.Cells(1).Text
                    Dim mRemQty As String = row.Cells(3).Text
                    Dim mSelected As String = CType(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                    Dim expDate As Date?
                    ' Cell 2 holds the date formatted by the query as m/d/Y. Text that is not a
                    ' date is written as SQL null.
                    If IsDate(row.Cells(2).Text) Then
                        expDate = CDate(row.Cells(2).Text)
                    Else
                        expDate = Nothing
                    End If

                    ' The stored remQty is the row's remaining qty minus the selection, converted
                    ' back to stock units like qty. Example: remaining 6, selected 2 and 12 items
                    ' per unit store qty 24 and remQty 48.
                    mRemQty = CDbl(mRemQty) - CDbl(mSelected)

                    ' The transNo written comes from Session("transNo"). The add button is visible
                    ' only after the popup loaded in draft mode, so these rows match the
                    ' blank-transNo filters in the draft queries.
                    strSQL = "Insert Into serialtrans ( " &
                                "    fromModule, " &
                                "    transNo, " &
                                "    itemCode, " &
                                "    serialNo, " &
                                "    qty, " &
                                "    lid, " &
                                "    remQty, " &
                                "    expirationdate, " &
                                "    isActive, " &
                                "    addedByUser, " &
                                "    dtAdded " &
                                " ) Values ( " &
                                " " &
                                "    'ARI', " &
                                "    '" & Trim(Session("transNo")) & "', " &
                                "    '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "', " &
                                "    '" & Replace(Trim(mSerialNo), "'", "''") & "', " &
                                "    '" & CDbl(mSelected) * CDbl(txtItemsPerUnitPop.Text) & "', " &
                                "    '" & Replace(txtItemLineID.Text, "'", "''") & "', " &
                                "    '" & CDbl(mRemQty) * CDbl(txtItemsPerUnitPop.Text) & "',  " &
                                    IIf(Not IsNothing(expDate), "'" & Format(expDate, "yyyy-MM-dd") & "'", "null") & ", " &
                                "   '1', " &
                                "   '" & Trim(Session("usercd")) & "', " &
                                "   now() " &
                                ")"

                    obj.RunSQL(strSQL, Session("dbName"))

                End If
            End If
        Next

        ' SaveSession runs first because Response.Redirect ends the request. The page then reloads
        ' at its own URL.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' For the Service document type, the search runs over postable accounts with validFor 'N'. The
    ''' account fields are aliased to itmcode and itmnme so gvItemList binds the same columns either
    ''' way. Otherwise it searches sales items by name, manufacturer description or code. Both
    ''' searches stop at 20 rows.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim strSQL As String = ""
        Dim docType As String = cboDocType.SelectedValue

        If docType <> "Service" Then
            ' Each backslash becomes four in the query text. The MySQL string literal parses that
            ' down to two, and LIKE then reads those as one literal backslash.
            strSQL = "select itmnme, " &
                             "       itmcode From Item i " &
                             "Left Join manufacturer mf on i.firmcode = mf.code " &
                             "where (itmnme like '%" & Trim(Replace(Replace(txtSearchItem.Text, "\", "\\\\"), "'", "''")) & "%' " &
                             "   or mf.description like '%" & Trim(Replace(Replace(txtSearchItem.Text, "\", "\\\\"), "'", "''")) & "%' " &
                             "        or itmcode LIKE '%" & Trim(Replace(Replace(txtSearchItem.Text, "\", "\\\\"), "'", "''")) & "%') " &
                             "   and ( (i.salesItem = 1) ) " &
                             "Order by itmnme Limit 20 "
        Else
            strSQL = "select acctCode as itmcode, " &
                        "       acctName as itmnme From oact " &
                        " where Postable = 'Y' " &
                        "    and validFor = 'N' " &
                        "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " &
                        "    and (acctCode like '%" & Trim(Replace(Replace(txtSearchItem.Text, "\", "\\\\"), "'", "''")) & "%' " &
                        "        or acctName like '%" & Trim(Replace(Replace(txtSearchItem.Text, "\", "\\\\"), "'", "''")) & "%') " &
                        "   /*and (cast(left(acctCode,3) as unsigned) < 521 or cast(left(acctCode,3) as unsigned) > 611 )*/ " &
                        " Order by acctCode Limit 20 "
        End If

        dt = obj.GetSQLQuery(strSQL, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Closes the invoice in a single multi-table update. The header gets Closed status, time and
    ''' user, and every joined line's openqty is set to 0. The page then returns to the invoice
    ''' list.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim strSQL As String = ""
        Dim obj As New BasePage

        strSQL = "Update invoiceh h " &
                             "Left Join invoicel l on h.transNo = l.transNo " &
                             "Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & Session("brcode") & "' and B.warehouse = l.wrhse " &
                             "Left Join item i on i.itmcode = l.itemcd " &
                             "SET " &
                             "   h.`status` = 'Closed', " &
                             "   h.`dtClosed` = now(), " &
                             "   h.`closedByUser` = '" & Session("usercd") & "', " &
                             "   h.`closedFromModule` = 'Sales Order', " &
                             "   l.`openqty` = '0' " &
                             "Where h.transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' "

        obj.RunSQL(strSQL, Session("dbName"))


        Response.Redirect("InvoiceListForm.aspx")
    End Sub

    ''' <summary>
    ''' A change of payment term passes the newly selected value to PopulateDates.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub
End Class
