' Handles the posting, approval-request and save-as-draft buttons of the goods receipt purchase
' order page, all gated by ValidateFields. ValidateFields checks the header fields and then reads
' the receipt lines from the database, checking each managed line's batch quantities or serial
' numbers against its quantity. Posting then branches on the approval status shown in
' lblApprovalStatus: it may post directly, open the client-side approval popup, or require a file
' attachment first. The approval popup's button saves a draft, sends the notification and sets the
' label to Pending, which blocks later posting.
Imports System.Web.UI
Imports QCore.BaseFunctions
Imports QCore.QAccess
Imports VBDBHelper

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posting happens only when validation passes and the status label allows it. Any status text
    ''' other than the five handled here does nothing.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim GRPO As New BasePage

        If ValidateFields() = True Then

            ' An empty label or "For Edit" means no approval request is in progress. The module's
            ' approval rule for the session user then decides between posting now and asking for
            ' approval.
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then

                'Check if Needs Approval
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.GoodsReceiptPurchaseOrder, Session("dbName"), "") = True Then

                    ' The approval popup is opened in the browser; btnForApproval_Click continues
                    ' the flow once the user confirms with remarks.
                    txtApprovalRemarks.Focus()
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)

                Else
                    PostDocument(txtTransNo.Text)
                End If

            ElseIf lblApprovalStatus.Text = "Pending" Then
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")

            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")

            ElseIf lblApprovalStatus.Text = "Approved" Then

                ' An approved record still needs at least one row in fileattachment for this
                ' transaction number under the GRPO module before it can be posted.
                Dim SourceTable As New DataTable
                Dim GetFile As New BasePage
                Dim SourceQuery As String = ""

                'DECLARE AND INITIALIZE SQL COMMAND
                SourceQuery = "Select id From fileattachment " _
                        & "Where transNo = '" & SqlText(Trim(txtTransNo.Text)) & "' " _
                        & "And parentModule = 'GRPO' "
                SourceTable = GetFile.GetSQLQuery(SourceQuery, Session("dbName"))

                If SourceTable.Rows.Count > 0 Then
                    PostDocument(txtTransNo.Text)
                Else
                    ShowPopupMessage("You Dont have any File Attachment.", "Note")
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs from the approval popup opened by btnPost_Click, so the fields were already validated
    ''' there; this handler does not validate again.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click

        Dim DraftNo As String = ""

        ' A record not already in Draft state gets a fresh draft number. A draft keeps the number
        ' shown in txtTransNo. The number is fixed before SaveDraftDocument runs and is then
        ' passed to the notification.
        If Session("stat") <> "Draft" Then
            DraftNo = GenerateNewDraftNo()
        Else
            DraftNo = txtTransNo.Text
        End If

        ' The popup is hidden before the save, so it closes whatever the save or the notification
        ' returns.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        SaveDraftDocument()

        'Send Notification
        If QUserAccess.SendNotification(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.GoodsReceiptPurchaseOrder, DraftNo, txtApprovalRemarks.Text, Session("dbName")) = 0 Then

            ' A return value of 0 counts as success. Hiding Edit and showing "Pending" makes
            ' btnPost_Click refuse to post until the status changes.
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"

        Else
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        End If

    End Sub

    ''' <summary>
    ''' Drafts go through the same checks as posting, including the serial/batch checks and the
    ''' pending-approval check.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() = True Then
            SaveDraftDocument()
        End If
    End Sub

    ''' <summary>
    ''' Returns False at the first failed check after showing its popup message, so the user sees
    ''' one problem at a time. Checks run in order: pending list changes, header dates, supplier,
    ''' line items, serial/batch counts per line, and finally the draft approval state.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        ' Check if the changes to the list were applied
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        'Check if delivery date is blank
        If IsDate(txtDeliveryDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If

        'Check if document date is blank
        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        End If

        'Check if transaction date is blank
        If IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        'Check if date is a future date
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        'Check if delivery date is blank
        If IsDate(txtDeliveryDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If

        'Check if document date is blank
        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        End If

        'Check if date is a future date
        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        ' Check if vendor is selected
        If Trim(txtVendorCode.Text) = "" Then
            ' Both the supplier code and the supplier name must be non-blank.
            ShowPopupMessage("Please select a supplier.", "No Supplier Selected")
            Return False
        End If

        ' Check if vendor is selected
        If Trim(txtVendorName.Text) = "" Then
            ShowPopupMessage("Please select a supplier.", "No Supplier Selected")
            Return False
        End If

        Dim GR_PODetail As New DataTable

        Dim detailQuery As String = ""
        Dim GRPO As New BasePage


        ' Without a transaction number, the lines are the unsaved grpol rows with an empty transno
        ' for the session's branch and user. Otherwise the lines are taken by transaction number.
        ' The later serial queries use the same session value, so an empty value matches
        ' serialtrans rows whose transno is empty.
        If Session("grpotransNo") = "" Then
            ' The ifnull defaults make a line with no matching Item record count as NONE, so it
            ' skips the serial/batch checks. Lines with no BOM read as bomID '0', and lines with
            ' no units value divide by 1.
            detailQuery = "select p.serNo, " & _
                       "       p.grpolID, " & _
                       "       p.itemcd, " & _
                       "       p.itemnm, " & _
                       "       p.qty, " & _
                       "       ifnull(i.manageItemBy,'NONE') as manageItemBy, " & _
                       "       ifnull(i.bomID,'0') as bomID, " & _
                       "       ifnull(p.itemsperunit,'1') as itemsperunit, " & _
                       "       ifnull(p.bomClass,'') as bomClass " & _
                       "From grpol p " & _
                       "Left Join Item I on p.itemcd = I.itmcode " & _
                       "where p.transno='' " & _
                       "       and p.brcode='" & SqlText(Session("brcode")) & "'" & _
                       "       and p.usercd='" & SqlText(Session("usercd")) & "' " & _
                       "Order by p.dtAdded desc "
        Else
            detailQuery = "select p.serNo, " & _
                       "       p.grpolID, " & _
                       "       p.itemcd, " & _
                       "       p.itemnm, " & _
                       "       p.qty, " & _
                       "       ifnull(i.manageItemBy,'NONE') as manageItemBy, " & _
                       "       ifnull(i.bomID,'0') as bomID, " & _
                       "       ifnull(p.itemsperunit,'1') as itemsperunit, " & _
                       "       ifnull(p.bomClass,'') as bomClass " & _
                       "From grpol p " & _
                       "Left Join Item I on p.itemcd = I.itmcode " & _
                       "where p.transno='" & SqlText(Session("grpotransNo")) & "' "

        End If

        GR_PODetail = GRPO.GetSQLQuery(detailQuery, Session("dbName"))

        ' Check if there are items
        If GR_PODetail.Rows.Count = 0 Then
            ' An empty line list blocks both posting and saving as draft.
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        Else

            For Each GR_POdetail_row As DataRow In GR_PODetail.Rows

                'GET MANAGE ITEM BY
                If UCase(GR_POdetail_row("manageItemBy")) <> "NONE" And (GR_POdetail_row("bomID") = "0" Or (GR_POdetail_row("bomID") <> "0" And GR_POdetail_row("bomClass") = "RM")) Then

                    Dim manageSerial As New DataTable
                    Dim manageSerialCheck As New DataTable

                    If UCase(GR_POdetail_row("manageItemBy")) = "BATCH" Then

                        ' For batch items the active GRPO serialtrans quantities for this line,
                        ' item and user are summed and divided by items per unit. For example, a
                        ' line qty of 5 with 12 per unit needs batch quantities totalling 60; a
                        ' total of 48 gives 4 and fails.
                        detailQuery = "select  ( ifnull(sum(qty),0) /" & CDbl(GR_POdetail_row("itemsperunit")) & ") as serialCount " _
                                    & "From serialtrans p " _
                                    & "where p.transno='" & SqlText(Session("grpotransNo")) & "' " _
                                    & "       and p.isActive = '1' " _
                                    & "       and p.fromModule = 'GRPO' " _
                                    & "       and p.LID ='" & SqlText(GR_POdetail_row("grpolID")) & "' " _
                                    & "       and p.itemcode ='" & SqlText(GR_POdetail_row("itemcd")) & "' " _
                                    & "       and p.addedByUser='" & SqlText(Session("usercd")) & "' "

                        manageSerial = GRPO.GetSQLQuery(detailQuery, Session("dbName"))

                        ' An aggregate without GROUP BY returns one row even when nothing matches.
                        ' With no matches, ifnull turns the sum into 0, so an empty batch list
                        ' reaches the zero-count message inside the loop.
                        If manageSerial.Rows.Count > 0 Then

                            For Each row As DataRow In manageSerial.Rows

                                'check serial count if equal to qty
                                If CDbl(row("serialCount")) = 0 Then
                                    ShowPopupMessage("Please enter a serial/batch no for item <strong>" & Replace(GR_POdetail_row("itemnm"), "'", "") & "</strong>.", "No serial/batch no found!")
                                    Return False
                                Else
                                    If CDbl(row("serialCount")) <> CDbl(GR_POdetail_row("qty")) Then
                                        ShowPopupMessage("The serial/batch no entered is not equal to the qty of item <strong>" & Replace(GR_POdetail_row("itemnm"), "'", "") & "</strong>.", "Serial/batch no not equal to item qty")
                                        Return False
                                    End If
                                End If

                            Next
                        Else
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return False
                        End If

                    Else
                        ' Serial-managed items count serial numbers instead of summing quantities.
                        ' With 2 items per unit and a line qty of 3, six serial rows give 3 and
                        ' pass.
                        detailQuery = "select  ( ifnull(count(serialNo),0) /" & CDbl(GR_POdetail_row("itemsperunit")) & ") as serialCount " _
                                    & "From serialtrans p " _
                                    & "where p.transno='" & SqlText(Session("grpotransNo")) & "' " _
                                    & "       and p.isActive = '1' " _
                                    & "       and p.fromModule = 'GRPO' " _
                                    & "       and p.LID ='" & SqlText(GR_POdetail_row("grpolID")) & "' " _
                                    & "       and p.itemcode ='" & SqlText(GR_POdetail_row("itemcd")) & "' " _
                                    & "       and p.addedByUser='" & SqlText(Session("usercd")) & "' "

                        manageSerial = GRPO.GetSQLQuery(detailQuery, Session("dbName"))

                        If manageSerial.Rows.Count > 0 Then
                            Dim manageSerialrow As DataRow

                            'check serial count if equal to qty
                            For Each manageSerialrow In manageSerial.Rows
                                ' Zero means no serials were entered. Any other mismatch with the
                                ' line qty is reported separately, so over-entry and under-entry
                                ' both fail.
                                If CDbl(manageSerialrow("serialCount")) = 0 Then
                                    ShowPopupMessage("Please enter a serial/batch no for item <strong>" & Replace(GR_POdetail_row("itemnm"), "'", "") & "</strong>.", "No serial/batch no found!")
                                    Return False
                                Else
                                    If CDbl(manageSerialrow("serialCount")) <> CDbl(GR_POdetail_row("qty")) Then
                                        ShowPopupMessage("The serial/batch no entered is not equal to the qty of item <strong>" & Replace(GR_POdetail_row("itemnm"), "'", "") & "</strong>.", "Serial/batch no not equal to item qty")
                                        Return False
                                    End If
                                End If
                            Next

                            'check serial number if already exist
                            detailQuery = "select itemCode, serialNo " _
                                    & "From serialtrans p " _
                                    & "where p.transno='" & SqlText(Session("grpotransNo")) & "' " _
                                    & "       and p.isActive = '1' " _
                                    & "       and p.fromModule = 'GRPO' " _
                                    & "       and p.LID ='" & SqlText(GR_POdetail_row("grpolID")) & "' " _
                                    & "       and p.itemcode ='" & SqlText(GR_POdetail_row("itemcd")) & "' " _
                                    & "       and p.addedByUser='" & SqlText(Session("usercd")) & "' "

                            manageSerialCheck = GRPO.GetSQLQuery(detailQuery, Session("dbName"))

                            For Each checkrow In manageSerialCheck.Rows
                                Dim serialCheck As New DataTable

                                detailQuery = "select serialNo " _
                                            & "From OSRI where itemcode ='" & SqlText(GR_POdetail_row("itemcd")) & "' " _
                                            & "       and serialNo ='" & SqlText(checkrow("serialNo")) & "' " _
                                            & "       and status=0 "
                                ' A matching OSRI row with status 0 blocks the whole validation.
                                ' The message names the first duplicate serial found.
                                serialCheck = GRPO.GetSQLQuery(detailQuery, Session("dbName"))

                                If serialCheck.Rows.Count > 0 Then
                                    ShowPopupMessage("Serial no " & checkrow("serialNo") & " already exists for item " & GR_POdetail_row("itemnm"), "Serial no already exists")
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

            ' Only a record in Draft state is checked against grpoh by draft number. A missing
            ' approvalStat reads as 0, and any header row with approvalStat 1 blocks posting or
            ' saving.
            If Session("stat") = "Draft" Then
                detailQuery = "select ifnull(approvalStat,0) as approvalStat From grpoh where draftno='" & SqlText(Session("grpotransNo")) & "' "
                GR_PODetail = GRPO.GetSQLQuery(detailQuery, Session("dbName"))

                For Each chk_row As DataRow In GR_PODetail.Rows
                    If CDbl(chk_row("approvalStat")) = 1 Then
                        ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                        Return False
                    End If
                Next

            End If

            ' True is reached only when every line passed its checks and no draft header row had
            ' approvalStat 1.
            Return True
        End If

    End Function

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Convert.ToString turns Nothing or any session/row value into text before MySQL escaping, so
    ''' callers can pass objects directly into the quoted query fragments.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

End Class
