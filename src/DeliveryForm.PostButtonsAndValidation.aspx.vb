Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore.QFormattings


Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page
#Region "Main Transactions"

    ''' <summary>
    ''' Post runs ValidateFields in "Post" mode first, so the per-line stock and serial checks
    ''' apply, and then the approval label picks the path. A blank label or "For Edit" asks
    ''' QUserAccess whether this user needs approval. "Approved" posts directly, "Pending" and
    ''' "Rejected" only show a message, and any other label text does nothing at all.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields("Post") Then
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                ' The check is made per user for the delivery module. When it returns True, the
                ' document is not posted here but goes through the approval popup instead.
                Dim needApproval As Boolean = QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.mod_Delivery, Session("dbName"), "")
                If needApproval Then
                    txtApprovalRemarks.Focus()
                    ' The registered script calls ShowForApproval in the browser when this
                    ' response renders. The user then submits through btnForApproval, which saves
                    ' a draft and sends a request rather than posting.
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    ' A text box property is passed to a ByRef parameter, so VB copies the final
                    ' transNo back into txtTransNo.Text when PostDocument returns.
                    PostDocument(txtTransNo.Text)
                End If

            ElseIf lblApprovalStatus.Text = "Pending" Then
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then
                ' An approved record needs no further approval check, so the number on screen goes
                ' straight to PostDocument.
                PostDocument(txtTransNo.Text)
            End If


        End If

    End Sub

    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim mTransNo As String = ""
        ' A document that is not yet a draft gets a draft number here, while an existing draft
        ' reuses the number on screen. The number is chosen before SaveDraftDocument runs, and
        ' this value is the one the notification carries.
        If Session("stat") <> "Draft" Then
            mTransNo = GenerateNewDraftNo()
        Else
            mTransNo = txtTransNo.Text
        End If

        ' The approval popup is closed in this response whether or not the notification later
        ' succeeds.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        ' The draft is saved before the notification is sent, so a failed send still leaves the
        ' draft stored.
        SaveDraftDocument()
        ' SendNotification reports success with 0. Any other value is shown as a failure and
        ' leaves the approval label and Edit button as they were.
        If QUserAccess.SendNotification(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.mod_Delivery, mTransNo, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            btnEdit.Visible = False

            ' Setting "Pending" makes the next Post click stop at the ongoing-approval message.
            lblApprovalStatus.Text = "Pending"
        End If


    End Sub

    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        ' Draft mode runs the same header, customer, custom-field, item-count and approval checks,
        ' but it skips the per-line stock and serial checks, which run only in "Post" mode.
        If ValidateFields("Draft") Then
            SaveDraftDocument()
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure shows its own popup and returns False, so
    ''' each attempt shows at most one message. fromButton only switches the per-line stock and
    ''' serial checks on or off.
    ''' </summary>
    Function ValidateFields(ByVal fromButton As String) As Boolean
        ' An enabled Apply Changes button means edits on the items tab are not applied yet, so
        ' nothing else is checked until they are.
        If btnApplyChanges.Enabled Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        ' IsDate guards the CDate call on the next check, so text that is not a date gets a
        ' message instead of an exception.
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If
        ' DateDiff counts days from the transaction date to today and is negative only for a
        ' future date. A date one day ahead gives -1 and is rejected, while today gives 0 and
        ' passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        End If
        ' The delivery date only has to parse. Unlike the transaction and document dates, it may
        ' lie in the future.
        If Not IsDate(txtDeliveryDate.Text) Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If
        If Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        End If
        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If
        ' The customer code and the customer name must both be non-blank after trimming.
        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If
        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If
        ' An empty selected value means no ship-to entry was chosen. The bill-to check below
        ' follows the same rule.
        If cboShipTo.SelectedValue = "" Then
            ShowPopupMessage("Please select a Ship To.", "No Ship To Selected")
            Return False
        End If
        If cboBillTo.SelectedValue = "" Then
            ShowPopupMessage("Please select a Bill To.", "No Bill To Selected")
            Return False
        End If

        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim bpType As String = ""
        Dim objBase As New BasePage

        ' The customer's U_BPGroup decides whether required custom fields are enforced. An unknown
        ' customer code finds no row and leaves bpType empty, which turns that check off.
        strSql = "SELECT U_BPGroup " & vbCrLf &
                 "                     FROM customer " & vbCrLf &
                 "                     WHERE `code` = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' "

        dt = objBase.GetSQLQuery(strSql, Session("dbName"))
        If dt.Rows.Count > 0 Then
            bpType = dt.Rows(0).Item("U_BPGroup").ToString
        End If


        'Check required UDF
        Dim g_UDFAliases As String = ""
        Dim tableUDF As New DataTable
        ' Each row describes one custom field. A required one (notNull "Y") is enforced only when
        ' bpType is "100", by reading the text box whose id is txtU_ plus its aliasID inside
        ' pnlUDF.
        tableUDF = CustomFields(g_TableName)
        For Each drow In tableUDF.Rows
            If drow("notNull") = "Y" And bpType = "100" Then
                Dim mTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drow("aliasID")), TextBox)
                If mTextBox.Text = "" Then
                    ShowPopupMessage(drow("Descr") & " Can not be blank", "No " & drow("Descr"))
                    Return False
                End If
            End If
        Next

        ' An empty Session("transNo") means the document was never saved, so its lines are the
        ' unassigned deliveryl rows (transno '') for this branch and user. Otherwise they are the
        ' rows carrying the saved number. remQty is the on-hand quantity for the line's own
        ' warehouse and branch, or 0 when no ItemBranch row exists.
        If Session("transNo") = "" Then
            strSql = "select p.dellID, p.serNo," &
        "        p.itemcd," &
        "        p.itemnm," &
        "        sum(p.qty) as qty," &
        "        ifnull(p.itemsperunit,1) as itemsperunit," &
        "        ifnull(i.manageItemBy,'NONE') as manageItemBy," &
        "        ifnull(i.bomID,'0') as bomID," &
        "        ifnull(i.invntItem,'0') as invntItem," &
        "        ifnull(p.bomClass,'') as bomClass," &
        "        ifnull((Select onhand" &
        "                From ItemBranch" &
        "                where itemcode=p.itemcd" &
        "                    and warehouse=p.wrhse" &
        "                    and brcode =p.brcode),0) as remQty From deliveryl  p Left Join Item I on p.itemcd = I.itmcode where transno=''" &
        "        and brcode='" & Session("brcode") & "'" &
        "       and usercd='" & Session("usercd") & "'" &
        "Group by p.itemcd, p.dellID "
        Else
            strSql = "select p.dellID, p.serNo," &
        "        p.itemcd," &
        "        p.itemnm," &
        "        sum(p.qty) as qty," &
        "        ifnull(p.itemsperunit,1) as itemsperunit," &
        "        ifnull(i.manageItemBy,'NONE') as manageItemBy," &
        "        ifnull(i.bomID,'0') as bomID," &
        "        ifnull(i.invntItem,'0') as invntItem," &
        "        ifnull(p.bomClass,'') as bomClass," &
        "        ifnull((Select onhand" &
        "                From ItemBranch" &
        "                where itemcode=p.itemcd" &
        "                    and warehouse=p.wrhse" &
        "                    and brcode =p.brcode),0) as remQty From deliveryl  p Left Join Item I on p.itemcd = I.itmcode where transno='" & Session("transNo") & "' " &
        "Group by p.itemcd, p.dellID "
        End If

        dt = objBase.GetSQLQuery(strSql, Session("dbName"))

        ' A document with no lines fails in both modes.
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If
        ' Each grouped line is checked in turn, and the first failing line ends validation.
        For Each drow In dt.Rows
            If fromButton = "Post" Then
                ' Stock is compared in base units, qty times itemsperunit. For example, qty 3 at
                ' 12 per unit needs 36, so a remQty of 30 rejects the post. Lines whose invntItem
                ' is not 1 skip this check.
                If CDbl(drow("qty")) * CDbl(drow("itemsperunit")) > CDbl(drow("remQty")) And CDbl(drow("invntItem")) = 1 Then
                    ShowPopupMessage("You cannot post this transaction because it will result to a negative inventory for item " & Replace(drow("itemnm"), "'", "") & ". Remaining Qty is " & FormatQty(drow("remQty")), "Remaining Qty insufficient!")
                    Return False
                End If
                ' Serial- or batch-managed items need matching serial rows, except when they
                ' belong to a BOM (bomID not "0") with a bomClass other than "RM".
                If UCase(drow("manageItemBy")) <> "NONE" Then
                    If drow("bomID") = "0" Or (drow("bomID") <> "0" And drow("bomClass") = "RM") Then
                        'items not related to bom
                        Dim dtSerial As New DataTable
                        Dim dtNot As New DataTable
                        ' Sums the active DEL serial rows for this exact line id and item. For an
                        ' unsaved document Session("transNo") is empty, so the sum covers serial
                        ' rows not yet tied to a number.
                        strSql = "select ifnull(sum(qty),0) as serialCount From serialtrans p where p.transno='" & Session("transNo") & "' " & _
                        "       and p.isActive = '1' " & _
                        "       and p.fromModule = 'DEL' " & _
                        "       and p.LID = '" & drow("dellID") & "' " & _
                         "       and p.itemcode ='" & Replace(drow("itemcd"), "'", "''") & "' "

                        dtSerial = objBase.GetSQLQuery(strSql, Session("dbName"))
                        If dtSerial.Rows.Count > 0 Then
                            For Each sRow In dtSerial.Rows
                                If CDbl(sRow("serialCount")) = 0 Then
                                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                    Return False
                                End If
                                ' The serial quantity must equal the base-unit quantity exactly.
                                ' Qty 2 at 5 per unit needs serial rows totalling 10, and both
                                ' fewer and more are rejected.
                                If Not CDbl(sRow("serialCount")) = CDbl(drow("qty")) * CDbl(drow("itemsperUnit")) Then
                                    ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                    Return False
                                End If
                            Next
                            strSql = "select itemCode, serialNo From serialtrans p where p.transno='" & Session("transNo") & "' " & _
                                "       and p.isActive = '1' " & _
                                "       and p.fromModule = 'DEL' " & _
                                "       and p.LID = '" & drow("dellID") & "' " & _
                                 "       and p.itemcode ='" & Replace(drow("itemcd"), "'", "''") & "' "
                            dtNot = objBase.GetSQLQuery(strSql, Session("dbName"))
                            For Each sRow In dtNot.Rows
                                Dim dtNotExists As New DataTable
                                ' Every serial number entered must already exist in OSRI for the
                                ' same item, in any warehouse. The first missing one stops
                                ' validation.
                                strSql = "select serialNo From OSRI where itemcode ='" & MySqlHelper.EscapeString(drow("itemcd").ToString) & "' " & _
                                "       and serialNo ='" & MySqlHelper.EscapeString(sRow("serialNo").ToString) & "' "
                                dtNotExists = objBase.GetSQLQuery(strSql, Session("dbName"))
                                If dtNotExists.Rows.Count = 0 Then
                                    ShowPopupMessage("Serial no " & sRow("serialNo") & " does not exists for item " & drow("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                                    Return False
                                End If
                            Next

                        Else
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return False
                        End If
                    End If
                End If
            End If
        Next


        ' For drafts, an approvalStat of 1 on the header found by draftno blocks both saving and
        ' posting.
        If Session("stat") = "Draft" Then
            strSql = "select ifnull(approvalStat,0) as approvalStat From deliveryh where draftno='" & Session("transNo") & "' "
            dt = objBase.GetSQLQuery(strSql, Session("dbName"))
            For Each drow In dt.Rows
                If CDbl(drow("approvalStat")) = 1 Then
                    ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                    Return False
                End If
            Next
        End If


        Return True
    End Function

    ''' <summary>
    ''' Fills the entry fields from the first row found. The lookup starts from OSRI, so an item
    ''' with no OSRI rows is treated as unknown and the fields are cleared, while the quantity is
    ''' still set to 1.
    ''' </summary>
    Sub GetItem(mItemCode As String)

        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim objBase As New BasePage

        strSql = "SELECT  o.itemcode, " &
        "        i.itmnme, " &
        "        i.onhold, " &
        "        i.salesUom, " &
        "        o.`status`, " &
        "        i.invntitem, " &
        "        i.itmsgrpcod, " &
        "        i.itmsgrpnam, " &
        "        i.firmname FROM osri o Left Join item i on i.itmcode=o.itemcode where o.itemcode='" & MySqlHelper.EscapeString(Trim(mItemCode)) & "' "

        dt = objBase.GetSQLQuery(strSql, Session("dbName"))

        If dt.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
            txtUoM.Text = ""


        Else

            For Each drow In dt.Rows
                txtQty.Text = 1
                txtDescription.Text = drow("itmnme")
                txtUoM.Text = drow("salesUom")

                txtQty.Focus()
                Exit For
            Next
        End If

    End Sub

    ''' <summary>
    ''' Does the same lookup as GetItem but keyed by serial number, and it does not move focus to
    ''' the quantity box.
    ''' </summary>
    Sub GetItemBySerial(serialNo As String)
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim objBase As New BasePage

        strSql = "SELECT  o.itemcode, " &
        "        i.itmnme, " &
        "        i.onhold, " &
        "        i.salesUom, " &
        "        o.`status`, " &
        "        i.invntitem, " &
        "        i.itmsgrpcod, " &
        "        i.itmsgrpnam, " &
        "        i.firmname FROM osri o Left Join item i on i.itmcode=o.itemcode where o.serialNo='" & MySqlHelper.EscapeString(Trim(serialNo)) & "' "

        dt = objBase.GetSQLQuery(strSql, Session("dbName"))

        If dt.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
            txtUoM.Text = ""

        Else

            For Each drow In dt.Rows
                txtQty.Text = 1
                txtDescription.Text = drow("itmnme")
                txtUoM.Text = drow("salesUom")
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Takes the last six characters of every transNo in the session branch as a number, adds 1 to
    ''' the largest and pads the result to six digits. A branch whose highest number ends in 000041
    ''' gets DEL-&lt;branch&gt;-000042, and a branch with no deliveries gets 000001. PostDocument
    ''' repeats this calculation inside its transaction.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim lngID As Long = 0
        Dim objBase As New BasePage

        strSql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM deliveryh where brcode='" & Session("brcode") & "'"
        dt = objBase.GetSQLQuery(strSql, Session("dbName"))
        For Each drow In dt.Rows
            lngID = drow("MaxTrans")
            Exit For
        Next

        Return "DEL-" & Session("brcode") & "-" & (lngID + 1).ToString.PadLeft(6, "0"c)

    End Function



#End Region

End Class
