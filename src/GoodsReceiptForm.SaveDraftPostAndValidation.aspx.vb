Imports QCore.QAccess
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Drawing

Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Starts False at the top of each SaveDraftDocument call and becomes True only after that
    ''' call's transaction commits. btnForApproval_Click reads it to decide whether to send the
    ''' approval notification.
    ''' </summary>
    Private draftSaved As Boolean

#Region "Draft"
    ''' <summary>
    ''' Saves the header and attaches the lines by one of two paths, chosen by Session("transNo").
    ''' When it is empty, a new draft number is made and a greceipth row is inserted. Otherwise the
    ''' existing header is updated by draftNo. In both paths the header statement and the two
    ''' statements that attach staged lines and serials run in one ReadCommitted transaction, so
    ''' they take effect together or not at all. Only after the commit does it lock the form and
    ''' refresh the view.
    ''' </summary>
    Sub SaveDraftDocument()
        Dim bp As New BasePage
        Dim QueryString As String = ""
        Dim QSearch As New DataTable
        Dim chkDN As Boolean = True
        ' Reset first so that a rollback or an early exit leaves the flag False for the caller.
        draftSaved = False

        ' An empty Session("transNo") means the page holds no saved draft yet, so this is add
        ' mode.
        If Session("transNo") = "" Then 'add mode
            txtTransNo.Text = GenerateNewDraftNo()
            ' Draws new draft numbers until none matches an existing greceipth.draftNo. The number
            ' goes into txtTransNo and is reused by every statement below.
            While chkDN = True
                QueryString = "Select * From greceipth where draftNo = '" & Trim(txtTransNo.Text) & "'"
                QSearch = bp.GetSQLQuery(QueryString, Session("dbName"))
                If QSearch.Rows.Count > 0 Then
                    chkDN = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    ' The flag is cleared before the insert is tried, so the loop ends after this
                    ' one attempt whether the transaction commits or rolls back. A failed insert
                    ' is not retried with a new number.
                    chkDN = False

                    Dim mysqlconn As New MySqlConnection
                    Dim sqlComm As New MySqlCommand
                    Dim tran As MySqlTransaction
                    Dim sqlAdp As New MySqlDataAdapter
                    Dim ds As New DataSet

                    mysqlconn = bp.GetConnection(Session("dbName"))
                    mysqlconn.Open()
                    ' One transaction covers the header insert and both attach updates, so a
                    ' failure in any of them leaves no header without lines and no lines without a
                    ' header.
                    tran = mysqlconn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With sqlComm
                        .Connection = mysqlconn
                        .Transaction = tran
                    End With

                    Try
                        ' The header's transno is written as an empty string, and the draft number
                        ' goes into draftNo. Both dates are parsed by CDate and written as
                        ' yyyy-MM-dd. If a date or the total quantity label cannot be converted,
                        ' the exception lands in the Catch and the transaction is rolled back.
                        QueryString = "Insert Into greceipth ( " & _
                                            "transno, " & _
                                            " draftNo, " & _
                                            " brcode, " & _
                                            " status, " & _
                                            " transDate, " & _
                                            " documentDate, " & _
                                            " toWarehouse, " & _
                                            " issuetype, " & _
                                            " docReference, " & _
                                            " remarks, " & _
                                            " dtadded, " & _
                                            " addedByuser, " & _
                                            " ttlqty " & _
                                            " ) Values ( " & _
                                            " '', " & _
                                            " '" & Trim(txtTransNo.Text) & "', " & _
                                            " '" & Session("brcode") & "', " & _
                                            " 'Draft', " & _
                                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                            " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                            " @toWarehouse, " & _
                                            " @issuetype, " & _
                                            " @docReference, " & _
                                            " @remarks, " & _
                                            " now(), " & _
                                            " '" & Session("usercd") & "', " & _
                                            " '" & CDbl(lblTotalQty.Text) & "' " & _
                                            " ) "
                        sqlComm.CommandText = QueryString
                        sqlComm.CommandType = CommandType.Text
                        ' The same command object is reused for the next two statements, so these
                        ' parameters are cleared right after the insert.
                        sqlComm.Parameters.AddWithValue("@toWarehouse", cboToWarehouse.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@issuetype", cboType.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@docReference", Trim(txtDocReference.Text))
                        sqlComm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        sqlComm.ExecuteNonQuery()
                        sqlComm.Parameters.Clear()

                        ' Lines are staged with an empty transno per branch and user. This claims
                        ' all such lines with an empty lnstatus for the new draft number. It is
                        ' the same set that ValidateFields checks in add mode.
                        QueryString = "Update greceiptl set " & _
                                        "   transno='" & Trim(txtTransNo.Text) & "' " & _
                                        " where transno=''" & _
                                        "        and lnstatus=''" & _
                                        "        and brcode='" & Session("brcode") & "'" & _
                                        "       and usercd='" & Session("usercd") & "'"
                        sqlComm.CommandText = QueryString
                        sqlComm.CommandType = CommandType.Text
                        sqlComm.ExecuteNonQuery()

                        ' Serial and batch rows for this module are claimed the same way. They are
                        ' filtered by user and active flag but not by branch.
                        QueryString = "Update serialtrans set " & _
                                        "   transno='" & Trim(txtTransNo.Text) & "'" & _
                                        " where transno=''" & _
                                        "        and fromModule = 'GR'" & _
                                        "        and isActive = '1'" & _
                                        "        and addedByUser='" & Session("usercd") & "'"
                        sqlComm.CommandText = QueryString
                        sqlComm.CommandType = CommandType.Text
                        sqlComm.ExecuteNonQuery()

                        ' draftSaved and Session("transNo") are set only after the commit, so a
                        ' rollback leaves the page in add mode.
                        tran.Commit()
                        sqlAdp.Dispose()
                        sqlComm.Dispose()
                        mysqlconn.Close()
                        draftSaved = True

                        ' Storing the draft number here sends every later save on this page into
                        ' the update branch below.
                        Session("transNo") = txtTransNo.Text
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False

                        lblStatus.Text = "Draft"
                        Session("stat") = "Draft"
                        ' Session("stat") is set to Draft before these refresh calls run.
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()

                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False

                        ' lblStatus was set to Draft just above, so printing is enabled unless a
                        ' call in between changes the label.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If

                        ' FindControl gives Nothing when the panel lacks the control, and TryCast
                        ' gives Nothing when it is not a Button, so the guard covers both cases.
                        Dim ibtnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(ibtnAdd) Then
                            ibtnAdd.Visible = True
                        End If

                        ' Edit is offered only when no approval has started or the approval came
                        ' back For Edit. btnPost_Click allows direct posting for the same two
                        ' statuses.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If
                        PopulateItems()

                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                    Catch ex As Exception
                        tran.Rollback()
                        sqlAdp.Dispose()
                        sqlComm.Dispose()
                        mysqlconn.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            End While
        Else
            ' Update mode: Session("transNo") holds the draft number stored by the add branch.
            Dim mysqlconn As New MySqlConnection
            Dim sqlComm As New MySqlCommand
            Dim tran As MySqlTransaction
            Dim sqlAdp As New MySqlDataAdapter
            Dim ds As New DataSet

            mysqlconn = bp.GetConnection(Session("dbName"))
            mysqlconn.Open()
            tran = mysqlconn.BeginTransaction(IsolationLevel.ReadCommitted)

            With sqlComm
                .Connection = mysqlconn
                .Transaction = tran
            End With

            Try
                ' The header is matched on draftNo, not on transno. The status is set back to
                ' Draft and dtlastModified is stamped. The dtadded and addedByuser fields from the
                ' insert are left unchanged.
                QueryString = "Update greceipth set " & _
                                "   status = 'Draft', " & _
                                "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                "   toWarehouse = @toWarehouse, " & _
                                "   issuetype = @issuetype, " & _
                                "   docReference = @docReference, " & _
                                "   remarks = @remarks, " & _
                                "   dtlastModified = now(), " & _
                                "   ttlqty = '" & CDbl(lblTotalQty.Text) & "' " & _
                                "Where draftNo = '" & Session("transNo") & "' "
                sqlComm.CommandText = QueryString
                sqlComm.CommandType = CommandType.Text
                sqlComm.Parameters.AddWithValue("@toWarehouse", cboToWarehouse.SelectedValue)
                sqlComm.Parameters.AddWithValue("@issuetype", cboType.SelectedValue)
                sqlComm.Parameters.AddWithValue("@docReference", Trim(txtDocReference.Text))
                sqlComm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                sqlComm.ExecuteNonQuery()
                sqlComm.Parameters.Clear()

                ' Lines and serials staged with an empty transno while editing are claimed for the
                ' draft number shown in txtTransNo, just as in add mode.
                QueryString = "Update greceiptl set " & _
                                "   transno='" & Trim(txtTransNo.Text) & "' " & _
                                " where transno=''" & _
                                "        and lnstatus=''" & _
                                "        and brcode='" & Session("brcode") & "'" & _
                                "       and usercd='" & Session("usercd") & "'"

                sqlComm.CommandText = QueryString
                sqlComm.CommandType = CommandType.Text
                sqlComm.ExecuteNonQuery()

                QueryString = "Update serialtrans set " & _
                                "   transno='" & Trim(txtTransNo.Text) & "'" & _
                                " where transno=''" & _
                                "        and fromModule = 'GR'" & _
                                "        and isActive = '1'" & _
                                "        and addedByUser='" & Session("usercd") & "'"
                sqlComm.CommandText = QueryString
                sqlComm.CommandType = CommandType.Text
                sqlComm.ExecuteNonQuery()

                tran.Commit()
                sqlAdp.Dispose()
                sqlComm.Dispose()
                mysqlconn.Close()
                draftSaved = True

                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                InitializeSession()
                Session("stat") = "Draft"
                ViewData()
                GetPrintLayout()

                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                ' This branch does not set lblStatus itself, so the result depends on the label's
                ' value after ViewData.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                Dim ibtnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(ibtnAdd) Then
                    ibtnAdd.Visible = True
                End If
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If
                PopulateItems()

                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                ' Only the update branch clears the edit-mode flag in the session.
                Session("EditMode") = "False"

            Catch ex As Exception
                tran.Rollback()
                sqlAdp.Dispose()
                sqlComm.Dispose()
                mysqlconn.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
    End Sub
#End Region

#Region "Post/Approval"
    ''' <summary>
    ''' Posting first runs every check in ValidateFields, then branches on the approval status
    ''' label. For a blank or For Edit status, a user who needs approval for this module gets the
    ''' client-side approval popup; any other user posts at once. Pending and Rejected are refused
    ''' with a message, and Approved posts. Any other label value does nothing.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim bp As New BasePage
        If ValidateFields() = True Then
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), UserAccess.QObjModules.modGoodsReceipt, Session("dbName"), "") = True Then
                    txtApprovalRemarks.Focus()
                    ' The popup collects the approval remarks. Its submission arrives as
                    ' btnForApproval_Click, which saves the draft before notifying.
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    ' The number passed is whatever txtTransNo shows. For a saved draft, that is
                    ' the draft number.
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
    ''' Hides the popup, saves the draft so a new document gets its header and number, and then
    ''' sends the approval notification under that number with the entered remarks. ValidateFields
    ''' is not called here; the post path runs it before the popup is shown.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim txt As String = ""
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        SaveDraftDocument()
        ' No notification is sent for a record whose save rolled back.
        If Not draftSaved Then
            Exit Sub
        End If
        txt = txtTransNo.Text
        ' A return value other than zero is treated as failure. On success the label becomes
        ' Pending, and btnPost_Click then refuses to post until the status changes.
        If QUserAccess.SendNotification(Session("usercd"), UserAccess.QObjModules.modGoodsReceipt, txt, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub

    ''' <summary>
    ''' Saving a draft requires the same full validation as posting, including at least one item and
    ''' complete serial or batch quantities.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() = True Then
            SaveDraftDocument()
        End If
    End Sub
