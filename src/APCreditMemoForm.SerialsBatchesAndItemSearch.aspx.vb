Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Turns Nothing into an empty string and then applies MySqlHelper.EscapeString, so every
    ''' caller can embed the result inside a single-quoted SQL literal without its own null check.
    ''' </summary>
    Private Shared Function EscapeSqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value)
    End Function

    ''' <summary>
    ''' Fills gvSerial with the serial or batch rows for one credit memo line and sets the popup's
    ''' selected total. An empty mTransNo means the line is still pending, so stock rows from OSRI
    ''' are listed and stay selectable. Otherwise the serialtrans rows already recorded for the line
    ''' and transaction are shown read-only. Quantities are stored in base units and divided by
    ''' txtItemsPerUnitPop, so that box must hold a number or CDbl throws.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(mItemCode As String, mTransNo As String, mManageItemBy As String, lineID As String, warehousecode As String)

        Dim dt As New DataTable
        Dim ibase As New BasePage
        Dim mSQL As String = ""

        Dim filter As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        ' Pending rows are the serialtrans rows whose transNo is still empty; the insert in
        ' btnAddSerialNoPop_Click writes them that way while Session("transNo") is blank.
        If Trim(mTransNo) = "" Then

            ' remqty is stock remaining minus what other pending lines have reserved, and the
            ' line's own APCM rows are left out of that sum. qty is this line's own pending pick.
            ' Example with 1 item per unit: OSRI remqty 10, another line holding 3 and this line
            ' holding 2 gives remqty 7 and qty 2. Only status '0' rows with positive stock in the
            ' chosen warehouse are listed, earliest expiration first.
            mSQL = "select serialNo, " &
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                   "       (ifNull(remqty, 0) - ifnull((Select sum(qty) " &
                   "               From serialtrans " &
                   "                where itemCode = O.itemCode " &
                   "                  and serialNo = O.serialNo " &
                   "                  and isActive = '1' " &
                   "                  and transNo = '' " &
                   "                  and not (lid = '" & EscapeSqlText(lineID) & "' and fromModule = 'APCM') " &
                   "              ),0)) * (1/" & CDbl(Me.txtItemsPerUnitPop.Text) & ")  as remqty, " &
                   "       ifNull((Select sum(qty) " &
                   "               From serialtrans " &
                   "                where lid = '" & EscapeSqlText(lineID) & "' " &
                   "                  and itemCode = O.itemCode " &
                   "                  and serialNo = O.serialNo " &
                   "                  and isActive = '1' " &
                   "                  and fromModule = 'APCM' " &
                   "                  and transNo = '' " &
                   "              ), 0) * (1/" & CDbl(Me.txtItemsPerUnitPop.Text) & ") as qty " &
                   "From OSRI O " &
                   "where itemcode = '" & EscapeSqlText(mItemCode) & "' " &
                   "   and `status` = '0' " &
                   "   and  ifNull(remqty, 0) > 0 " &
                   "   and warehousecode= '" & EscapeSqlText(warehousecode) & "' " &
                   filter &
                   "Order by expirationdate, dtAdded"

            ' Picking is allowed only while the line has no transaction number.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True

        Else

            ' For a saved transaction the remqty and qty recorded at insert time are shown as
            ' stored, converted back to line units, ordered by serial number.
            mSQL = "select serialNo, " &
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                   "       ifNull(remqty, 0) * (1/" & CDbl(Me.txtItemsPerUnitPop.Text) & ")  as remqty, " &
                   "       ifNull(qty, 0) * (1/" & CDbl(Me.txtItemsPerUnitPop.Text) & ")  as qty " &
                   "From serialtrans  where LID = '" & EscapeSqlText(lineID) & "' " &
                   "   and isActive = '1' " &
                   "   and fromModule = 'APCM' " &
                   "   and transNo = '" & EscapeSqlText(Trim(mTransNo)) & "' " &
                   "Order by serialNo, dtAdded"

            ' Saved selections cannot be changed from this popup, so the save button is hidden and
            ' the grid locked.
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        ' The query runs against the database named in Session("dbName"), as do all queries in
        ' this class.
        dt = ibase.GetSQLQuery(mSQL, Session("dbName"))
        Me.gvSerial.DataSource = dt
        Me.gvSerial.DataBind()

        Dim lvTotalSelected As Double = 0

        ' Rows whose textbox holds a positive amount are pre-checked and added to the total. The
        ' string is compared with 0 by implicit conversion, so non-numeric text throws here.
        For Each row As GridViewRow In gvSerial.Rows()
            If row.RowType = DataControlRowType.DataRow Then
                Dim selectedQty As String = CType(row.Cells(SerialCelIDx.selectedQty).FindControl("txtSelected"), TextBox).Text

                If (selectedQty > 0) Then
                    Dim chkBx As CheckBox = CType(row.Cells(SerialCelIDx.chkRow).FindControl("chkRow"), CheckBox)
                    chkBx.Checked = True
                    lvTotalSelected = lvTotalSelected + selectedQty
                End If

                Dim txtSelected As TextBox = CType(row.Cells(SerialCelIDx.selectedQty).FindControl("txtSelected"), TextBox)

                ' A serial number always stands for exactly one unit, so its textbox is forced to
                ' "1" and locked. Batches keep an editable amount. Any other mode leaves the
                ' textbox as bound. The total above was summed before this override.
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtSelected.Enabled = False
                    txtSelected.Text = "1"
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    txtSelected.Enabled = True
                End If
            End If
        Next

        ' Six decimals match the rounding used when the selection is validated on save.
        lblTotalSelected.Text = FormatNumber(lvTotalSelected, 6)
    End Sub
    ''' <summary>
    ''' Validates the checked rows first and writes to serialtrans only if every check passes. Each
    ''' failure sets lblSerialPopStat, reopens the popup through ShowSerialPop and stops before any
    ''' delete or insert. The selected total must equal txtItemQtyPop exactly after both are rounded
    ''' to six places. Example: required 5 with picks 2 and 3 saves; picks 2 and 2.5 give 4.5 and
    ''' are rejected as not equal.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""

        Dim lvTotalSelected As Double = 0

        For Each row As GridViewRow In gvSerial.Rows()
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkBx As CheckBox = CType(row.Cells(SerialCelIDx.chkRow).FindControl("chkRow"), CheckBox)

                If chkBx.Checked Then
                    Dim serialNo As String = row.Cells(SerialCelIDx.serialNo).Text
                    ' remqty comes from the rendered cell, so it is already in line units, the
                    ' same units as the typed amount.
                    Dim remqty As String = row.Cells(SerialCelIDx.remQty).Text
                    Dim selectedQty As String = CType(row.Cells(SerialCelIDx.selectedQty).FindControl("txtSelected"), TextBox).Text

                    If Not IsNumeric(selectedQty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & serialNo
                        ' The postback closes the client-side popup, so it is reopened to show the
                        ' message.
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

                        Exit Sub
                    End If

                    If CDbl(selectedQty) > CDbl(remqty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & serialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

                        Exit Sub
                    End If

                    lvTotalSelected = lvTotalSelected + selectedQty

                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(lvTotalSelected, 6)
        ' The label shows the total before rounding; the comparisons use the rounded value so
        ' float drift such as 0.1 + 0.2 does not block an exact match.
        lvTotalSelected = Round(lvTotalSelected, 6)

        If lvTotalSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
        Else
            If lvTotalSelected > Round(CDbl(Me.txtItemQtyPop.Text), 6) Then
                lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Else
                ' Zero and over-selection were handled above, so only an under-selection reaches
                ' this branch.
                If lvTotalSelected <> Round(CDbl(Me.txtItemQtyPop.Text), 6) Then
                    lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Else
                    'If dont have error
                    Dim dt As New DataTable
                    Dim ibase As New BasePage
                    Dim mSQL As String = ""

                    'CLEAR
                    mSQL = "Delete From serialtrans  Where itemcode = '" & EscapeSqlText(Me.txtItemCodePop.Text) & "' " &
                           "   and addedByUser = '" & Session("usercd") & "' " &
                           "   and isActive = '1' " &
                           "   and lid = '" & EscapeSqlText(Me.txtItemLineID.Text) & "' " &
                           "   and fromModule = 'APCM' " &
                           "   and transNo = '' "

                    ibase.RunSQL(mSQL, Session("dbName"))

                    'INSERT SELECTED
                    For Each row As GridViewRow In gvSerial.Rows()
                        If row.RowType = DataControlRowType.DataRow Then
                            Dim chkBx As CheckBox = CType(row.Cells(SerialCelIDx.chkRow).FindControl("chkRow"), CheckBox)
                            If chkBx.Checked Then
                                Dim serialNo As String = row.Cells(SerialCelIDx.serialNo).Text
                                Dim remqty As String = row.Cells(SerialCelIDx.remQty).Text
                                Dim selectedQty As String = CType(row.Cells(SerialCelIDx.selectedQty).FindControl("txtSelected"), TextBox).Text
                                Dim expirationdate As Nullable(Of DateTime)
                                ' A blank or non-date expiration cell is stored as SQL null.
                                If IsDate(row.Cells(SerialCelIDx.expirationdate).Text) Then
                                    expirationdate = CDate(row.Cells(SerialCelIDx.expirationdate).Text)
                                Else
                                    expirationdate = Nothing
                                End If

                                ' remqty becomes the stock left after this pick, still in line
                                ' units. Both amounts are multiplied back to base units for
                                ' storage. Example: remqty 7, pick 2, 12 items per unit stores qty
                                ' 24 and remQty 60.
                                remqty = CDbl(remqty) - CDbl(selectedQty)
                                'Insert
                                mSQL = "Insert Into serialtrans (" &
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
                                       "  ) Values ( " &
                                       "    'APCM', " &
                                       "    '" & Trim(Session("transNo")) & "', " &
                                       "    '" & EscapeSqlText(Trim(Me.txtItemCodePop.Text)) & "', " &
                                       "    '" & EscapeSqlText(Trim(serialNo)) & "', " &
                                       "    '" & CDbl(selectedQty) * CDbl(Me.txtItemsPerUnitPop.Text) & "', " &
                                       "    '" & EscapeSqlText(Me.txtItemLineID.Text) & "', " &
                                       "    '" & CDbl(remqty) * CDbl(Me.txtItemsPerUnitPop.Text) & "', " &
                                       "    " & IIf(Not IsNothing(expirationdate), "'" & Format(expirationdate, "yyyy-MM-dd") & "'", "null") & ", " &
                                       "   '1', " &
                                       "   '" & Trim(Session("usercd")) & "', " &
                                       "   now() " &
                                       ")"


                                ibase.RunSQL(mSQL, Session("dbName"))
                            End If
                        End If
                    Next

                    ' Reloading the page ends this request, so the grid and totals are rebuilt
                    ' from the rows just written.
                    Response.Redirect(Request.Url.AbsoluteUri)
                End If
            End If

        End If


    End Sub
    ''' <summary>
    ''' Fills the item search popup with at most 20 matches. The Service doc type searches postable
    ''' GL accounts with validFor 'N' by code or name. Every other doc type searches sales items.
    ''' Both queries alias their columns to itmcode and itmnme, so gvItemList binds the same fields
    ''' either way.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click

        Dim dt As New DataTable
        Dim ibase As New BasePage
        Dim mSQL As String = ""
        Dim docType As String = Me.cboDocType.SelectedValue

        Select Case docType
            Case Is = "Service"
                ' Backslashes are doubled before escaping so a typed backslash matches literally
                ' in LIKE. One backslash becomes four characters in the literal, which the string
                ' parser reads as two and LIKE reads as one.
                mSQL = "select acctCode as itmcode, " &
                       "       acctName as itmnme From oact " &
                       " where Postable = 'Y' " &
                       "    and validFor = 'N' " &
                       "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " &
                       "    and (acctCode like '%" & Trim(EscapeSqlText(Me.txtSearchItem.Text.Replace("\", "\\"))) & "%' " &
                       "        or acctName like '%" & Trim(EscapeSqlText(Me.txtSearchItem.Text.Replace("\", "\\"))) & "%') " &
                       "   /*and (cast(left(acctCode,3) as unsigned) < 521 or cast(left(acctCode,3) as unsigned) > 611 )*/ " &
                       " Order by acctCode limit 20 "
            Case Else
                mSQL = "select itmnme, " &
                       "       itmcode From Item i where (itmnme like '%" & Trim(EscapeSqlText(Me.txtSearchItem.Text.Replace("\", "\\"))) & "%' " &
                       "       OR itmcode LIKE '%" & Trim(EscapeSqlText(Me.txtSearchItem.Text.Replace("\", "\\"))) & "%') " &
                       "   And ( (i.salesItem = 1) ) " &
                       "Order by itmnme limit 20 "

        End Select

        dt = ibase.GetSQLQuery(mSQL, Session("dbName"))
        Me.gvItemList.DataSource = dt
        Me.gvItemList.DataBind()

        ' The search popup is reopened after the postback so the results can be picked.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)

    End Sub

    ''' <summary>
    ''' Closes the memo in a single statement. The header gets status Closed, the closing time and
    ''' the user, and closedFromModule 'AR CM' as written. Every line's openqty is set to 0. The
    ''' left joins let the header update even when the memo has no lines.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim mSQL As String = ""
        Dim ibase As New BasePage

        mSQL = "Update apcreditmemoh h " &
               "Left Join apcreditmemol l on h.transNo = l.transNo " &
               "Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & Session("brcode") & "' and B.warehouse = '" & Session("fgWarehouseCode") & "' " &
               "Left Join item i on i.itmcode = l.itemcd " &
               "SET " &
               "   h.`status` = 'Closed', " &
               "   h.`dtClosed` = now(), " &
               "   h.`closedByUser` = '" & Session("usercd") & "', " &
               "   h.`closedFromModule` = 'AR CM', " &
               "   l.`openqty` = '0' " &
               "Where h.transNo='" & EscapeSqlText(Trim(Me.txtTransNo.Text)) & "' "
        ibase.RunSQL(mSQL, Session("dbName"))

        Response.Redirect("apcreditMemoListForm.aspx")
    End Sub


    ''' <summary>
    ''' The due date depends on the chosen payment terms, so it is recomputed on every change.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

End Class
