' Posts a procurement plan document. Once the form validates, the code picks a transaction number
' that is not yet in the Procurementh header table. In one database transaction it then writes the
' header with status "For Approval" and marks the document's lines in Procurementl as posted. An
' empty Session("transNo") means a new document, so the header is inserted and the user's
' unassigned lines are claimed; otherwise Session("transNo") holds a draft number, and the draft
' header is updated under a freshly generated number and its lines are re-keyed to it. After a
' commit the session stores the new number and the page switches to a read-only posted state; on
' any error the transaction is rolled back and a popup shows the message.
Imports MySql.Data.MySqlClient

Partial Public Class ProcurementPlanForm
    Inherits System.Web.UI.Page

    '####################################################################
    'PostingHandler
    '####################################################################
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        ' A BasePage instance is used here only for its data helpers: GetSQLQuery for the number
        ' check and GetConnection for the transactional write.
        Dim helperDB As BasePage = New BasePage
        ' Nothing is read or written unless ValidateFields returns True; a failed validation
        ' leaves the page as it was.
        If ValidateFields() Then
            ' VB's late-bound comparison treats a missing Session("transNo") (Nothing) as equal to
            ' "", so a first post with no session value takes the new-record branch below.
            Dim strSQL As String = ""
            '--------------------------
            'new record
            If Session("transNo") = "" Then
                Dim dt As DataTable = New DataTable
                Dim gen As String
                Dim ifExists As Boolean

                ' Starts True so the loop runs at least once. Each pass either replaces a taken
                ' number or saves and sets this False, so the loop ends after one save attempt
                ' whether it succeeded or failed.
                ifExists = True

                Do While ifExists
                    ' The typed number is concatenated into the query, so EscapeString keeps
                    ' quotes in it from breaking the statement; any returned row means the number
                    ' is already used.
                    strSQL = "Select * From Procurementh where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                    dt = helperDB.GetSQLQuery(strSQL, CStr(Session("dbName")))
                    If dt.Rows.Count > 0 Then
                        ifExists = True
                        ' For example, if the number in txtTransNo already has a header row,
                        ' GenerateNewTransNo supplies another, it is written back to the textbox,
                        ' and the next pass checks that one; this repeats until a free number is
                        ' found.
                        gen = GenerateNewTransNo()
                        txtTransNo.Text = gen
                    Else
                        ifExists = False

                        '------------------------------------------------------------------------------------
                        'Save Header
                        'Save Detail here
                        '-----------------------------------------------------------------------------------
                        Dim conn As MySqlConnection = New MySqlConnection
                        Dim command As MySqlCommand = New MySqlCommand
                        Dim trans As MySqlTransaction
                        Dim adapter As New MySqlDataAdapter
                        Dim ds As New Data.DataSet
                        ' The connection is opened for the session's database. The header and
                        ' detail statements share one ReadCommitted transaction, so both are
                        ' committed together or rolled back together.
                        conn = helperDB.GetConnection(CStr(Session("dbName")))
                        conn.Open()
                        trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                        ' Every statement run through this command below is tied to the same
                        ' connection and open transaction.
                        With command
                            .Connection = conn
                            .Transaction = trans
                        End With
                        Try
                            '-------------Header--------------
                            If Not IsNumeric(txtExchangeRate.Text) Then
                                ' A blank or non-numeric exchange rate is replaced by 1, so the
                                ' CDbl conversion below does not throw and a rate of 1 is stored.
                                txtExchangeRate.Text = "1"
                            End If

                            ' The status is the literal 'For Approval' and dtAdded comes from the
                            ' database server's now(), so neither depends on form input.
                            strSQL = "Insert Into Procurementh ( transno, " & _
                                     " brcode, " & _
                                     " status, " & _
                                     " transDate, " & _
                                     " deliveryDate, " & _
                                     " documentDate, " & _
                                     " vendorcode, " & _
                                     " doctype, " & _
                                     " vendorRefNo, " & _
                                     " remarks, " & _
                                     " totalBeforeDiscount, " & _
                                     " discount, " & _
                                     " freight, " & _
                                     " tax, " & _
                                     " totalPaymentDue, " & _
                                     " buyer, " & _
                                     " departmentCode, " & _
                                     " budgetYear, " & _
                                     " paymentTerms, " & _
                                     " currencyCode, " & _
                                     " exchangerate, " & _
                                     " dtAdded, " & _
                                     " addedByuser " & _
                                     " )" & _
                                     " Values ( " & _
                                     " @transno, " & _
                                     " @brcode, " & _
                                     " 'For Approval', " & _
                                     " @transDate, " & _
                                     " @deliveryDate, " & _
                                     " @documentDate, " & _
                                     " @vendorcode, " & _
                                     " @doctype, " & _
                                     " @vendorRefNo, " & _
                                     " @remarks, " & _
                                     " @totalBeforeDiscount, " & _
                                     " @discount, " & _
                                     " @freight, " & _
                                     " @tax, " & _
                                     " @totalPaymentDue, " & _
                                     " @buyer, " & _
                                     " @departmentCode, " & _
                                     " @budgetYear, " & _
                                     " @paymentTerms, " & _
                                     " @currencyCode, " & _
                                     " @exchangerate, " & _
                                     " now(), " & _
                                     " @addedByuser " & _
                                     " ) "

                            With command
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                ' Values are bound as parameters. Dates are parsed by CDate under
                                ' the current culture and sent as yyyy-MM-dd text; a date CDate
                                ' cannot parse, or an amount CDbl cannot convert, throws here and
                                ' goes to the Catch, which rolls back.
                                .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                                ' Appending "" turns a missing session value into an empty string
                                ' rather than Nothing.
                                .Parameters.AddWithValue("@brcode", CStr(Session("brcode")) & "")
                                .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                                .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                                .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                                .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                                .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                                .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .Parameters.AddWithValue("@buyer", txtBuyer.Text)
                                .Parameters.AddWithValue("@departmentCode", cboDepartment.SelectedValue)
                                .Parameters.AddWithValue("@budgetYear", cboBudgetYear.SelectedValue)
                                .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                                .Parameters.AddWithValue("@addedByuser", CStr(Session("usercd")) & "")
                                .ExecuteNonQuery()
                            End With

                            '------Deatils---
                            strSQL = "Update Procurementl set " & _
                                     "   transno=@transno, " & _
                                     "   openqty=qty, " & _
                                     "   lnstatus='POSTED' where transno=''  " & _
                                     "      and lnstatus=''  " & _
                                     "      and brcode=@brcode" & _
                                     "       and usercd=@usercd"
                            ' Lines not yet tied to a document are found by an empty transno and
                            ' empty lnstatus for this branch and user. They are stamped with the
                            ' new number and marked POSTED, and openqty is set to qty; for
                            ' example, a line with qty 10 starts with openqty 10. Lines of other
                            ' users or branches are not touched.
                            With command
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@brcode", CStr(Session("brcode")) & "")
                                .Parameters.AddWithValue("@usercd", CStr(Session("usercd")) & "")
                                .ExecuteNonQuery()
                            End With

                            ' The commit runs only after both statements succeed; the command and
                            ' connection are then released.
                            trans.Commit()
                            adapter.Dispose()
                            command.Dispose()
                            conn.Close()
                            ' Storing the posted number in the session after the commit means
                            ' later code on this page sees a saved document rather than a new one.
                            Session("transNo") = txtTransNo.Text

                            ' Locks the form and reloads it, so the page shows the document as it
                            ' was committed.
                            EnableFields(False)
                            txtTransNo.Enabled = False
                            txtTransDate.Enabled = False
                            lblStatus.Text = "For Approval"
                            InitializeSession()
                            ViewData()

                            '---------------------------------
                            btnPost.Visible = False
                            ' After posting, only Print, Add New and Approved stay visible.
                            ' Editing, saving as draft, cancelling and posting again are hidden,
                            ' and the customer search link and line grid are disabled.
                            btnSaveAsDraft.Text = "Save as Draft"
                            btnSaveAsDraft.Visible = False
                            btnCancel.Visible = False
                            btnPrint.Visible = True
                            btnClose.Visible = False
                            btnAddNew.Visible = True
                            btnEdit.Visible = False
                            btnApproved.Visible = True
                            lnkSearchCustomer.Style("display") = "none"
                            PopulateItems()
                            ShowPopupMessage("Record Successfully Saved!", "Saved!")
                            EnableDisableGvList(False)
                            btnApplyChanges.Enabled = False
                            btnEditList.Enabled = False

                        Catch ex As Exception
                            ' Rollback discards the header insert and any detail update made so
                            ' far, so a failed post leaves no partial document; ifExists is
                            ' already False, so the loop stops after this.
                            trans.Rollback()
                            adapter.Dispose()
                            command.Dispose()
                            conn.Close()
                            ' Single quotes are removed from the exception text before it is
                            ' passed to the popup.
                            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                        End Try

                    End If
                Loop

            Else
                '-------------------------------
                'Old record
                Dim dt As DataTable = New DataTable
                ' Draft branch: Session("transNo") holds the draft's number, which is used below
                ' to find both the header (draftNo) and the lines (transno).
                Dim gen As String
                Dim ifExists As Boolean

                ifExists = True
                ' A new number is generated before the first check, so a posted draft never keeps
                ' its draft number; the loop then retries until the generated number is unused.
                txtTransNo.Text = GenerateNewTransNo()
                Do While ifExists
                    strSQL = "Select * From Procurementh where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                    dt = helperDB.GetSQLQuery(strSQL, CStr(Session("dbName")))
                    If dt.Rows.Count > 0 Then
                        ifExists = True
                        gen = GenerateNewTransNo()
                        txtTransNo.Text = gen
                    Else
                        ifExists = False

                        '------------------------------------------------------------------------------------
                        'Save Header
                        'Save Detail here
                        '-----------------------------------------------------------------------------------
                        Dim conn As MySqlConnection = New MySqlConnection
                        Dim command As MySqlCommand = New MySqlCommand
                        Dim trans As MySqlTransaction
                        Dim adapter As New MySqlDataAdapter
                        Dim ds As New Data.DataSet
                        conn = helperDB.GetConnection(CStr(Session("dbName")))
                        conn.Open()
                        trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                        With command
                            .Connection = conn
                            .Transaction = trans
                        End With
                        Try
                            '-------------Header--------------
                            If Not IsNumeric(txtExchangeRate.Text) Then
                                txtExchangeRate.Text = "1"
                            End If

                            ' The header row is found by draftNo equal to the session value and
                            ' receives the new transNo. brcode, departmentCode, dtAdded and
                            ' addedByuser are not in the SET list, so they keep their stored
                            ' values, while dtLastModified takes the server clock.
                            strSQL = "Update Procurementh Set " & _
                                     "   transNo = @transNo, " & _
                                     "   status = 'For Approval', " & _
                                     "   transDate = @transDate, " & _
                                     "   deliveryDate = @deliveryDate, " & _
                                     "   documentDate = @documentDate, " & _
                                     "   vendorcode = @vendorcode, " & _
                                     "   doctype = @doctype, " & _
                                     "   vendorRefNo = @vendorRefNo, " & _
                                     "   remarks = @remarks, " & _
                                     "   totalBeforeDiscount = @totalBeforeDiscount, " & _
                                     "   discount = @discount, " & _
                                     "   freight = @freight, " & _
                                     "   tax = @tax, " & _
                                     "   totalPaymentDue = @totalPaymentDue, " & _
                                     "   buyer = @buyer, " & _
                                     "   budgetYear = @budgetYear, " & _
                                     "   paymentTerms = @paymentTerms, " & _
                                     "   currencyCode = @currencyCode, " & _
                                     "   exchangerate = @exchangerate, " & _
                                     "   dtLastModified  = now(), " & _
                                     "   lastModifiedByUser = @lastModifiedByUser " & _
                                     " where draftNo = @draftNo "

                            With command
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                                .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                                .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                                .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                                .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                                .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .Parameters.AddWithValue("@buyer", txtBuyer.Text)
                                .Parameters.AddWithValue("@budgetYear", cboBudgetYear.SelectedValue)
                                .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                                .Parameters.AddWithValue("@lastModifiedByUser", CStr(Session("usercd")) & "")
                                ' This value is bound from the session, not the textbox, because
                                ' txtTransNo now holds the newly generated number.
                                .Parameters.AddWithValue("@draftNo", Trim(CStr(Session("transNo"))))
                                .ExecuteNonQuery()
                            End With

                            '-----details----------
                            strSQL = "Update Procurementl set " & _
                                     "   transno=@transno, " & _
                                     "   openqty=qty, " & _
                                     "   lnstatus='POSTED' where transno=@oldTransNo "
                            ' Draft lines are keyed by the draft number in transno. This statement
                            ' moves each such line to the new number, marks it POSTED and sets
                            ' openqty to qty. Unlike the new-record branch it filters on nothing
                            ' else, so every line under that number is included, whatever its
                            ' status, user or branch.
                            With command
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@oldTransNo", Trim(CStr(Session("transNo"))))
                                .ExecuteNonQuery()
                            End With

                            ' This is the same commit and cleanup as the new-record branch; the
                            ' session then switches from the draft number to the posted one.
                            trans.Commit()
                            adapter.Dispose()
                            command.Dispose()
                            conn.Close()
                            Session("transNo") = txtTransNo.Text

                            ' Applies the same read-only posted layout as the new-record branch,
                            ' reloading data and hiding the edit and post actions.
                            EnableFields(False)
                            txtTransNo.Enabled = False
                            txtTransDate.Enabled = False
                            lblStatus.Text = "For Approval"
                            InitializeSession()
                            ViewData()

                            '---------------------------------
                            btnPost.Visible = False
                            btnSaveAsDraft.Text = "Save as Draft"
                            btnSaveAsDraft.Visible = False
                            btnCancel.Visible = False
                            btnPrint.Visible = True
                            btnClose.Visible = False
                            btnAddNew.Visible = True
                            btnEdit.Visible = False
                            btnApproved.Visible = True
                            lnkSearchCustomer.Style("display") = "none"
                            PopulateItems()
                            ShowPopupMessage("Record Successfully Saved!", "Saved!")
                            EnableDisableGvList(False)
                            btnApplyChanges.Enabled = False
                            btnEditList.Enabled = False

                        Catch ex As Exception
                            ' Rollback leaves the draft header and lines under the draft number,
                            ' and Session("transNo") is unchanged, though txtTransNo keeps the
                            ' generated number.
                            trans.Rollback()
                            adapter.Dispose()
                            command.Dispose()
                            conn.Close()
                            ' The error popup is shown after the connection is closed, so the page
                            ' stays in its editable draft state for another attempt.
                            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                        End Try

                    End If
                Loop
            End If

        End If
    End Sub

End Class
