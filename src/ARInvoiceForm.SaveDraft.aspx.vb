' Saves the A/R invoice form as a draft row in the MySQL table invoiceh, either inserting a new
' header or updating the one whose draftNo equals the session's transaction number.
' Session("transNo") picks the path. When it is empty, a unique draft number is allocated, the
' header is inserted, and the user's staged lines, down payments and withholding-tax rows are
' tagged with that number. Otherwise, the header is updated in place and staged lines and tax rows
' are tagged. Within a path, every statement runs on one command, one connection and one
' ReadCommitted transaction, so the whole save commits or rolls back together. After the commit,
' the page is switched to a read-only draft view and its grids are reloaded.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Drawing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports Newtonsoft.Json
Imports System.Web.UI.HtmlControls
Imports AjaxControlToolkit

Partial Class ARInvoiceForm
    Inherits System.Web.UI.Page


#Region "Methods"
    ''' <summary>
    ''' Reads header fields, totals and user-defined fields from the page's controls and writes them
    ''' in one transaction. Dates go through CDate, and amounts go through CDbl on their text boxes.
    ''' Text that cannot be converted throws inside the Try, which rolls everything back and shows
    ''' the error.
    ''' </summary>
    Sub SaveDraftDocument()
        Dim objDB As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable
        ' Starts True so the draft-number loop below runs at least once. It is cleared only when a
        ' candidate number is found unused.
        Dim isNotUnique As Boolean = True

        ' In VB a Nothing session value also compares equal to "", so a first visit with no
        ' transaction number takes the create path. Any non-empty value means the draft already
        ' exists and is updated.
        If Session("transNo") = "" Then 'create

            ' The candidate draft number is shown in the form field, and the uniqueness check and
            ' the insert read it back from there.
            txtTransNo.Text = GenerateNewDraftNo()
            ' Keeps drawing new draft numbers until one has no invoiceh row. The save itself runs
            ' inside the loop's final pass, right after isNotUnique is set to False, so the loop
            ' ends after exactly one save attempt, whether it succeeds or fails.
            Do While (isNotUnique)
                strSQL = "Select * From invoiceh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                dt = objDB.GetSQLQuery(strSQL, Session("dbName"))
                ' A matching row means the number is taken. A fresh number is generated and
                ' checked again on the next pass.
                If dt.Rows.Count > 0 Then
                    isNotUnique = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    ' Clearing the flag here, before the Try, makes the loop stop after this pass
                    ' even if the save below throws and is handled in the Catch.
                    isNotUnique = False
                    'save here
                    Dim objConnection As New MySqlConnection()
                    Dim objCommand As New MySqlCommand()
                    Dim objAdapter As New MySqlDataAdapter()
                    Dim objDataSet As New DataSet()
                    ' The connection comes from BasePage for the database named in the session. It
                    ' is opened before the transaction begins because BeginTransaction needs an
                    ' open connection.
                    objConnection = objDB.GetConnection(Session("dbName"))
                    objConnection.Open()
                    Dim objTrans As MySqlTransaction = objConnection.BeginTransaction(IsolationLevel.ReadCommitted)

                    ' Binding the transaction to the single command object makes every later
                    ' ExecuteNonQuery part of the same unit of work. The command is reused for
                    ' each statement, and only its CommandText is swapped.
                    With objCommand
                        .Connection = objConnection
                        .Transaction = objTrans

                    End With

                    Try
                        ' A blank or non-numeric exchange rate is replaced with "1" before the SQL
                        ' is built. For example, an empty box is stored as exchangeRate 1 and no
                        ' longer makes CDbl throw.
                        If Not IsNumeric(txtExchangeRate.Text) Then
                            txtExchangeRate.Text = "1"
                        End If

                        If Trim(Session("transNo")) = "" Then
                            'save Header File
                            Dim strIdentifier As String = ""
                            Dim strUDFValues As String = ""
                            Dim dtUDF = New DataTable
                            ' Each row describes one user-defined column of g_TableName, with
                            ' aliasID, dataType, validationType and descr. The loop turns these
                            ' rows into the extra column names and values spliced into the INSERT.
                            dtUDF = CustomFields(g_TableName)


                            ' Builds two comma-terminated fragments in step: strIdentifier holds
                            ' column names and strUDFValues holds values. For example, text field
                            ' aliasID 1 (A/N) with value "abc" and numeric field aliasID 2 (N/N)
                            ' with value 5 give "U_1,U_2," and "@U_1,'5',". Each fragment ends in
                            ' a comma because fixed columns follow it in the statement.
                            For Each r In dtUDF.Rows
                                If Trim(strIdentifier) = "" Then
                                    strIdentifier = "U_" & r("aliasID") & ","
                                Else
                                    strIdentifier = strIdentifier & "U_" & r("aliasID") & ","
                                End If

                                ' Text fields ("A") are sent as named parameters @U_<aliasID>, so
                                ' their content is passed separately from the SQL text. Numeric
                                ' fields ("N") are checked and written into the statement as
                                ' quoted literals.
                                If r("dataType") = "A" Then
                                    Select Case r("validationType")
                                        Case "N"
                                            ' validationType "N" reads a free-text box named
                                            ' txtU_<aliasID>, and "V" reads a drop-down named
                                            ' cboU_<aliasID>. If no control of that name and type
                                            ' exists, TryCast yields Nothing, and reading .Text
                                            ' throws into the Catch.
                                            Dim txtBox1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                            If Trim(strUDFValues) = "" Then
                                                strUDFValues = "@U_" & r("aliasID") & ","
                                            Else
                                                strUDFValues = strUDFValues & "@U_" & r("aliasID") & ","
                                            End If
                                            ' These UDF parameters are added to the shared
                                            ' collection before the fixed header parameters. They
                                            ' stay on the command for every later statement in
                                            ' this transaction.
                                            objCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(txtBox1.Text))
                                        Case "V"
                                            Dim cboBox1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                            If Trim(strUDFValues) = "" Then
                                                strUDFValues = "@U_" & r("aliasID") & ","
                                            Else
                                                strUDFValues = strUDFValues & "@U_" & r("aliasID") & ","
                                            End If
                                            objCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(cboBox1.SelectedValue))
                                    End Select
                                ElseIf r("dataType") = "N" Then
                                    Select Case r("validationType")
                                        Case "N"
                                            Dim txtBox1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                            ' IsNumeric guards CDbl. The number is then
                                            ' concatenated in quotes, so MySQL receives it as a
                                            ' string literal and converts it to the column's type.
                                            If IsNumeric(txtBox1.Text) Then
                                                If Trim(strUDFValues) = "" Then
                                                    strUDFValues = "'" & CDbl(txtBox1.Text) & "',"
                                                Else
                                                    strUDFValues = strUDFValues & "'" & CDbl(txtBox1.Text) & "',"
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""), "Invalid entry")
                                                ' An invalid numeric UDF stops the whole save before
                                                ' any statement has run. The transaction is rolled
                                                ' back, the connection is closed and the method
                                                ' exits, leaving the form's values as typed so the
                                                ' user can correct them.
                                                objTrans.Rollback()
                                                objConnection.Close()
                                                Exit Sub
                                            End If

                                        Case "V"
                                            Dim cboBox1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                            If IsNumeric(cboBox1.SelectedValue) Then
                                                If Trim(strUDFValues) = "" Then
                                                    strUDFValues = "'" & CDbl(cboBox1.SelectedValue) & "', "
                                                Else
                                                    strUDFValues = strUDFValues & "'" & CDbl(cboBox1.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""), "Invalid entry")
                                            End If
                                    End Select
                                End If

                            Next

                            ' These named parameters serve the header INSERT and the three
                            ' follow-up UPDATEs. Because they share one command, @transNo, @brcode
                            ' and @usercd are bound once and reused by every statement.
                            ' Empty-string concatenation turns a Nothing session value into "".
                            With objCommand.Parameters
                                .AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .AddWithValue("@brcode", Session("brcode") & "")
                                .AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                                .AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                                .AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                                .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .AddWithValue("@docType", cboDocType.SelectedValue)
                                .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .AddWithValue("@usercd", Session("usercd") & "")
                                .AddWithValue("@shipTo", cboShipTo.SelectedValue)
                                .AddWithValue("@billTo", cboBillTo.SelectedValue)
                                .AddWithValue("@childBP", cboChildBP.SelectedValue)
                            End With

                            'insert into header table
                            strSQL = "Insert Into invoiceh ( " & _
                                        "transno, " & _
                                        " draftNo, " & _
                                        " brcode, " & _
                                        " status, " & _
                                        " transDate, " & _
                                        " invType, " & _
                                        " deliveryDate, " & _
                                        " documentDate, " & _
                                        " customercode, " & _
                                        " customerRefNo, " & _
                                        " remarks, " & _
                                        " totalBeforeDiscount, " & _
                                        " discount, " & _
                                        " downpayment, " & _
                                        " tax, " & _
                                        strIdentifier & _
                                        " wtaxamount, " & _
                                        " totalPaymentDue, " & _
                                        " salesPerson, " & _
                                        " paymentTerms, " & _
                                        " amountPaid, " & _
                                        " amountBalance, " & _
                                        " docType, " & _
                                        " currencyCode, " & _
                                        " exchangeRate, " & _
                                        " dtAdded, " & _
                                        " addedByuser, " & _
                                        " shipToAddress, " & _
                                        " billToAddress, " & _
                                        " childBP " & _
                                    " ) Values ( " & _
                                        " '', " & _
                                        " @transNo, " & _
                                        " @brcode, " & _
                                        " 'Draft', " & _
                                        " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                        " 'A/R Invoice', " & _
                                        " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                        " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                        " @customerCode, " & _
                                        " @customerRefNo, " & _
                                        " @remarks, " & _
                                        " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                        " '" & CDbl(txtDiscount.Text) & "', " & _
                                        " '" & CDbl(txtDownPayment.Text) & "', " & _
                                        " '" & CDbl(txtTax.Text) & "', " & _
                                        strUDFValues & _
                                        " '" & CDbl(txtWtaxAmount.Text) & "', " & _
                                        " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        " @salesPerson, " & _
                                        " @paymentTerms, " & _
                                        " '0', " & _
                                        " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        " @docType, " & _
                                        " @currencyCode, " & _
                                        " '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        " now(), " & _
                                        " @usercd, " & _
                                        " @shipTo, " & _
                                        " @billTo, " & _
                                        " @childBP " & _
                                        " ) "
                            ' The header is inserted with transno '' and the draft number in
                            ' draftNo, status 'Draft' and invType 'A/R Invoice'. amountPaid starts
                            ' at 0 and amountBalance starts at the total payment due. Dates are
                            ' formatted as yyyy-MM-dd text, and the UDF fragments sit between tax
                            ' and wtaxamount.
                            objCommand.CommandText = strSQL
                            objCommand.CommandType = CommandType.Text
                            ' The header must exist before the staged child rows below are pointed
                            ' at its number. All of them share the same uncommitted transaction.
                            objCommand.ExecuteNonQuery()

                            'update transno in details table
                            strSQL = "Update invoicel set " & _
                                       "   transno=@transNo, " & _
                                        "   openqty=qty, " & _
                                       "   lnstatus='POSTED' " & _
                                       "where transno='' " & _
                                       "       and lnstatus='' " & _
                                       "       and brcode=@brcode" & _
                                       "       and usercd=@usercd"

                            ' Adopts invoice lines staged without a number by this user in this
                            ' branch (transno '' and lnstatus ''). They get the new draft number,
                            ' an open quantity equal to their quantity, and lnstatus 'POSTED'.
                            ' Lines staged by other users or branches are left alone.
                            objCommand.CommandText = strSQL
                            objCommand.CommandType = CommandType.Text
                            objCommand.ExecuteNonQuery()

                            'update downpayment table
                            strSQL = "Update invoiceDP set " & _
                                       "   invtransno=@transNo " & _
                                       "where invtransno='' " & _
                                       "       and addedByUser=@usercd"

                            ' Links down-payment rows this user added without an invoice number to
                            ' the new draft. Only rows whose invtransno is still '' are touched.
                            objCommand.CommandText = strSQL
                            objCommand.CommandType = CommandType.Text
                            objCommand.ExecuteNonQuery()

                            'update InvoiceWTax table
                            strSQL = "Update InvoiceWTax set " & _
                                   "   transNo = @transNo " & _
                                   "Where transNo = '' " & _
                                   "    and addedByUser = @usercd "
                            ' Attaches this user's untagged withholding-tax rows to the draft
                            ' number, in the same way as the down payments above.
                            objCommand.CommandText = strSQL
                            objCommand.CommandType = CommandType.Text
                            objCommand.ExecuteNonQuery()
                        Else

                            'update header table
                            Dim strUDFValues As String = ""
                            Dim dtUDF = New DataTable
                            dtUDF = CustomFields(g_TableName)

                            ' Produces "U_<aliasID> = @U_<aliasID>," for text fields and
                            ' "U_<aliasID> = '<number>'," for numeric ones. For example, fields 1
                            ' (text) and 2 (numeric, 5) give "U_1 = @U_1,U_2 = '5',". The trailing
                            ' comma is followed by the wtaxamount assignment.
                            For Each r In dtUDF.Rows
                                If r("dataType") = "A" Then
                                    Select Case r("validationType")
                                        Case "N"
                                            Dim txtBox1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                            If Trim(strUDFValues) = "" Then
                                                strUDFValues = "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                            Else
                                                strUDFValues = strUDFValues & "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                            End If
                                            objCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(txtBox1.Text))
                                        Case "V"
                                            Dim cboBox1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                            If Trim(strUDFValues) = "" Then
                                                strUDFValues = "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                            Else
                                                strUDFValues = strUDFValues & "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                            End If
                                            objCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(cboBox1.SelectedValue))
                                    End Select
                                ElseIf r("dataType") = "N" Then
                                    Select Case r("validationType")
                                        Case "N"
                                            Dim txtBox1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                            If IsNumeric(txtBox1.Text) Then
                                                If Trim(strUDFValues) = "" Then
                                                    strUDFValues = "U_" & r("aliasID") & " = '" & CDbl(txtBox1.Text) & "',"
                                                Else
                                                    strUDFValues = strUDFValues & "U_" & r("aliasID") & " = '" & CDbl(txtBox1.Text) & "',"
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""), "Invalid entry")
                                            End If

                                        Case "V"
                                            Dim cboBox1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                            If IsNumeric(cboBox1.SelectedValue) Then
                                                If Trim(strUDFValues) = "" Then
                                                    strUDFValues = "U_" & r("aliasID") & " = '" & CDbl(cboBox1.SelectedValue) & "', "
                                                Else
                                                    strUDFValues = strUDFValues & "U_" & r("aliasID") & " = '" & CDbl(cboBox1.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""), "Invalid entry")
                                            End If
                                    End Select
                                End If
                            Next

                            With objCommand.Parameters
                                .AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .AddWithValue("@brcode", Session("brcode") & "")
                                .AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                                .AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                                .AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                                .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .AddWithValue("@docType", cboDocType.SelectedValue)
                                .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .AddWithValue("@usercd", Session("usercd") & "")
                                .AddWithValue("@shipTo", cboShipTo.SelectedValue)
                                .AddWithValue("@billTo", cboBillTo.SelectedValue)
                                .AddWithValue("@childBP", cboChildBP.SelectedValue)
                                ' @oldTransNo holds the number the draft was saved under, while
                                ' @transNo holds the number now in the form. The header and
                                ' children are located by the old value and moved to the new one.
                                .AddWithValue("@oldTransNo", Session("transNo") & "")
                            End With

                            ' Rewrites every header field and also sets draftNo to @transNo. It
                            ' resets amountPaid to 0 and the balance to the total due, and stamps
                            ' dtlastModified and lastmodifiedByUser instead of the added fields.
                            strSQL = "Update invoiceh set " & _
                                        "   draftNo = @transNo, " & _
                                       "   brcode = @brcode, " & _
                                        "   status = 'Draft', " & _
                                        "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                        "   invType = 'A/R Invoice', " & _
                                        "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                        "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                        "   customercode = @customerCode, " & _
                                        "   customerRefNo = @customerRefNo, " & _
                                        "   remarks = @remarks, " & _
                                        "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                        "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                        "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                                        "   tax = '" & CDbl(txtTax.Text) & "', " & _
                                        strUDFValues & _
                                        "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " & _
                                        "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        "   salesPerson = @salesPerson, " & _
                                        "   paymentTerms = @paymentTerms, " & _
                                        "   amountPaid = '0', " & _
                                        "   amountBalance = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        "   docType = @docType, " & _
                                        "   currencyCode = @currencyCode, " & _
                                        "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "   dtlastModified = now(), " & _
                                        "   lastmodifiedByUser = @usercd, " & _
                                        "   shipToAddress = @shipTo, " & _
                                        "   billToAddress = @billTo, " & _
                                        "   childBP = @childBP " & _
                                        "Where draftNo = @oldTransNo "
                            objCommand.CommandText = strSQL
                            objCommand.CommandType = CommandType.Text
                            objCommand.ExecuteNonQuery()

                            'update transno in details table
                            strSQL = "Update invoicel set " & _
                                "   transno=@transNo " & _
                               "Where transNo = @oldTransNo "
                            ' Moves every line of the old draft to the current number. No status
                            ' or branch filter is applied here.
                            objCommand.CommandText = strSQL
                            objCommand.CommandType = CommandType.Text
                            objCommand.ExecuteNonQuery()

                            'update downpayment table
                            strSQL = "Update invoiceDP set " & _
                                 "   invtransno=@transNo " & _
                                 "Where invtransno = @oldTransNo "
                            objCommand.CommandText = strSQL
                            objCommand.CommandType = CommandType.Text
                            objCommand.ExecuteNonQuery()

                            'update InvoiceWTax table
                            strSQL = "Update InvoiceWTax set " & _
                                   "   transNo = @transNo " & _
                                   "Where transNo = @oldTransNo " & _
                                   "    and addedByUser = @usercd "
                            ' Unlike the line and down-payment updates, this re-tags
                            ' withholding-tax rows only when they were added by the current user.
                            objCommand.CommandText = strSQL
                            objCommand.CommandType = CommandType.Text
                            objCommand.ExecuteNonQuery()
                        End If
                        ' Commit happens only after every statement has succeeded. Disposing and
                        ' closing follow, and the page state below changes only on a successful
                        ' save.
                        objTrans.Commit()
                        objAdapter.Dispose()
                        objCommand.Dispose()
                        objConnection.Close()
                        ' Storing the saved number makes the next save take the update branch at
                        ' the top of this method instead of creating another draft.
                        Session("transNo") = txtTransNo.Text
                        ' Locks the form into view mode: input fields, the number and the date are
                        ' disabled, and the status label and session flag are set to Draft.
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
                        ' Printing is allowed only while the status label reads Draft after the
                        ' view has been reloaded. Otherwise the print button stays disabled.
                        If lblStatus.Text = "Draft" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnCopyFromSO.Enabled = False
                        btnClose.Visible = False
                        ' The Add New button sits in ActionPanel and is found by name. TryCast
                        ' gives Nothing if it is absent or of another type, so the check avoids a
                        ' null reference.
                        Dim Button1 As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(Button1) Then
                            Button1.Visible = True
                        End If

                        ' Editing is offered only when no approval status is shown or the status
                        ' is "For Edit". Any other approval state hides the Edit button.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If
                        lnkSearchCustomer.Style("display") = "none"

                        ' Reloads the item grid, schedule and down payments from the database so
                        ' they show the committed rows under the draft number. The line grid is
                        ' then locked with its edit buttons.
                        PopulateItems(Nothing)
                        PopulateSchedule()
                        PopulateDP()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False


                    Catch ex As Exception
                        ' Rollback is attempted only while the connection is still open. An
                        ' exception thrown before or during Open leaves nothing to roll back.
                        If objConnection.State = ConnectionState.Open Then objTrans.Rollback()
                        objAdapter.Dispose()
                        objCommand.Dispose()
                        objConnection.Close()

                        ' The exception text is shown with single quotes removed, and the form
                        ' keeps the user's input so the save can be retried.
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop
        Else 'update
            'save here
            Dim objConnection As New MySqlConnection()
            Dim objCommand As New MySqlCommand()
            Dim objAdapter As New MySqlDataAdapter()
            Dim objDataSet As New DataSet()
            ' The update path opens its own connection and transaction. It does not enter the
            ' draft-number loop because the draft already has a number.
            objConnection = objDB.GetConnection(Session("dbName"))
            objConnection.Open()
            Dim objTrans As MySqlTransaction = objConnection.BeginTransaction(IsolationLevel.ReadCommitted)

            With objCommand
                .Connection = objConnection
                .Transaction = objTrans

            End With

            ' As in the create path, all statements run through one command and one transaction,
            ' so the header update and the tagging of staged rows commit together.
            Try
                'update header table
                ' <update udfs>
                Dim strUDFValues As String = ""
                Dim dtUDF = New DataTable
                dtUDF = CustomFields(g_TableName)

                ' Builds SET fragments such as "U_1 = @U_1,U_2 = '5'," from the custom-field
                ' definitions. Text values are bound as parameters and numeric values are written
                ' inline in quotes.
                For Each r In dtUDF.Rows
                    If r("dataType") = "A" Then
                        Select Case r("validationType")
                            Case "N"
                                Dim txtBox1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                If Trim(strUDFValues) = "" Then
                                    strUDFValues = "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                Else
                                    strUDFValues = strUDFValues & "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                End If
                                objCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(txtBox1.Text))
                            Case "V"
                                Dim cboBox1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                If Trim(strUDFValues) = "" Then
                                    strUDFValues = "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                Else
                                    strUDFValues = strUDFValues & "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                End If
                                objCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(cboBox1.SelectedValue))
                        End Select
                    ElseIf r("dataType") = "N" Then
                        Select Case r("validationType")
                            Case "N"
                                Dim txtBox1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                If IsNumeric(txtBox1.Text) Then
                                    If Trim(strUDFValues) = "" Then
                                        strUDFValues = "U_" & r("aliasID") & " = '" & CDbl(txtBox1.Text) & "',"
                                    Else
                                        strUDFValues = strUDFValues & "U_" & r("aliasID") & " = '" & CDbl(txtBox1.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""), "Invalid entry")
                                    ' An invalid numeric value aborts the update before any
                                    ' statement runs. The transaction is rolled back, the
                                    ' connection is closed and the method returns with the form
                                    ' unchanged.
                                    objTrans.Rollback()
                                    objConnection.Close()
                                    Exit Sub
                                End If

                            Case "V"
                                Dim cboBox1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                If IsNumeric(cboBox1.SelectedValue) Then
                                    If Trim(strUDFValues) = "" Then
                                        strUDFValues = "U_" & r("aliasID") & " = '" & CDbl(cboBox1.SelectedValue) & "', "
                                    Else
                                        strUDFValues = strUDFValues & "U_" & r("aliasID") & " = '" & CDbl(cboBox1.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next
                ' </update udfs>

                With objCommand.Parameters
                    ' @transNo is taken from the form's number field and @oldTransNo from the
                    ' trimmed session value. The header is found by @oldTransNo, and staged rows
                    ' are tagged with @transNo.
                    .AddWithValue("@transNo", Trim(txtTransNo.Text))
                    .AddWithValue("@brcode", Session("brcode") & "")
                    .AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                    .AddWithValue("@docType", cboDocType.SelectedValue)
                    .AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                    .AddWithValue("@remarks", Trim(txtRemarks.Text))
                    .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                    .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                    .AddWithValue("@usercd", Session("usercd") & "")
                    .AddWithValue("@shipTo", cboShipTo.SelectedValue)
                    .AddWithValue("@billTo", cboBillTo.SelectedValue)
                    .AddWithValue("@childBP", cboChildBP.SelectedValue)
                    ' The session value is trimmed here, so stray spaces around the stored number
                    ' do not stop the WHERE draftNo match.
                    .AddWithValue("@oldTransNo", Trim(Session("transNo")))
                End With

                ' <update header table>
                strSQL = "Update invoiceh Set " & _
                               "   brcode = @brcode, " & _
                                "   status = 'Draft', " & _
                                "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                "   customercode = @customerCode, " & _
                                "   doctype = @docType, " & _
                                "   customerRefNo = @customerRefNo, " & _
                                "   remarks = @remarks, " & _
                                "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                "   freight = '" & CDbl(txtFreight.Text) & "', " & _
                                "   tax = '" & CDbl(txtTax.Text) & "', " & _
                                strUDFValues & _
                                "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " & _
                                "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                "   salesPerson = @salesPerson, " & _
                                "   paymentTerms = @paymentTerms, " & _
                                "   currencyCode = @currencyCode, " & _
                                "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "   dtLastModified  = now(), " & _
                                "   lastModifiedByUser = @usercd, " & _
                                "   shipToAddress = @shipTo, " & _
                                "   billToAddress = @billTo, " & _
                                "   childBP = @childBP " & _
                                " where draftNo = @oldTransNo "
                ' </update header table>

                objCommand.CommandText = strSQL
                ' The header keeps its draftNo and is matched by @oldTransNo. This statement
                ' writes freight and doctype, does not touch downpayment, amountPaid or
                ' amountBalance, and stamps the last-modified columns.
                objCommand.CommandType = CommandType.Text
                objCommand.ExecuteNonQuery()

                'update transno in details table
                strSQL = "Update invoicel set " & _
                    "   transno=@transNo, " & _
                    "   openqty=qty, " & _
                    "   lnstatus='POSTED' " & _
                   "where transno='' " & _
                   "       and lnstatus='' " & _
                   "       and brcode=@brcode" & _
                   "       and usercd=@usercd"
                ' Lines added during this edit session are still untagged (transno '' and lnstatus
                ' ''). They are adopted by the draft with openqty = qty and lnstatus 'POSTED',
                ' limited to the current branch and user.
                objCommand.CommandText = strSQL
                objCommand.CommandType = CommandType.Text
                objCommand.ExecuteNonQuery()

                'update InvoiceWTax table
                strSQL = "Update InvoiceWTax set " & _
                       "   transNo = @transNo " & _
                       "Where transNo = '' " & _
                       "    and addedByUser = @usercd "

                ' Adopts withholding-tax rows this user added while editing. Down-payment rows are
                ' not re-tagged in this path.
                objCommand.CommandText = strSQL
                objCommand.CommandType = CommandType.Text
                objCommand.ExecuteNonQuery()

                ' The commit comes before the view refresh, so the reload methods below read the
                ' saved data rather than the pending transaction.
                objTrans.Commit()
                objAdapter.Dispose()
                objCommand.Dispose()
                objConnection.Close()

                ' Switches the form back to read-only draft mode. Session("transNo") is left as it
                ' was because the header kept its draftNo.
                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                InitializeSession()
                Session("stat") = "Draft"
                ViewData()
                GetPrintLayout()

                ' The same button states as after a first save: post, save and cancel are hidden,
                ' printing depends on the status label, and copy actions are disabled.
                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                If lblStatus.Text = "Draft" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnClose.Visible = False

                btnCopyFrom.Enabled = False
                btnCopyFromSO.Enabled = False
                Dim Button1 As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(Button1) Then
                    Button1.Visible = True
                End If

                ' The Edit button reappears only for drafts with no approval status or one set to
                ' "For Edit".
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If
                lnkSearchCustomer.Style("display") = "none"

                ' Rebinds items, schedule and down payments from the database after the commit,
                ' then locks the line grid and its edit buttons.
                PopulateItems(Nothing)
                PopulateSchedule()
                PopulateDP()
                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                ' Clears the edit-mode flag so the page treats the draft as viewed rather than
                ' being edited.
                Session("EditMode") = "False"

            Catch ex As Exception
                ' Same cleanup as the create path: roll back if the connection is open, release
                ' the command and adapter, close the connection and report the error without
                ' changing the form.
                If objConnection.State = ConnectionState.Open Then objTrans.Rollback()
                objAdapter.Dispose()
                objCommand.Dispose()
                objConnection.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
    End Sub


#End Region

End Class
