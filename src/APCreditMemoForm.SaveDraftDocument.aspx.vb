Imports System.Data
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Class APCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' SaveDraftDocument writes the credit-memo header from the page controls to apcreditmemoh as a
    ''' Draft, inside one ReadCommitted MySQL transaction, and then sets the page to read-only. An
    ''' empty Session("transNo") means the form holds a new entry, which is inserted under a fresh
    ''' draft number. Otherwise the row whose draftNo equals Session("transNo") is updated. Every
    ''' path that fails validation or raises an exception rolls back, closes the connection and
    ''' shows a popup instead of throwing.
    ''' </summary>
    Public Sub SaveDraftDocument()
        ' clsCore is used here only for GetSQLQuery (the duplicate-number check) and
        ' GetConnection. Both use the database named in Session("dbName").
        Dim clsCore As New BasePage
        Dim strSQLQuery As String = ""
        Dim dtHeader As New DataTable
        ' blnIsNew keeps the draft-number loop running while the candidate number already exists
        ' in apcreditmemoh. It starts True so the loop body runs at least once.
        Dim blnIsNew As Boolean = True

        ' Session("transNo") holds the draft number of the record on screen. The comparison is
        ' done without Trim, so only an empty or Nothing value takes the insert branch. A value
        ' made only of spaces goes to the update branch below.
        If Session("transNo") = "" Then 'NEW ENTRY
            ' The candidate draft number is shown in txtTransNo at once. Everything after this
            ' point reads it back from the textbox, not from a local variable.
            txtTransNo.Text = GenerateNewDraftNo()

            While blnIsNew
                ' This checks the candidate against existing headers by draftNo only, with no
                ' branch or user filter. The query runs outside the transaction opened later.
                strSQLQuery = "Select * From apcreditmemoh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                dtHeader = clsCore.GetSQLQuery(strSQLQuery, Session("dbName"))

                ' A hit means the number is taken. Another number is generated and the loop checks
                ' again until a number with no matching row is found.
                If dtHeader.Rows.Count > 0 Then 'existing, autoincrement number
                    blnIsNew = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    ' blnIsNew is cleared before the insert is attempted. Because of that, the
                    ' loop ends after this one pass whether the save commits, fails validation or
                    ' lands in the Catch. A failed save is never retried with another number.
                    blnIsNew = False

                    Dim conTrans As New MySqlConnection
                    Dim cmdTrans As New MySqlCommand
                    Dim sdaTransaction As New MySqlDataAdapter
                    Dim sdsTransacton As New DataSet

                    ' GetConnection returns a connection that this method opens, owns and closes
                    ' on every exit path. It also owns the transaction begun on it.
                    conTrans = clsCore.GetConnection(Session("dbName"))
                    conTrans.Open()
                    Dim trnTransaction As MySqlTransaction
                    trnTransaction = conTrans.BeginTransaction(IsolationLevel.ReadCommitted)
                    With cmdTrans
                        .Connection = conTrans
                        .Transaction = trnTransaction
                        ' These seven parameters are attached once to cmdTrans. They stay on the
                        ' command for every statement it later runs in this pass, so any SQL below
                        ' may use @vendorcode, @remarks and the others without adding them again.
                        .Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        .Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                        .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                        .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                    End With

                    Try
                        ' A non-numeric exchange rate is replaced by "1" before any SQL is built,
                        ' so CDbl(txtExchangeRate.Text) in the insert cannot fail on it. The
                        ' update branch further down has no such default.
                        If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
                        ' This inner test repeats the outer one using Trim. Its Else part rewrites
                        ' an existing header by its previous draft number instead of inserting
                        ' one.
                        If Trim(Session("transNo")) = "" Then
                            Dim strUDFNames As String = ""
                            Dim strUDFValues As String = ""
                            Dim dtUDFlist As New DataTable
                            ' Each row returned by CustomFields is read through its aliasID,
                            ' dataType, validationType and descr columns. Those values drive both
                            ' the column names and the values of the user-defined fields.
                            dtUDFlist = CustomFields(g_TableName)
                            ' Every UDF row adds "U_<aliasID>," to the column list whatever its
                            ' type. Each entry ends with a comma so the whole list can sit between
                            ' "tax," and "wtaxamount" in the INSERT. For example, aliasID Ref
                            ' gives "U_Ref,".
                            For Each drUDFlist In dtUDFlist.Rows
                                If Trim(strUDFNames) = "" Then
                                    strUDFNames = "U_" & drUDFlist("aliasID") & ","
                                Else
                                    strUDFNames = strUDFNames & "U_" & drUDFlist("aliasID") & ","
                                End If
                                ' Data types A and T are both handled as strings here, while the
                                ' update paths below handle only A. The validationType then picks
                                ' the control: N reads a TextBox and V reads a DropDownList.
                                If drUDFlist("dataType") = "A" OrElse drUDFlist("dataType") = "T" Then
                                    'Header UDFs
                                    Select Case drUDFlist("validationType")
                                        Case "N" 'TEXT
                                            ' The control is found by naming convention,
                                            ' txtU_<aliasID> for text boxes and cboU_<aliasID> for
                                            ' combos inside pnlUDF. Its trimmed value is bound as
                                            ' the parameter @U_<aliasID>, and the same placeholder
                                            ' goes into the VALUES list.
                                            Dim udfAlpha As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDFlist("aliasID")), TextBox)
                                            cmdTrans.Parameters.AddWithValue("@U_" & drUDFlist("aliasID"), Trim(udfAlpha.Text))
                                            If Trim(strUDFValues) = "" Then
                                                strUDFValues = "@U_" & drUDFlist("aliasID") & ","
                                            Else
                                                strUDFValues = strUDFValues & "@U_" & drUDFlist("aliasID") & ","
                                            End If

                                        Case "V" 'Combo Box
                                            Dim udfCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDFlist("aliasID")), DropDownList)
                                            cmdTrans.Parameters.AddWithValue("@U_" & drUDFlist("aliasID"), Trim(udfCombo.SelectedValue))
                                            If Trim(strUDFValues) = "" Then
                                                strUDFValues = "@U_" & drUDFlist("aliasID") & ","
                                            Else
                                                strUDFValues = strUDFValues & "@U_" & drUDFlist("aliasID") & ","
                                            End If
                                    End Select
                                ElseIf drUDFlist("dataType") = "D" Then
                                    Dim udfDate As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDFlist("aliasID")), TextBox)
                                    ' A blank date UDF is stored as DBNull. Otherwise CDate parses
                                    ' the text, and a value that cannot be parsed throws into the
                                    ' Catch below. The result is formatted to "yyyy-MM-dd
                                    ' HH:mm:ss", so 5/3/2024 becomes "2024-05-03 00:00:00" under a
                                    ' culture that reads month first.
                                    cmdTrans.Parameters.AddWithValue("@U_" & drUDFlist("aliasID"), If(Trim(udfDate.Text) = "", CObj(DBNull.Value), Format(CDate(udfDate.Text), "yyyy-MM-dd HH:mm:ss")))
                                    ' Appending without the empty-list test gives the same result,
                                    ' because concatenating onto an empty string needs no special
                                    ' first case.
                                    strUDFValues = strUDFValues & "@U_" & drUDFlist("aliasID") & ","
                                ElseIf drUDFlist("dataType") = "N" Then
                                    Select Case drUDFlist("validationType")
                                        Case "N" 'TEXT
                                            Dim udfNumeric As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDFlist("aliasID")), TextBox)
                                            ' Numeric UDFs are not bound as parameters. The text
                                            ' is converted with CDbl and written into the SQL as a
                                            ' quoted literal. With a culture that uses a period as
                                            ' decimal separator, "12.50" becomes "'12.5',".
                                            If IsNumeric(udfNumeric.Text) Then
                                                If Trim(strUDFValues) = "" Then
                                                    strUDFValues = "'" & CDbl(udfNumeric.Text) & "',"
                                                Else
                                                    strUDFValues = strUDFValues & "'" & CDbl(udfNumeric.Text) & "',"
                                                End If
                                            Else
                                                ' A non-numeric entry stops the whole save. The
                                                ' field's descr, with its apostrophes removed, names
                                                ' the field in the popup. The rollback ends the
                                                ' still-empty transaction, because no statement has
                                                ' run yet at this point in the loop.
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDFlist("descr"), "'", "") & "", "Invalid entry")
                                                trnTransaction.Rollback()
                                                sdaTransaction.Dispose()
                                                cmdTrans.Dispose()
                                                conTrans.Close()
                                                Exit Sub
                                            End If

                                        Case "V" 'Combo Box
                                            Dim udfCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDFlist("aliasID")), DropDownList)
                                            ' A numeric combo is checked on its SelectedValue and
                                            ' inlined the same way as a numeric text box. Its
                                            ' entries end in ", " rather than ",", which the SQL
                                            ' accepts the same way.
                                            If IsNumeric(udfCombo.SelectedValue) Then
                                                If Trim(strUDFValues) = "" Then
                                                    strUDFValues = "'" & CDbl(udfCombo.SelectedValue) & "', "
                                                Else
                                                    strUDFValues = strUDFValues & "'" & CDbl(udfCombo.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDFlist("descr"), "'", "") & "", "Invalid entry")
                                                trnTransaction.Rollback()
                                                sdaTransaction.Dispose()
                                                cmdTrans.Dispose()
                                                conTrans.Close()
                                                Exit Sub
                                            End If
                                    End Select
                                End If
                            Next

                            ' The header is inserted with transno set to '', status 'Draft',
                            ' invType 'A/P Credit Memo' and amountPaid '0'. amountBalance starts
                            ' equal to totalPaymentDue. The three dates are parsed with CDate and
                            ' every amount with CDbl, so an invalid date or amount throws into the
                            ' Catch before anything is executed. The UDF names and values are
                            ' spliced in at matching positions after tax.
                            strSQLQuery = "Insert Into apcreditmemoh ( " &
                                    "transno, " &
                                    " draftNo, " &
                                    " brcode, " &
                                    " status, " &
                                    " transDate, " &
                                    " invType, " &
                                    " deliveryDate, " &
                                    " documentDate, " &
                                    " vendorcode, " &
                                    " vendorRefNo, " &
                                    " remarks, " &
                                    " totalBeforeDiscount, " &
                                    " discount, " &
                                    " downpayment, " &
                                    " tax, " &
                                    "" & strUDFNames & "" &
                                    " wtaxamount, " &
                                    " totalPaymentDue, " &
                                    " salesPerson, " &
                                    " paymentTerms, " &
                                    " amountPaid, " &
                                    " amountBalance, " &
                                    " docType, " &
                                    " currencyCode, " &
                                    " exchangeRate, " &
                                    " dtAdded, " &
                                    " addedByuser " &
                                    " ) Values ( " &
                                    " '', " &
                                    " '" & Trim(txtTransNo.Text) & "', " &
                                        " '" & Session("brcode") & "', " &
                                    " 'Draft', " &
                                        " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                        " 'A/P Credit Memo', " &
                                        " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                                        " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                                    " @vendorcode, " &
                                    " @vendorRefNo, " &
                                    " @remarks, " &
                                    " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " &
                                    " '" & CDbl(txtDiscount.Text) & "', " &
                                    " '" & CDbl(txtDownPayment.Text) & "', " &
                                    " '" & CDbl(txtTax.Text) & "', " &
                                        "" & strUDFValues & "" &
                                    " '" & CDbl(txtWtaxAmount.Text) & "', " &
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                    " @salesPerson, " &
                                    " @paymentTerms, " &
                                    " '0', " &
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                    " @docType, " &
                                    " @currencyCode, " &
                                    " '" & CDbl(txtExchangeRate.Text) & "', " &
                                    " now(), " &
                                    " '" & Session("usercd") & "' " &
                                    " ) "

                            cmdTrans.CommandText = strSQLQuery
                            cmdTrans.CommandType = CommandType.Text
                            ' The header insert runs inside the transaction. It is not visible to
                            ' other ReadCommitted readers until Commit further down.
                            cmdTrans.ExecuteNonQuery()

                            ' This claims the line rows in apcreditmemol that still have an empty
                            ' transno and lnstatus for this branch and user. Each one gets the new
                            ' draft number, openqty is set to qty and lnstatus to 'POSTED'.
                            strSQLQuery = "Update apcreditmemol set " &
                                        "   transno='" & Trim(txtTransNo.Text) & "', " &
                                        "   openqty=qty, " &
                                        "   lnstatus='POSTED' where transno=''  " &
                                        "      and lnstatus=''  " &
                                        "      and brcode='" & Session("brcode") & "'" &
                                        "       and usercd='" & Session("usercd") & "'"

                            cmdTrans.CommandText = strSQLQuery
                            cmdTrans.CommandType = CommandType.Text
                            ' Header insert and line claim share one transaction. If either fails,
                            ' the Catch rolls back both, so no header is left without its lines
                            ' and no lines are left claimed without a header.
                            cmdTrans.ExecuteNonQuery()
                        Else
                            ' Only dataType A and N UDFs are written in this path, as "U_<aliasID>
                            ' = value," fragments for a SET list. For example, aliasID Ref gives
                            ' "U_Ref = @U_Ref,". Date and T-type UDF columns are not in the list,
                            ' so they keep their stored values.
                            Dim strUDFValues As String = ""
                            Dim dtUDFlist As New DataTable
                            dtUDFlist = CustomFields(g_TableName)
                            For Each drUDFlist In dtUDFlist.Rows
                                ' The string UDF cases bind their values as @U_<aliasID>
                                ' parameters, the same as in the insert path.
                                If drUDFlist("dataType") = "A" Then
                                    'Header UDFs
                                    Select Case drUDFlist("validationType")
                                        Case "N" 'TEXT
                                            Dim udfAlpha As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDFlist("aliasID")), TextBox)
                                            cmdTrans.Parameters.AddWithValue("@U_" & drUDFlist("aliasID"), Trim(udfAlpha.Text))
                                            If Trim(strUDFValues) = "" Then
                                                strUDFValues = "U_" & drUDFlist("aliasID") & " = @U_" & drUDFlist("aliasID") & ","
                                            Else
                                                strUDFValues = strUDFValues & "U_" & drUDFlist("aliasID") & " = @U_" & drUDFlist("aliasID") & ","
                                            End If

                                        Case "V" 'Combo Box
                                            Dim udfCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDFlist("aliasID")), DropDownList)
                                            cmdTrans.Parameters.AddWithValue("@U_" & drUDFlist("aliasID"), Trim(udfCombo.SelectedValue))
                                            If Trim(strUDFValues) = "" Then
                                                strUDFValues = "U_" & drUDFlist("aliasID") & " = @U_" & drUDFlist("aliasID") & ","
                                            Else
                                                strUDFValues = strUDFValues & "U_" & drUDFlist("aliasID") & " = @U_" & drUDFlist("aliasID") & ","
                                            End If
                                    End Select
                                ElseIf drUDFlist("dataType") = "N" Then
                                    Select Case drUDFlist("validationType")
                                        ' Numeric UDFs are inlined as quoted literals after an
                                        ' IsNumeric check. A failed check rolls back and leaves
                                        ' the method before the header update runs.
                                        Case "N" 'TEXT
                                            Dim udfNumeric As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDFlist("aliasID")), TextBox)
                                            If IsNumeric(udfNumeric.Text) Then
                                                If Trim(strUDFValues) = "" Then
                                                    strUDFValues = "U_" & drUDFlist("aliasID") & " = '" & CDbl(udfNumeric.Text) & "',"
                                                Else
                                                    strUDFValues = strUDFValues & "U_" & drUDFlist("aliasID") & " = '" & CDbl(udfNumeric.Text) & "',"
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDFlist("descr"), "'", "") & "", "Invalid entry")
                                                trnTransaction.Rollback()
                                                sdaTransaction.Dispose()
                                                cmdTrans.Dispose()
                                                conTrans.Close()
                                                Exit Sub
                                            End If

                                        Case "V" 'Combo Box
                                            Dim udfCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDFlist("aliasID")), DropDownList)
                                            If IsNumeric(udfCombo.SelectedValue) Then
                                                If Trim(strUDFValues) = "" Then
                                                    strUDFValues = "U_" & drUDFlist("aliasID") & " = '" & CDbl(udfCombo.SelectedValue) & "', "
                                                Else
                                                    strUDFValues = strUDFValues & "U_" & drUDFlist("aliasID") & " = '" & CDbl(udfCombo.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDFlist("descr"), "'", "") & "", "Invalid entry")
                                                trnTransaction.Rollback()
                                                sdaTransaction.Dispose()
                                                cmdTrans.Dispose()
                                                conTrans.Close()
                                                Exit Sub
                                            End If
                                    End Select
                                End If
                            Next
                            ' The row matched by the previous draft number in Session("transNo")
                            ' is rewritten, and its draftNo is replaced with the number now in
                            ' txtTransNo. amountPaid is reset to '0', and amountBalance is set
                            ' back to totalPaymentDue.
                            strSQLQuery = "Update apcreditmemoh set " &
                                        "   draftNo = '" & Trim(txtTransNo.Text) & "', " &
                                    "   brcode = '" & Session("brcode") & "', " &
                                        "   status = 'Draft', " &
                                        "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                        "   invType = 'A/P Credit Memo', " &
                                        "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                                        "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                                        "   vendorcode = @vendorcode, " &
                                        "   vendorRefNo = @vendorRefNo, " &
                                        "   remarks = @remarks, " &
                                        "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " &
                                        "   discount = '" & CDbl(txtDiscount.Text) & "', " &
                                     "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " &
                                        "   tax = '" & CDbl(txtTax.Text) & "', " &
                                        "" & strUDFValues & "" &
                                    "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " &
                                        "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                        "   salesPerson = @salesPerson, " &
                                        "   paymentTerms = @paymentTerms, " &
                                        "   amountPaid = '0', " &
                                        "   amountBalance = '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                        "   docType = @docType, " &
                                        "   currencyCode = @currencyCode, " &
                                        "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " &
                                        "   dtlastModified = now(), " &
                                        "   lastmodifiedByUser = '" & Session("usercd") & "'  " &
                                        "Where draftNo = '" & Session("transNo") & "' "

                            cmdTrans.CommandText = strSQLQuery
                            cmdTrans.CommandType = CommandType.Text
                            cmdTrans.ExecuteNonQuery()

                            ' The lines keyed by the old number are moved to the new draftNo
                            ' value. This keeps the header and the lines joined after the
                            ' renumbering in the statement above.
                            strSQLQuery = "Update apcreditmemol set " &
                                    "   transno='" & Trim(txtTransNo.Text) & "' " &
                                    "Where transNo = '" & Session("transNo") & "' "

                            cmdTrans.CommandText = strSQLQuery
                            cmdTrans.CommandType = CommandType.Text
                            cmdTrans.ExecuteNonQuery()
                        End If

                        ' The commit comes only after every statement in the chosen branch has
                        ' succeeded. The connection is closed right after, so the page refresh
                        ' below does not run against it.
                        trnTransaction.Commit()
                        sdaTransaction.Dispose()
                        cmdTrans.Dispose()
                        conTrans.Close()
                        ' The saved draft number is stored in Session("transNo"). After this, the
                        ' next call to SaveDraftDocument takes the update branch, and the refresh
                        ' calls below see the saved record.
                        Session("transNo") = txtTransNo.Text

                        ' Once saved, the header fields are locked. txtTransNo and txtTransDate
                        ' are disabled as well, so the draft number and transaction date cannot be
                        ' changed from this screen.
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Draft"
                        Session("stat") = "Draft"
                        ' InitializeSession and ViewData run after Session("transNo") and
                        ' Session("stat") are set, so they work from the new draft.
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()

                        ' Post, Save as Draft and Cancel are hidden, so the same content cannot be
                        ' submitted twice from the read-only view.
                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        ' Printing is enabled only when lblStatus reads Draft, Closed or Open.
                        ' Because the label is read after ViewData and GetPrintLayout have run,
                        ' the value they leave is the one that decides.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If

                        ' The copy buttons are disabled once the draft exists, so no further lines
                        ' can be copied into it from the read-only view.
                        btnCopyFrom.Enabled = False
                        btnCopyFromReturn.Enabled = False

                        btnClose.Visible = False
                        'Enable Add new button
                        Dim btnAddNew1 As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        ' btnAddNew is looked up inside ActionPanel rather than referenced
                        ' directly. When no Button with that ID is found, TryCast yields Nothing
                        ' and the step is skipped.
                        If Not IsNothing(btnAddNew1) Then btnAddNew1.Visible = True

                        ' Edit is offered only while the approval status label is empty or reads
                        ' "For Edit". Any other approval status hides it.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then btnEdit.Visible = True Else btnEdit.Visible = False

                        ' Setting the inline style to display:none hides the vendor search link on
                        ' the client, so the vendor cannot be changed until editing starts again.
                        lnkSearchVendor.Style.Item("display") = "none"
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        ' PopulateItems reloads the item grid before EnableDisableGvList(False)
                        ' locks it. The apply and edit-list buttons are disabled to match.
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                    Catch ex As Exception
                        ' Any exception in the Try ends up here, including a failed CDate, a
                        ' failed CDbl, a missing UDF control or a SQL error. The rollback undoes
                        ' whatever statements already ran, and the message has its apostrophes
                        ' removed before it is shown.
                        trnTransaction.Rollback()
                        sdaTransaction.Dispose()
                        cmdTrans.Dispose()
                        conTrans.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            End While
        Else 'UPDATE
            ' The update path opens its own connection and transaction in the same way as the
            ' insert path. It binds the same seven shared parameters before any SQL is built.
            Dim conTrans As New MySqlConnection
            Dim cmdTrans As New MySqlCommand
            Dim sdaTransaction As New MySqlDataAdapter
            Dim sdsTransacton As New DataSet

            conTrans = clsCore.GetConnection(Session("dbName"))
            conTrans.Open()
            Dim trnTransaction As MySqlTransaction
            trnTransaction = conTrans.BeginTransaction(IsolationLevel.ReadCommitted)
            With cmdTrans
                .Connection = conTrans
                .Transaction = trnTransaction
                .Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                .Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
            End With

            ' No exchange-rate default is applied in this path. A non-numeric rate makes CDbl in
            ' the SET list throw, and the error is handled by the Catch below.
            Try
                Dim strUDFValues As String = ""
                Dim dtUDFlist As New DataTable
                dtUDFlist = CustomFields(g_TableName)
                For Each drUDFlist In dtUDFlist.Rows
                    ' The UDF SET list is built the same way as in the renumbering update above.
                    ' Only dataType A and N fields are covered, with the N fields inlined as
                    ' literals after an IsNumeric check.
                    If drUDFlist("dataType") = "A" Then
                        'Header UDFs
                        Select Case drUDFlist("validationType")
                            Case "N" 'TEXT
                                Dim udfAlpha As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDFlist("aliasID")), TextBox)
                                cmdTrans.Parameters.AddWithValue("@U_" & drUDFlist("aliasID"), Trim(udfAlpha.Text))
                                If Trim(strUDFValues) = "" Then
                                    strUDFValues = "U_" & drUDFlist("aliasID") & " = @U_" & drUDFlist("aliasID") & ","
                                Else
                                    strUDFValues = strUDFValues & "U_" & drUDFlist("aliasID") & " = @U_" & drUDFlist("aliasID") & ","
                                End If

                            Case "V" 'Combo Box
                                Dim udfCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDFlist("aliasID")), DropDownList)
                                cmdTrans.Parameters.AddWithValue("@U_" & drUDFlist("aliasID"), Trim(udfCombo.SelectedValue))
                                If Trim(strUDFValues) = "" Then
                                    strUDFValues = "U_" & drUDFlist("aliasID") & " = @U_" & drUDFlist("aliasID") & ","
                                Else
                                    strUDFValues = strUDFValues & "U_" & drUDFlist("aliasID") & " = @U_" & drUDFlist("aliasID") & ","
                                End If
                        End Select
                    ElseIf drUDFlist("dataType") = "N" Then
                        Select Case drUDFlist("validationType")
                            Case "N" 'TEXT
                                Dim udfNumeric As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDFlist("aliasID")), TextBox)
                                If IsNumeric(udfNumeric.Text) Then
                                    If Trim(strUDFValues) = "" Then
                                        strUDFValues = "U_" & drUDFlist("aliasID") & " = '" & CDbl(udfNumeric.Text) & "',"
                                    Else
                                        strUDFValues = strUDFValues & "U_" & drUDFlist("aliasID") & " = '" & CDbl(udfNumeric.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDFlist("descr"), "'", "") & "", "Invalid entry")
                                    trnTransaction.Rollback()
                                    sdaTransaction.Dispose()
                                    cmdTrans.Dispose()
                                    conTrans.Close()
                                    Exit Sub
                                End If

                            Case "V" 'Combo Box
                                Dim udfCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDFlist("aliasID")), DropDownList)
                                If IsNumeric(udfCombo.SelectedValue) Then
                                    If Trim(strUDFValues) = "" Then
                                        strUDFValues = "U_" & drUDFlist("aliasID") & " = '" & CDbl(udfCombo.SelectedValue) & "', "
                                    Else
                                        strUDFValues = strUDFValues & "U_" & drUDFlist("aliasID") & " = '" & CDbl(udfCombo.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(drUDFlist("descr"), "'", "") & "", "Invalid entry")
                                    trnTransaction.Rollback()
                                    sdaTransaction.Dispose()
                                    cmdTrans.Dispose()
                                    conTrans.Close()
                                    Exit Sub
                                End If
                        End Select
                    End If
                Next
                ' The update rewrites the header matched by the trimmed Session("transNo") and
                ' keeps its draftNo, invType, amountPaid and amountBalance. Unlike the insert, it
                ' writes freight from txtFreight and does not write downpayment. The line table is
                ' not touched here.
                strSQLQuery = "Update apcreditmemoh Set " &
                    "   brcode = '" & Session("brcode") & "', " &
                    "   status = 'Draft', " &
                    "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                    "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                    "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                    "   vendorcode = @vendorcode, " &
                    "   doctype = @docType, " &
                    "   vendorRefNo = @vendorRefNo, " &
                    "   remarks = @remarks, " &
                    "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " &
                    "   discount = '" & CDbl(txtDiscount.Text) & "', " &
                    "   freight = '" & CDbl(txtFreight.Text) & "', " &
                    "   tax = '" & CDbl(txtTax.Text) & "', " &
                    "" & strUDFValues & "" &
                    "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " &
                    "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                    "   salesPerson = @salesPerson, " &
                    "   paymentTerms = @paymentTerms, " &
                    "   currencyCode = @currencyCode, " &
                    "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " &
                    "   dtLastModified  = now(), " &
                    "   lastModifiedByUser = '" & Session("usercd") & "' " &
                    " where draftNo = '" & Trim(Session("transNo")) & "' "

                cmdTrans.CommandText = strSQLQuery
                cmdTrans.CommandType = CommandType.Text
                ' The update is the only statement in this transaction. It is committed only if
                ' this statement succeeds.
                cmdTrans.ExecuteNonQuery()

                trnTransaction.Commit()
                sdaTransaction.Dispose()
                cmdTrans.Dispose()
                conTrans.Close()

                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                ' In this path InitializeSession runs before Session("stat") is set to "Draft",
                ' while the insert path sets the status first. Session("transNo") already holds
                ' the draft number here.
                InitializeSession()
                Session("stat") = "Draft"
                ViewData()

                GetPrintLayout()
                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                ' As after an insert, printing follows the status label left by ViewData and
                ' GetPrintLayout. The label is not set explicitly in this path.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                btnCopyFromReturn.Enabled = False
                'Enable Add new button
                Dim btnAddNew1 As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(btnAddNew1) Then btnAddNew1.Visible = True

                ' Edit is again offered only while the approval status is empty or "For Edit".
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then btnEdit.Visible = True Else btnEdit.Visible = False

                lnkSearchVendor.Style.Item("display") = "none"
                PopulateItems()
                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                ' Only a successful update sets Session("EditMode") to "False". The insert path
                ' and the failure paths leave it as it was.
                Session("EditMode") = "False"

            Catch ex As Exception
                ' A failed update is rolled back in full, so the header keeps its previous values.
                ' The form controls keep the user's entries, because the refresh above runs only
                ' after a commit.
                trnTransaction.Rollback()
                sdaTransaction.Dispose()
                cmdTrans.Dispose()
                conTrans.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
    End Sub

End Class
