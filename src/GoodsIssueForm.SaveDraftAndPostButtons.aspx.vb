' Saves a goods-issue document as a draft and handles the post and for-approval buttons.
' SaveDraftDocument works in one of two ways. For a document never saved, it inserts a new gissueh
' header under a freshly generated, unused draft number. Otherwise it updates the header named by
' Session("transNo"). In the same transaction it attaches the current user's pending gissuel lines
' and active GI serialtrans rows to that number. After committing, it locks the form fields,
' refreshes the data and decides which buttons show. btnPost_Click routes by approval status,
' either straight to PostDocument or to an approval popup whose confirm button saves the draft
' before sending the notification; draftSaveFailed carries the save outcome between those two
' steps.
Imports Newtonsoft.Json

Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reset at the start of each SaveDraftDocument call and set only in its Catch blocks, so
    ''' afterwards it tells the caller whether that save rolled back. btnForApproval_Click relies on
    ''' it to skip the notification.
    ''' </summary>
    Private draftSaveFailed As Boolean = False

    Public Sub SaveDraftDocument()
        Dim callPrevious As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim IsExist As Boolean = True
        ' Cleared so the flag reflects only this call, not an earlier one on the same page
        ' instance.
        draftSaveFailed = False

        ' An empty Session("transNo") means the document has not been saved yet, so a new header
        ' is inserted. Otherwise the stored draft number identifies the header row to update.
        If Session("transNo") = "" Then
            txtTransNo.Text = GenerateNewDraftNo()
            ' Keeps generating candidates until one is not already used as a draftNo in gissueh.
            ' For example, if the first candidate already has a row, another is generated and
            ' checked on the next pass. Once a free number is found, IsExist becomes False, so the
            ' loop ends after that single insert attempt, whether it commits or rolls back.
            Do While IsExist
                strSQL = "Select * From gissueh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                dt = callPrevious.GetSQLQuery(strSQL, Session("dbName"))
                If dt.Rows.Count > 0 Then
                    IsExist = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    IsExist = False

                    Dim mySQLConnect As New MySql.Data.MySqlClient.MySqlConnection
                    Dim mySQLCommand As New MySql.Data.MySqlClient.MySqlCommand
                    Dim mySQLTrans As MySql.Data.MySqlClient.MySqlTransaction

                    Dim mySQLDataAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                    Dim MySQLDataSet As New DataSet

                    mySQLConnect = callPrevious.GetConnection(Session("dbName"))
                    mySQLConnect.Open()
                    ' The header insert and both line updates share this transaction, so a failure
                    ' in any of them undoes all three.
                    mySQLTrans = mySQLConnect.BeginTransaction(IsolationLevel.ReadCommitted)
                    With mySQLCommand
                        .Connection = mySQLConnect
                        .Transaction = mySQLTrans
                    End With

                    Try

                        ' transNo is stored empty and status as 'Draft', so at this stage only
                        ' draftNo carries the new number. dtadded comes from the database clock
                        ' through now().
                        strSQL = "Insert Into gissueh ( " &
                            "transNo,  draftNo,  brcode,  status,  " &
                            "transDate,  documentDate,  fromwarehouse,  issuetype,  " &
                            "docReference,  remarks,  dtadded,  addedByuser,  ttlqty  ) " &
                            "Values (  '',  @draftNo,  @brcode, " &
                            " 'Draft', " &
                            " @transDate, " &
                            " @documentDate, " &
                            " @fromwarehouse, " &
                            " @issuetype, " &
                            " @docReference, " &
                            " @remarks, " &
                            " now(), " &
                            " @addedByuser, " &
                            " @ttlqty " &
                            " ) "
                        With mySQLCommand
                            .CommandText = strSQL
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@draftNo", Trim(Me.txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", Convert.ToString(Session("brcode")))
                            ' CDate parses the text by the current culture, and the value is sent
                            ' as yyyy-MM-dd. Text that is not a date throws here, inside the Try,
                            ' so the transaction rolls back and the error is shown.
                            .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@fromwarehouse", cboFromWarehouse.SelectedValue)
                            .Parameters.AddWithValue("@issuetype", cboType.SelectedValue)
                            .Parameters.AddWithValue("@docReference", Trim(txtDocReference.Text))
                            .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            .Parameters.AddWithValue("@addedByuser", Convert.ToString(Session("usercd")))
                            ' CDbl throws on a total that is not numeric, which likewise ends in
                            ' the rollback path.
                            .Parameters.AddWithValue("@ttlqty", CDbl(lblTotalQty.Text))
                            .ExecuteNonQuery()
                        End With

                        ' Claims this user's lines in the current branch that have neither a
                        ' transaction number nor a line status, stamping them with the draft
                        ' number and status POSTED. Rows already holding a transno do not match,
                        ' so this statement never moves lines away from another document.
                        strSQL = "Update gissuel set " &
                            "   transno=@transno, " &
                            "   lnstatus='POSTED' " &
                            "where transno=''  " &
                            "      and lnstatus=''  " &
                            "      and brcode=@brcode" &
                             "       and usercd=@usercd"

                        With mySQLCommand
                            .CommandText = strSQL
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", Convert.ToString(Session("brcode")))
                            .Parameters.AddWithValue("@usercd", Convert.ToString(Session("usercd")))
                            .ExecuteNonQuery()
                        End With

                        ' Active GI serial rows added by this user and not yet tied to a document
                        ' get the same number. Unlike the line update, this match does not filter
                        ' on branch.
                        strSQL = "Update serialtrans set " &
                            "   transno=@transno " &
                            "where transno=''" &
                            "        and fromModule = 'GI'" &
                            "        and isActive = '1'" &
                            "        and addedByUser=@addedByUser"

                        With mySQLCommand
                            .CommandText = strSQL
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@addedByUser", Convert.ToString(Session("usercd")))
                            .ExecuteNonQuery()
                        End With

                        mySQLTrans.Commit()
                        mySQLDataAdapter.Dispose()
                        mySQLCommand.Dispose()
                        ' The connection is closed before the page refresh, so the calls below do
                        ' not run inside this transaction.
                        mySQLConnect.Close()

                        ' Storing the number here makes the next save take the update branch
                        ' instead of inserting another header.
                        Session("transNo") = txtTransNo.Text

                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Draft"
                        Session("stat") = "Draft"
                        InitializeSession()
                        ViewData()

                        GetPrintLayout()

                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False

                        ' Right after lblStatus is set to Draft this test is true, so printing is
                        ' enabled.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        ' TryCast yields Nothing when btnAddNew is absent from ActionPanel or is
                        ' not a Button, and the check then skips the assignment.
                        Dim btn As System.Web.UI.WebControls.Button = TryCast(ActionPanel.FindControl("btnAddNew"), System.Web.UI.WebControls.Button)
                        If Not IsNothing(btn) Then
                            btn.Visible = True
                        End If

                        ' Editing stays available only while the document has no approval status
                        ' or has been returned For Edit; any other status hides it.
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
                        'Error in inserting or updating data
                        draftSaveFailed = True
                        ' Any exception from the three statements or the parameter conversions
                        ' lands here. Rollback discards the header and line changes, and the flag
                        ' set above lets btnForApproval_Click stop.
                        mySQLTrans.Rollback()
                        mySQLDataAdapter.Dispose()
                        mySQLCommand.Dispose()
                        mySQLConnect.Close()
                        ' Apostrophes are removed from the exception message before it goes to the
                        ' popup.
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop
        Else

            Dim mySQLConnect As New MySql.Data.MySqlClient.MySqlConnection
            Dim mySQLCommand As New MySql.Data.MySqlClient.MySqlCommand
            Dim mySQLTrans As MySql.Data.MySqlClient.MySqlTransaction

            Dim mySQLDataAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter
            Dim MySQLDataSet As New DataSet

            mySQLConnect = callPrevious.GetConnection(Session("dbName"))
            mySQLConnect.Open()
            mySQLTrans = mySQLConnect.BeginTransaction(IsolationLevel.ReadCommitted)
            With mySQLCommand
                .Connection = mySQLConnect
                .Transaction = mySQLTrans
            End With

            Try
                ' Finds the header by the draft number stored in the session rather than the text
                ' box. It resets status to Draft and records the modifying user and time.
                strSQL = "Update gissueh Set " &
                    "   status = 'Draft', " &
                    "   transDate = @transDate, " &
                    "   documentDate = @documentDate, " &
                    "   fromwarehouse = @fromwarehouse, " &
                    "   issuetype = @issuetype, " &
                    "   docReference = @docReference, " &
                    "   remarks = @remarks, " &
                    "   dtLastModified = now(), " &
                    "   lastModifiedByUser = @lastModifiedByUser, " &
                    "   ttlqty = @ttlqty " &
                    "Where draftNo = @draftNo "

                With mySQLCommand
                    .CommandText = strSQL
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                    .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                    .Parameters.AddWithValue("@fromwarehouse", cboFromWarehouse.SelectedValue)
                    .Parameters.AddWithValue("@issuetype", cboType.SelectedValue)
                    .Parameters.AddWithValue("@docReference", Trim(txtDocReference.Text))
                    .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                    .Parameters.AddWithValue("@lastModifiedByUser", Convert.ToString(Session("usercd")))
                    .Parameters.AddWithValue("@ttlqty", CDbl(lblTotalQty.Text))
                    .Parameters.AddWithValue("@draftNo", Convert.ToString(Session("transNo")))
                    .ExecuteNonQuery()
                End With

                ' Same claiming of unattached lines as in the insert branch, stamped with the
                ' number shown in txtTransNo.
                strSQL = "Update gissuel set " &
                    "   transno=@transno, " &
                    "   lnstatus='POSTED' " &
                    "where transno=''  " &
                    "      and lnstatus=''  " &
                    "      and brcode=@brcode" &
                     "       and usercd=@usercd"

                With mySQLCommand
                    .CommandText = strSQL
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                    .Parameters.AddWithValue("@brcode", Convert.ToString(Session("brcode")))
                    .Parameters.AddWithValue("@usercd", Convert.ToString(Session("usercd")))
                    .ExecuteNonQuery()
                End With

                strSQL = "Update serialtrans set " &
                    "   transno=@transno " &
                    "where transno=''" &
                    "        and fromModule = 'GI'" &
                    "        and isActive = '1'" &
                    "        and addedByUser=@addedByUser"

                With mySQLCommand
                    .CommandText = strSQL
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                    .Parameters.AddWithValue("@addedByUser", Convert.ToString(Session("usercd")))
                    .ExecuteNonQuery()
                End With

                mySQLTrans.Commit()
                mySQLDataAdapter.Dispose()
                mySQLCommand.Dispose()
                mySQLConnect.Close()

                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False

                ' Unlike the insert branch, Session("stat") is set after InitializeSession here,
                ' and lblStatus is not assigned. The print test below therefore uses whatever
                ' value the label holds at that point.
                InitializeSession()
                Session("stat") = "Draft"


                ViewData()
                GetPrintLayout()

                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False

                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                Dim btn As System.Web.UI.WebControls.Button = TryCast(ActionPanel.FindControl("btnAddNew"), System.Web.UI.WebControls.Button)
                If Not IsNothing(btn) Then
                    btn.Visible = True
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
                ' Marks the page as out of edit mode after a successful update; the insert branch
                ' does not set this key.
                Session("EditMode") = "False"

            Catch ex As Exception
                'Error in inserting or updating data
                draftSaveFailed = True
                mySQLTrans.Rollback()
                mySQLDataAdapter.Dispose()
                mySQLCommand.Dispose()
                mySQLConnect.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Nothing happens unless ValidateFields passes. With no approval status or For Edit, the
    ''' user's approval requirement decides between opening the approval popup and posting at once.
    ''' Pending and Rejected only show a message, Approved posts, and any other status does nothing.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim callPrevious As New BasePage

        If ValidateFields() Then
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.GoodsIssue, Session("dbName"), "") Then
                    txtApprovalRemarks.Focus()
                    ' Only a client script is registered here. Saving and notifying wait for
                    ' btnForApproval_Click when the user confirms the popup.
                    System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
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

    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim docNum As String = ""
        ' The popup is hidden first, so it closes even if the save or notification below fails.
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        ' The draft is saved first so the notification refers to a stored document. A failed save
        ' shows its own popup and stops the notification below.
        SaveDraftDocument()
        If draftSaveFailed Then
            Exit Sub
        End If
        docNum = txtTransNo.Text
        ' A nonzero return from SendNotification is treated as failure. On zero, the page shows
        ' Pending and hides editing, which btnPost_Click then treats as an ongoing approval.
        If QUserAccess.SendNotification(Session("usercd"),
                                        QCore.QAccess.UserAccess.QObjModules.GoodsIssue,
                                        docNum,
                                        txtApprovalRemarks.Text,
                                        Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub

    ''' <summary>
    ''' SaveDraftDocument does no validation of its own, so a failed ValidateFields leaves the
    ''' database untouched.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() Then
            SaveDraftDocument()
        End If
    End Sub

End Class
