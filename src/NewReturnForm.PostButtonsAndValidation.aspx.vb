' Handles the post, save-as-draft and send-for-approval buttons of a return form, and holds the
' validation that both posting and draft saving must pass first. Validation reads the form's
' controls, then queries the return lines and their serial or batch entries from the database
' named by Session("dbName"), stopping with a popup at the first problem. The text of
' lblApprovalStatus serves as the approval state: a post goes straight to PostDocument, asks for
' approval remarks through a client script, or is refused. Sending for approval sets that label to
' Pending, which blocks later posts. The Session keys usercd, brcode, transNo and stat identify
' the user, branch, current document and its stage across all handlers.
Imports System.Web.UI
Imports Newtonsoft.Json
Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posting happens only after ValidateFields passes; what follows depends solely on the
    ''' approval label's text.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() Then
            ' A blank label or For Edit means no approval has been settled yet; any label text
            ' other than the five values tested leaves the click with no effect.
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                ' When the user's rights require approval for the Returning module, nothing is
                ' posted here; the browser's ShowForApproval script opens the remarks entry and
                ' focus is put on it.
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.Returning, Session("dbName"), "") Then
                    txtApprovalRemarks.Focus()
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(System.Web.UI.Page), "Popup", "ShowForApproval();", True)
                Else
                    PostDocument(txtTransNo.Text)
                End If
            ElseIf lblApprovalStatus.Text = "Pending" Then
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then
                PostDocument(txtTransNo.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure shows a single popup and returns False, so
    ''' the user sees one problem at a time; both posting and draft saving depend on it.
    ''' </summary>
    Function ValidateFields() As Boolean


        ' An enabled Apply Changes button means grid edits not yet applied, so the lines read from
        ' returnl below could differ from what is on screen.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        If IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff counts days from the entered date to today, so a future date gives a negative
        ' value: a transaction date of tomorrow yields -1 and is refused, while today yields 0 and
        ' passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        ' The delivery date is only checked for being a date; unlike the other two dates, it may
        ' lie in the future.
        If IsDate(txtDeliveryDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If

        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        End If

        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        ' The code and the name must both be non-blank after trimming; either one missing gives
        ' the same message.
        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If

        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If

        If cboReturnType.SelectedValue = "" Then
            ShowPopupMessage("Please select return type.", "No Return Type Selected")
            Return False
        End If

        Dim dt As New DataTable
        Dim SQL As String = ""
        Dim B As New BasePage

        ' A document not yet saved has lines with an empty transNo, so those lines are told apart
        ' by branch and user instead.
        If Session("transNo") = "" Then
        SQL = "SELECT * 
                     FROM returnl 
                     WHERE transNo = ''
                     AND brcode = '" & Replace(Session("brcode"), "'", "''") & "'
                     AND usercd = '" & Replace(Session("usercd"), "'", "''") & "'
                     AND basedTransNo IS NULL "
        Else
            SQL = "SELECT * 
                     FROM returnl 
                     WHERE transNo = '" & Replace(Session("transNo"), "'", "''") & "'
                     AND basedTransNo IS NULL "
        End If
        dt = B.GetSQLQuery(SQL, Session("dbName"))

        ' Lines of this document that have no basedTransNo mean the return is not
        ' tied to a delivery, so ReschedDel is refused.
        If dt.Rows.Count > 0 And cboReturnType.SelectedValue = "ReschedDel" Then
            ShowPopupMessage("Re-scheduling of delivery is only applicable if this is linked to a delivery document.", "Invalid Return Parameter")
            Return False
        End If

        If Session("transNo") = "" Then
            ' The left join keeps lines whose item is not in Item, and the IFNULL defaults treat
            ' them as untracked (NONE), non-BOM ('0'), one item per unit, with no BOM class and no
            ' source document.
            SQL = "select p.dellID,        p.serNo,        p.itemcd,        p.itemnm,        p.qty,        ifnull(i.manageItemBy,'NONE') as manageItemBy,        ifnull(i.bomID,'0') as bomID,        ifnull(p.itemsperunit,'1') as itemsperunit,        ifnull(p.bomClass,'') as bomClass,        IFNULL(p.basedTransNo, '') AS basedTransNo From returnl  p Left Join Item I on p.itemcd = I.itmcode where transno=''        and brcode='" & Replace(Session("brcode"), "'", "''") & "'" &
        "       and usercd='" & Replace(Session("usercd"), "'", "''") & "'"
        Else
            SQL = "select p.dellID,        p.serNo,        p.itemcd,        p.itemnm,        p.qty,        ifnull(i.manageItemBy,'NONE') as manageItemBy,        ifnull(i.bomID,'0') as bomID,        ifnull(p.itemsperunit,'1') as itemsperunit,        ifnull(p.bomClass,'') as bomClass,        IFNULL(p.basedTransNo, '') AS basedTransNo From returnl  p Left Join Item I on p.itemcd = I.itmcode where transno='" & Replace(Session("transNo"), "'", "''") & "' "
        End If

        dt = B.GetSQLQuery(SQL, Session("dbName"))

        ' An empty list stops validation here, so the serial checks below always see at least one
        ' line.
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        Else
            For Each row In dt.Rows
                ' Only tracked items are checked, and of BOM items only lines of class RM; other
                ' BOM lines need no serial or batch entries.
                If UCase(row("manageItemBy")) <> "NONE" And (row("bomID") = "0" Or (row("bomID") <> "0" And row("bomClass") = "RM")) Then
                    Dim dt2 As New DataTable
                    Dim dt3 As New DataTable
                    If UCase(row("manageItemBy")) = "BATCH" Then
                        ' For batch items the batch quantities are summed, not counted, over
                        ' active RETURN entries tied to this line through LID = dellID; the
                        ' aggregate returns a row even when no entries match, with a sum of 0.
                        SQL = "select  ( ifnull(sum(qty),0) /1) as serialCount From serialtrans p where p.transno='" & Replace(Session("transNo"), "'", "''") & "' " &
                            "       and p.isActive = '1' " &
                            "       and p.fromModule = 'RETURN' " &
                            "       and p.itemcode ='" & Replace(row("itemcd"), "'", "''") & "' " &
                            "       and p.LID ='" & Replace(row("dellID"), "'", "''") & "' "

                        dt2 = B.GetSQLQuery(SQL, Session("dbName"))

                        If dt2.Rows.Count > 0 Then
                            For Each row2 In dt2.Rows
                                If CDbl(row2("serialCount")) = 0 Then
                                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                    Return False
                                ElseIf CDbl(row2("serialCount")) <> CDbl(row("qty")) * CDbl(row("Itemsperunit")) Then
                                    ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                    Return False
                                End If
                            Next

                            '20220407 - Added additional check to make sure that Return form will NOT allow creation of new serial/batch no
                            If Session("Q_ReturnAllowSerialWithNoHistory") = "N" Then
                                ' This runs only when Q_ReturnAllowSerialWithNoHistory is N; each
                                ' batch number entered for the line is then looked up in OSRI for
                                ' the same item.
                                SQL = "select itemCode, serialNo From serialtrans p where p.transno='" & Replace(Session("transNo"), "'", "''") & "' " &
                                    "       and p.isActive = '1' " &
                                    "       and p.fromModule = 'RETURN' " &
                                    "       and p.itemcode ='" & Replace(row("itemcd"), "'", "''") & "' " &
                                    "       and p.LID ='" & Replace(row("dellID"), "'", "''") & "' "
                                dt3 = B.GetSQLQuery(SQL, Session("dbName"))

                                For Each row3 In dt3.Rows
                                    Dim dt4 As New DataTable

                                    SQL = "select serialNo From OSRI where itemcode ='" & Replace(row("itemcd"), "'", "''") & "'        and serialNo ='" &
                                                                    Replace(row3("serialNo"), "'", "''") & "' "

                                    dt4 = B.GetSQLQuery(SQL, Session("dbName"))

                                    ' A missing batch is refused only on lines with a
                                    ' basedTransNo; lines not based on another document may carry
                                    ' batch numbers absent from OSRI.
                                    If dt4.Rows.Count = 0 And row("basedTransNo") <> "" Then
                                        ShowPopupMessage("Batch no " & row3("serialNo") & " does not exist for item " & row("itemnm") & ". Kindly double check if this is correct.", "Batch no does not exists")
                                        Return False
                                    End If
                                Next
                            End If
                        Else
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return False
                        End If
                    Else
                        ' For other tracked items each serial row counts once, and the count is
                        ' divided by itemsperunit: 24 serials with itemsperunit 12 give 2, which
                        ' must equal qty 2.
                        SQL = "select  ( ifnull(count(serialNo),0) /" & CDbl(row("itemsperunit")) & ") as serialCount From serialtrans p where p.transno='" & Replace(Trim(Session("transNo")), "'", "''") & "' " &
                            "       and p.isActive = '1' " &
                            "       and p.fromModule = 'RETURN' " &
                            "       and p.itemcode ='" & Replace(row("itemcd"), "'", "''") & "' " &
                            "       and p.LID ='" & Replace(row("dellID"), "'", "''") & "' "

                        dt2 = B.GetSQLQuery(SQL, Session("dbName"))

                        If dt2.Rows.Count > 0 Then
                            For Each row2 In dt2.Rows
                                If CDbl(row2("serialCount")) = 0 Then
                                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                    Return False
                                ElseIf CDbl(row2("serialCount")) <> CDbl(row("qty")) Then
                                    ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                    Return False
                                End If
                            Next

                            ' Unlike the batch path, this OSRI lookup of each entered serial does
                            ' not depend on the Q_ReturnAllowSerialWithNoHistory setting.
                            SQL = "select itemCode, serialNo From serialtrans p where p.transno='" & Replace(Trim(Session("transNo")), "'", "''") & "' " &
                                "       and p.isActive = '1' " &
                                "       and p.fromModule = 'RETURN' " &
                                "       and p.itemcode ='" & Replace(row("itemcd"), "'", "''") & "' " &
                                "       and p.LID ='" & Replace(row("dellID"), "'", "''") & "' "

                            dt3 = B.GetSQLQuery(SQL, Session("dbName"))

                            For Each row3 In dt3.Rows
                                Dim dt4 As New DataTable

                                SQL = "select serialNo From OSRI where itemcode ='" & Replace(row("itemcd"), "'", "''") & "'        and serialNo ='" &
                                                                    Replace(row3("serialNo"), "'", "''") & "' "

                                dt4 = B.GetSQLQuery(SQL, Session("dbName"))

                                ' As with batches, only lines with a basedTransNo are refused when
                                ' a serial number is missing from OSRI.
                                If dt4.Rows.Count = 0 And row("basedTransNo") <> "" Then
                                    ShowPopupMessage("Serial no " & row3("serialNo") & " does not exist for item " & row("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                                    Return False
                                End If
                            Next
                        Else
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return False
                        End If
                    End If
                End If
            Next
        End If

        ' A draft whose returnh row has approvalStat 1 has a pending approval request; a missing
        ' status reads as 0 and passes.
        If Session("stat") = "Draft" Then
            SQL = "select ifnull(approvalStat,0) as approvalStat From returnh where draftno = '" & Replace(Session("transNo"), "'", "''") & "' "

            dt = B.GetSQLQuery(SQL, Session("dbName"))

            For Each dr In dt.Rows
                If CDbl(dr("approvalStat")) = 1 Then
                    ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Saves the document as a draft and sends an approval notification for it; a nonzero result
    ''' from SendNotification counts as failure.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim transNo As String = ""

        ' A document that is not yet a draft gets its number from GenerateNewDraftNo before
        ' SaveDraftDocument runs, and that number is the one sent with the notification.
        If Session("stat") <> "Draft" Then
            transNo = GenerateNewDraftNo()
        Else
            transNo = txtTransNo.Text
        End If

        ' The remarks popup is hidden before saving, so it closes whether or not the notification
        ' later fails.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(System.Web.UI.Page), "Popup", "HideForApproval();", True)
        SaveDraftDocument()

        ' On failure the draft saved above is kept, but the label is not set to Pending.
        If QUserAccess.SendNotification(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.Returning, transNo, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
            Exit Sub
        Else
            ' Setting the label to Pending makes any later btnPost_Click refuse to post.
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If

    End Sub

    ''' <summary>
    ''' Saving a draft requires the full set of posting checks, including those on serial and batch
    ''' entries.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() Then
            SaveDraftDocument()
        End If
    End Sub

End Class
