Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports QCore
Imports System.Data
Imports System.Data.Sql
Imports MySql.Data
Imports MySql.Data.MySqlClient

Partial Public Class JournalEntryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set True only after a draft's transaction commits. SaveDraftDocument clears it on entry, and
    ''' its Catch reads it to skip Rollback once Commit has run. btnForApproval_Click reads it to
    ''' stop before sending a notification when the save failed.
    ''' </summary>
    Private mDraftSaved As Boolean = False

    ''' <summary>
    ''' Turns a grid cell's text into a number for the line insert, falling back to 0 when IsNumeric
    ''' rejects it. For example, "12.5" gives 12.5, while "" or "abc" gives 0 instead of making CDbl
    ''' throw.
    ''' </summary>
    Function CheckIfNumber(ByVal mValue As String) As Double
        If IsNumeric(mValue) Then
            CheckIfNumber = CDbl(mValue)
        Else
            CheckIfNumber = 0
        End If
    End Function
    ''' <summary>
    ''' Saves the header fields and the grid lines as a draft in one transaction. A document without
    ''' Draft status gets a fresh draft number and a new JEH row; an existing draft has its JEH row
    ''' updated and its JEL lines rewritten. Either way a successful save locks the form and shows
    ''' the view-mode buttons, while any exception before Commit rolls everything back and reports
    ''' "Not Saved!".
    ''' </summary>
    Public Sub SaveDraftDocument()
        Dim GetData As New BasePage
        Dim QueryString As String = ""
        Dim ldt As New DataTable
        Dim CheckNewDraft As Boolean = True
        ' Cleared on every call so that btnForApproval_Click sees the outcome of this save alone.
        mDraftSaved = False
        ' A document that is not a draft yet (New shows the next journal entry number) gets a draft number.
        If lblStatus.Text <> "Draft" Then
            ' The candidate number is written straight into txtTransNo, which the header insert,
            ' the session entry and the later approval notification all read.
            txtTransNo.Text = GenerateNewDraftNo()
            ' Retries until GenerateNewDraftNo yields a number no JEH row carries in draftNo. The
            ' first unused number goes to the insert branch, which sets CheckNewDraft to False
            ' before its Try, so a failed insert ends the loop without another attempt.
            Do While CheckNewDraft = True
                ' This uniqueness check runs through GetSQLQuery before this branch's own
                ' connection and transaction are opened.
                QueryString = "Select * From JEH where draftNo = '" & Trim(txtTransNo.Text) & "'"
                ldt = GetData.GetSQLQuery(QueryString, Session("dbName"))
                If ldt.Rows.Count > 0 Then
                    CheckNewDraft = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    CheckNewDraft = False
                    Dim conn As New MySqlConnection
                    Dim cmd As New MySqlCommand
                    Dim DR As MySqlDataReader
                    Dim trans As MySqlTransaction
                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet

                    ' GetConnection supplies the connection for the session's database name; it is
                    ' opened here and closed in both the success and the error path.
                    conn = GetData.GetConnection(Session("dbName"))
                    conn.Open()

                    ' Header and lines share this transaction, so a failure in any line insert
                    ' leaves no partial draft behind.
                    trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With cmd
                        .Connection = conn
                        .Transaction = trans
                    End With

                    Try
                        ' A blank or non-numeric rate is replaced by 1, so the CDbl in the
                        ' parameter list cannot throw for it.
                        If Not IsNumeric(txtExchangeRate.Text) Then
                            txtExchangeRate.Text = "1"
                        End If
                        ' transno is stored empty and status as 'Draft'; the row is found later by
                        ' draftNo, as the update branch does, and dtAdded comes from the database
                        ' clock.
                        QueryString = "Insert Into JEH " &
                                      "(" &
                                      " transno, " &
                                      " draftNo, " &
                                      " brcode, " &
                                      " status, " &
                                      " postingDate, " &
                                      " dueDate, " &
                                      " docDate, " &
                                      " origin, " &
                                      " baseRef, " &
                                      " TemplateType, " &
                                      " currencyCode, " &
                                      " exchangeRate, " &
                                      " remarks, " &
                                      " ref1, " &
                                      " ref2, " &
                                      " ref3, " &
                                      " dtAdded, " &
                                      " addedByuser " &
                                      ") Values " &
                                      "(" &
                                      " '', " &
                                      " @draftNo, " &
                                      " @brcode, " &
                                      " 'Draft', " &
                                      " @postingDate, " &
                                      " @dueDate, " &
                                      " @docDate, " &
                                      " @origin, " &
                                      " @baseRef, " &
                                      " @templateType, " &
                                      " @currencyCode, " &
                                      " @exchangeRate, " &
                                      " @remarks, " &
                                      " @ref1, " &
                                      " @ref2, " &
                                      " @ref3, " &
                                      " now(), " &
                                      " @addedByUser " &
                                      " ) "

                        cmd.CommandText = QueryString
                        cmd.CommandType = CommandType.Text
                        cmd.Parameters.AddWithValue("@draftNo", txtTransNo.Text)
                        cmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                        ' CDate parses the text box under the server culture and the value goes to
                        ' MySQL as yyyy-MM-dd text. An unparseable date throws here, and the Catch
                        ' rolls back, so nothing is saved.
                        cmd.Parameters.AddWithValue("@postingDate", Format(CDate(txtPostingDate.Text), "yyyy-MM-dd"))
                        cmd.Parameters.AddWithValue("@dueDate", Format(CDate(txtDueDate.Text), "yyyy-MM-dd"))
                        cmd.Parameters.AddWithValue("@docDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                        cmd.Parameters.AddWithValue("@origin", txtOrigin.Text)
                        cmd.Parameters.AddWithValue("@baseRef", txtOriginNo.Text)
                        cmd.Parameters.AddWithValue("@templateType", cboTemplateType.SelectedValue)
                        cmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        cmd.Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                        cmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        cmd.Parameters.AddWithValue("@ref1", Trim(txtRef1.Text))
                        cmd.Parameters.AddWithValue("@ref2", Trim(txtRef2.Text))
                        cmd.Parameters.AddWithValue("@ref3", Trim(txtRef3.Text))
                        cmd.Parameters.AddWithValue("@addedByUser", Session("usercd"))
                        cmd.ExecuteNonQuery()

                        ' The header just inserted: the newest by dtAdded may be another entry of the same second.
                        Dim mTransID As Object = cmd.LastInsertedId

                        ' The draft's lines, as PostDocument writes them when it posts a new entry.
                        InsertDraftLines(cmd, mTransID)

                        ' Commit comes before any UI work, so from here on the draft is stored
                        ' even if a later step throws.
                        trans.Commit()
                        mDraftSaved = True
                        da.Dispose()
                        cmd.Dispose()
                        conn.Close()
                        gvList.DataSource = Nothing

                        Session("transNo") = txtTransNo.Text

                        ' The form switches to view mode and lblStatus reads Draft, so the next
                        ' save of this same document takes the update branch instead of generating
                        ' a new number.
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        lblStatus.Text = "Draft"

                        ViewData()
                        GetPrintLayout()

                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        btnPrints.Disabled = True
                        ' TryCast yields Nothing when ActionPanel has no btnAddNew or it is not a
                        ' Button, and the check avoids a NullReferenceException in that case.
                        Dim mButton As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(mButton) Then
                            mButton.Visible = True
                        End If
                        ' Edit is offered only while no approval is under way: an empty status or
                        ' "For Edit" shows it, while "Pending", "Rejected", "Approved" or any
                        ' other text hides it.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        PopulateItems(Nothing)
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        EnableDisableGvList(False)
                    Catch ex As Exception
                        ' Rollback runs only when Commit has not happened yet; after Commit the
                        ' transaction is finished and the stored draft stays.
                        If Not mDraftSaved Then trans.Rollback()
                        da.Dispose()
                        cmd.Dispose()
                        conn.Close()
                        ' Apostrophes are removed from the exception text before display, so
                        ' "can't" shows as "cant".
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop
        Else
            ' An existing draft is updated in place by its draftNo, under one transaction together
            ' with the rewrite of its lines.
            Dim conn As New MySqlConnection
            Dim cmd As New MySqlCommand
            Dim DR As MySqlDataReader
            Dim trans As MySqlTransaction
            Dim da As New MySqlDataAdapter
            Dim ds As New DataSet

            conn = GetData.GetConnection(Session("dbName"))
            conn.Open()

            trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
            With cmd
                .Connection = conn
                .Transaction = trans
            End With

            Try
                ' transno stays as stored; only status, dates, references and the modification
                ' stamp change, and dtLastModified comes from the database clock.
                QueryString = "Update JEH Set " &
                              "   status = 'Draft', " &
                              "   postingDate = @postingDate, " &
                              "   dueDate = @dueDate, " &
                              "   docDate = @docDate, " &
                              "   Origin = @origin, " &
                              "   baseRef = @baseRef, " &
                              "   TemplateType = @templateType, " &
                              "   currencyCode = @currencyCode, " &
                              "   exchangeRate = @exchangeRate, " &
                              "   remarks = @remarks, " &
                              "   ref1 = @ref1, " &
                              "   ref2 = @ref2, " &
                              "   ref3 = @ref3, " &
                              "   dtLastModified  = now(), " &
                              "   lastModifiedByUser = @lastModifiedByUser " &
                              " where draftNo = @draftNo "

                cmd.CommandText = QueryString
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@postingDate", Format(CDate(txtPostingDate.Text), "yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@dueDate", Format(CDate(txtDueDate.Text), "yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@docDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                cmd.Parameters.AddWithValue("@origin", Trim(txtOrigin.Text))
                cmd.Parameters.AddWithValue("@baseRef", Trim(txtOriginNo.Text))
                cmd.Parameters.AddWithValue("@templateType", Trim(cboTemplateType.SelectedValue))
                cmd.Parameters.AddWithValue("@currencyCode", Trim(cboCurrency.SelectedValue))
                ' Non-numeric rate text makes CDbl throw here, and the Catch rolls the update
                ' back.
                cmd.Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                cmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                cmd.Parameters.AddWithValue("@ref1", Trim(txtRef1.Text))
                cmd.Parameters.AddWithValue("@ref2", Trim(txtRef2.Text))
                cmd.Parameters.AddWithValue("@ref3", Trim(txtRef3.Text))
                cmd.Parameters.AddWithValue("@lastModifiedByUser", Session("usercd"))
                cmd.Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                cmd.ExecuteNonQuery()

                ' The draft's lines are replaced by the grid's, as a new draft writes them.
                cmd.CommandText = "Select transID From JEH Where draftNo = @draftNo"
                ' The lookup and the delete reuse this command, so the update's parameters,
                ' @draftNo among them, are still attached. The Select binds @draftNo and ignores
                ' the rest, and @transID is added afterwards for the Delete.
                Dim mTransID As Object = cmd.ExecuteScalar()
                QueryString = "Delete from JEL where transID = @transID "
                cmd.CommandText = QueryString
                ' Deleting every JEL row of the header before reinserting means rows removed from
                ' the grid disappear and the remaining ones are renumbered from 0.
                cmd.Parameters.AddWithValue("@transID", mTransID)
                cmd.ExecuteNonQuery()
                ' InsertDraftLines clears the command's parameters before each row, so nothing
                ' from the header update leaks into the line inserts.
                InsertDraftLines(cmd, mTransID)

                trans.Commit()
                mDraftSaved = True
                da.Dispose()
                cmd.Dispose()
                conn.Close()

                EnableFields(False)
                txtTransNo.Enabled = False
                ViewData()

                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                btnPrints.Disabled = False
                Dim mButton As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(mButton) Then
                    mButton.Visible = True
                End If
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If

                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
            Catch ex As Exception
                If Not mDraftSaved Then trans.Rollback()
                da.Dispose()
                cmd.Dispose()
                conn.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If

    End Sub

    ' Writes the grid's lines under the draft header mTransID, numbered from 0.
    Private Sub InsertDraftLines(ByVal cmd As MySqlCommand, ByVal mTransID As Object)
        Dim QueryString As String = ""
        ' Incremented only after a successful ExecuteNonQuery, so a grid of three rows gets
        ' LineIDs 0, 1 and 2, matching grid order.
        Dim mLineID As Integer = 0
        For Each mRow As GridViewRow In gvList.Rows
            ' Upper-casing makes the type comparison below ignore case, so "Customer" matches
            ' "CUSTOMER".
            Dim mType As String = UCase(CType(mRow.FindControl("lblType"), Label).Text)
            ' Values are positional: @creditSC fills SYSCred and @debitSC fills SYSDeb, and
            ' @remarks fills both LineMemo and remarks. ContraAct is stored empty, the six balDue
            ' columns start at 0 and isActive is '1'.
            QueryString = "Insert Into JEL " &
                          "(" &
                          " transID, " &
                          " LineID, " &
                          " lType, " &
                          " Account, " &
                          " Debit, " &
                          " Credit, " &
                          " SYSCred, " &
                          " SYSDeb, " &
                          " FCDebit, " &
                          " FCCredit, " &
                          " FCCurrency, " &
                          " DueDate, " &
                          " ContraAct, " &
                          " LineMemo, " &
                          " ref1, " &
                          " ref2, " &
                          " ref3, " &
                          " vatAmount, " &
                          " vatCode, " &
                          " basetAmount, " &
                          " balDueCre, " &
                          " balDueDeb, " &
                          " balDueFCCre, " &
                          " balDueFCDeb, " &
                          " balDueSCCre, " &
                          " balDueSCDeb, " &
                          " ocrcode, " &
                          " ocrcode2, " &
                          " ocrcode3, " &
                          " ocrcode4, " &
                          " ocrcode5, " &
                          " isActive, " &
                          " remarks, " &
                          " dtAdded, " &
                          " addedByuser " &
                          " ) Values " &
                          "( @transID, @lineID, @lType, @account, @debit, @credit, @creditSC, @debitSC, @debitFC, @creditFC, " &
                          " @currency, @dueDate, '', @remarks, @ref1, @ref2, @ref3, @vatAmount, @vatCode, @baseAmount, " &
                          " 0, 0, 0, 0, 0, 0, @ocrCode, @ocrCode2, @ocrCode3, @ocrCode4, @ocrCode5, '1', @remarks, now(), @addedByUser ) "
            cmd.CommandText = QueryString
            ' Clearing on every row drops the previous row's values and, on the first row,
            ' whatever the caller left on the shared command. Each insert therefore binds exactly
            ' the parameters added below.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@transID", mTransID)
            cmd.Parameters.AddWithValue("@lineID", mLineID)
            ' Line type codes: CUSTOMER gives "2", SUPPLIER gives "3", and any other label, blank
            ' included, gives "1".
            cmd.Parameters.AddWithValue("@lType", IIf(mType = "CUSTOMER", "2", IIf(mType = "SUPPLIER", "3", "1")))
            ' FindControl returns Nothing for a missing control, and reading .Text then throws.
            ' The exception reaches the caller's Catch, which rolls back header and lines
            ' together.
            cmd.Parameters.AddWithValue("@account", Trim(CType(mRow.FindControl("txtControlAcct"), TextBox).Text))
            cmd.Parameters.AddWithValue("@debit", CheckIfNumber(CType(mRow.FindControl("txtDebit"), TextBox).Text))
            cmd.Parameters.AddWithValue("@credit", CheckIfNumber(CType(mRow.FindControl("txtCredit"), TextBox).Text))
            cmd.Parameters.AddWithValue("@debitSC", CheckIfNumber(CType(mRow.FindControl("txtDebitSC"), TextBox).Text))
            cmd.Parameters.AddWithValue("@creditSC", CheckIfNumber(CType(mRow.FindControl("txtCreditSC"), TextBox).Text))
            cmd.Parameters.AddWithValue("@debitFC", CheckIfNumber(CType(mRow.FindControl("txtDebitFC"), TextBox).Text))
            cmd.Parameters.AddWithValue("@creditFC", CheckIfNumber(CType(mRow.FindControl("txtCreditFC"), TextBox).Text))
            ' An empty currency selection is stored on the lines as PHP, while the header receives
            ' the selection unchanged.
            cmd.Parameters.AddWithValue("@currency", IIf(cboCurrency.SelectedValue = "", "PHP", cboCurrency.SelectedValue))
            ' Every line takes the header's due date; the grid has no per-row date.
            cmd.Parameters.AddWithValue("@dueDate", Format(CDate(txtDueDate.Text), "yyyy-MM-dd"))
            cmd.Parameters.AddWithValue("@remarks", CType(mRow.FindControl("txtRemarks"), TextBox).Text)
            cmd.Parameters.AddWithValue("@ref1", CType(mRow.FindControl("txtRef1"), TextBox).Text)
            cmd.Parameters.AddWithValue("@ref2", CType(mRow.FindControl("txtRef2"), TextBox).Text)
            cmd.Parameters.AddWithValue("@ref3", CType(mRow.FindControl("txtRef3"), TextBox).Text)
            cmd.Parameters.AddWithValue("@vatAmount", CheckIfNumber(CType(mRow.FindControl("txtTaxAmount"), TextBox).Text))
            cmd.Parameters.AddWithValue("@vatCode", CType(mRow.FindControl("cboGvTaxCode"), DropDownList).SelectedValue)
            cmd.Parameters.AddWithValue("@baseAmount", CheckIfNumber(CType(mRow.FindControl("txtBaseAmount"), TextBox).Text))
            cmd.Parameters.AddWithValue("@ocrCode", CType(mRow.FindControl("txtOcrCode"), TextBox).Text)
            cmd.Parameters.AddWithValue("@ocrCode2", CType(mRow.FindControl("txtOcrCode2"), TextBox).Text)
            cmd.Parameters.AddWithValue("@ocrCode3", CType(mRow.FindControl("txtOcrCode3"), TextBox).Text)
            cmd.Parameters.AddWithValue("@ocrCode4", CType(mRow.FindControl("txtOcrCode4"), TextBox).Text)
            cmd.Parameters.AddWithValue("@ocrCode5", CType(mRow.FindControl("txtOcrCode5"), TextBox).Text)
            cmd.Parameters.AddWithValue("@addedByUser", Session("usercd"))
            cmd.ExecuteNonQuery()
            mLineID = mLineID + 1
        Next
    End Sub

    ''' <summary>
    ''' Posting happens only after ValidateFields passes, and the approval label then decides the
    ''' path.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim GetData As New BasePage
        If ValidateFields() = True Then
            ' With no approval yet, or after a return for edit, the user's access decides. When
            ' approval is required, the browser opens the approval popup with focus on the remarks
            ' box, and btnForApproval_Click then saves and sends instead of posting.
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.JournalEntry, Session("dbName"), "") Then
                    txtApprovalRemarks.Focus()
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    PostDocument(txtTransNo.Text)
                End If
            ElseIf lblApprovalStatus.Text = "Pending" Then
                ' Pending and Rejected refuse to post with a message, and Approved posts without
                ' asking again. A label with any other text falls through, and nothing happens.
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then
                PostDocument(txtTransNo.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs from the approval popup: it closes the popup, saves the form as a draft, then sends the
    ''' notification for the draft number the save placed in txtTransNo. It calls no ValidateFields
    ''' itself; the btnPost_Click path that opens the popup validates first.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        SaveDraftDocument()
        ' Without a committed draft there is no draft number to send, so the notification is
        ' skipped; the save's own popup has already reported the error.
        If Not mDraftSaved Then Exit Sub
        ' A non-zero return is treated as failure. Zero marks the document Pending and hides Edit,
        ' overriding the Edit visibility the save just set.
        If QUserAccess.SendNotification(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.JournalEntry, txtTransNo.Text, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub


    ''' <summary>
    ''' Validation gates the save; SaveDraftDocument reports success or failure itself through its
    ''' popups.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() = True Then
            SaveDraftDocument()
        End If
    End Sub

End Class
