' Handles the post, send-for-approval and save-as-draft buttons of the AP credit memo form, and
' the checks that gate them. Posting and draft saving both run ValidateFields first.
' ValidateFields stops at the first failed header check, then walks the memo's lines in the
' database and requires matching serial or batch entries for tracked items. Posting is then routed
' by the status shown in lblApprovalStatus: it opens the approval popup, blocks with a message, or
' calls PostDocument. The approval button saves the draft and sends a notification, and on success
' it switches the status label to Pending. Every SQL statement is built by string concatenation,
' with session and row values passed through EscapeSqlText.
Imports System.Data
Imports System.Web.UI
Imports MySql.Data.MySqlClient
Imports QCore.QFunctions
Imports QCore.QAccess
Imports BeldeTix.BasePage

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Nothing happens when validation fails, because ValidateFields has already shown its own
    ''' message. An empty status or For Edit means the record is not in an approval cycle, so the
    ''' user's approval requirement decides between the approval popup and posting at once. Any
    ''' status other than the five tested leaves the click without effect.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() = True Then
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                ' When approval is needed, the remarks box is focused and ShowForApproval is
                ' registered to run on the client. The request itself goes out later from
                ' btnForApproval_Click, which reads txtApprovalRemarks.
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), UserAccess.QObjModules.APCreditMemo, Session("dbName"), "") = True Then 'Check if user has approval for AP Credit Memo
                    txtApprovalRemarks.Focus()
                    ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    PostDocument(txtTransNo.Text)
                End If
            ElseIf lblApprovalStatus.Text = "Pending" Then
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then
                ' An approved record skips the approval-requirement check and posts directly.
                PostDocument(txtTransNo.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A record whose session status is not Draft gets a fresh number from GenerateNewDraftNo, and
    ''' that number, not the text box value, is what the notification carries. A draft keeps its
    ''' current transaction number.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim newTransNo As String = ""
        If Session("stat") <> "Draft" Then
            newTransNo = GenerateNewDraftNo()
        Else
            newTransNo = txtTransNo.Text
        End If

        ' The popup is hidden before saving, so it closes whether or not the notification
        ' succeeds.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "HideForApproval();", True)

        SaveDraftDocument()
        ' SendNotification signals success with zero. Any other return leaves the edit button and
        ' status label as they were.
        If QUserAccess.SendNotification(Session("usercd"), UserAccess.QObjModules.APCreditMemo, newTransNo, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else 'Success
            ' Hiding Edit and showing Pending makes a later post click stop with the
            ' ongoing-approval message.
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If

    End Sub

    ''' <summary>
    ''' Draft saving is held to the same checks as posting, including the serial and batch checks.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() = True Then
            SaveDraftDocument()
        End If
    End Sub

    ''' <summary>
    ''' Runs its checks in a fixed order and stops at the first failure, showing one popup and
    ''' returning False. True comes back only when every header check passes and every line passes
    ''' its tracking checks.
    ''' </summary>
    Function ValidateFields() As Boolean
        ' An enabled Apply Changes button means line edits on the page have not been applied yet,
        ' so the lines read from the database below may not match the page.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        ElseIf IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now().Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        ElseIf IsDate(txtDeliveryDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        ElseIf IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now().Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        ElseIf Trim(txtVendorCode.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No vendor Selected")
            Return False
        ElseIf Trim(txtVendorName.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No vendor Selected")
            Return False
        Else
            Dim dt As New DataTable
            Dim sql As String = ""
            Dim base As New BasePage
            ' An empty session transaction number means the memo has not been saved, so its lines
            ' are those with a blank transno for this branch and user. Otherwise lines are read by
            ' transaction number alone. The ifnull defaults make an unmatched item count as NONE
            ' with bomID 0, itemsperunit 1 and no BOM class, so such lines need no serials.
            If Session("transNo") = "" Then
                sql = "select p.id," & _
                      "        p.serNo," & _
                      "        p.itemcd," & _
                      "        p.itemnm," & _
                      "        p.qty," & _
                      "        ifnull(i.manageItemBy,'NONE') as manageItemBy," & _
                      "        ifnull(i.bomID,'0') as bomID," & _
                      "        ifnull(p.itemsperunit,'1') as itemsperunit," & _
                      "        ifnull(p.bomClass,'') as bomClass " & _
                      "From apcreditmemol  p " & _
                      "Left outer Join Item I on p.itemcd = I.itmcode " & _
                      "where transno='' " & _
                      "       and brcode='" & EscapeSqlText(Session("brcode")) & "'" & _
                      "       and usercd='" & EscapeSqlText(Session("usercd")) & "'"
            Else
                sql = "select p.id," & _
                      "        p.serNo," & _
                      "        p.itemcd," & _
                      "        p.itemnm," & _
                      "        p.qty," & _
                      "        ifnull(i.manageItemBy,'NONE') as manageItemBy," & _
                      "        ifnull(i.bomID,'0') as bomID," & _
                      "        ifnull(p.itemsperunit,'1') as itemsperunit," & _
                      "        ifnull(p.bomClass,'') as bomClass " & _
                      "From apcreditmemol  p " & _
                      "Left outer Join Item I on p.itemcd = I.itmcode " & _
                      "where transno='" & EscapeSqlText(Session("transNo")) & "' "
            End If

            dt = base.GetSQLQuery(sql, Session("dbName"))

            If dt.Rows.Count = 0 Then
                ShowPopupMessage("Please add an item first before posting.", "No Item found!")
                Return False
            Else
                ' Only tracked items are checked, and among BOM items only those with class RM.
                ' VB's And and Or evaluate both sides, so all the tested columns are read for
                ' every row; the ifnull defaults keep them from being null.
                For Each r In dt.Rows
                    If UCase(r("manageItemBy")) <> "NONE" And _
                    (r("bomID") = "0" Or (r("bomID") <> "0" And r("bomClass") = "RM")) Then

                        Dim dtSerial As New DataTable
                        Dim dt3 As New DataTable

                        ' Batch items are counted by the summed quantity of their batch rows,
                        ' other tracked items by the number of serial rows. Both are divided by
                        ' itemsperunit so the total is in the line's own units. For example,
                        ' itemsperunit 12 and batch rows summing 24 give 2, which passes only when
                        ' the line qty is 2.
                        If UCase(r("manageItemBy")) = "BATCH" Then
                            ' Entries are keyed by the session transaction number, the item code
                            ' and the line id in LID, and only active rows with fromModule APCM
                            ' count.
                            sql = "select " & _
                  " ( ifnull(sum(qty),0) /" & CDbl(r("itemsperunit")) & ") as serialCount From serialtrans p " & _
                  "where p.transno='" & EscapeSqlText(Session("transNo")) & "' " & _
                  "       and p.isActive = '1' " & _
                  "       and p.fromModule = 'APCM' " & _
                  "       and p.itemcode ='" & EscapeSqlText(r("itemcd")) & "' " & _
                  "       and p.LID ='" & EscapeSqlText(r("id")) & "' "

                            dtSerial = base.GetSQLQuery(sql, Session("dbName"))
                            If dtSerial.Rows.Count > 0 Then
                                For Each drSerial In dtSerial.Rows
                                    If CDbl(drSerial("serialCount")) = 0 Then
                                        ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                        Return False
                                    Else
                                        If CDbl(drSerial("serialCount")) <> CDbl(r("qty")) Then
                                            ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                            Return False
                                        End If
                                    End If
                                Next
                                ' Once the count matches, each batch number entered for the line
                                ' must also exist in OSRI for the same item, or the check fails
                                ' naming the first missing number.
                                sql = "select " & _
                                "itemCode, " & _
                                "serialNo " & _
                                "From serialtrans p " & _
                                "where p.transno='" & EscapeSqlText(Session("transNo")) & "' " & _
                                "       and p.isActive = '1' " & _
                                "       and p.fromModule = 'APCM' " & _
                                "       and p.itemcode ='" & EscapeSqlText(r("itemcd")) & "' " & _
                                "       and p.LID ='" & EscapeSqlText(r("id")) & "' "

                                dt3 = base.GetSQLQuery(sql, Session("dbName"))

                                For Each dr3 In dt3.Rows
                                    Dim dtSerialCheck As New DataTable
                                    sql = "select serialNo From OSRI where itemcode ='" & EscapeSqlText(r("itemcd")) & "'" & _
                                    "        and serialNo ='" & EscapeSqlText(dr3("serialNo")) & "' "

                                    dtSerialCheck = base.GetSQLQuery(sql, Session("dbName"))

                                    If dtSerialCheck.Rows.Count = 0 Then
                                        ShowPopupMessage("Batch no " & dr3("serialNo") & " does not exist for item " & r("itemnm") & ". Kindly double check if this is correct.", "Batch no does not exists")
                                        Return False
                                    End If
                                Next
                            Else
                                ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                Return False
                            End If
                        Else
                            ' Mirrors the batch branch but counts serial numbers: with
                            ' itemsperunit 3, six serial rows make 2.
                            sql = "select " & _
                                                                    " ( ifnull(count(serialNo),0) /" & CDbl(r("itemsperunit")) & ") as serialCount From serialtrans p " & _
                                                                    "where p.transno='" & EscapeSqlText(Session("transNo")) & "' " & _
                                                                    "       and p.isActive = '1' " & _
                                                                    "       and p.fromModule = 'APCM' " & _
                                                                    "       and p.itemcode ='" & EscapeSqlText(r("itemcd")) & "' " & _
                                                                    "       and p.LID ='" & EscapeSqlText(r("id")) & "' "

                            dtSerial = base.GetSQLQuery(sql, Session("dbName"))
                            If dtSerial.Rows.Count > 0 Then
                                For Each drSerial In dtSerial.Rows
                                    If CDbl(drSerial("serialCount")) = 0 Then
                                        ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                        Return False
                                    Else
                                        If CDbl(drSerial("serialCount")) <> CDbl(r("qty")) Then
                                            ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                            Return False
                                        End If
                                    End If
                                Next

                                sql = "select " & _
                                "itemCode, " & _
                                "serialNo " & _
                                "From serialtrans p " & _
                                "where p.transno='" & EscapeSqlText(Session("transNo")) & "' " & _
                                "       and p.isActive = '1' " & _
                                "       and p.fromModule = 'APCM' " & _
                                "       and p.itemcode ='" & EscapeSqlText(r("itemcd")) & "' " & _
                                "       and p.LID ='" & EscapeSqlText(r("id")) & "' "

                                dt3 = base.GetSQLQuery(sql, Session("dbName"))

                                ' Each serial number must be present in OSRI for the item; the
                                ' first one missing ends validation.
                                For Each dr3 In dt3.Rows
                                    Dim dtSerialCheck As New DataTable
                                    sql = "select serialNo From OSRI where itemcode ='" & EscapeSqlText(r("itemcd")) & "'" & _
                                    "        and serialNo ='" & EscapeSqlText(dr3("serialNo")) & "' "

                                    dtSerialCheck = base.GetSQLQuery(sql, Session("dbName"))

                                    If dtSerialCheck.Rows.Count = 0 Then
                                        ShowPopupMessage("Serial no " & dr3("serialNo") & " does not exist for item " & r("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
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

                ' Reached only after every line has passed.
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the next number as APCM-, the branch code, a dash and a six-digit sequence. The
    ''' sequence is the highest numeric value of the last six characters of the branch's existing
    ''' numbers, plus one. For example, if branch B1's highest number ends in 000041, the result is
    ''' APCM-B1-000042. A branch with no memos gets 000001 through the ifnull default.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim newTransNo As Int64 = 0
        Dim base As New BasePage
        sql = "SELECT " & _
              "  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
              "FROM apcreditmemoh where brcode='" & EscapeSqlText(Session("brcode")) & "' "

        dt = base.GetSQLQuery(sql, Session("dbName"))

        ' The aggregate yields one row; the loop reads just its first value.
        For Each r In dt.Rows
            newTransNo = r("MaxTrans")
            Exit For
        Next

        ' PadLeft adds zeros up to six digits but does not cut longer values.
        Return "APCM-" & Session("brcode") & "-" & (newTransNo + 1).ToString.PadLeft(6, "0"c)

    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string. MySqlHelper.EscapeString
    ''' then escapes quotes and backslashes so the value can sit inside the single-quoted literals
    ''' of the queries above.
    ''' </summary>
    Private Function EscapeSqlText(value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
