Imports MySql.Data.MySqlClient
Imports RenriVex.Cls
Imports VB = Microsoft.VisualBasic
Partial Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

#Region "Procedure"
    ''' <summary>
    ''' Saves the form as a draft in one of two ways, chosen by Session("transNo"). An empty value
    ''' means the document has no draft number yet, so a new header row is inserted. Otherwise the
    ''' header whose draftNo equals Session("transNo") is updated. Both paths write the header and
    ''' the lines inside one MySQL transaction, then switch the page to its saved, read-only state.
    ''' </summary>
    Sub SaveDraftDocument()
        Dim clsBase As New BasePage
        Dim strSQL As String = ""
        Dim dtChecker As New DataTable
        Dim addNew As Boolean = True
        ' In Visual Basic a missing session value (Nothing) compares equal to "", so a fresh
        ' session also takes this new-draft path.
        If Session("transNo") = "" Then
            ' The number shown in txtTransNo is what the header's draftNo column and the lines'
            ' transno column receive below.
            txtTransNo.Text = GenerateNewDraftNo()

            ' Repeats until a draft number is found that no header row already uses, drawing a new
            ' number for each collision. The loop ends after the first unused number, whether or
            ' not the save that follows succeeds.
            Do While addNew = True
                ' Only the row count of this check is used; any row found means the number is
                ' taken.
                strSQL = "Select * From ardownpaymentinvoiceh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                dtChecker = clsBase.GetSQLQuery(strSQL, Session("dbName"))
                If dtChecker.Rows.Count > 0 Then
                    addNew = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    ' Cleared before the save starts, so neither a successful commit nor an error
                    ' caught below restarts the loop.
                    addNew = False

                    Dim MyConnection As MySqlConnection = New MySqlConnection
                    Dim MyCommand As MySqlCommand = New MySqlCommand
                    Dim ODBCDataAdp As New MySqlDataAdapter
                    Dim MyDataSet As New DataSet
                    ' The connection is opened and the transaction begun outside the Try, so a
                    ' failure in these steps is not handled by the Catch below and leaves this
                    ' method.
                    MyConnection = clsBase.GetConnection(Session("dbName"))
                    MyConnection.Open()
                    ' The header insert and the line update share this transaction. Either both
                    ' are kept at the commit, or the Catch rolls back both.
                    Dim MyTransaction As MySqlTransaction = MyConnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    With MyCommand
                        .Connection = MyConnection
                        .Transaction = MyTransaction
                    End With

                    Try
                        ''Insert header

                        If IsNumeric(txtExchangeRate.Text) = False Then txtExchangeRate.Text = "1"

                        ' Tested again inside the new-draft branch. Trim of an empty or missing
                        ' value gives "", which is the same condition as the outer test.
                        If Trim(Session("transNo")) = "" Then
                            ''new entry
                            Dim strFields As String = ""
                            Dim strValue As String = ""
                            Dim dtudfFields As New DataTable
                            ' User-defined header fields become extra U_<aliasID> columns.
                            ' strFields collects the column list and strValue the matching
                            ' literals in the same order. Each item ends in a comma because both
                            ' strings are spliced into the middle of the fixed lists, between tax
                            ' and totalPaymentDue.
                            dtudfFields = CustomFields(g_TableName)

                            ' A column name is added for every definition row. A value is added
                            ' only for data types "A" and "N" with validation type "N" or "V".
                            For Each dRow As DataRow In dtudfFields.Rows
                                ''insert entry
                                If Trim(strFields) = "" Then
                                    strFields = "U_" & dRow.Item("aliasID") & ","
                                Else
                                    strFields = strFields & "U_" & dRow.Item("aliasID") & ","
                                End If
                                ' Text ("A") values come from the user-field panel controls:
                                ' txtU_<aliasID> for validation "N" and cboU_<aliasID> for "V".
                                ' Each value is escaped with MySqlHelper.EscapeString, trimmed,
                                ' then quoted.
                                If dRow.Item("dataType") = "A" Then
                                    Select Case dRow.Item("validationType")
                                        Case "N"
                                            Dim txtUDTFValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dRow.Item("aliasID")), TextBox)
                                            If Trim(strValue) = "" Then
                                                strValue = "'" & Trim(MySqlHelper.EscapeString(txtUDTFValue.Text)) & "',"
                                            Else
                                                strValue = strValue & "'" & Trim(MySqlHelper.EscapeString(txtUDTFValue.Text)) & "',"

                                            End If


                                        Case "V"

                                            Dim cboUDTFValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dRow.Item("aliasID")), DropDownList)
                                            If Trim(strValue) = "" Then
                                                strValue = "'" & Trim(MySqlHelper.EscapeString(cboUDTFValue.SelectedValue)) & "',"
                                            Else
                                                strValue = strValue & "'" & Trim(MySqlHelper.EscapeString(cboUDTFValue.SelectedValue)) & "',"
                                            End If


                                    End Select
                                ElseIf dRow.Item("dataType") = "N" Then
                                    ' Numeric ("N") values are parsed with CDbl and written back
                                    ' as a quoted literal. For example, a box holding "12.50"
                                    ' becomes '12.5', because the double is turned back into text
                                    ' without trailing zeros.
                                    Select Case dRow.Item("validationType")
                                        Case "N"
                                            Dim txtUDTFValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dRow.Item("aliasID")), TextBox)
                                            ' IsNumeric guards the CDbl call. Empty or non-numeric
                                            ' text fails it, and the exception thrown below aborts
                                            ' the whole save through the Catch before any
                                            ' statement has run.
                                            If IsNumeric(txtUDTFValue.Text) Then
                                                If Trim(strValue) = "" Then
                                                    strValue = "'" & CDbl(txtUDTFValue.Text) & "',"

                                                Else
                                                    strValue = strValue & "'" & CDbl(txtUDTFValue.Text) & "',"

                                                End If
                                            Else
                                                ' Apostrophes are taken out of the field description
                                                ' so the message carries none. The Catch also strips
                                                ' them from the exception message it shows.
                                                Throw New Exception("Please enter a valid numeric value for " & Replace(dRow.Item("descr"), "'", ""))
                                            End If

                                        Case "V"

                                            Dim cboUDTFValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dRow.Item("aliasID")), DropDownList)
                                            ' The selected value of a numeric drop-down must parse
                                            ' as a number too. An empty or text selection stops
                                            ' the save in the same way.
                                            If IsNumeric(cboUDTFValue.SelectedValue) Then
                                                If Trim(strValue) = "" Then
                                                    strValue = "'" & CDbl(cboUDTFValue.SelectedValue) & "', "

                                                Else
                                                    strValue = strValue & "'" & CDbl(cboUDTFValue.SelectedValue) & "', "
                                                End If
                                            Else
                                                Throw New Exception("Please enter a valid numeric value for " & Replace(dRow.Item("descr"), "'", ""))
                                            End If


                                    End Select

                                End If
                            Next
                            'Insert header
                            strSQL = "Insert Into ardownpaymentinvoiceh" & _
                            " ( transno, " & _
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
                            strFields & _
                            " totalPaymentDue, " & _
                            " salesPerson, " & _
                            " paymentTerms, " & _
                            " amountPaid, " & _
                            " amountBalance, " & _
                            " docType, " & _
                            " currencyCode, " & _
                            " exchangeRate, " & _
                            " dpm, " & _
                            " wtaxamount, " & _
                            " dtAdded, " & _
                            " addedByuser, " & _
                            " shipToAddress, " & _
                            " billToAddress " & _
                            " ) Values ( " & _
                            " '', " & _
                            " '" & Trim(txtTransNo.Text) & "', " & _
                            " '" & Session("brcode") & "', " & _
                            " 'Draft', " & _
                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                            " 'A/R Downpayment Invoice', " & _
                            " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                            " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                            " '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "', " & _
                            " '" & MySqlHelper.EscapeString(Trim(txtCustomerRefNo.Text)) & "', " & _
                            " '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                            " '" & CDbl(txtDiscount.Text) & "', " & _
                            " '" & CDbl(txtDownPayment.Text) & "', " & _
                            " '" & CDbl(txtTax.Text) & "', " & _
                            strValue & _
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                            " '" & MySqlHelper.EscapeString(cbosalesPerson.SelectedValue) & "', " & _
                            " '" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "', " & _
                            " '0', " & _
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                            " '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " & _
                            " '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            " '" & CDbl(txtExchangeRate.Text) & "', " & _
                            " '" & CDbl(txtDownPaymentPercent.Text) & "', " & _
                            " '" & CDbl(txtWtaxAmount.Text) & "', " & _
                            " now(), " & _
                            " '" & Session("usercd") & "', " & _
                            " '" & MySqlHelper.EscapeString(cboShipTo.SelectedValue) & "', " & _
                            " '" & MySqlHelper.EscapeString(cboBillTo.SelectedValue) & "' " & _
                            " ) "
                            ' The insert stores '' in transno, 'Draft' in status and the draft
                            ' number in draftNo. Every amount box goes through CDbl, and every
                            ' date through CDate and then "yyyy-MM-dd". An empty or unparsable box
                            ' therefore throws and ends in the Catch with nothing written.
                            ' totalBeforeDiscount and amountBalance both take txtTotalPaymentDue,
                            ' and amountPaid starts at '0'.
                            MyCommand.CommandText = strSQL
                            MyCommand.CommandType = CommandType.Text
                            ' Runs on the command bound to the transaction, so a SQL error here
                            ' also lands in the Catch and is rolled back.
                            MyCommand.ExecuteNonQuery()


                            ''Update Lines

                            strSQL = "Update ardownpaymentinvoicel set  " & _
                            "  transno='" & Trim(txtTransNo.Text) & "', " & _
                            "   lnstatus='POSTED'" & _
                            " where transno=''" & _
                            "        and lnstatus=''" & _
                            "        and brcode='" & Session("brcode") & "'" & _
                            "       and usercd='" & Session("usercd") & "'"
                            ' Attaches line rows staged earlier with a blank transno and lnstatus
                            ' to the new draft number and marks them 'POSTED'. The only filter is
                            ' blank transno, blank lnstatus, Session("brcode") and
                            ' Session("usercd"). Every staged row of that user in that branch is
                            ' claimed.
                            MyCommand.CommandText = strSQL
                            MyCommand.CommandType = CommandType.Text
                            MyCommand.ExecuteNonQuery()

                        Else
                            Dim strUDTFUpdate As String = ""
                            Dim dtudfFields As New DataTable
                            ' In this update branch, strUDTFUpdate collects "U_<aliasID> = value,"
                            ' pairs and is spliced after tax in the SET list. With no user-defined
                            ' fields it stays empty, and the fixed list still joins up.
                            dtudfFields = CustomFields(g_TableName)

                            For Each dRow As DataRow In dtudfFields.Rows

                                If dRow.Item("dataType") = "A" Then
                                    Select Case dRow.Item("validationType")
                                        Case "N"
                                            Dim txtUDTFValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dRow.Item("aliasID")), TextBox)
                                            If Trim(strUDTFUpdate) = "" Then
                                                ' Text values here are escaped and trimmed in the
                                                ' same way as in the insert path, so a value entered
                                                ' either way is stored identically.
                                                strUDTFUpdate = "U_" & dRow.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(txtUDTFValue.Text)) & "',"
                                            Else
                                                strUDTFUpdate = strUDTFUpdate & "U_" & dRow.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(txtUDTFValue.Text)) & "',"

                                            End If


                                        Case "V"

                                            Dim cboUDTFValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dRow.Item("aliasID")), DropDownList)
                                            If Trim(strUDTFUpdate) = "" Then
                                                strUDTFUpdate = "U_" & dRow.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(cboUDTFValue.SelectedValue)) & "',"
                                            Else
                                                strUDTFUpdate = strUDTFUpdate & "U_" & dRow.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(cboUDTFValue.SelectedValue)) & "',"

                                            End If


                                    End Select
                                ElseIf dRow.Item("dataType") = "N" Then
                                    Select Case dRow.Item("validationType")
                                        Case "N"
                                            Dim txtUDTFValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dRow.Item("aliasID")), TextBox)
                                            If IsNumeric(txtUDTFValue.Text) Then
                                                If Trim(strUDTFUpdate) = "" Then
                                                    strUDTFUpdate = "U_" & dRow.Item("aliasID") & " = '" & CDbl(txtUDTFValue.Text) & "',"

                                                Else
                                                    strUDTFUpdate = strUDTFUpdate & "U_" & dRow.Item("aliasID") & " = '" & CDbl(txtUDTFValue.Text) & "',"

                                                End If
                                            Else
                                                ' In this branch an invalid number only shows a
                                                ' popup. That field is left out of the SET list, and
                                                ' the header update still runs.
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dRow.Item("descr"), "'", ""), "Invalid entry")
                                            End If

                                        Case "V"

                                            Dim cboUDTFValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dRow.Item("aliasID")), DropDownList)
                                            If IsNumeric(cboUDTFValue.SelectedValue) Then
                                                If Trim(strUDTFUpdate) = "" Then
                                                    strUDTFUpdate = "U_" & dRow.Item("aliasID") & " = '" & CDbl(cboUDTFValue.SelectedValue) & "', "

                                                Else
                                                    strUDTFUpdate = strUDTFUpdate & "U_" & dRow.Item("aliasID") & " = '" & CDbl(cboUDTFValue.SelectedValue) & "', "

                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dRow.Item("descr"), "'", ""), "Invalid entry")
                                            End If


                                    End Select

                                End If
                            Next

                            ''Update Header
                            strSQL = "Update ardownpaymentinvoiceh set  " & _
                 "  brcode = '" & Session("brcode") & "', " & _
                 "   status = 'Draft', " & _
                 "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                 "   invType = 'A/R Downpayment Invoice', " & _
                 "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                 "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                 "   customercode = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "', " & _
                 "   customerRefNo = '" & MySqlHelper.EscapeString(Trim(txtCustomerRefNo.Text)) & "', " & _
                 "   remarks = '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                 "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                 "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                 "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                 "   tax = '" & CDbl(txtTax.Text) & "', " & _
                 strUDTFUpdate & _
                 "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                 "   salesPerson = '" & MySqlHelper.EscapeString(cbosalesPerson.SelectedValue) & "', " & _
                 "   paymentTerms = '" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "', " & _
                 "   amountPaid = '0', " & _
                 "   amountBalance = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                 "   docType = '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " & _
                 "   currencyCode = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                 "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                 "   dpm = '" & CDbl(txtDownPaymentPercent.Text) & "', " & _
                 "   wtaxamount = '" & CDbl(txtWtaxAmount.Text) & "', " & _
                 "   dtLastModified = now(), " & _
                 "   LastModifiedByUser = '" & Session("usercd") & "', " & _
                 "   shipToAddress = '" & MySqlHelper.EscapeString(cboShipTo.SelectedValue) & "', " & _
                 "   billToAddress = '" & MySqlHelper.EscapeString(cboBillTo.SelectedValue) & "' " & _
                 " Where draftNo = '" & Session("transno") & "'"
                            ' The header row is matched by its draftNo against the session value,
                            ' not by transno.
                            MyCommand.CommandText = strSQL
                            MyCommand.CommandType = CommandType.Text
                            MyCommand.ExecuteNonQuery()


                            ''Update Lines

                            strSQL = "Update ardownpaymentinvoicel set  " & _
                   "  transno='" & Trim(txtTransNo.Text) & "'" & _
                   " Where transNo = '" & Session("transNo") & "' "
                            ' Moves lines whose transno equals the session value onto the number
                            ' in txtTransNo. When both hold the same draft number, the statement
                            ' changes no values.
                            MyCommand.CommandText = strSQL
                            MyCommand.CommandType = CommandType.Text
                            MyCommand.ExecuteNonQuery()

                        End If
                        ' The commit comes before any page change, so the form switches to its
                        ' saved state only after both statements are stored.
                        MyTransaction.Commit()
                        ODBCDataAdp.Dispose()
                        MyCommand.Dispose()
                        MyConnection.Close()

                        ' Storing the draft number makes the next call of this method take the
                        ' update branch instead of inserting a second header.
                        Session("transNo") = txtTransNo.Text
                        EnableFields(False)
                        txtTransNo.Enabled = False

                        ' The number and the transaction date are locked once the draft exists,
                        ' since the draft number now identifies the record.
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Draft"
                        Session("stat") = "Draft"
                        InitializeSession()

                        ViewData()
                        GetPrintLayout()
                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False

                        ' lblStatus was set to "Draft" a few steps above, so printing is always
                        ' enabled on this path.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False
                        ' The Add New button is looked up inside ActionPanel and shown only if
                        ' found, so a panel without it does not cause an error.
                        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btnAddNew) Then
                            btnAddNew.Visible = True
                        End If

                        ' Edit becomes available only while the approval status is empty or "For
                        ' Edit". Any other approval state hides it.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If
                        ' Hiding the customer search link through CSS keeps the customer from
                        ' being changed from the saved view.
                        lnkSearchCustomer.Style("display") = "none"

                        PopulateItems()

                        ' Reached only after the commit and every page update above have run
                        ' without an exception.
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        ' The line grid and its apply and edit buttons are disabled, so the lines
                        ' stay as saved.
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                    Catch ex As Exception

                        ' Rollback is attempted only while the connection is open. The success
                        ' path closes the connection right after the commit, so an error raised
                        ' after that point skips the rollback.
                        If MyConnection.State = ConnectionState.Open Then MyTransaction.Rollback()
                        ODBCDataAdp.Dispose()
                        MyCommand.Dispose()
                        MyConnection.Close()
                        ' The message shown is the exception text without apostrophes, whether it
                        ' came from a user-field check, a CDbl or CDate conversion, or the
                        ' database.
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try

                End If
            Loop
        Else
            ' Update path for an existing draft. The header with draftNo equal to
            ' Session("transNo") is rewritten and newly staged lines are attached, both in one
            ' transaction that is opened outside the Try, as in the insert path.
            Dim MyConnection As MySqlConnection = New MySqlConnection
            Dim MyCommand As MySqlCommand = New MySqlCommand
            Dim ODBCDataAdp As New MySqlDataAdapter
            Dim MyDataSet As New DataSet
            MyConnection = clsBase.GetConnection(Session("dbName"))
            MyConnection.Open()
            Dim MyTransaction As MySqlTransaction = MyConnection.BeginTransaction(IsolationLevel.ReadCommitted)
            With MyCommand
                .Connection = MyConnection
                .Transaction = MyTransaction
            End With

            Try
                Dim strUDTFUpdate As String = ""
                Dim dtudfFields As New DataTable
                ' The SET pairs are built in the same way as above. Here, however, a non-numeric
                ' value for a numeric field throws, so the update aborts before any statement
                ' runs.
                dtudfFields = CustomFields(g_TableName)

                For Each dRow As DataRow In dtudfFields.Rows

                    If dRow.Item("dataType") = "A" Then
                        Select Case dRow.Item("validationType")
                            Case "N"
                                Dim txtUDTFValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dRow.Item("aliasID")), TextBox)
                                If Trim(strUDTFUpdate) = "" Then
                                    strUDTFUpdate = "U_" & dRow.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(txtUDTFValue.Text)) & "',"
                                Else
                                    strUDTFUpdate = strUDTFUpdate & "U_" & dRow.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(txtUDTFValue.Text)) & "',"

                                End If


                            Case "V"

                                Dim cboUDTFValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dRow.Item("aliasID")), DropDownList)
                                If Trim(strUDTFUpdate) = "" Then
                                    strUDTFUpdate = "U_" & dRow.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(cboUDTFValue.SelectedValue)) & "',"
                                Else
                                    strUDTFUpdate = strUDTFUpdate & "U_" & dRow.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(cboUDTFValue.SelectedValue)) & "',"

                                End If


                        End Select
                    ElseIf dRow.Item("dataType") = "N" Then
                        Select Case dRow.Item("validationType")
                            Case "N"
                                Dim txtUDTFValue As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dRow.Item("aliasID")), TextBox)
                                If IsNumeric(txtUDTFValue.Text) Then
                                    If Trim(strUDTFUpdate) = "" Then
                                        strUDTFUpdate = "U_" & dRow.Item("aliasID") & " = '" & CDbl(txtUDTFValue.Text) & "',"

                                    Else
                                        strUDTFUpdate = strUDTFUpdate & "U_" & dRow.Item("aliasID") & " = '" & CDbl(txtUDTFValue.Text) & "',"

                                    End If
                                Else
                                    ' IsNumeric("") is False, so an empty numeric user field also
                                    ' blocks the update.
                                    Throw New Exception("Please enter a valid numeric value for " & Replace(dRow.Item("descr"), "'", ""))
                                End If

                            Case "V"

                                Dim cboUDTFValue As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dRow.Item("aliasID")), DropDownList)
                                If IsNumeric(cboUDTFValue.SelectedValue) Then
                                    If Trim(strUDTFUpdate) = "" Then
                                        strUDTFUpdate = "U_" & dRow.Item("aliasID") & " = '" & CDbl(cboUDTFValue.SelectedValue) & "', "

                                    Else
                                        strUDTFUpdate = strUDTFUpdate & "U_" & dRow.Item("aliasID") & " = '" & CDbl(cboUDTFValue.SelectedValue) & "', "

                                    End If
                                Else
                                    Throw New Exception("Please enter a valid numeric value for " & Replace(dRow.Item("descr"), "'", ""))
                                End If


                        End Select

                    End If
                Next

                ''Update Header
                strSQL = "Update ardownpaymentinvoiceh Set  " & _
                  "  brcode = '" & Session("brcode") & "', " & _
                  "   status = 'Draft', " & _
                  "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                  "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                  "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                  "   customercode = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "', " & _
                  "   doctype = '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " & _
                  "   customerRefNo = '" & MySqlHelper.EscapeString(Trim(txtCustomerRefNo.Text)) & "', " & _
                  "   remarks = '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                  "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                  "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                  "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                  "   dpm = '" & CDbl(txtDownPaymentPercent.Text) & "', " & _
                  "   tax = '" & CDbl(txtTax.Text) & "', " & _
                  strUDTFUpdate & _
                  "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " & _
                  "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                  "   salesPerson = '" & MySqlHelper.EscapeString(cbosalesPerson.SelectedValue) & "', " & _
                  "   paymentTerms = '" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "', " & _
                  "   currencyCode = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                  "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                  "   dtLastModified  = now(), " & _
                  "   lastModifiedByUser = '" & Session("usercd") & "' " & _
                  " where draftNo = '" & Trim(Session("transNo")) & "' "
                ' This SET list writes doctype, dpm and wtaxamount, with the user-field pairs
                ' placed between tax and wtaxamount. invType, amountPaid, amountBalance and both
                ' addresses keep their stored values.
                MyCommand.CommandText = strSQL
                MyCommand.CommandType = CommandType.Text
                MyCommand.ExecuteNonQuery()


                ''Update Lines

                strSQL = "Update ardownpaymentinvoicel set  " & _
                "  transno='" & Trim(txtTransNo.Text) & "', " & _
                "   openqty=qty, " & _
                "   lnstatus='POSTED'" & _
                " where transno=''" & _
                "        and lnstatus=''" & _
                "        and brcode='" & Session("brcode") & "'" & _
                "       and usercd='" & Session("usercd") & "'"
                ' Lines staged since the last save (blank transno and lnstatus for this branch and
                ' user) are attached to the draft number in txtTransNo. They also get openqty
                ' reset to qty and lnstatus 'POSTED'. Lines attached earlier match neither blank
                ' condition and are not touched.
                MyCommand.CommandText = strSQL
                MyCommand.CommandType = CommandType.Text
                MyCommand.ExecuteNonQuery()

                MyTransaction.Commit()
                ODBCDataAdp.Dispose()
                MyCommand.Dispose()
                MyConnection.Close()
                ' Page changes begin only after the commit, matching the order of the insert path.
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

                ' lblStatus is not set in this branch, so the result depends on its current text.
                ' "Draft", "Closed" or "Open" enable printing, and any other text disables it.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(btnAddNew) Then
                    btnAddNew.Visible = True
                End If

                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If
                lnkSearchCustomer.Style("display") = "none"
                PopulateItems()

                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                ' Edit mode is reset only on this update path, and only after a successful save.
                Session("EditMode") = "False"

            Catch ex As Exception
                ' Same rollback and cleanup as in the insert path. When the error comes before the
                ' commit, none of the saved-state page changes have run, so the form stays as the
                ' user left it.
                If MyConnection.State = ConnectionState.Open Then MyTransaction.Rollback()
                ODBCDataAdp.Dispose()
                MyCommand.Dispose()
                MyConnection.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If

    End Sub

#End Region


End Class
