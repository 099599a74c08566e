' Handles the credit memo page's Post, For Approval and Save as Draft buttons, and holds the
' checks that must pass before a document is saved or posted. Posting and saving both run
' ValidateFields first. Posting then branches on the approval status label: it opens the approval
' popup, refuses with a message, or calls PostDocument. ValidateFields checks the header fields,
' then loads the line items and, for each serial- or batch-managed line, compares the serialtrans
' records against the line quantity and, in some cases, against OSRI. GenerateNewTransNo builds
' the next branch-scoped number from the highest numeric suffix already stored, and relies on the
' session values for branch, user, database and transaction number being set.
Imports System.Data
Imports QCore.QFields
Imports QCore.QFunctions
Imports QCore.QListItem
Imports QCore.QCrystal
Imports QCore.QSession
Imports QCore.QForm
Imports QCore.QAutoNum
Imports QCore.QColor
Imports QCore.QString
Imports QCore.QValidation
Imports QCore.QModuleAccess
Imports QCore.QAccess
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    '----------------------------------------------------------------------------
    '   METHOD: TO FINALIZE POST DOCUMENT!
    '----------------------------------------------------------------------------
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        ' ValidateFields shows its own popup on every failure, so a False result simply ends the
        ' click with nothing else done.
        If ValidateFields() = True Then

            ' An empty status or "For Edit" means the record has not entered approval yet, so the
            ' code must decide whether this user needs to request one.
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then 'Model for Approval
                ' When the user's access to the ARCM module requires approval, posting is
                ' deferred: the popup is opened, and the request itself is sent later by
                ' btnForApproval_Click.
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), UserAccess.QObjModules.ARCM, Session("dbName"), "") = True Then

                    ' Focus moves to the remarks box because its text becomes the message sent
                    ' with the approval request.
                    txtApprovalRemarks.Focus()
                    ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowForApproval();", True)

                Else
                    ' No approval is required, so the document posts straight away under its
                    ' current transaction number.
                    PostDocument(txtTransNo.Text)
                End If

            ElseIf lblApprovalStatus.Text = "Pending" Then
                ' A pending request blocks posting until it is resolved. The status is set to
                ' Pending by btnForApproval_Click.
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")

            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")

            ElseIf lblApprovalStatus.Text = "Approved" Then
                ' An approved record posts without asking for approval again. A status text
                ' matching none of these branches leaves the click with no effect beyond
                ' validation.
                PostDocument(txtTransNo.Text)
            End If

        End If
    End Sub

    '----------------------------------------------------------------------------
    '   METHOD: TO FOR APPROVAL SELECTED!
    '----------------------------------------------------------------------------
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click

        Dim transno As String = ""
        ' A record that is not yet a draft gets a new draft number here, while an existing draft
        ' keeps its number. This number is what the notification refers to.
        If Session("stat") <> "Draft" Then
            transno = GenerateNewDraftNo()
        Else
            transno = txtTransNo.Text
        End If

        ' Closes the approval popup on the client before the save runs.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "HideForApproval();", True)
        ' The draft is saved before the notification is sent, so the request refers to a stored
        ' record.
        SaveDraftDocument()

        ' A nonzero return from SendNotification is treated as failure and zero as success.
        If QUserAccess.SendNotification(Session("usercd"), UserAccess.QObjModules.ARCM, _
            transno, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then

            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            ' On success, Edit is hidden and the status becomes Pending, so a later Post click is
            ' refused by btnPost_Click.
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub


    '----------------------------------------------------------------------------
    '   METHOD: TO VALIDATE INPUT OF USER BEFORE POSTING OR SAVING A DOCUMENT.
    '----------------------------------------------------------------------------
    Public Function ValidateFields() As Boolean
        ' The checks run in order and stop at the first failure, showing exactly one popup. An
        ' enabled Apply Changes button means edited lines have not yet been committed.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        ElseIf Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        ElseIf Not IsDate(txtDeliveryDate.Text) Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        ElseIf Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False

        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        ElseIf Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No customer Selected")
            Return False
        ElseIf Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No customer Selected")
            Return False
        ElseIf IsNumeric(txtTotalPaymentDue.Text) = False Then
            ShowPopupMessage("Please enter an item.", "No Item")
            Return False
        Else
            Dim oTrans As New DataTable
            Dim strsql As String = ""
            Dim oDBEngine As New BasePage

            ' An empty session transNo means an unsaved document. Its lines are stored with an
            ' empty transno and are told apart by branch and user.
            If ((Session("transNo") = "")) Then
                strsql = "select p.invlID, " & _
                            "       p.serNo, " & _
                            "       p.itemcd, " & _
                            "       p.itemnm, " & _
                            "       p.qty, " & _
                            "       ifnull(i.manageItemBy,'NONE') as manageItemBy, " & _
                            "       ifnull(i.bomID,'0') as bomID, " & _
                            "       ifnull(p.itemsperunit,'1') as itemsperunit, " & _
                            "       ifnull(p.bomClass,'') as bomClass" & _
                            " From arcreditmemol  p" & _
                            " Left Join Item I on p.itemcd = I.itmcode" & _
                            " where transno='' " & _
                            "       and brcode='" & Replace(CStr(Session("brcode")), "'", "''") & "'" & _
                            "       and usercd='" & Replace(CStr(Session("usercd")), "'", "''") & "'"
            Else
                ' For a saved document, the lines are selected by transaction number alone.
                strsql = "select p.invlID, " & _
                          "       p.serNo, " & _
                          "       p.itemcd, " & _
                          "       p.itemnm, " & _
                          "       p.qty, " & _
                          "       ifnull(i.manageItemBy,'NONE') as manageItemBy, " & _
                          "       ifnull(i.bomID,'0') as bomID, " & _
                          "       ifnull(p.itemsperunit,'1') as itemsperunit, " & _
                          "       ifnull(p.bomClass,'') as bomClass" & _
                          " From arcreditmemol  p" & _
                          " Left Join Item I on p.itemcd = I.itmcode" & _
                          " where transno='" & Replace(CStr(Session("transNo")), "'", "''") & "' "
            End If

            oTrans = oDBEngine.GetSQLQuery(strsql, Session("dbName"))

            ' At least one line must exist before the serial and batch checks run.
            If oTrans.Rows.Count = 0 Then
                ShowPopupMessage("Please add an item first before posting.", "No Item found!")
                Return False
            Else
                For Each otransRow In oTrans.Rows

                    ' Only items managed by batch or serial are checked, and among BOM items only
                    ' rows with bomClass "RM". The ifnull defaults make items missing from Item
                    ' count as 'NONE', so they are skipped.
                    If UCase(otransRow("manageItemBy")) <> "NONE" And (otransRow("bomID") = "0" Or (otransRow("bomID") <> "0" And otransRow("bomClass") = "RM")) Then

                        Dim oBatch As New DataTable
                        Dim oBatchMaster As New DataTable

                        ' Batch items compare the summed quantity recorded in serialtrans, while
                        ' serial items compare the number of serial rows.
                        If UCase(otransRow("manageItemBy")) = "BATCH" Then

                            ' The summed batch quantity is divided by itemsperunit to give units.
                            ' For example, batches totalling 24 with 12 per unit give 2, which
                            ' matches a line qty of 2.
                            strsql = "select  ( ifnull(sum(qty),0) /" & CDbl(otransRow("itemsperunit")) & ") as serialCount " & _
                                     "From serialtrans p where p.transno='" & Replace(CStr(Session("transNo")), "'", "''") & "' " & _
                                     "       and p.isActive = '1' " & _
                                     "       and p.fromModule = 'ARCM' " & _
                                     "       and p.itemcode ='" & Replace(otransRow("itemcd"), "'", "''") & "' " & _
                                     "       and p.LID ='" & Replace(otransRow("invlID"), "'", "''") & "' "

                            oBatch = oDBEngine.GetSQLQuery(strsql, Session("dbName"))
                            If oBatch.Rows.Count > 0 Then
                                For Each row In oBatch.Rows
                                    ' The aggregate query yields a single row; a count of zero
                                    ' means no batch has been entered for this line.
                                    If CDbl(row("serialCount")) = 0 Then
                                        ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                        Return False
                                    ElseIf CDbl(row("serialCount")) <> CDbl(otransRow("qty")) Then
                                        ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                        Return False
                                    End If
                                Next

                                ' Only when this session setting is "N" must each batch number
                                ' already exist in OSRI for the item. Any other value skips the
                                ' lookup.
                                If Session("Q_ReturnAllowSerialWithNoHistory") = "N" Then
                                    strsql = "select itemCode, serialNo From serialtrans p where p.transno='" & Replace(CStr(Session("transNo")), "'", "''") & "' " & _
                                           "       and p.isActive = '1' " & _
                                           "       and p.fromModule = 'ARCM' " & _
                                           "       and p.itemcode ='" & Replace(otransRow("itemcd"), "'", "''") & "' " & _
                                           "       and p.LID ='" & Replace(otransRow("invlID"), "'", "''") & "' "


                                    oBatchMaster = oDBEngine.GetSQLQuery(strsql, Session("dbName"))
                                    For Each row In oBatchMaster.Rows
                                        Dim orecord As New DataTable


                                        ' Each batch number is looked up in OSRI for this same
                                        ' item code, and the first one missing stops validation.
                                        strsql = "select serialNo From OSRI where itemcode ='" & Replace(otransRow("itemcd"), "'", "''") & "' " & _
                                                 "       and serialNo ='" & Replace(CStr(row("serialNo")), "'", "''") & "' "
                                        orecord = oDBEngine.GetSQLQuery(strsql, Session("dbName"))
                                        If orecord.Rows.Count = 0 Then
                                            ShowPopupMessage("Batch no " & row("serialNo") & " does not exist for item " & otransRow("itemnm") & ". Kindly double check if this is correct.", "Batch no does not exists")
                                            Return False
                                        End If
                                    Next

                                End If
                            Else
                                ' This covers an aggregate query that returned no rows at all; it
                                ' is reported the same way as a zero count.
                                ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                Return False
                            End If

                        Else

                            ' Each serialtrans row is one serial, so the row count divided by
                            ' itemsperunit gives units. For example, 6 serials with 3 per unit
                            ' give 2.
                            strsql = "select  ( ifnull(count(serialNo),0) /" & CDbl(otransRow("itemsperunit")) & ") as serialCount " & _
                                     "From serialtrans p where p.transno='" & Replace(CStr(Session("transNo")), "'", "''") & "' " & _
                                     "       and p.isActive = '1' " & _
                                     "       and p.fromModule = 'ARCM' " & _
                                     "       and p.itemcode ='" & Replace(otransRow("itemcd"), "'", "''") & "' " & _
                                     "       and p.LID ='" & Replace(otransRow("invlID"), "'", "''") & "' "

                            oBatch = oDBEngine.GetSQLQuery(strsql, Session("dbName"))
                            If oBatch.Rows.Count > 0 Then
                                For Each row In oBatch.Rows
                                    If CDbl(row("serialCount")) = 0 Then
                                        ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                        Return False
                                    ElseIf CDbl(row("serialCount")) <> CDbl(otransRow("qty")) Then
                                        ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                        Return False
                                    End If
                                Next

                                ' Unlike the batch path, the OSRI existence check for serial
                                ' numbers runs regardless of the Q_ReturnAllowSerialWithNoHistory
                                ' setting.
                                strsql = "select itemCode, serialNo From serialtrans p where p.transno='" & Replace(CStr(Session("transNo")), "'", "''") & "' " & _
                                           "       and p.isActive = '1' " & _
                                           "       and p.fromModule = 'ARCM' " & _
                                           "       and p.itemcode ='" & Replace(otransRow("itemcd"), "'", "''") & "' " & _
                                           "       and p.LID ='" & Replace(otransRow("invlID"), "'", "''") & "' "


                                oBatchMaster = oDBEngine.GetSQLQuery(strsql, Session("dbName"))
                                For Each row In oBatchMaster.Rows
                                    Dim orecord As New DataTable


                                    strsql = "select serialNo From OSRI where itemcode ='" & Replace(otransRow("itemcd"), "'", "''") & "' " & _
                                             "       and serialNo ='" & Replace(CStr(row("serialNo")), "'", "''") & "' "
                                    orecord = oDBEngine.GetSQLQuery(strsql, Session("dbName"))
                                    If orecord.Rows.Count = 0 Then
                                        ' The first serial missing from OSRI for the item stops
                                        ' validation and names the serial and the item in the
                                        ' popup.
                                        ShowPopupMessage("Serial no " & row("serialNo") & " does not exist for item " & otransRow("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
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

        End If

        ' Every header failure returns earlier, so this is reached only after all line items have
        ' passed their checks.
        Return True
    End Function

    '----------------------------------------------------------------------------
    '   METHOD: TO SAVE DRAFT DOCUMENT!
    '----------------------------------------------------------------------------
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        ' A draft is saved only when every check passes, the same gate that posting uses.
        If ValidateFields() = True Then
            SaveDraftDocument()
        End If
    End Sub

    ''' <summary>
    ''' Returns the next credit memo number for the session branch by taking the highest numeric
    ''' value of the last six characters of existing transNo values in arcreditmemoh and adding one.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim oTrans As New DataTable
        Dim strsql As String = ""
        Dim maxValue As Int64 = 0
        Dim oDBEngine As New BasePage

        ' Casting to unsigned makes the maximum numeric rather than textual. The ifnull gives 0
        ' when the branch has no records, so the first number ends in 000001.
        strsql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM arcreditmemoh where brcode='" & Replace(CStr(Session("brcode")), "'", "''") & "' "
        oTrans = oDBEngine.GetSQLQuery(strsql, Session("dbName"))

        ' The aggregate query returns one row, so only its first row is read.
        For Each otransRow In oTrans.Rows
            maxValue = CLng(otransRow("MaxTrans"))
            Exit For
        Next

        ' For example, brcode "01" with a current maximum of 41 gives "ARCM-01-000042". PadLeft
        ' only adds zeros, so values above 999999 produce more than six digits.
        Return "ARCM-" & Session("brcode") & "-" & (maxValue + 1).ToString.PadLeft(6, "0")

    End Function

End Class
