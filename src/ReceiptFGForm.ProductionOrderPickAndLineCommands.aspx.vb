Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ReceiptFGForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs when a production order is picked in gvProductList. It reads the order number, product
    ''' code, product name and type from cell positions 0, 2, 3 and 4, so reordering that grid's
    ''' columns changes what is read. It then builds receipt lines in receiptfromproductionl for the
    ''' current branch and user, and reloads the page so gvList rebinds from the table.
    ''' </summary>
    Protected Sub OnSelectedProductIndexChanged(sender As Object, e As EventArgs) Handles gvProductList.SelectedIndexChanged
        Dim prodOrderNo As String = gvProductList.SelectedRow.Cells(0).Text
        Dim prodCode As String = gvProductList.SelectedRow.Cells(2).Text
        Dim product As String = gvProductList.SelectedRow.Cells(3).Text
        Dim prodType As String = gvProductList.SelectedRow.Cells(4).Text

        txtProductionOrder.Text = prodOrderNo
        txtProduct.Text = product
        txtProductCode.Text = prodCode

        ' The type text must match one of the values in cboProductionType, or the DropDownList
        ' raises an error when the selection is applied.
        cboProductionType.SelectedValue = prodType

        Dim strSQL As String = ""
        Dim obj As New BasePage
        Dim dt As DataTable = New DataTable
        Dim dt2 As DataTable = New DataTable

        ' Deletes this user's lines that still have a blank transaction number before the new ones
        ' are inserted. Picking a second order therefore replaces the first order's lines instead
        ' of adding to them. Those discarded lines also stay out of the received totals summed
        ' below.
        RemoveUnsavedLines()

        'QUERY HEADER
        strSQL = "Select p.transNo," & _
                 "        p.productionType," & _
                 "        i.itmnme," & _
                 "        p.plannedQty," & _
                 "        p.productNo," & _
                 "        p.warehouse," & _
                 "        ifnull(p.byProductNo,'') as byProductNo," & _
                 "        ifnull(byProd.itmnme,'') as byProductName " & _
                 "From productionorderh p " & _
                 "Left Join Item i on p.productNo = i.itmcode  " & _
                 "Left Join Item byProd on p.byproductNo = byProd.itmcode " & _
                 " where transno='" & Replace(prodOrderNo, "'", "''") & "' "
        ' The loop below handles each header row returned for the order. Because of the left
        ' joins, the row still comes back when the by-product code has no Item record; the
        ' by-product number and name are then empty strings.
        dt2 = obj.GetSQLQuery(strSQL, Session("dbName"))
        'END QUERY HEADER

        'INSERT HEADER
        For Each row In dt2.Rows
            ' Standard, Special and By-Product orders receive the finished product itself, and
            ' By-Product orders also receive the by-product. Disassembly orders instead receive
            ' each component listed on the order's lines. Any other type adds nothing.
            If row("productionType") = "Standard" Or row("productionType") = "Special" Or row("productionType") = "By-Product" Then
                'QUERY QUANTITY ALREADY RECEIVED
                Dim dtQty As DataTable = New DataTable
                Dim orderedQty As Double = 0

                ' Sums every quantity already recorded against this production order and product,
                ' across all receipts. An aggregate with no grouping returns exactly one row, and
                ' ifnull turns an empty sum into 0, so the loop below reads one value.
                strSQL = "select ifnull(sum(qty),0) as sumQty " & _
                         "From receiptfromproductionl  " & _
                         "where productionTransno='" & Replace(prodOrderNo, "'", "''") & "'   " & _
                         " and itemcd = '" & Replace(row("productNo"), "'", "''") & "' "
                dtQty = obj.GetSQLQuery(strSQL, Session("dbName"))
                For Each rowQty In dtQty.Rows
                    orderedQty = rowQty("sumQty")
                    Exit For
                Next
                Dim qty As Double = 0
                ' The line quantity is what is left to receive, and it is never negative. Planned
                ' 100 with 30 already received gives 70; planned 100 with 120 already received
                ' gives 0 rather than -20.
                If CDbl(row("plannedQty")) - orderedQty > 0 Then
                    qty = CDbl(row("plannedQty")) - orderedQty
                Else
                    qty = 0
                End If

                ' Looks for a Completed line of this product with a blank transaction number,
                ' added by this user in this branch. A new line is inserted only when none is
                ' found, so the same product is not listed twice.
                strSQL = "Select * from receiptfromproductionl where transno=''  " & _
                         "      and brcode='" & Session("brcode") & "' " & _
                         "       and addedByuser='" & Session("usercd") & "' " & _
                         "       and transType='Completed' " & _
                         "       and itemcd='" & Replace(Trim(row("productNo")), "'", "''") & "' "
                dt = obj.GetSQLQuery(strSQL, Session("dbName"))
                ' The new line takes the session's transaction number, the order's warehouse, the
                ' remaining quantity and transType Completed. It also records productionTransNo,
                ' which is what later received-quantity sums filter on.
                If dt.Rows.Count = 0 Then
                    'INSERT FG
                    strSQL = "Insert Into receiptfromproductionl ( " & _
                            "transno, " & _
                            " brcode, " & _
                            " lineType, " & _
                            " wrhse, " & _
                            " itemcd, " & _
                            " itemnm, " & _
                            " qty, " & _
                            " transType, " & _
                            " productionTransNo, " & _
                            " isActive,  dtAdded,  addedByuser " & _
                            " ) Values ( " & _
                            " '" & Session("transNo") & "', " & _
                            " '" & Session("brcode") & "', " & _
                            " 'Items', " & _
                            " '" & Replace(Trim(row("warehouse")), "'", "''") & "', " & _
                            " '" & Replace(Trim(row("productNo")), "'", "''") & "', " & _
                            " '" & Replace(Trim(row("itmnme")), "'", "''") & "', " & _
                            " '" & qty & "', " & _
                            " 'Completed', " & _
                            " '" & Replace(Trim(prodOrderNo), "'", "''") & "', " & _
                            " '1', " & _
                            " now(), " & _
                 " '" & Session("usercd") & "' " & _
                 " ) "
                    obj.RunSQL(strSQL, Session("dbName"))
                End If

                'BY PRODUCT
                If row("productionType") = "By-Product" Then
                    ' By-Product orders get a second line for the by-product code, with transType
                    ' By-Product. It reuses the remaining quantity computed for the main product
                    ' and is again added only when no matching line is found.
                    strSQL = "Select * from receiptfromproductionl where transno=''  " & _
                        "      and brcode='" & Session("brcode") & "' " & _
                         "       and addedByuser='" & Session("usercd") & "' " & _
                         "       and transType='Completed' " & _
                         "       and itemcd='" & Replace(Trim(row("byProductNo")), "'", "''") & "' "
                    dt = obj.GetSQLQuery(strSQL, Session("dbName"))
                    If dt.Rows.Count = 0 Then
                        'INSERT by product 
                        strSQL = "Insert Into receiptfromproductionl ( " & _
                                "transno, " & _
                                " brcode, " & _
                                " lineType, " & _
                                " wrhse, " & _
                                " itemcd, " & _
                                " itemnm, " & _
                                " qty, " & _
                                " transType, " & _
                                " productionTransNo, " & _
                                " isActive,  dtAdded,  addedByuser " & _
                                " ) Values ( " & _
                                " '" & Session("transNo") & "', " & _
                                " '" & Session("brcode") & "', " & _
                                " 'Items', " & _
                                " '" & Replace(Trim(row("warehouse")), "'", "''") & "', " & _
                                " '" & Replace(Trim(row("byproductNo")), "'", "''") & "', " & _
                                " '" & Replace(Trim(row("byproductName")), "'", "''") & "', " & _
                                " '" & qty & "', " & _
                                " 'By-Product', " & _
                                " '" & Replace(Trim(prodOrderNo), "'", "''") & "', " & _
                                " '1', " & _
                                " now(), " & _
                                " '" & Session("usercd") & "' " & _
                                " ) "
                        obj.RunSQL(strSQL, Session("dbName"))
                    End If
                End If
            ElseIf row("productionType") = "Disassembly" Then
                'INSERT ITEM LINES
                Dim dtLine As DataTable = New DataTable
                ' Each component line of a Disassembly order becomes its own receipt line. The
                ' remaining quantity is worked out per component, the same way as for the finished
                ' product, and the warehouse comes from the order header.
                strSQL = "SELEct itemcd, " & _
                         "       itemnm,  " & _
                         "       plannedQty  From productionorderl Where transNo = '" & Replace(prodOrderNo, "'", "''") & "'"
                dtLine = obj.GetSQLQuery(strSQL, Session("dbName"))
                For Each rowl In dtLine.Rows
                    Dim dtQty As DataTable = New DataTable
                    Dim orderedQty As Double = 0

                    strSQL = "select ifnull(sum(qty),0) as sumQty " & _
                             "From receiptfromproductionl  " & _
                             "where productionTransno='" & Replace(prodOrderNo, "'", "''") & "'   " & _
                             " and itemcd = '" & Replace(rowl("itemcd"), "'", "''") & "' "
                    dtQty = obj.GetSQLQuery(strSQL, Session("dbName"))
                    For Each rowQty In dtQty.Rows
                        orderedQty = rowQty("sumQty")
                        Exit For
                    Next
                    Dim qty As Double = 0
                    If CDbl(rowl("plannedQty")) - orderedQty > 0 Then
                        qty = CDbl(rowl("plannedQty")) - orderedQty
                    Else
                        qty = 0
                    End If

                    strSQL = "Select * from receiptfromproductionl where transno=''  " & _
                         "      and brcode='" & Session("brcode") & "' " & _
                         "       and addedByuser='" & Session("usercd") & "' " & _
                         "       and transType='Completed' " & _
                         "       and itemcd='" & Replace(Trim(rowl("itemcd")), "'", "''") & "' "
                    dt = obj.GetSQLQuery(strSQL, Session("dbName"))
                    If dt.Rows.Count = 0 Then
                        'INSERT RECEIVE
                        strSQL = "Insert Into receiptfromproductionl ( " & _
                                "transno, " & _
                                " brcode, " & _
                                " lineType, " & _
                                " wrhse, " & _
                                " itemcd, " & _
                                " itemnm, " & _
                                " qty, " & _
                                " transType, " & _
                                " productionTransNo, " & _
                                " isActive,  dtAdded,  addedByuser " & _
                                " ) Values ( " & _
                                " '" & Session("transNo") & "', " & _
                                " '" & Session("brcode") & "', " & _
                                " 'Items', " & _
                                " '" & row("warehouse") & "', " & _
                                " '" & Replace(Trim(rowl("itemcd")), "'", "''") & "', " & _
                                " '" & Replace(Trim(rowl("itemnm")), "'", "''") & "', " & _
                                " '" & qty & "', " & _
                                " 'Completed', " & _
                                " '" & Replace(Trim(prodOrderNo), "'", "''") & "', " & _
                                " '1', " & _
                                " now(), " & _
                     " '" & Session("usercd") & "' " & _
                     " ) "
                        obj.RunSQL(strSQL, Session("dbName"))
                    End If
                Next
            End If
        Next
        'END INSERT HEADER
        SaveSession()
        ' SaveSession has to run first because Response.Redirect ends the current response and
        ' nothing after it executes. Reloading by URL issues a fresh GET, so the grid shows the
        ' inserted lines and a browser refresh does not repeat the inserts.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Handles the gvList row buttons, using CommandArgument as the row index. The line's code,
    ''' description, trans type and management mode come from cells 1, 2, 4 and 7. The quantity and
    ''' line ID come from template controls in cell 0.
    ''' </summary>
    Protected Sub ActionCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs)
        Dim cmd As String = e.CommandName.ToString().Trim()
        Dim row As GridViewRow = gvList.Rows(e.CommandArgument)
        Dim prodCode As String = row.Cells(1).Text
        Dim prodDesc As String = row.Cells(2).Text
        Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim lblLineID As Label = TryCast(row.Cells(0).FindControl("lblLineID"), Label)
        Dim issuedQty As String = txtItemQty.Text
        Dim transType As String = row.Cells(4).Text
        Dim managedBy As String = UCase(row.Cells(7).Text)

        ' lineID stays 0 when the label holds no number; the lookups and deletes below then target
        ' line ID 0.
        Dim lineID As Double = 0
        If IsNumeric(lblLineID.Text) Then
            lineID = lblLineID.Text
        End If


        ' Select opens the serial/batch popup. Lines managed by NONE, or with transType Rejected,
        ' get a message instead.
        If cmd = "Select" Then
            If managedBy = "NONE" Or UCase(transType) = "REJECTED" Then
                ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Else

                txtlID.Text = lineID
                txtItemCodePop.Text = prodCode
                txtItemNamePop.Text = prodDesc
                txtItemQtyPop.Text = issuedQty

                ' Serial items are entered one unit per serial, so the quantity is fixed at 1 and
                ' locked. Batch items default to the whole line quantity and stay editable.
                ' btnAutoCreate_Click later reads txtQtyPop.Enabled to choose between one batch
                ' row and one row per unit. For any other mode, txtQtyPop keeps its earlier value
                ' and state.
                If UCase(managedBy) = "SERIAL" Then
                    txtQtyPop.Text = "1"
                    txtQtyPop.Enabled = False
                ElseIf UCase(managedBy) = "BATCH" Then
                    txtQtyPop.Text = issuedQty
                    txtQtyPop.Enabled = True
                End If
                lblSerialPopStat.Text = ""

                ' Loads the serials already stored for this line and sets the popup's total and
                ' buttons before the client script opens it.
                PopulateSerial(Session("transNo"), prodCode, txtlID.Text)
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            End If

        ElseIf cmd = "View" Then
            ' View fills the edit popup, and txtlID carries the line ID to btnSaveEdit_Click. Code
            ' and description are locked, so only trans type and quantity can change.
            txtEditItemCode.Text = prodCode
            txtEditItemDescription.Text = prodDesc
            txtEditIssued.Text = issuedQty
            txtEditItemCode.Enabled = False
            txtEditItemDescription.Enabled = False
            cboTransType.SelectedValue = transType

            txtlID.Text = lineID
            'Show item maint popup
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialEditPopup", "ShowEditPop();", True)
        ElseIf cmd = "Remove" Then    'Remove Item and Serials
            Dim strSQL As String = ""
            Dim obj As New BasePage
            txtlID.Text = lineID
            'Delete item line
            strSQL = "Delete From receiptfromproductionl Where lID='" & lineID & "' "
            obj.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete From serialtrans Where itemcode='" & Replace(Trim(prodCode), "'", "''") & "' " &
                      "      and fromModule='RP'" &
                      "      and LID = '" & lineID & "' " &
                      "      and transno='" & Session("transNo") & "'" &
                      "      and addedByUser = '" & Session("usercd") & "' "
            obj.RunSQL(strSQL, Session("dbName"))

            SaveSession()
            Response.Redirect(Request.Url.AbsoluteUri)
        End If
    End Sub

    Protected Sub lnkBtnDelete_Click(sender As Object, e As EventArgs)
    End Sub

End Class
