Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports BeldeTix.GlobalCls
Imports BeldeTix.GlobalSubs

Partial Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves the layaway header as a draft inside one MySQL transaction. When Session("transNo") is
    ''' empty, a draft number is generated and an invoiceh row is inserted; the user's pending
    ''' invoicel lines and invoiceDP down payments are then tagged with that number. Otherwise the
    ''' existing draft is updated where draftNo equals Session("transNo"), and new pending lines are
    ''' tagged. On success, the page switches to read-only draft mode and its grids are reloaded. On
    ''' failure, everything done in the transaction is rolled back and a popup shows the error.
    ''' </summary>
    Sub SaveDraftDocument()

        Dim bp As New BasePage
        Dim strsql As String = ""
        Dim objDataTable As New DataTable
        ' Starts as True so the uniqueness loop below runs at least once. It turns False only when
        ' a generated number has no invoiceh row, and that same pass performs the save.
        Dim checkExistTransaction As Boolean = True

        '================================================================================================================================
        '================================================================================================================================
        '================================================================================================================================
        If Session("transNo") = "" Then
            ' Session("transNo") empty means no draft exists yet, so a fresh number is requested
            ' and shown in txtTransNo before any database write. The loop below keeps requesting
            ' numbers until one is free.
            txtTransNo.Text = GenerateNewDraftNo()
            '-------------CHECK IF TRANSACTION NUMBER EXIST----------------
            While checkExistTransaction
                ' Only existence matters here, so any invoiceh row whose draftNo equals the
                ' candidate counts as a clash, whatever its status or branch.
                strsql = "Select * From invoiceh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                objDataTable = bp.GetSQLQuery(strsql, Session("dbName"))
                ' On a clash, for example when the candidate number is already a draftNo in
                ' invoiceh, another number is drawn and the loop checks it again. No transaction
                ' is opened until a free number is found.
                If objDataTable.Rows.Count > 0 Then
                    checkExistTransaction = True   'TRANSACTION NUMBER EXIST
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    ' The free number is used at once. Because checkExistTransaction is now False,
                    ' the While ends after this pass, whether the save commits, rolls back in the
                    ' Catch, or leaves early through Exit Sub.
                    checkExistTransaction = False   'TRANSACTION NUMBER DOES NOT EXIST
                    '-----------------------------------------------------------------

                    Dim dbConnection As New MySqlConnection
                    Dim dbCommand As New MySqlCommand
                    Dim dAdapter As New MySqlDataAdapter
                    Dim ds As New DataSet


                    ' The connection comes from BasePage.GetConnection for the session's database.
                    ' Every statement below runs on the one dbCommand bound to dbTrans, so the
                    ' header insert and the invoicel and invoiceDP updates either all commit or
                    ' all roll back.
                    dbConnection = bp.GetConnection(Session("dbName"))
                    dbConnection.Open()
                    'Begin Transaction
                    Dim dbTrans As MySqlTransaction = dbConnection.BeginTransaction(IsolationLevel.ReadCommitted)

                    With dbCommand
                        .Connection = dbConnection
                        .Transaction = dbTrans
                    End With
                    Try
                        ' CDbl(txtExchangeRate.Text) is used in the insert, so a blank or
                        ' non-numeric rate is replaced with "1" first. The replacement is also
                        ' written back to the page, so the user sees 1 after the save. For
                        ' example, an empty box becomes "1" and is stored as exchangeRate 1.
                        If IsNumeric(txtExchangeRate.Text) = False Then
                            txtExchangeRate.Text = "1"
                        End If

                        'INSERT NEW TRANSACTION------------------------------------------------
                        If Trim(CStr(Session("transNo"))) = "" Then
                            'BEGIN DEFINE UDF FIELDS----------------------------------------------------
                            Dim qryColField As String = ""
                            Dim qryColValue As String = ""
                            Dim objUDFTable As New DataTable
                            ' The custom field definitions drive both the column list and the
                            ' value list of the insert. Each row supplies aliasID, dataType,
                            ' validationType and descr, and the page controls are found as txtU_
                            ' or cboU_ plus aliasID inside pnlUDF.
                            objUDFTable = CustomFields(GlobalCls.g_TableName)
                            For Each r In objUDFTable.Rows
                                ' Every column name ends with a comma, because the fixed
                                ' wtaxamount column always follows qryColField in the insert. If
                                ' there are no custom fields, qryColField stays empty and the
                                ' column list is still valid.
                                If Trim(qryColField) = "" Then
                                    qryColField = "U_" & r("aliasID") & ","
                                Else
                                    qryColField = qryColField & "U_" & r("aliasID") & ","
                                End If


                                ' Text fields ("A") are passed as named parameters holding the
                                ' trimmed entry. Numeric fields ("N") are checked with IsNumeric
                                ' and put into the statement as quoted literals built from CDbl.
                                If r("dataType") = "A" Then
                                    Select Case r("validationType")
                                        Case "N"
                                            ' TryCast gives Nothing when pnlUDF has no matching
                                            ' TextBox. Reading .Text on Nothing then throws, and
                                            ' the Catch below rolls the transaction back.
                                            Dim txtkey As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                            If Trim(qryColValue) = "" Then
                                                ' The placeholder name is built from the same
                                                ' aliasID as the AddWithValue name below, so "@U_"
                                                ' plus aliasID in the SQL binds to the parameter
                                                ' added on the next lines. The trailing comma works
                                                ' as it does for the column names.
                                                qryColValue = "@U_" & r("aliasID") & ","
                                            Else
                                                qryColValue = qryColValue & "@U_" & r("aliasID") & ","
                                            End If
                                            ' Parameters collect on the shared dbCommand and are
                                            ' never cleared. They stay attached for the invoicel
                                            ' and invoiceDP updates that reuse the command later.
                                            dbCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(txtkey.Text))
                                        Case "V"
                                            ' For a list field the stored value is the selected
                                            ' item's value, not its text. An empty selection is
                                            ' saved as an empty string.
                                            Dim cbokey As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & r("aliasID")), System.Web.UI.WebControls.DropDownList)
                                            If Trim(qryColValue) = "" Then
                                                qryColValue = "@U_" & r("aliasID") & ","
                                            Else
                                                qryColValue = qryColValue & "@U_" & r("aliasID") & ","
                                            End If
                                            dbCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(cbokey.SelectedValue))
                                    End Select

                                ElseIf r("dataType") = "N" Then
                                    Select Case r("validationType")
                                        Case "N"
                                            Dim txtkey As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                            ' IsNumeric accepts strings such as "1,200" or " 5 ".
                                            ' CDbl then turns them into a Double, and its string
                                            ' form is quoted into the SQL, so "1,200" becomes
                                            ' '1200'.
                                            If IsNumeric(txtkey.Text) Then
                                                If Trim(qryColValue) = "" Then
                                                    qryColValue = "'" & CDbl(txtkey.Text) & "',"
                                                Else
                                                    qryColValue = qryColValue & "'" & CDbl(txtkey.Text) & "',"
                                                End If
                                            Else
                                                ' A non-numeric entry in a numeric text field stops
                                                ' the whole save. The popup names the field, with
                                                ' apostrophes removed from its description. The
                                                ' transaction, which has written nothing yet, is
                                                ' rolled back and the connection closed.
                                                ' Session("transNo") stays empty, so the next save
                                                ' takes this new-draft path again with a fresh
                                                ' number.
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr").ToString, "'", ""), "Invalid entry")
                                                dbTrans.Rollback()
                                                dbCommand.Dispose()
                                                dbConnection.Close()
                                                Exit Sub
                                            End If
                                        Case "V"
                                            Dim cbokey As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & r("aliasID")), System.Web.UI.WebControls.DropDownList)
                                            ' A numeric list field is checked on its selected
                                            ' value, which is converted with CDbl in the same way
                                            ' as the text box case above.
                                            If IsNumeric(cbokey.SelectedValue) Then
                                                If Trim(qryColValue) = "" Then
                                                    qryColValue = "'" & CDbl(cbokey.SelectedValue) & "', "
                                                Else
                                                    qryColValue = qryColValue & "'" & CDbl(cbokey.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr").ToString, "'", ""), "Invalid entry")
                                            End If
                                    End Select
                                End If
                            Next
                            'END DEFINE UDF FIELDS---------------------------------------------------

                            'INSERT INVOICEH-------------------------------------------------------------------------------------------------------------------
                            strsql = "Insert Into invoiceh ( " _
                                   & "transno, " _
                                   & " draftNo, " _
                                   & " brcode, " _
                                   & " status, " _
                                   & " transDate, " _
                                   & " invType, " _
                                   & " deliveryDate, " _
                                   & " documentDate, " _
                                   & " customercode, " _
                                   & " customerRefNo, " _
                                   & " remarks, " _
                                   & " totalBeforeDiscount, " _
                                   & " discount, " _
                                   & " downpayment, " _
                                   & " tax, " _
                                   & qryColField _
                                   & " wtaxamount, " _
                                   & " totalPaymentDue, " _
                                   & " salesPerson, " _
                                   & " paymentTerms, " _
                                   & " amountPaid, " _
                                   & " amountBalance, " _
                                   & " docType, " _
                                   & " currencyCode, " _
                                   & " exchangeRate, " _
                                   & " dtAdded, " _
                                   & " addedByuser " _
                                   & " ) Values ( " _
                                   & " '', " _
                                   & " '" & Trim(txtTransNo.Text) & "', " _
                                   & " '" & Session("brcode") & "', " _
                                   & " 'Draft', " _
                                   & " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " _
                                   & " 'Lay Away', " _
                                   & " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " _
                                   & " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " _
                                   & " @customercode, " _
                                   & " @customerRefNo, " _
                                   & " @remarks, " _
                                   & " '" & CDbl(txtTotalPaymentDue.Text) & "', " _
                                   & " '" & CDbl(txtDiscount.Text) & "', " _
                                   & " '" & CDbl(txtDownPayment.Text) & "', " _
                                   & " '" & CDbl(txtTax.Text) & "', " _
                                   & qryColValue & " '" & CDbl(txtWtaxAmount.Text) & "', " _
                                   & " '" & CDbl(txtTotalPaymentDue.Text) & "', " _
                                   & " @salesPerson, " _
                                   & " @paymentTerms, " _
                                   & " '0', " _
                                   & " '" & CDbl(txtTotalPaymentDue.Text) & "', " _
                                   & " @docType, " _
                                   & " @currencyCode, " _
                                   & " '" & CDbl(txtExchangeRate.Text) & "', " _
                                   & " now(), " _
                                   & " '" & Session("usercd") & "' " _
                                   & " ) "
                            ' The header fields that come from the user are bound as parameters,
                            ' while dates and amounts are formatted into the SQL text.
                            ' AddWithValue names are matched to the placeholders by name, so
                            ' adding them after the string is built and after the custom field
                            ' parameters still binds correctly.
                            dbCommand.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            dbCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            dbCommand.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                            dbCommand.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            dbCommand.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            dbCommand.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            dbCommand.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            ' The insert stores an empty transno and puts the new number in
                            ' draftNo, with status 'Draft' and invType 'Lay Away'. amountPaid is
                            ' '0' and amountBalance equals the total payment due. For example, a
                            ' total due of 1500 gives amountPaid 0 and amountBalance 1500. CDate
                            ' on any of the three date boxes throws on text it cannot parse, which
                            ' sends control to the Catch.
                            dbCommand.CommandText = strsql
                            dbCommand.CommandType = CommandType.Text
                            dbCommand.ExecuteNonQuery()
                            'END INSERT INVOICEH-------------------------------------------------------------------------------------------------------------------

                            'UPDATE INVOICEL WITH TRANSNO AND LINESTATUS-----------------------------------------------------------------------------
                            strsql = "Update invoicel set " _
                                   & "   transno='" & Trim(txtTransNo.Text) & "', " _
                                   & "   openqty=qty, " _
                                   & "   lnstatus='POSTED' " _
                                   & "where transno='' " _
                                   & "       and lnstatus='' " _
                                   & "       and brcode='" & Session("brcode") & "'" _
                                   & "       and usercd='" & Session("usercd") & "'"
                            ' Lines count as pending when both transno and lnstatus are empty and
                            ' they belong to this session's branch and user. They are claimed for
                            ' the new draft: transno becomes the draft number, openqty is reset to
                            ' qty, and lnstatus becomes 'POSTED'. For example, a pending line with
                            ' qty 3 ends with openqty 3. Pending lines of other users or branches
                            ' are left as they are.
                            dbCommand.CommandText = strsql
                            dbCommand.CommandType = CommandType.Text
                            dbCommand.ExecuteNonQuery()
                            'END UPDATE INVOICEL WITH TRANSNO AND LINESTATUS-----------------------------------------------------------------------------

                            'UPDATE INVOICEDP WITH TRANSNO-----------------------------------------------------------------------------
                            strsql = "Update invoiceDP set " _
                                   & "   invtransno='" & Trim(txtTransNo.Text) & "' " _
                                   & "where invtransno='' " _
                                   & "       and addedByUser='" & Session("usercd") & "'"
                            ' Down payments entered by this user with an empty invtransno are
                            ' linked to the draft number. Unlike the line update, this match does
                            ' not check the branch.
                            dbCommand.CommandText = strsql
                            dbCommand.CommandType = CommandType.Text
                            dbCommand.ExecuteNonQuery()
                            'END UPDATE INVOICEDP WITH TRANSNO-----------------------------------------------------------------------------

                        Else
                            'UPDATE TRANSACTION------------------------------------------------
                            'BEGIN DEFINE UDF FIELDS----------------------------------------------------
                            Dim qryColValue As String = ""
                            Dim objUDFTable As New DataTable
                            objUDFTable = CustomFields(GlobalCls.g_TableName)
                            For Each r In objUDFTable.Rows
                                If r("dataType") = "A" Then
                                    Select Case r("validationType")
                                        Case "N"
                                            Dim txtkey As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                            If Trim(qryColValue) = "" Then
                                                qryColValue = "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                            Else
                                                qryColValue = qryColValue & "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                            End If
                                            dbCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(txtkey.Text))
                                        Case "V"
                                            Dim cbokey As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                            If Trim(qryColValue) = "" Then
                                                qryColValue = "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                            Else
                                                qryColValue = qryColValue & "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                            End If
                                            dbCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(cbokey.SelectedValue))
                                    End Select

                                ElseIf r("dataType") = "N" Then
                                    Select Case r("validationType")
                                        Case "N"
                                            Dim txtkey As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                            If IsNumeric(txtkey.Text) Then
                                                If Trim(qryColValue) = "" Then
                                                    qryColValue = "U_" & r("aliasID") & " = '" & CDbl(txtkey.Text) & "',"
                                                Else
                                                    qryColValue = qryColValue & "U_" & r("aliasID") & " = '" & CDbl(txtkey.Text) & "',"
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr").ToString, "'", ""), "Invalid entry")
                                            End If
                                        Case "V"
                                            Dim cbokey As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                            If IsNumeric(cbokey.SelectedValue) Then
                                                If Trim(qryColValue) = "" Then
                                                    qryColValue = "U_" & r("aliasID") & " = '" & CDbl(cbokey.SelectedValue) & "', "
                                                Else
                                                    qryColValue = qryColValue & "U_" & r("aliasID") & " = '" & CDbl(cbokey.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr").ToString, "'", ""), "Invalid entry")
                                            End If
                                    End Select
                                End If
                            Next
                            'END DEFINE UDF FIELDS---------------------------------------------------

                            'UPDATE INVOICEH-------------------------------------------------------------------------------------------------------------------
                            strsql = "Update invoiceh set " _
                                   & "   draftNo = '" & Trim(txtTransNo.Text) & "', " _
                                   & "   brcode = '" & Session("brcode") & "', " _
                                   & "   status = 'Draft', " _
                                   & "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " _
                                   & "   invType = 'Lay Away', " _
                                   & "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " _
                                   & "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " _
                                   & "   customercode = @customercode, " _
                                   & "   customerRefNo = @customerRefNo, " _
                                   & "   remarks = @remarks, " _
                                   & "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " _
                                   & "   discount = '" & CDbl(txtDiscount.Text) & "', " _
                                   & "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " _
                                   & "   tax = '" & CDbl(txtTax.Text) & "', " _
                                   & qryColValue & "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " _
                                   & "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " _
                                   & "   salesPerson = @salesPerson, " _
                                   & "   paymentTerms = @paymentTerms, " _
                                   & "   amountPaid = '0', " _
                                   & "   amountBalance = '" & CDbl(txtTotalPaymentDue.Text) & "', " _
                                   & "   docType = @docType, " _
                                   & "   currencyCode = @currencyCode, " _
                                   & "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " _
                                   & "   dtlastModified = now(), " _
                                   & "   lastmodifiedByUser = '" & Session("usercd") & "'  " _
                                   & "Where draftNo = '" & Session("transNo") & "' "
                            dbCommand.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            dbCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            dbCommand.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                            dbCommand.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            dbCommand.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            dbCommand.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            dbCommand.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            dbCommand.CommandText = strsql
                            dbCommand.CommandType = CommandType.Text
                            dbCommand.ExecuteNonQuery()
                            'END UPDATE INVOICEH-------------------------------------------------------------------------------------------------------------------

                            'UPDATE INVOICEL WITH TRANSNO BECAUSE TRANSNO VALUE IS EMPTY DURING THE UPDATION OF TRANSACTION------------------------------------------------
                            strsql = "Update invoicel set " _
                                   & "   transno='" & Trim(txtTransNo.Text) & "' " _
                                   & "Where transNo = '" & Session("transNo") & "' "
                            dbCommand.CommandText = strsql
                            dbCommand.CommandType = CommandType.Text
                            dbCommand.ExecuteNonQuery()
                            'END INVOICEL WITH TRANSNO BECAUSE TRANSNO VALUE IS EMPTY DURING THE UPDATION OF TRANSACTION------------------------------------------------

                            'UPDATE INVOICEDP WITH TRANSNO BECAUSE TRANSNO VALUE IS EMPTY DURING THE UPDATION OF TRANSACTION------------------------------------------------
                            strsql = "Update invoiceDP set " _
                                   & "   invtransno='" & Trim(txtTransNo.Text) & "' " _
                                   & "Where invtransno = '" & Session("transNo") & "' "
                            dbCommand.CommandText = strsql
                            dbCommand.CommandType = CommandType.Text
                            dbCommand.ExecuteNonQuery()
                            'END UPDATE INVOICEDP WITH TRANSNO BECAUSE TRANSNO VALUE IS EMPTY DURING THE UPDATION OF TRANSACTION------------------------------------------------

                        End If
                        '================================================================================================================================
                        '================================================================================================================================
                        'Commit Transaction
                        dbTrans.Commit()
                        dAdapter.Dispose()
                        dbCommand.Dispose()
                        dbConnection.Close()
                        ' From here on Session("transNo") holds the draft number. The next call of
                        ' this method therefore takes the update branch at the bottom instead of
                        ' generating another number.
                        Session("transNo") = txtTransNo.Text

                        ' The header and the number and date boxes are locked, so the saved draft
                        ' is shown read-only until Edit is used.
                        EnableFields(False)

                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False

                        lblStatus.Text = "Draft"
                        ' Session("stat") is set to "Draft" before InitializeSession, ViewData and
                        ' GetPrintLayout run, so each of them is called with the new draft number
                        ' and status already in the session.
                        Session("stat") = "Draft"

                        InitializeSession()
                        ViewData()
                        GetPrintLayout()

                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        ' After a first save, printing stays disabled and Copy From is turned off.
                        ' Post, Save as Draft, Cancel and Close are hidden.
                        btnPrints.Disabled = True
                        btnCopyFrom.Enabled = False

                        btnClose.Visible = False
                        ' TryCast returns Nothing when ActionPanel has no Button with this ID, so
                        ' the IsNothing check keeps a page without it from throwing.
                        Dim btnCopy As System.Web.UI.WebControls.Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), System.Web.UI.WebControls.Button)

                        If Not IsNothing(btnCopy) Then
                            btnCopy.Visible = True
                        End If

                        ' Edit is offered only when the draft has no approval status yet or has
                        ' been returned "For Edit". Any other status hides it.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        ' The customer search link is hidden with a CSS display value, so it stays
                        ' in the page but cannot be clicked while the draft is read-only.
                        lnkSearchCustomer.Style.Item("display") = "none"

                        ' The items, schedule and down payment views are reloaded after the
                        ' commit, so they show the rows that were just tagged with the draft
                        ' number.
                        PopulateItems(Nothing)
                        PopulateSchedule()
                        PopulateDP()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")

                        ' Line editing is switched off together with its apply and edit buttons,
                        ' matching the read-only header.
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False '--btn cancel LIST
                        btnEditList.Enabled = False
                    Catch ex As Exception
                        ' Rollback is attempted only while the connection is still open. The
                        ' message has its apostrophes removed before it is shown. Because the
                        ' transaction is undone, no header is saved and no lines or down payments
                        ' are claimed. txtTransNo keeps the generated number, but
                        ' Session("transNo") stays empty, so the next attempt starts over on the
                        ' new-draft path.
                        If dbConnection.State = ConnectionState.Open Then dbTrans.Rollback()
                        dAdapter.Dispose()
                        dbCommand.Dispose()
                        dbConnection.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try


                End If 'TRANSACTION NUMBER EXIST
            End While
        Else
            ' This branch updates an existing draft. Session("transNo") holds its draftNo and is
            ' used as the key of the update, and no new number is generated.
            Dim dbConnection As New MySqlConnection
            Dim dbCommand As New MySqlCommand
            Dim dAdapter As New MySqlDataAdapter
            Dim ds As New DataSet


            ' As in the insert path, every statement shares one ReadCommitted transaction through
            ' dbCommand, so the header and line updates commit or roll back together.
            dbConnection = bp.GetConnection(Session("dbName"))
            dbConnection.Open()
            'Begin Transaction
            Dim dbTrans As MySqlTransaction = dbConnection.BeginTransaction(IsolationLevel.ReadCommitted)

            With dbCommand
                .Connection = dbConnection
                .Transaction = dbTrans
            End With
            Try
                'BEGIN DEFINE UDF FIELDS----------------------------------------------------
                Dim qryColValue As String = ""
                Dim objUDFTable As New DataTable
                ' For an update each custom field becomes a "column = value," pair. Text fields
                ' bind to parameters and numeric fields are quoted literals. The trailing comma is
                ' absorbed by the wtaxamount assignment that always follows qryColValue.
                objUDFTable = CustomFields(GlobalCls.g_TableName)
                For Each r In objUDFTable.Rows
                    If r("dataType") = "A" Then
                        Select Case r("validationType")
                            Case "N"
                                ' A missing TextBox makes TryCast return Nothing, and the .Text
                                ' read below then throws into the Catch, which rolls back.
                                Dim txtkey As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                If Trim(qryColValue) = "" Then
                                    qryColValue = "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                Else
                                    qryColValue = qryColValue & "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                End If
                                ' Parameter names repeat the aliasID used in the SET pair, so "U_"
                                ' plus aliasID " = @U_" plus aliasID binds to this value.
                                dbCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(txtkey.Text))
                            Case "V"
                                Dim cbokey As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                If Trim(qryColValue) = "" Then
                                    qryColValue = "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                Else
                                    qryColValue = qryColValue & "U_" & r("aliasID") & " = @U_" & r("aliasID") & ","
                                End If
                                dbCommand.Parameters.AddWithValue("@U_" & r("aliasID"), Trim(cbokey.SelectedValue))
                        End Select

                    ElseIf r("dataType") = "N" Then
                        Select Case r("validationType")
                            Case "N"
                                Dim txtkey As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                ' IsNumeric followed by CDbl normalises the entry, so " 7.50 " is
                                ' written as '7.5'.
                                If IsNumeric(txtkey.Text) Then
                                    If Trim(qryColValue) = "" Then
                                        qryColValue = "U_" & r("aliasID") & " = '" & CDbl(txtkey.Text) & "',"
                                    Else
                                        qryColValue = qryColValue & "U_" & r("aliasID") & " = '" & CDbl(txtkey.Text) & "',"
                                    End If
                                Else
                                    ' A non-numeric numeric text field aborts the update before
                                    ' anything is written. The rollback and close leave the stored
                                    ' draft unchanged, and Session("transNo") still holds its
                                    ' number, so the user can correct the field and save again.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr").ToString, "'", ""), "Invalid entry")
                                    dbTrans.Rollback()
                                    dbCommand.Dispose()
                                    dbConnection.Close()
                                    Exit Sub
                                End If
                            Case "V"
                                Dim cbokey As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                ' A numeric list field is validated on its selected value and
                                ' written as a quoted literal.
                                If IsNumeric(cbokey.SelectedValue) Then
                                    If Trim(qryColValue) = "" Then
                                        qryColValue = "U_" & r("aliasID") & " = '" & CDbl(cbokey.SelectedValue) & "', "
                                    Else
                                        qryColValue = qryColValue & "U_" & r("aliasID") & " = '" & CDbl(cbokey.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr").ToString, "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next
                'END DEFINE UDF FIELDS---------------------------------------------------

                'UPDATE INVOICEH-------------------------------------------------------------------------------------------------------------------
                strsql = "Update invoiceh Set " _
                       & "   brcode = '" & Session("brcode") & "', " _
                       & "   status = 'Draft', " _
                       & "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " _
                       & "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " _
                       & "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " _
                       & "   customercode = @customercode, " _
                       & "   doctype = @docType, " _
                       & "   customerRefNo = @customerRefNo, " _
                       & "   remarks = @remarks, " _
                       & "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " _
                       & "   discount = '" & CDbl(txtDiscount.Text) & "', " _
                       & "   freight = '" & CDbl(txtFreight.Text) & "', " _
                       & "   tax = '" & CDbl(txtTax.Text) & "', " _
                       & qryColValue & "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " _
                       & "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " _
                       & "   salesPerson = @salesPerson, " _
                       & "   paymentTerms = @paymentTerms, " _
                       & "   currencyCode = @currencyCode, " _
                       & "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " _
                       & "   dtLastModified  = now(), " _
                       & "   lastModifiedByUser = '" & Session("usercd") & "' " _
                       & " where draftNo = '" & Trim(CStr(Session("transNo"))) & "' "
                ' This update sets freight and doctype and leaves draftNo, invType, downpayment,
                ' amountPaid and amountBalance at their stored values. The row is found by the
                ' trimmed Session("transNo"), so an edit cannot change the draft number.
                dbCommand.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                dbCommand.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                dbCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                dbCommand.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                dbCommand.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                dbCommand.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                dbCommand.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                dbCommand.CommandText = strsql
                dbCommand.CommandType = CommandType.Text
                ' CDbl on the amount boxes, including txtFreight, and CDate on the three date
                ' boxes throw on text they cannot parse, which rolls the update back in the Catch.
                dbCommand.ExecuteNonQuery()
                'END UPDATE INVOICEH-------------------------------------------------------------------------------------------------------------------

                'UPDATE INVOICEL WITH TRANSNO AND LINESTATUS BECAUSE INVOICEL.transno IS EMPTY IF NEW RECORD IS ADDED-----------------------------------------------------------------------------
                strsql = "Update invoicel set " _
                       & "   transno='" & Trim(txtTransNo.Text) & "', " _
                       & "   openqty=qty, " _
                       & "   lnstatus='POSTED' " _
                       & "where transno='' " _
                       & "       and lnstatus='' " _
                       & "       and brcode='" & Session("brcode") & "'" _
                       & "       and usercd='" & Session("usercd") & "'"
                ' Lines the user added while editing still have an empty transno and lnstatus.
                ' They are claimed for this draft with openqty reset to qty and lnstatus 'POSTED'.
                ' For example, a new line with qty 2 ends with openqty 2 and transno set to the
                ' draft number. Down payments are not re-linked on this path.
                dbCommand.CommandText = strsql
                dbCommand.CommandType = CommandType.Text
                dbCommand.ExecuteNonQuery()
                '================================================================================================================================
                '================================================================================================================================
                'Commit Transaction
                dbTrans.Commit()
                dAdapter.Dispose()
                dbCommand.Dispose()
                dbConnection.Close()
                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False

                ' In this path Session("stat") is set after InitializeSession, so "Draft" is the
                ' value ViewData and GetPrintLayout see.
                InitializeSession()
                Session("stat") = "Draft"
                ViewData()
                GetPrintLayout()

                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                ' Unlike the first save, printing is enabled after an update, while Post, Save as
                ' Draft, Cancel and Close are hidden and Copy From is disabled.
                btnPrints.Disabled = False
                btnClose.Visible = False
                btnCopyFrom.Enabled = False

                ' TryCast yields Nothing if ActionPanel has no btnAddNew Button, and the check
                ' below then skips it.
                Dim btnCopy As System.Web.UI.WebControls.Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), System.Web.UI.WebControls.Button)

                If Not IsNothing(btnCopy) Then
                    btnCopy.Visible = True
                End If

                ' Edit is available again only when there is no approval status or the status is
                ' "For Edit".
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If

                lnkSearchCustomer.Style.Item("display") = "none"

                ' The items, schedule and down payment views are rebuilt from the committed data,
                ' so newly claimed lines show up.
                PopulateItems(Nothing)
                PopulateSchedule()
                PopulateDP()
                ShowPopupMessage("Record Successfully Updated!", "Updated!")

                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False '--btn cancel LIST
                btnEditList.Enabled = False

                ' Edit mode is cleared only after a successful update. A failed update leaves
                ' Session("EditMode") as it was, so the user stays in edit mode.
                Session("EditMode") = "False"
            Catch ex As Exception
                ' Any exception undoes the whole update while the connection is open, closes it,
                ' and shows the message with apostrophes removed. The stored draft and its lines
                ' keep their previous values.
                If dbConnection.State = ConnectionState.Open Then dbTrans.Rollback()
                dAdapter.Dispose()
                dbCommand.Dispose()
                dbConnection.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
        '================================================================================================================================
        '================================================================================================================================
        '================================================================================================================================

    End Sub
End Class
