Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports System.Net.Mail
Imports Microsoft.Ajax.Utilities
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    'GRID FUNCTION
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The cell indexes used below (1 item code, 2 name, 5 shown as UoM, 9 manage-by) must
        ' match the column order of gvList's markup; a column added or moved in the grid shifts
        ' every value read here.
        Dim mItemCode As String
        Dim mItemName As String
        Dim mManageItemBy As String
        Dim mItemQty As String
        Dim mDeliveryID As String
        Dim mUom As String
        Dim mtxtItemQty As TextBox
        Dim mlblDellID As Label
        Dim mlblWrhse As Label
        Dim mItemsPerUnit As Label
        Dim mlblWarehouse As String

        'get current data to determineNew Item Qty
        mItemCode = gvList.SelectedRow.Cells(1).Text
        mItemName = gvList.SelectedRow.Cells(2).Text
        ' Upper-casing lets "None", "none" or "NONE" all stop at the check below.
        mManageItemBy = UCase(gvList.SelectedRow.Cells(9).Text)
        ' A table cell is not a naming container, so FindControl on Cells(2) resolves through the
        ' GridViewRow; the cell index does not limit where txtItemQty, lblDellID or lblWrhse are
        ' found.
        mtxtItemQty = CType(gvList.SelectedRow.Cells(2).FindControl("txtItemQty"), TextBox)
        mItemQty = mtxtItemQty.Text
        mlblDellID = CType(gvList.SelectedRow.Cells(2).FindControl("lblDellID"), Label)
        mlblWrhse = CType(gvList.SelectedRow.Cells(2).FindControl("lblWrhse"), Label)
        mItemsPerUnit = CType(gvList.SelectedRow.Cells(0).FindControl("lblItemsPerUnit"), Label)
        mlblWarehouse = gvList.SelectedRow.Cells(5).Text

        'Exit Routine if manage by is set to "NONE"
        If (mManageItemBy = "NONE") Then
            ' Items with no serial or batch tracking get only a message; the serial popup is never
            ' filled or opened.
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        'Show Popup
        txtItemCodePop.Text = mItemCode
        txtItemNamePop.Text = mItemName
        txtItemQtyPop.Text = mItemQty
        txtLineIDPop.Text = mlblDellID.Text
        ' CDbl raises an error if lblItemsPerUnit is empty or not numeric; the value must be set
        ' before PopulateSerialAndBatches runs, because its queries divide by txtItemsPerUnitPop.
        txtItemsPerUnitPop.Text = CDbl(mItemsPerUnit.Text)
        lblUOMPop.Text = mlblWarehouse
        lblUoMSelected.Text = mlblWarehouse
        ' Session("transNo") keys the return being edited; lblDellID is passed as the line ID
        ' matched against serialtrans.LID.
        PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageItemBy, mlblDellID.Text, mlblWrhse.Text)
        ' The popup is client-side, so after this postback the registered ShowSerialPop() call is
        ' what opens it again.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

    End Sub

    ''' <summary>
    ''' Opens the same serial popup from a row LinkButton instead of row selection; all row values
    ''' come from its CommandArgument rather than from grid cells.
    ''' </summary>
    Protected Sub ViewSeialBatch(sender As Object, e As EventArgs)
        Dim mItemCode As String
        Dim mItemName As String
        Dim mManageItemBy As String
        Dim mItemQty As String
        Dim mDeliveryID As String
        Dim mUom As String
        Dim mtxtItemQty As TextBox
        Dim mlblDellID As Label
        Dim mlblWrhse As Label
        Dim mItemsPerUnit As Label
        Dim mlblWarehouse As String
        Dim mSQLQuery As String = ""
        Dim clsBase As BasePage

        'Show Popup
        clsBase = New BasePage
        Dim arr() As String = TryCast(sender, LinkButton).CommandArgument.ToString().Split(";")
        mItemCode = arr(0)
        mItemName = arr(1)
        mItemQty = arr(2)
        mManageItemBy = arr(3)
        mDeliveryID = arr(4)
        mlblWarehouse = arr(5)
        mItemsPerUnit = CType(TryCast(sender, LinkButton).NamingContainer.FindControl("lblItemsPerUnit"), Label)

        ' Unlike the grid handler, the manage-by value is not upper-cased here, so only the exact
        ' text "NONE" skips the popup.
        If (mManageItemBy = "NONE") Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        txtItemCodePop.Text = mItemCode
        txtItemNamePop.Text = mItemName
        txtItemQtyPop.Text = mItemQty
        txtLineIDPop.Text = mDeliveryID
        txtItemsPerUnitPop.Text = CDbl(mItemsPerUnit.Text)
        ' Clears any validation message left from an earlier popup session before the new list is
        ' bound.
        lblSerialPopStat.Text = ""
        PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageItemBy, mDeliveryID, mlblWarehouse)
        ' RegisterStartupScript emits the call at the end of the form, after the popup markup it
        ' needs exists on the page.
        ScriptManager.RegisterStartupScript(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Fills gvSerial for one item. With no return number it lists the customer's delivered
    ''' serials; otherwise it lists serials already saved on this return line, and if there are none
    ''' it falls back to the customer's equipment-card serials, flagged by mNoserialFound so
    ''' preselection is skipped.
    ''' </summary>
    Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy, mLineID, mWrhse)
        Dim dt As DataTable = New DataTable
        Dim clsBase As BasePage
        Dim mSQLQuery As String = ""
        Dim mMode As String = ""
        Dim mNoserialFound As String = ""

        clsBase = New BasePage
        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        ' A blank txtTransNo selects the delivery-based list; any return number selects the
        ' return-based lookup.
        If (Trim(txtTransNo.Text) = "") Then

            ' GROUP BY serialNo yields one row per serial; qty is divided by items per unit, e.g.
            ' 24 stored with 12 per unit shows 2, while remqty is left in stored units.
            mSQLQuery = "SELECT " & _
                        "A.serialNo, " & _
                        "       DATE_FORMAT(A.expirationdate,'%m/%d/%Y') AS expirationdate, " & _
                        "       IFNULL(A.remqty, 0) AS remqty, " & _
                        "       IFNULL(A.qty, 0) / " & CDbl(txtItemsPerUnitPop.Text) & " AS qty " & _
                        "FROM serialTrans A " & _
                        "LEFT JOIN deliveryl B ON A.transNo = B.transNo " & _
                        "     AND A.itemCode = B.itemcd " & _
                        "LEFT JOIN deliveryh C ON B.transNo = C.transNo " & _
                        "LEFT JOIN osri D ON A.itemcode = D.itemcode " & _
                        "WHERE C.customercode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' " & _
                        "AND A.itemcode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mItemCode) & "' " & _
                        "/*AND A.LID = ?*/ " & _
                        "AND A.fromModule = 'DEL' " & _
                        "/*And A.transNo = ''*/ " & _
                        "GROUP BY A.serialNo " & _
                        "ORDER BY A.dtAdded"
        Else
            'First try to get serila from returned stocks
            mSQLQuery = "select serialNo, " & _
                            "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                            "       (ifNull(remqty, 0)/" & CDbl(txtItemsPerUnitPop.Text) & ") as remqty, " & _
                            "       (ifNull(qty, 0)/" & CDbl(txtItemsPerUnitPop.Text) & ") as qty From serialtrans  " & _
                            "where itemcode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mItemCode) & "' " & _
                            "   and LID = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(mLineID)) & "' " & _
                            "   and isActive = '1' " & _
                            "   and fromModule = 'RETURN' " & _
                            "   and transNo = '" & Trim(mTransNo) & "' " & _
                            "GROUP BY serialNo " & _
                            "Order by serialNo, dtAdded"
            ' Runs the return-line query only to learn whether this line already has saved
            ' serials.
            dt = clsBase.GetSQLQuery(mSQLQuery, Session("dbName"))


            ' No saved serials for this line on this return, so the list is built from the
            ' customer's equipment cards instead.
            If (dt.Rows.Count <= 0) Then

                'Get serial from the original serials of customer
                mSQLQuery = "SELECT " &
                            "B.internalSN AS serialNo," & vbLf &
                            "                            " & vbTab & "   A.expirationdate," & vbLf &
                            "                                   A.remQty," & vbLf &
                            "                                   A.qty" & vbLf &
                            "                            FROM serialTrans A" & vbLf &
                            "                            LEFT JOIN equipmentcard B ON A.itemCode = B.itemCode" & vbLf &
                            "                            WHERE B.customerCode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtCustomerCode.Text) & "'" & vbLf &
                            "                            And B.itemCode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(mItemCode) & "' " & vbCrLf &
                            "                            GROUP BY B.internalSN"

                ' Marks that the rows come from equipment cards, so the selected-quantity pass
                ' below is skipped.
                mNoserialFound = "1"

            End If

        End If

        ' Runs whichever query mSQLQuery now holds: the delivery query, the return-line query
        ' again, or the equipment-card fallback.
        dt = clsBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        ' Sums selected quantities in the popup's units, matching the divided qty column.
        Dim mTotalSelected As Double = 0
        'Mark the serials that already have a selected qty
        If (mNoserialFound = "") Then
            For Each rows As GridViewRow In gvSerial.Rows
                If rows.RowType = DataControlRowType.DataRow Then

                    ' txtSelected is a template TextBox in column 4; its text is compared and
                    ' added as a number by late binding, so non-numeric text raises a conversion
                    ' error.
                    Dim mSelected As String = CType(rows.Cells(4).FindControl("txtSelected"), TextBox).Text

                    If (mSelected > 0) Then
                        ' Any row with a positive selected quantity starts checked, so a saved
                        ' selection reappears when the popup reopens.
                        CType(rows.Cells(0).FindControl("chkRow"), CheckBox).Checked = True
                        mTotalSelected = mTotalSelected + mSelected
                    End If

                    ' A serial item counts as exactly one per row, so its box is locked at "1"; a
                    ' batch item keeps the box editable for any quantity.
                    With CType(rows.Cells(4).FindControl("txtSelected"), TextBox)
                        If (UCase(mManageItemBy) = "SERIAL") Then
                            .Enabled = False
                            .Text = "1"
                        ElseIf (UCase(mManageItemBy) = "BATCH") Then
                            .Enabled = True
                        End If
                    End With
                End If
            Next
        End If

        ' FormatNumber with 6 decimals shows, for example, a total of 2.5 as "2.500000".
        lblTotalSelected.Text = FormatNumber(mTotalSelected, 6)

    End Sub

    ''' <summary>
    ''' Saves the popup selection: it checks every ticked row's quantity, requires the total to
    ''' equal the required qty, then deletes this user's active RETURN serials for the item and
    ''' return and inserts one row per ticked serial. Deleting first makes a resave replace the
    ''' earlier selection instead of adding to it.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        Dim dt As DataTable = New DataTable
        Dim clsBase As BasePage
        Dim mSQLQuery As String = ""
        Dim selectedQty As Double = 0

        clsBase = New BasePage
        lblSerialPopStat.Text = ""


        'Validate input value
        For Each rows As GridViewRow In gvSerial.Rows
            If rows.RowType = DataControlRowType.DataRow Then

                Dim mCheckBox As CheckBox = CType(rows.Cells(0).FindControl("chkRow"), CheckBox)

                If (mCheckBox.Checked) Then

                    Dim mSerialNo As String = rows.Cells(1).Text.ToString()
                    Dim mRemQty As String = rows.Cells(3).Text
                    Dim mSelected As String = CType(rows.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' Checked before the sum so one bad entry stops the save with a message naming
                    ' its serial or batch.
                    If (Not IsNumeric(mSelected)) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerialNo
                        ' Reopens the popup so the message in lblSerialPopStat is visible after
                        ' the postback.
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If
                    selectedQty = selectedQty + mSelected

                End If
            End If
        Next

        ' The total is shown even when a check below rejects it, so the user sees how far off the
        ' selection is.
        lblTotalSelected.Text = FormatNumber(selectedQty, 6)

        'Validate Selected Qty
        If (selectedQty = 0) Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If


        ' Compares against txtItemQtyPop, the quantity copied from the grid row when the popup
        ' opened.
        If (selectedQty > CDbl(txtItemQtyPop.Text)) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' Totals above the required qty have already exited, so this catches totals below it; e.g.
        ' required 5 with selections 3 and 1.5 gives 4.5 and stops here.
        If (Not selectedQty = CDbl(txtItemQtyPop.Text)) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        '1st Delete all selected serial on the serialTrans for this item
        Dim dtRemove As DataTable = New DataTable
        Dim clsBaseRemove As BasePage

        clsBaseRemove = New BasePage
        Dim commandTextRemove As String = ""
        'Delete query
        commandTextRemove = "Delete From serialtrans " & _
            " Where itemcode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtItemCodePop.Text) & "' " & _
            "   and addedByUser = '" & Session("usercd") & "' " & _
            "   and isActive = '1' " & _
            "   and fromModule = 'RETURN' " & _
            "   and transNo = '" & Trim(Session("transNo")) & "' "
        ' The delete filters on item, user, return number, active flag and module, but not on line
        ' ID, so this user's rows for the same item on other lines of this return are removed too.
        clsBaseRemove.RunSQL(commandTextRemove, Session("dbName"))

        '2nd Insert selected serial on serialTrans for this item
        For Each rows As GridViewRow In gvSerial.Rows
            If rows.RowType = DataControlRowType.DataRow Then

                Dim mCheckBox As CheckBox = CType(rows.Cells(0).FindControl("chkRow"), CheckBox)

                If (mCheckBox.Checked) Then

                    Dim mSerialNo As String = rows.Cells(1).Text.ToString()
                    Dim mRemQty As String = rows.Cells(3).Text
                    Dim mSelected As String = CType(rows.Cells(4).FindControl("txtSelected"), TextBox).Text
                    Dim mExpirationdate As Nullable(Of DateTime)

                    ' The expiration date is read back from the grid's text; text that is not a
                    ' date is stored as SQL null.
                    If (IsDate(rows.Cells(2).Text)) Then
                        mExpirationdate = rows.Cells(2).Text
                    Else
                        mExpirationdate = Nothing
                    End If

                    'Insert
                    mSQLQuery = "Insert Into serialtrans " & _
                        "(    LID,    fromModule,    transNo,    itemCode,    serialNo,    qty,    remQty,    expirationdate,    isActive,    addedByUser,    dtAdded  ) " & _
                        "Values ( " & _
                        "    '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(txtLineIDPop.Text) & "',    'RETURN',    '" & Trim(Session("transNo")) & "',    '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtItemCodePop.Text)) & "',    '" & Replace(Trim(mSerialNo), "'", "''") & "',    '" & mSelected * txtItemsPerUnitPop.Text & "',    '" & mRemQty * txtItemsPerUnitPop.Text & "',     " & IIf(Not IsNothing(mExpirationdate), "'" & Format(mExpirationdate, "yyyy-MM-dd") & "'", "null") & ", " & _
                        "   '1', " & _
                        "   '" & Trim(Session("usercd")) & "', " & _
                        "   now() " & _
                        ")"
                    ' The insert multiplies qty and remQty by items per unit to store base units
                    ' again, e.g. a selection of 2 with 12 per unit is saved as 24, the reverse of
                    ' the division used when listing.
                    clsBase.RunSQL(mSQLQuery, Session("dbName"))


                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Searches sales items whose name, manufacturer description or code contains the text, sorted
    ''' by name and capped at 20 rows.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim clsBase As BasePage
        Dim dt As DataTable = New DataTable
        Dim mSQLQuery As String = ""

        clsBase = New BasePage
        ' Each backslash becomes four: MySQL string parsing halves them to two and LIKE reads two
        ' as one literal backslash, so input a\b matches a\b.
        mSQLQuery = "select itmnme, " & _
                        "       itmcode " & _
                        "From Item i " & _
                        "Left Join manufacturer mf on i.firmcode = mf.code " & _
                        "where ( itmnme like '%" & Replace(Replace(Trim(txtSearchItem.Text), "\", "\\\\"), "'", "''") & "%' " & _
                        "   or mf.description like '%" & Replace(Replace(Trim(txtSearchItem.Text), "\", "\\\\"), "'", "''") & "%' " & _
                        "   OR itmcode LIKE '%" & Replace(Replace(Trim(txtSearchItem.Text), "\", "\\\\"), "'", "''") & "%') " & _
                        "   And ( (i.salesItem = 1) ) " & _
                        "Order by itmnme " & _
                        "Limit 20 "
        dt = clsBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ' Reopens the item search popup on the client so the rebound gvItemList is shown.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim mSQLQuery As String = ""
        Dim clsBase As BasePage

        clsBase = New BasePage

        'Update Transaction for pagin purposes "not in Use"
        mSQLQuery = ""

        clsBase.RunSQL(mSQLQuery, Session("dbName"))


        ' Response.Redirect ends processing of this request and sends the browser to the return
        ' list page.
        Response.Redirect("newreturnlistForm.aspx")

    End Sub

    ''' <summary>
    ''' Changing payment terms recalculates the form's dates from the newly selected term.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

End Class