#End Region

#Region "Validate Fields"
    ''' <summary>
    ''' Runs the checks in order and stops at the first failure, showing one popup for it. True is
    ''' returned only when every check passes.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff counts days from the entered date to today, so a negative value means a future
        ' date. For example, tomorrow gives -1 and is rejected, while today gives 0 and is
        ' accepted.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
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

        ' An empty SelectedValue is treated as no selection.
        If cboToWarehouse.SelectedValue = "" Then
            ShowPopupMessage("Please select from warehose.", "No Entry!")
            Return False
        End If

        If cboType.SelectedValue = "" Then
            ShowPopupMessage("Please select a type.", "No Entry!")
            Return False
        End If

        ' The length limit applies after trimming. For example, "  AB-123  " counts as 6
        ' characters.
        If Trim(txtDocReference.Text) = "" Then
            ShowPopupMessage("Please enter a reference no.", "No Entry!")
            Return False
        ElseIf Len(Trim(txtDocReference.Text)) > 11 Then
            ShowPopupMessage("Reference no must not exceed 11 characters.", "Invalid Entry!")
            Return False
        End If

        Dim dt As DataTable = New DataTable
        Dim sql As String = ""
        Dim bp As New BasePage

        ' In add mode the lines read are the unattached ones for this branch and user, which
        ' SaveDraftDocument will claim. In update mode they are the lines already carrying the
        ' draft number.
        If Session("transNo") = "" Then
            sql = "select p.serNo, " & _
                  "       p.itemcd, " & _
                  "       p.greceiptlID, " & _
                  "       p.itemnm, " & _
                  "       p.qty, " & _
                  "       i.manageItemBy From greceiptl p Left Join Item I on p.itemcd = I.itmcode where transno=''" & _
                  "        and brcode='" & Session("brcode") & "'" & _
                  "       and usercd='" & Session("usercd") & "'"
        Else
            sql = "select p.serNo, " & _
                  "       p.itemcd, " & _
                  "       p.greceiptlID, " & _
                  "       p.itemnm, " & _
                  "       p.qty, " & _
                  "       i.manageItemBy From greceiptl  p Left Join Item I on p.itemcd = I.itmcode where transno='" & Session("transNo") & "' "
        End If

        dt = bp.GetSQLQuery(sql, Session("dbName"))
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        Else
            ' Items managed by NONE need no serials. For any other manageItemBy value, the summed
            ' serial or batch quantity must equal the line quantity.
            For Each rw In dt.Rows
                Select Case UCase(rw("manageItemBy"))
                    Case "NONE"

                    Case Else
                        Dim dt21 As New DataTable
                        Dim dt22 As New DataTable
                        ' IFNULL turns "no serial rows" into 0. In add mode Session("transNo") is
                        ' empty, so this matches serial rows not yet claimed by a draft. Example:
                        ' line qty 5 with serial rows of 2 and 3 sums to 5 and passes; rows of 2
                        ' and 2 give 4 and fail as unequal; no rows give 0 and ask for a serial.
                        sql = "select ifnull(sum(qty),0) as serialCount From serialtrans p where p.transno='" & Session("transNo") & "' " & _
                          "       and p.isActive = '1' " & _
                          "       and p.fromModule = 'GR' " & _
                          "       and p.lid ='" & Replace(rw("greceiptlID"), "'", "''") & "' "
                        dt21 = bp.GetSQLQuery(sql, Session("dbName"))
                        If dt21.Rows.Count > 0 Then
                            For Each rw21 In dt21.Rows
                                If CDbl(rw21("serialCount")) = 0 Then
                                    ShowPopupMessage("Please enter a serial/batch no for item <strong>" & Replace(rw("itemnm"), "'", "") & "</strong>.", "No serial/batch no found!")
                                    Return False
                                ElseIf CDbl(rw21("serialCount")) <> CDbl(rw("qty")) Then
                                    ShowPopupMessage("The serial/batch no entered is not equal to the qty of item <strong>" & Replace(rw("itemnm"), "'", "") & "</strong>.", "Serial/batch no not equal to item qty")
                                    Return False
                                End If
                            Next
                        Else
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return False
                        End If
                End Select
            Next
        End If

        ' This check applies only to a saved draft. approvalStat 1 blocks both posting and saving.
        ' A NULL becomes 0, and a missing header row returns no rows, so neither case blocks.
        If Session("stat") = "Draft" Then
            sql = "select ifnull(approvalStat,0) as approvalStat From greceipth where draftno='" & Session("transNo") & "' "
            dt = bp.GetSQLQuery(sql, Session("dbName"))
            For Each rw In dt.Rows
                If CDbl(rw("approvalStat")) = 1 Then
                    ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                    Return False
                End If
            Next
        End If

        Return True
    End Function
#End Region

End Class
