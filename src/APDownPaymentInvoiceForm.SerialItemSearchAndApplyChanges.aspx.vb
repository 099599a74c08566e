' Handles postbacks on the AP down payment invoice page for four jobs: picking serial or batch
' quantities for an item, searching for a purchase item and choosing one, closing a transaction,
' and editing quantities and prices of draft lines. Each handler builds a MySQL statement as a
' string, escaping typed text with MySqlHelper.EscapeString, and runs it through a new BasePage's
' RunSQL or GetSQLQuery against the database named in Session("dbName"). Draft lines are rows with
' an empty transno, further filtered by the session's brcode and usercd. Popups are opened or
' closed by registering client script calls such as ShowSerialPop or ShowEditPop for the page to
' run after the postback. Editing the lines takes two steps: btnEditList_Click unlocks the grid,
' then btnApplyChanges_Click saves the rows and reloads them through PopulateItems.
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System
Imports System.Math
Partial Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page

#Region "Serial Items"

    ''' <summary>
    ''' Checks every row before writing anything. The first checked row with a non-numeric or
    ''' excessive qty, a zero total, or a total that differs from txtItemQtyPop stops the handler
    ''' with a message and reopens the popup, leaving serialtrans unchanged. Only when all checks
    ''' pass does it delete this user's draft rows for the item and insert one row per checked grid
    ''' row.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""
        Dim totalSelected As Double = 0
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                ' Unchecked rows are skipped even if a qty was typed in them, so they add nothing
                ' to the total and are not saved.
                If chkRow.Checked Then
                    Dim itemcode As String = row.Cells(1).Text
                    Dim textqty As String = row.Cells(3).Text
                    Dim selectedqty As String = CType(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                    If Not IsNumeric(selectedqty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & itemcode
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If
                    ' The check compares the values as typed, matching the CDbl(selectedqty)
                    ' stored by the insert below.
                    If CDbl(selectedqty) > CDbl(textqty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & itemcode & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    Else
                        ' The total is a running sum of the checked rows, e.g. rows with 2.5 and
                        ' 1.5 selected give 4.
                        totalSelected += CDbl(Trim(selectedqty))
                    End If

                End If
            End If
        Next

        ' The total is shown with six decimals.
        lblTotalSelected.Text = FormatNumber(totalSelected, 6)

        ' A zero total happens when no row is checked or every checked row has 0 selected.
        If totalSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' The text of txtItemQtyPop is converted to a number for this comparison, so a required
        ' qty of "4" is compared with the total as the number 4.
        If totalSelected > txtItemQtyPop.Text Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If


        ' The greater-than case was already handled above, so this catches a total below the
        ' requirement (e.g. 3 against 4). Only an exact match reaches the save.
        If totalSelected <> txtItemQtyPop.Text Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim dtSerial As New DataTable
        Dim clsBase As New BasePage
        Dim sqlCommand As String = ""


        'save
        sqlCommand = "Delete From serialtrans " &
                         " Where itemcode = '" & MySqlHelper.EscapeString(txtItemCodePop.Text) & "' " &
                         "   and addedByUser = '" & Session("usercd") & "' " &
                         "   and isActive = '1' " &
                         "   and fromModule = 'APDP' " &
                         "   and transNo = '' "
        ' This removes only this user's active draft rows for the popup item (empty transNo,
        ' fromModule 'APDP') before the checked rows are inserted.
        clsBase.RunSQL(sqlCommand, Session("dbName"))

        ' This second pass reads the same cells again. The first pass already checked every
        ' checked row, so the CDbl calls below get numeric text.
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkRow.Checked Then
                    Dim itemcode As String = row.Cells(1).Text
                    Dim textqty As String = row.Cells(3).Text
                    Dim selectedqty As String = CType(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                    Dim expiry As Nullable(Of Date)
                    ' An empty grid cell renders as "&nbsp;", which is not a date, so such rows
                    ' store a null expiration date.
                    If IsDate(row.Cells(2).Text) Then
                        expiry = CDate(row.Cells(2).Text)
                    Else
                        expiry = Nothing
                    End If

                    ' qty stores the amount chosen in the popup, and remQty stores the remaining
                    ' qty shown in grid column 3. The expiration date is written as a yyyy-MM-dd
                    ' literal or as SQL null, and transNo comes from the trimmed
                    ' Session("transNo").
                    sqlCommand = "Insert Into serialtrans " &
                        " (" &
                        "    fromModule, " &
                        "    transNo, " &
                        "    itemCode, " &
                        "    serialNo, " &
                        "    qty, " &
                        "    remQty, " &
                        "    expirationdate, " &
                        "    isActive, " &
                        "    addedByUser, " &
                        "    dtAdded " &
                        " ) " &
                        " Values " &
                        " ( " &
                        "    'APDP', " &
                        "    '" & Trim(Session("transNo")) & "', " &
                        "    '" & MySqlHelper.EscapeString(Trim(txtItemCodePop.Text)) & "', " &
                        "    '" & MySqlHelper.EscapeString(Trim(itemcode)) & "', " &
                        "    '" & CDbl(selectedqty) & "', " &
                        "    '" & CDbl(textqty) & "', " &
                        "     " & IIf(Not IsNothing(expiry), "'" & Format(expiry, "yyyy-MM-dd") & "'", "null") & ", " &
                        "   '1', " &
                        "   '" & Trim(Session("usercd")) & "', " &
                        "   now() " &
                        " )"

                    clsBase.RunSQL(sqlCommand, Session("dbName"))
                End If
            End If
        Next

    End Sub

#End Region

#Region "Add Item Section"

    ''' <summary>
    ''' Finds purchase items whose name or code contains the search text anywhere, sorted by name,
    ''' binds them to gvItemList and opens the search popup.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dtItemList As New DataTable
        Dim clsBase As New BasePage
        Dim sqlCommand As String = ""

        ' Backslashes are doubled before EscapeString doubles them again. After MySQL unescapes
        ' the string literal, LIKE still sees an escaped backslash and so matches a literal
        ' backslash in the search text.
        sqlCommand = "select itmnme, " &
               "       itmcode " &
                        "From Item i where (itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                        "       OR itmcode LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%') " &
                        "   And ( " &
                        "(i.purchaseItem = 1) " &
                        ") " &
                        "Order by itmnme "

        dtItemList = clsBase.GetSQLQuery(sqlCommand, Session("dbName"))
        gvItemList.DataSource = dtItemList
        gvItemList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

#End Region

#Region "Item Search"

    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged

        ' Cell 0 holds the item code and cell 1 the description. HtmlDecode undoes the HTML
        ' encoding that GridView applies to bound text, turning "&amp;" back into "&" before the
        ' values are put in the text boxes.
        Dim itemcode As String = gvItemList.SelectedRow.Cells(0).Text
        Dim description As String = gvItemList.SelectedRow.Cells(1).Text


        txtItemCode.Text = HttpUtility.HtmlDecode(itemcode)
        txtDescription.Text = HttpUtility.HtmlDecode(description)

        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sqlCommand As String = ""
        ' Only an active purchase item with this exact code is returned. Its price is
        ' lastPurchasedPrice, or 0 when that is null. The prclst join adds no selected column.
        sqlCommand = "SELECT " &
                 " i.itmcode, " &
                 "        i.itmnme, " &
                 "        i.onhold, " &
                 "        i.salesUoM, " &
                 "        ifnull(i.lastPurchasedPrice,0) as unitPrice, " &
                 "        i.invntitem, " &
                 "        i.itmsgrpcod, " &
                 "        i.itmsgrpnam, " &
                 "        i.firmname " &
                 "FROM item i Left Join prclst p on i.itmcode=p.itemcode And listname = 'Regular Purchase Price' " &
                 "where i.isActive = 1 " &
                 "   and ( " &
                 "(i.purchaseItem = 1) " &
                 ") " &
                 "   and  i.itmcode='" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "' "
        dt = clsBase.GetSQLQuery(sqlCommand, Session("dbName"))
        ' Only the first returned row is used. If no row matches, the price and UoM keep their
        ' earlier values and qty is not reset to 1.
        For Each Item As Object In dt.Rows
            txtPrice.Text = FormatNumber(CDbl(Item("unitPrice")), 2)
            txtUoM.Text = Item("salesUoM")
            txtQty.Text = "1"
            Exit For
        Next
        ' The script closes the search popup and opens the line edit popup, where the filled-in
        ' fields are shown.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)

    End Sub

#End Region

#Region "Close Item Status"

    ''' <summary>
    ''' Sets the header's status to Closed, records the closing user and time, and sets openqty to 0
    ''' on every line of the transaction. Because the join is a left join, a header with no lines is
    ''' still closed. The user is then redirected to the list page.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim sqlcmd As String = ""
        Dim clsBase As New BasePage
        sqlcmd = "Update apdownpaymentinvoiceh h " &
            "Left Join apdownpaymentinvoicel l " &
            "on h.transNo = l.transNo " &
            "SET " &
            "   h.`status` = 'Closed', " &
            "   h.`dtClosed` = now(), " &
            "   h.`closedByUser` = '" & Session("usercd") & "', " &
            "   h.`closedFromModule` = 'APDP', " &
            "   l.`openqty` = '0' " &
            "Where h.transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
        clsBase.RunSQL(sqlcmd, Session("dbName"))
        Response.Redirect("APDownpaymentInvoiceListForm.aspx")
    End Sub

#End Region

#Region "Item Price Quantity Section"


    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged

        ' Passes the chosen payment terms value to PopulateDates whenever the selection changes.
        PopulateDates(cboPaymentTerms.SelectedValue)

    End Sub

    ''' <summary>
    ''' Saves each gvList row to the draft lines as soon as it is read. If a row has a non-numeric
    ''' value, the handler stops with a popup message. Rows before it are already saved, and the
    ''' grid is neither reloaded nor locked again.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim sqlcmd As String = ""
        Dim clsBase As New BasePage

        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim itemcode As String = row.Cells(1).Text
                Dim txtUnitPrice = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice = TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim txtItemQty = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                'update BOM item
                If CDbl(lblBomID.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then

                    ' A change is detected by comparing text, so editing "1" to "1.00" counts as a
                    ' change and is written even though the number is the same.
                    If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Then
                        'check the qty if it is numeric
                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        Dim cdblPrice As Double = 0
                        cdblPrice = CDbl(txtUnitPrice.Text)

                        ' Sets the finished-good line's price and qty, then sets the qty of every
                        ' RM line of the same BOM to the FG qty times that material's qty in
                        ' bomrawmaterials. For example, an FG qty of 3 and a b.qty of 2 give an RM
                        ' qty of 6.
                        If CDbl(lblBomID.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then
                            'update the unit price

                            sqlcmd = "Update apdownpaymentinvoicel set " &
                                "  unitprice = '" & cdblPrice & "', " &
                                "   qty = '" & CDbl(txtItemQty.Text) & "' where transno='' " &
                                "       and brcode='" & Session("brcode") & "' " &
                                "       and usercd='" & Session("usercd") & "' " &
                                "       and itemcd='" & MySqlHelper.EscapeString(Trim(itemcode)) & "' " &
                                "       and bomID='" & MySqlHelper.EscapeString(lblBomID.Text) & "' " &
                                "       and bomClass='FG' "
                            clsBase.RunSQL(sqlcmd, Session("dbName"))
                            'update the qty on each rm item
                            sqlcmd = "Update apdownpaymentinvoicel ln JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode " &
                                " set " &
                                "  ln.qty = (" & CDbl(txtItemQty.Text) & " * b.qty) where ln.transno='' " &
                                "       and ln.brcode='" & Session("brcode") & "' " &
                                "       and ln.usercd='" & Session("usercd") & "' " &
                                "       and ln.bomID='" & MySqlHelper.EscapeString(lblBomID.Text) & "' " &
                                "       and ln.bomClass='RM' "
                            clsBase.RunSQL(sqlcmd, Session("dbName"))

                        ElseIf CDbl(lblBomID.Text) = 0 Then
                            sqlcmd = "Update apdownpaymentinvoicel set " &
                                "  unitprice = '" & cdblPrice & "', " &
                                "   qty = '" & CDbl(txtItemQty.Text) & "' where transno='' " &
                                "       and brcode='" & Session("brcode") & "' " &
                                "       and usercd='" & Session("usercd") & "' " &
                                "       and itemcd='" & MySqlHelper.EscapeString(Trim(itemcode)) & "' "
                            clsBase.RunSQL(sqlcmd, Session("dbName"))
                        End If
                    End If
                    'update rm unit price if bom item
                    Dim gvInnverdGridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                    ' The raw-material prices of an FG item are written on every apply, whether or
                    ' not the FG row itself changed. Each RM line is matched by item code, BOM id
                    ' and class RM.
                    For Each innerrow As GridViewRow In gvInnverdGridView.Rows
                        If innerrow.RowType = DataControlRowType.DataRow Then
                            Dim rmitemcode As String = innerrow.Cells(0).Text
                            Dim txtUnitPricerm = CType(innerrow.Cells(5).FindControl("txtRMUnitPrice"), TextBox)

                            Dim uprice As String = ""
                            uprice = txtUnitPricerm.Text
                            If Not IsNumeric(uprice) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(rmitemcode, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If

                            Dim cdblPricerm As Double = 0
                            cdblPricerm = CDbl(uprice)
                            sqlcmd = "Update apdownpaymentinvoicel set " &
                                "  unitprice = '" & cdblPricerm & "' where transno='' " &
                                "       and brcode='" & Session("brcode") & "' " &
                                "       and usercd='" & Session("usercd") & "' " &
                                "       and itemcd='" & MySqlHelper.EscapeString(Trim(rmitemcode)) & "' " &
                                "       and bomID='" & MySqlHelper.EscapeString(lblBomID.Text) & "' " &
                                "       and bomClass='RM' "
                            clsBase.RunSQL(sqlcmd, Session("dbName"))
                        End If
                    Next

                Else
                    'if not a bom item
                    If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Then
                        ' This branch also covers rows that have a BOM id but a class other than
                        ' FG. They are validated and saved like plain items, and only when their
                        ' qty or price text changed.
                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If

                        Dim cdblPrice As Double = 0
                        cdblPrice = CDbl(txtUnitPrice.Text)
                        ' The match uses item code, branch and user only, so every draft line of
                        ' this user with the same item code gets this price and qty, whatever its
                        ' BOM id.
                        sqlcmd = "Update apdownpaymentinvoicel set " &
                            "  unitprice = '" & cdblPrice & "', " &
                            "   qty = '" & CDbl(txtItemQty.Text) & "' where transno='' " &
                            "       and brcode='" & Session("brcode") & "' " &
                            "       and usercd='" & Session("usercd") & "' " &
                            "       and itemcd='" & MySqlHelper.EscapeString(Trim(itemcode)) & "' "
                        clsBase.RunSQL(sqlcmd, Session("dbName"))
                    End If


                End If
            End If
        Next

        ' After all rows are saved, the lines are reloaded from the database and the grid is
        ' locked. Edit is re-enabled and Apply is disabled until the next edit.
        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False

    End Sub



    ''' <summary>
    ''' Unlocks the grid rows for editing and swaps the buttons so only Apply Changes can save. It
    ''' also enables btnApplyDP.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        btnApplyDP.Enabled = True
    End Sub

#End Region

End Class
