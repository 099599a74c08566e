' The page code discards a delivery draft's unsaved work and sets up the delivery form for either
' a new or a stored transaction. RemoveUnSavedLine handles a Draft in three steps. It checks that
' the current user owns the draft. It then reverses quantities reserved through a linked pick
' list, covering the warehouse and item forPick totals and the source sales order or A/R reserve
' invoice line. Finally it deletes the draft's header, lines and serial rows. For any other status
' it clears only rows stored with an empty transaction number. LoadData branches on
' Session("transNo") and then applies grid and edit-mode toggles in a fixed order, so later blocks
' override earlier ones; Session keys such as dbName, usercd, brcode, transNo, EditMode and
' EnableEdit carry the shared state.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient
Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

    ''' <summary>
    ''' Every statement runs separately through BasePage against Session("dbName"), so a failure
    ''' partway leaves the earlier reversals and deletes in place.
    ''' </summary>
    Sub RemoveUnSavedLine()
        Dim SQL As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable

        ' Only a draft carries pick-list reservations to undo; other statuses skip straight to the
        ' empty-transNo cleanup.
        If lblStatus.Text = "Draft" Then
            SQL = "SELECT addedByUser
                         FROM deliveryh 
                         WHERE draftNo = '" & SqlText(Trim(txtTransNo.Text)) & "' 
                         AND status = 'Draft'"
            dt = bp.GetSQLQuery(SQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ' Ownership check: the caller can read Session("back") to learn the outcome, "0"
                ' when refused and "1" when the user owns the draft. If no Draft header row
                ' matches, the flag is left as it was and the cleanup still runs.
                If dt.Rows(0)("addedByUser") <> Session("usercd") Then
                    ShowPopupMessage("You are not allowed to cancel others draft document.", "Unable to Cancel Draft")
                    Session("back") = "0"
                    Exit Sub
                Else
                    Session("back") = "1"
                End If
            End If

            ' The first line's source type and source document, plus the header's pick list ID via
            ' the left join, decide the reversal. LIMIT 1 means one source is assumed for the
            ' whole draft.
            SQL = "SELECT A.basedFrom, 
                                A.basedTransNo,
                                B.pickID
                         FROM deliveryl A
                         LEFT JOIN deliveryh B ON A.transNo = B.draftNo
                         WHERE A.transNo = '" & SqlText(Trim(txtTransNo.Text)) & "' 
                         LIMIT 1"
            dt = bp.GetSQLQuery(SQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ' A non-empty pickID means the draft was built from a pick list, whose reserved
                ' quantities must be released.
                If dt.Rows(0)("pickID") <> "" Then

                    ' The sales order and A/R reserve branches differ only in the source line
                    ' table and its line ID column; any other basedFrom value skips straight to
                    ' the serial delete.
                    If dt.Rows(0)("basedFrom") = "SO" Then
                        ' Pick list lines for this pick list and source document are joined to
                        ' their sales order lines by transNo and line ID. Only lines with
                        ' pickedqty above zero return rows, so unpicked lines release nothing.
                        SQL = "Select p.solid as basedlineID, " &
       "       p.serNo, " &
       "       p.itemcd, " &
       "       p.itemnm, " &
       "       p.openqty, " &
       "       p.uomCode, " &
       "       p.unitprice, " &
       "       p.currencyCode, " &
       "       p.exchangeRate, " &
       "       p.qty, " &
       "       p.lnstatus, " &
       "       p.wrhse, " &
       "       p.UoMCode, " &
       "       p.discount, " &
       "       p.discountamount, " &
       "       p.vatinc, " &
       "       p.WarrntTmpl, " &
       "       p.inventoryUOM, " &
       "       l.ItemsPerUnit, " &
       "       p.taxCode, " &
       "       p.taxAmount, " &
       "       p.lineTotalLocal, " &
       "       p.lineCurrency, " &
       "       p.lineTotalForeign, " &
       "       ifnull(i.isSalesBom,0) as isSalesBom, " &
       "       ifnull(p.bomID,0) as bomID, " &
       "       ifnull(p.bomClass,'') as bomClass, " &
       "       l.pickedQty, " &
       "       l.lid, " &
       "       l.transType, " &
       "       ifnull(p.ocrCode,'') as ocrCode, " &
       "       ifnull(p.ocrCode2,'') as ocrCode2, " &
       "       ifnull(p.ocrCode3,'') as ocrCode3, " &
       "       ifnull(p.ocrCode4,'') as ocrCode4, " &
       "       ifnull(p.ocrCode5,'') as ocrCode5, " &
       "       p.transNo, " &
       "       l.parentID from picklistl l " &
       "Left Join SalesOrderl p on p.transNo=l.transNo And p.solID=l.lineID " &
       "Left Join Item i on i.itmcode = l.itemcode " &
       "Where l.pickedqty > 0  " &
       "  AND l.parentID = '" & SqlText(dt.Rows(0)("pickID")) & "' " &
       "   And l.transNo = '" & SqlText(dt.Rows(0)("basedTransNo")) & "' "

                        Dim dtBased As New DataTable
                        dtBased = bp.GetSQLQuery(SQL, Session("dbName"))

                        ' Each picked line releases its reservation in three places: branch
                        ' warehouse stock, item-wide stock and the sales order line.
                        For Each row In dtBased.Rows

                            '******************************************************************************************
                            'ITEM PER WAREHOUSE UPDATE
                            SQL = "Update itemBranch set  " &
                              "  forPick = (forPick - " & CDbl(row("pickedQty")) * CDbl(row("ItemsPerUnit")) & ") " &
                              " where itemcode='" & SqlText(Trim(row("itemcd"))) & "' " &
                              "   and brcode ='" & SqlText(Trim(Session("brcode"))) & "' " &
                              "   and warehouse ='" & SqlText(Trim(row("wrhse"))) & "' "
                            ' forPick is reduced in inventory units, pickedQty times ItemsPerUnit.
                            ' For example, 3 picked at 12 per unit subtracts 36 from the row
                            ' matching the session branch and the line's warehouse.
                            bp.RunSQL(SQL, Session("dbName"))
                            '******************************************************************************************

                            '******************************************************************************************
                            'ITEM UPDATE
                            SQL = "Update item set  " &
                                 "  forPick = (forPick - " & CDbl(row("pickedQty")) * CDbl(row("ItemsPerUnit")) & ") " &
                                 " where itmcode='" & SqlText(Trim(row("itemcd"))) & "' "
                            ' The same inventory-unit amount comes off the item-wide forPick
                            ' total, so it stays in step with the warehouse figure above.
                            bp.RunSQL(SQL, Session("dbName"))
                            '******************************************************************************************

                            '******************************************************************************************
                            'SALES ORDER UPDATE
                            SQL = "Update salesorderl set  " &
                                  "  pickedQty = (case when (pickedQty - " & CDbl(row("pickedqty")) & ") < 0 then 0 else (pickedQty - " & CDbl(row("pickedqty")) & ") end)  " &
                                 " where itemcd='" & SqlText(Trim(row("itemcd"))) & "' " &
                                 "   and transNo ='" & SqlText(Trim(row("transNo"))) & "' " &
                                 "   and solID ='" & SqlText(row("basedlineID")) & "'"
                            ' The order line's pickedQty is reduced in sales units, with no
                            ' ItemsPerUnit factor. The CASE floors the result at zero, so a stored
                            ' 2 minus a picked 5 becomes 0, not -3.
                            bp.RunSQL(SQL, Session("dbName"))
                            '******************************************************************************************

                        Next


                    ElseIf dt.Rows(0)("basedFrom") = "A/R Reserve" Then

                        ' Same selection as the sales order branch, but picked lines are matched
                        ' to invoice lines through invlID.
                        SQL = "Select p.invlID as basedlineID,  " &
       "      p.serNo, " &
       "       p.itemcd, " &
       "       p.itemnm, " &
       "       p.openqty, " &
       "       p.uomCode, " &
       "       p.unitprice, " &
       "       p.currencyCode, " &
       "       p.exchangeRate, " &
       "       p.qty, " &
       "       p.lnstatus, " &
       "       p.wrhse, " &
       "       p.UoMCode, " &
       "       p.discount, " &
       "       p.discountamount, " &
       "       p.vatinc, " &
       "       p.WarrntTmpl, " &
       "       p.inventoryUOM, " &
       "       l.ItemsPerUnit, " &
       "       p.taxCode, " &
       "       p.taxAmount, " &
       "       p.lineTotalLocal, " &
       "       p.lineCurrency, " &
       "       p.lineTotalForeign, " &
       "       ifnull(i.isSalesBom,0) as isSalesBom, " &
       "       ifnull(p.bomID,0) as bomID, " &
       "       ifnull(p.bomClass,'') as bomClass, " &
       "       l.pickedQty, " &
       "       l.lid, " &
       "       l.transType, " &
       "       ifnull(p.ocrCode,'') as ocrCode, " &
       "       ifnull(p.ocrCode2,'') as ocrCode2, " &
       "       ifnull(p.ocrCode3,'') as ocrCode3, " &
       "       ifnull(p.ocrCode4,'') as ocrCode4, " &
       "       ifnull(p.ocrCode5,'') as ocrCode5, " &
       "       p.transNo from picklistl l " &
       "Left Join invoicel p on p.transNo=l.transNo And p.invlID=l.lineID " &
       "Left Join Item i on i.itmcode = l.itemcode " &
       "Where l.pickedqty > 0  " &
       "  AND l.parentID = '" & SqlText(dt.Rows(0)("pickID")) & "' " &
       "   And l.transNo = '" & SqlText(dt.Rows(0)("basedTransNo")) & "' "

                        Dim dtBased As New DataTable
                        dtBased = bp.GetSQLQuery(SQL, Session("dbName"))

                        ' Same three-step release as the sales order branch, with the invoice line
                        ' taking the sales order line's place.
                        For Each row In dtBased.Rows

                            '******************************************************************************************
                            'ITEM PER WAREHOUSE UPDATE
                            SQL = "Update itemBranch set  " &
                              "  forPick = (forPick - " & CDbl(row("pickedQty")) * CDbl(row("ItemsPerUnit")) & ") " &
                              " where itemcode='" & SqlText(Trim(row("itemcd"))) & "' " &
                              "   and brcode ='" & SqlText(Trim(Session("brcode"))) & "' " &
                              "   and warehouse ='" & SqlText(Trim(row("wrhse"))) & "' "
                            ' Warehouse forPick drops by pickedQty times ItemsPerUnit for the
                            ' session branch and the line's warehouse.
                            bp.RunSQL(SQL, Session("dbName"))
                            '******************************************************************************************

                            '******************************************************************************************
                            'ITEM UPDATE
                            SQL = "Update item set  " &
                                 "  forPick = (forPick - " & CDbl(row("pickedQty")) * CDbl(row("ItemsPerUnit")) & ") " &
                                 " where itmcode='" & SqlText(Trim(row("itemcd"))) & "' "
                            ' Item-wide forPick drops by the same inventory-unit amount.
                            bp.RunSQL(SQL, Session("dbName"))
                            '******************************************************************************************

                            '******************************************************************************************
                            'INVOICE UPDATE
                            SQL = "Update invoicel set  " &
                                  "  pickedQty = (case when (pickedQty - " & CDbl(row("pickedqty")) & ") < 0 then 0 else (pickedQty - " & CDbl(row("pickedqty")) & ") end)  " &
                                 " where itemcd='" & SqlText(Trim(row("itemcd"))) & "' " &
                                 "   and transNo ='" & SqlText(Trim(row("transNo"))) & "' " &
                                 "   and invlID ='" & SqlText(row("basedlineID")) & "'"
                            ' The invoice line's pickedQty is reduced in sales units and floored
                            ' at zero, as for sales orders.
                            bp.RunSQL(SQL, Session("dbName"))
                            '******************************************************************************************

                        Next

                    End If

                    '******************************************************************************************
                    'SERIALS PER LINE
                    SQL = "DELETE FROM serialTrans WHERE fromModule = 'PL' AND transNo = '" & SqlText(dt.Rows(0)("pickID")) & "' " &
                          "AND addedByUser = '" & SqlText(Session("usercd")) & "' "
                    ' Serial numbers recorded by the pick list module under this pickID are
                    ' removed, limited to those the current user added.
                    bp.RunSQL(SQL, Session("dbName"))
                    '******************************************************************************************

                End If
            End If

            ' The draft header delete is scoped to the session's transaction number, branch and
            ' user, so another user's draft with the same number is untouched.
            SQL = "Delete from deliveryh Where draftNo='" & SqlText(Session("transno")) & "' " &
                          "       and brCode = '" & SqlText(Session("brcode")) & "'" &
                          "       and addedByUser = '" & SqlText(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))

            ' The draft's lines are removed with the same transaction, branch and user scope.
            SQL = "Delete from deliveryl Where transNo='" & SqlText(Session("transno")) & "' " &
                          "       and brCode = '" & SqlText(Session("brcode")) & "'" &
                          "       and usercd = '" & SqlText(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))

            SQL = "Delete from deliveryl Where transNo='" & SqlText(Session("transno")) & "' " &
                  "       and brCode = '" & SqlText(Session("brcode")) & "'" &
                  "       and usercd = '" & SqlText(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))

            ' Serial rows the delivery module itself recorded for this transaction and user are
            ' cleared last.
            SQL = "Delete From serialtrans Where fromModule='DEL'      and transno='" & SqlText(Session("transNo")) & "'" &
                "      and addedByUser = '" & SqlText(Session("usercd")) & "' "
            bp.RunSQL(SQL, Session("dbName"))

        Else
            ' Outside a draft, lines are held with an empty transNo; those belonging to this
            ' branch and user are discarded.
            SQL = "Delete from deliveryl Where transNo=''        and brCode = '" & SqlText(Session("brcode")) & "'" &
                          "       and usercd = '" & SqlText(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))

            ' Matching serial rows with an empty transno are removed for the user; this delete has
            ' no branch filter.
            SQL = "Delete From serialtrans Where fromModule='DEL'      and transno=''      and addedByUser = '" & SqlText(Session("usercd")) & "' "
            bp.RunSQL(SQL, Session("dbName"))


        End If
    End Sub

    ''' <summary>
    ''' The button is built in code, so it exists only on requests that call this method. LoadData
    ''' finds it by the ID "btnAddNew", so the two IDs must stay equal.
    ''' </summary>
    Sub CreateButtons()
        Dim btnAddNew As New Button
        btnAddNew.ID = "btnAddNew"
        btnAddNew.Text = "Add New"
        btnAddNew.CssClass = "btn btn-primary"
        AddHandler btnAddNew.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btnAddNew)

    End Sub

    ''' <summary>
    ''' Response.Redirect with one argument ends the response, so an anonymous request never reaches
    ''' the label code. The master page must supply all four label IDs, or the assignments fail on a
    ''' null control.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        lbl = Me.Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")

        lbl = Me.Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")

        lbl = Me.Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")

        lbl = Me.Page.Master.FindControl("lblModule")
        lbl.Text = mTitle

    End Sub

    ''' <summary>
    ''' Each later block can overwrite button and grid states set by earlier ones, so the last
    ''' matching block decides the final state.
    ''' </summary>
    Sub LoadData()
        ' An empty session transaction number means a new document, and the form is reset with
        ' today's dates and a fresh number.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)

            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()

            ' With no customer entered yet, leftover lines are cleared. Because lblStatus was just
            ' set to "New", RemoveUnSavedLine takes its non-draft path and deletes only rows with
            ' an empty transNo.
            If Trim(txtCustomerCode.Text) = "" Then
                RemoveUnSavedLine()
            End If

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True

            btnCancel.Visible = False


            'allow to print when status is draft delivery
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                ' Printing is allowed only for Draft, Closed or Open documents; a new document
                ' normally falls to the disabled branch.
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            btnClose.Visible = False

            Dim btn As Button
            ' TryCast returns Nothing when CreateButtons has not run on this request, so the
            ' Nothing check avoids a null reference.
            btn = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If

            txtCustomerCode.Focus()

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False

            btnCopyFrom.Enabled = False


            lnkSearchCustomer.Style("display") = "inline"


        Else
            ' A stored document opens read-only, and the status checks below read labels filled by
            ' the loading calls that come first.
            EnableFields(False)


            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()

            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            btnClose.Visible = True
            btnBack.Visible = True


            Dim btn As Button
            btn = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = True
            End If

            btnEdit.Visible = True


            ' A closed document cannot be closed again.
            If lblStatus.Text = "Closed" Then
                btnClose.Visible = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchCustomer.Style("display") = "none"


            btnCopyFrom.Enabled = False

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            ' Any approval state other than blank or "For Edit" locks editing and closing.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If

            ' This test runs after the approval lock, so an Open document shows an enabled Close
            ' button even while awaiting approval. Editing stays disabled.
            If lblStatus.Text = "Open" Then
                btnClose.Visible = True
                btnClose.Enabled = True
                btnEdit.Enabled = False

            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") Then
                ' A draft can be posted only when it needs no approval, is approved, or was sent
                ' back for editing.
                btnPost.Visible = True
            End If

        End If

        ' The item list loads for both new and stored documents.
        PopulateItems()

        If lblStatus.Text = "New" Then
            EnableDisableGvList(True)
        End If

        ' For a new document, EnableEdit set to "True" locks the grid, and otherwise the grid is
        ' editable. A stored document always gets a locked grid here.
        If Session("transNo") = "" Then
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
            Else
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                btnEditList.Enabled = False
            End If

        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If

        ' Edit mode on a stored document runs last, so it overrides the view-only settings above.
        ' It re-enables the fields and grid and shows Post, Save as Draft and Cancel.
        If Trim(Session("EditMode")) = "True" And Session("transNo") <> "" Then
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True


            'allow to print when status is draft delivery
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                ' Same print rule as for new documents: only Draft, Closed or Open enables
                ' printing.
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            btnClose.Visible = False
            btnCopyFrom.Enabled = False

            Dim btn As Button
            btn = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If

            btnEdit.Visible = False
            lnkSearchCustomer.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False


            EnableDisableGvList(True)

        End If
    End Sub
End Class
