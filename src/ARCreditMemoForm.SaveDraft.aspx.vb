' Saves the A/R credit memo form as a draft in MySQL, either inserting a new header row or
' updating an existing one. Session("transNo") selects the path. When it is empty, a draft number
' is drawn until no arcreditmemoh row uses it. The header is then inserted, and pending
' arcreditmemol, arcmInvoiceWTax and serialtrans rows are stamped with that number. Otherwise the
' existing header is updated by its draft number. In both paths one command carries the form and
' session parameters from AddDraftDocumentParameters plus user-defined-field parameters, and runs
' every statement inside one transaction. After commit the page switches to a read-only draft
' view; on failure it rolls back and shows the error in a popup.
#Region " Imports "

Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports BeldeTix.clsCore
Imports System.Web.UI.WebControls
Imports System.Drawing

#End Region

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Loads every form and session value the draft statements need into the command's parameter
    ''' collection. The same command runs several statements in turn, so each statement picks the
    ''' names it uses, and the rest sit unused. Each value is captured when AddWithValue runs, so
    ''' txtTransNo must already hold its final number. Missing session entries become empty strings
    ''' through the "" &amp; concatenation, not Nothing.
    ''' </summary>
    Private Sub AddDraftDocumentParameters(ByVal cmd As MySqlCommand)
        cmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
        ' @oldTransNo and @draftNo both carry the number the record had before this save. The
        ' header update uses @draftNo, which is trimmed, to locate the row. Child-row updates use
        ' @oldTransNo, which is untrimmed.
        cmd.Parameters.AddWithValue("@oldTransNo", "" & Session("transNo"))
        cmd.Parameters.AddWithValue("@draftNo", Trim("" & Session("transNo")))
        cmd.Parameters.AddWithValue("@brcode", "" & Session("brcode"))
        cmd.Parameters.AddWithValue("@usercd", "" & Session("usercd"))
        cmd.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
        cmd.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
        cmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
        cmd.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
        cmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
        cmd.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
        cmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
    End Sub

    ''' <summary>
    ''' Persists the form as a Draft and puts the page into view mode. Session("transNo") decides
    ''' between creating a new draft and updating the one already saved. Every database change runs
    ''' on one connection and transaction, so the header and its linked rows change together or not
    ''' at all. On success Session("transNo") holds the draft number, so a later call takes the
    ''' update path.
    ''' </summary>
    Sub SaveDraftDocument()

        Dim ogen As New BasePage
        Dim sqlstring As String = ""
        Dim odt_Customer As New DataTable
        Dim blnIsNotDraft As Boolean = True

        ' An empty session number (Nothing also compares equal to "") means the record has never
        ' been saved, so a new draft number and an insert are needed.
        If Session("transNo") = "" Then
            ' The freshly drawn number goes into the text box because the parameters later read
            ' @transNo from there.
            txtTransNo.Text = GenerateNewDraftNo()

            ' The loop keeps drawing numbers until arcreditmemoh has no row with that draftNo. Only
            ' then does it try a save.
            Do While blnIsNotDraft = True
                sqlstring = "Select * From arcreditmemoh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                odt_Customer = ogen.GetSQLQuery(sqlstring, Session("dbName"))
                ' Example: if the drawn number already appears in some row's draftNo, another
                ' number is generated and the query runs again with it.
                If odt_Customer.Rows.Count > 0 Then
                    blnIsNotDraft = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    ' The flag is cleared before the save is attempted, so the loop ends after
                    ' this single attempt whether the save succeeds or lands in the Catch.
                    blnIsNotDraft = False

                    Dim conn As New MySqlConnection
                    Dim cmd As New MySqlCommand
                    Dim adp As New MySqlDataAdapter
                    Dim ds As New DataSet

                    conn = ogen.GetConnection(Session("dbName"))
                    conn.Open()
                    ' ReadCommitted transaction shared by the header insert and the three child
                    ' updates below, so a failure in any of them undoes all four.
                    Dim trans As MySqlTransaction = conn.BeginTransaction(IsolationLevel.ReadCommitted)

                    ' Binding both the connection and the transaction to the command makes every
                    ' statement executed through it part of this transaction.
                    With cmd
                        .Connection = conn
                        .Transaction = trans
                    End With
                    ' Called only after the duplicate check, so @transNo carries the number that
                    ' was verified as unused.
                    AddDraftDocumentParameters(cmd)

                    Try
                        ' A non-numeric exchange rate is replaced with 1 before the SQL is built,
                        ' so the later CDbl of the rate cannot throw on this path.
                        If Not IsNumeric(txtExchangeRate.Text) Then
                            txtExchangeRate.Text = "1"
                        End If
                        If Trim(Session("transNo")) = "" Then

                            ''BEGIN UDF''
                            Dim strUDFAlias As String = ""
                            Dim strUDFValue As String = ""
                            Dim dt As New DataTable

                            ' Each returned row describes one user-defined field: its aliasID
                            ' names the column U_<aliasID> and the control txtU_/cboU_<aliasID>
                            ' inside pnlUDF. dataType and validationType select how the value is
                            ' read, and descr is used in the error text.
                            dt = CustomFields(g_TableName)

                            ' Builds two parallel comma-terminated lists, column names in
                            ' strUDFAlias and value expressions in strUDFValue. They are spliced
                            ' into the insert right after tax. Example: text fields with aliasID 3
                            ' and 7 give "U_3,U_7," and "@U_3,@U_7,".
                            For Each dataRow1 As Object In dt.Rows
                                If Trim(strUDFAlias) = "" Then
                                    strUDFAlias = "U_" & dataRow1("aliasID") & ","
                                Else
                                    strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & ","
                                End If

                                ' Fields of type "A" are bound as parameters; type "N" values are
                                ' converted with CDbl and written into the SQL as quoted literals.
                                ' Validation type "N" reads a TextBox, and "V" reads a
                                ' DropDownList.
                                If dataRow1("dataType") = "A" Then
                                    Select Case dataRow1("validationType")
                                        Case Is = "N" 'EMPTY
                                            ' TryCast yields Nothing when no TextBox with that ID
                                            ' exists in pnlUDF; the .Text access then throws, and
                                            ' the Catch rolls the transaction back.
                                            Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dataRow1("aliasID")), TextBox)
                                            cmd.Parameters.AddWithValue("@U_" & dataRow1("aliasID"), Trim(txtUDF.Text))
                                            If Trim(strUDFValue) = "" Then
                                                strUDFValue = "@U_" & dataRow1("aliasID") & ","
                                            Else
                                                strUDFValue = strUDFValue & "@U_" & dataRow1("aliasID") & ","
                                            End If

                                        Case Is = "V" 'Data
                                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dataRow1("aliasID")), DropDownList)
                                            ' The dropdown's selected value, trimmed, is bound
                                            ' under the same @U_<aliasID> name that is appended to
                                            ' the value list.
                                            cmd.Parameters.AddWithValue("@U_" & dataRow1("aliasID"), Trim(cboUDF.SelectedValue))
                                            If Trim(strUDFValue) = "" Then
                                                strUDFValue = "@U_" & dataRow1("aliasID") & ","
                                            Else
                                                strUDFValue = strUDFValue & "@U_" & dataRow1("aliasID") & ","
                                            End If

                                    End Select

                                ElseIf dataRow1("dataType") = "N" Then
                                    Select Case dataRow1("validationType")
                                        Case Is = "N" 'EMPTY
                                            Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dataRow1("aliasID")), TextBox)
                                            ' A numeric field only gets a value appended when its
                                            ' text parses; otherwise a popup names the field by
                                            ' descr (apostrophes removed) and the loop moves on to
                                            ' the next field.
                                            If IsNumeric(txtUDF.Text) Then
                                                If Trim(strUDFValue) = "" Then
                                                    ' Example: text "12.50" becomes CDbl 12.5 and
                                                    ' appends "'12.5'," to the value list.
                                                    strUDFValue = "'" & CDbl(txtUDF.Text) & "',"
                                                Else
                                                    strUDFValue = strUDFValue & "'" & CDbl(txtUDF.Text) & "',"
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dataRow1("descr"), "'", ""), "Invalid entry")
                                            End If

                                        Case Is = "V" 'Data
                                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dataRow1("aliasID")), DropDownList)
                                            If IsNumeric(cboUDF.SelectedValue) Then
                                                If Trim(strUDFValue) = "" Then
                                                    ' Same as the text case but read from the dropdown's
                                                    ' SelectedValue; the extra trailing space after the
                                                    ' comma does not affect the SQL.
                                                    strUDFValue = "'" & CDbl(cboUDF.SelectedValue) & "', "
                                                Else
                                                    strUDFValue = strUDFValue & "'" & CDbl(cboUDF.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dataRow1("descr"), "'", ""), "Invalid entry")
                                            End If

                                    End Select
                                End If
                            Next
                            ''END UDF''
                            sqlstring = "" & _
                            "Insert Into arcreditmemoh ( " & _
                             "transno,  " & _
                             "draftNo,  " & _
                             "brcode,  " & _
                             "status,  " & _
                             "transDate,  " & _
                             "invType,  " & _
                             "deliveryDate,  " & _
                             "documentDate,  " & _
                             "customercode,  " & _
                             "customerRefNo,  " & _
                             "remarks,  " & _
                             "totalBeforeDiscount,  " & _
                             "discount,  " & _
                             "downpayment,  " & _
                             "tax, " & strUDFAlias & _
                             " wtaxamount,  " & _
                             "totalPaymentDue,  " & _
                             "salesPerson,  " & _
                             "paymentTerms,  " & _
                             "amountPaid,  " & _
                             "amountBalance,  " & _
                             "docType,  " & _
                             "currencyCode,  " & _
                             "exchangeRate,  " & _
                             "dtAdded,  " & _
                             "addedByuser " & _
                             " ) Values ( " & _
                             " '',  " & _
                             " @transNo,  " & _
                             " @brcode, " & _
                             " 'Draft', " & _
                             " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                             " 'A/R Credit Memo', " & _
                             " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                             " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                             " @customerCode, " & _
                             " @customerRefNo, " & _
                             " @remarks, " & _
                             " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                             " '" & CDbl(txtDiscount.Text) & "', " & _
                             " '" & CDbl(txtDownPayment.Text) & "', " & _
                             " '" & CDbl(txtTax.Text) & "', " & strUDFValue & _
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
                             " @usercd " & _
                             " ) "
                            ' The insert leaves transno empty and stores the drawn number in
                            ' draftNo with status 'Draft'. Dates are parsed with CDate and written
                            ' as yyyy-MM-dd, and a text that CDate cannot parse throws into the
                            ' Catch. amountPaid starts at 0 and amountBalance equals
                            ' totalPaymentDue, since nothing has been paid yet.
                            cmd.CommandText = sqlstring
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            sqlstring = "Update arcreditmemol set " & _
                              "   transno=@transNo, " & _
                              "   openqty=qty, " & _
                              "   lnstatus='POSTED' where transno='' " & _
                              "       and lnstatus='' " & _
                              "       and brcode=@brcode" & _
                              "       and usercd=@usercd"
                            ' Claims this user's pending lines at this branch, those with an empty
                            ' transno and lnstatus. It stamps them with the draft number, sets
                            ' their open quantity to the full qty and marks them 'POSTED'. Lines
                            ' already attached to another number are not touched.
                            cmd.CommandText = sqlstring
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            sqlstring = "Update arcmInvoiceWTax set " & _
                              "   transNo = @transNo Where transNo = '' " & _
                              "    and addedByUser = @usercd "
                            ' Withholding-tax rows this user added before the header existed
                            ' (empty transNo) are linked to the new draft number.
                            cmd.CommandText = sqlstring
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            sqlstring = "Update serialtrans set " & _
                              "   transno=@transNo " & _
                              "where transno='' " & _
                              "       and fromModule = 'ARCM' " & _
                              "       and isActive = '1' " & _
                              "       and addedByUser=@usercd"
                            ' Serial-number records for this module that are active, unassigned
                            ' and added by this user are linked to the new draft number.
                            cmd.CommandText = sqlstring
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                        Else


                            ''BEGIN UDF''
                            Dim strUDFAlias As String = ""
                            Dim dt As New DataTable

                            dt = CustomFields(g_TableName)

                            For Each dataRow1 As Object In dt.Rows
                                If dataRow1("dataType") = "A" Then
                                    Select Case dataRow1("validationType")
                                        Case Is = "N" 'EMPTY
                                            Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dataRow1("aliasID")), TextBox)
                                            cmd.Parameters.AddWithValue("@U_" & dataRow1("aliasID"), Trim(txtUDF.Text))
                                            If Trim(strUDFAlias) = "" Then
                                                strUDFAlias = "U_" & dataRow1("aliasID") & " = @U_" & dataRow1("aliasID") & ","
                                            Else
                                                strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & " = @U_" & dataRow1("aliasID") & ","
                                            End If

                                        Case Is = "V" 'Data
                                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dataRow1("aliasID")), DropDownList)
                                            cmd.Parameters.AddWithValue("@U_" & dataRow1("aliasID"), Trim(cboUDF.SelectedValue))
                                            If Trim(strUDFAlias) = "" Then
                                                strUDFAlias = "U_" & dataRow1("aliasID") & " = @U_" & dataRow1("aliasID") & ","
                                            Else
                                                strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & " = @U_" & dataRow1("aliasID") & ","
                                            End If

                                    End Select

                                ElseIf dataRow1("dataType") = "N" Then
                                    Select Case dataRow1("validationType")
                                        Case Is = "N" 'EMPTY
                                            Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dataRow1("aliasID")), TextBox)
                                            If IsNumeric(txtUDF.Text) Then
                                                If Trim(strUDFAlias) = "" Then
                                                    strUDFAlias = "U_" & dataRow1("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                                Else
                                                    strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dataRow1("descr"), "'", ""), "Invalid entry")
                                            End If

                                        Case Is = "V" 'Data
                                            Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dataRow1("aliasID")), DropDownList)
                                            If IsNumeric(cboUDF.SelectedValue) Then
                                                If Trim(strUDFAlias) = "" Then
                                                    strUDFAlias = "U_" & dataRow1("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                                Else
                                                    strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dataRow1("descr"), "'", ""), "Invalid entry")
                                            End If

                                    End Select
                                End If
                            Next
                            ''END UDF''

                            sqlstring = "" & _
                            "Update arcreditmemoh " & _
                            "set " & _
                             "   draftNo = @transNo, " & _
                             "   brcode = @brcode, " & _
                             "   status = 'Draft', " & _
                             "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                             "   invType = 'A/R Credit Memo', " & _
                             "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                             "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                             "   customercode = @customerCode, " & _
                             "   customerRefNo = @customerRefNo, " & _
                             "   remarks = @remarks, " & _
                             "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                             "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                             "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                             "   tax = '" & CDbl(txtTax.Text) & "', " & _
                             strUDFAlias & _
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
                             "   lastmodifiedByUser = @usercd  " & _
                             "Where draftNo = @oldTransNo "
                            cmd.CommandText = sqlstring
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            sqlstring = "Update arcreditmemol " & _
                             "set " & _
                             "   transno=@transNo " & _
                             "Where transNo = @oldTransNo "
                            cmd.CommandText = sqlstring
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            sqlstring = "Update arcmInvoiceWTax " & _
                              "set " & _
                              "   transNo = @transNo Where transNo = @oldTransNo " & _
                              "    and addedByUser = @usercd "
                            cmd.CommandText = sqlstring
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                            sqlstring = "Update serialtrans " & _
                              "set " & _
                              "   transno=@transNo where transno=@oldTransNo " & _
                              "       and fromModule = 'ARCM' " & _
                              "       and isActive = '1' " & _
                              "       and addedByUser=@usercd"
                            cmd.CommandText = sqlstring
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        End If
                        ' Commit happens only after all statements have run; any exception before
                        ' this point reaches the Catch and rolls everything back.
                        trans.Commit()

                        ' Disposes the adapter and command and closes the connection after commit,
                        ' before the page state changes below.
                        adp.Dispose()
                        cmd.Dispose()
                        conn.Close()

                        ' Storing the number in the session makes the next save on this page take
                        ' the update path instead of inserting again.
                        Session("transNo") = txtTransNo.Text

                        'disable fields
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False

                        lblStatus.Text = "Draft"
                        ' Draft status is set on both the label and the session before
                        ' InitializeSession and ViewData run, so those calls see the record as a
                        ' draft.
                        Session("stat") = "Draft"
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()
                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False

                        ' The label was set to Draft above, but ViewData runs in between, so
                        ' printing is enabled according to whatever status the label holds after
                        ' the reload.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnCopyFromReturn.Enabled = False
                        btnClose.Visible = False

                        ' The Add New button sits in ActionPanel and is looked up by ID; when the
                        ' lookup finds no Button, the step is skipped without error.
                        Dim btnAddnew As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btnAddnew) Then
                            btnAddnew.Visible = True
                        End If

                        ' Editing is offered only when the approval status is blank or "For Edit";
                        ' any other approval status hides the Edit button.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        ' Hiding the customer search link through CSS keeps the customer fixed
                        ' while the record is in view mode.
                        lnkSearchCustomer.Style("display") = "none"
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        ' The item grid and its edit buttons are disabled after the items are
                        ' reloaded, matching the read-only header.
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                    Catch ex As Exception
                        ' Rollback is attempted only while the connection is still open. The
                        ' objects are then released, and the message has apostrophes removed
                        ' before it is shown.
                        If conn.State = ConnectionState.Open Then trans.Rollback()
                        adp.Dispose()
                        cmd.Dispose()
                        conn.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try

                End If
            Loop


        Else
            ' Update path: the record already has a number in Session("transNo"), so no number is
            ' drawn and no duplicate check runs.
            Dim conn As New MySqlConnection
            Dim cmd As New MySqlCommand
            Dim adp As New MySqlDataAdapter
            Dim ds As New DataSet

            conn = ogen.GetConnection(Session("dbName"))
            conn.Open()
            ' As on the insert path, the header update and the three child updates share one
            ' ReadCommitted transaction.
            Dim trans As MySqlTransaction = conn.BeginTransaction(IsolationLevel.ReadCommitted)

            With cmd
                .Connection = conn
                .Transaction = trans
            End With
            ' Parameters are added before the UDF loop appends its own @U_ names to the same
            ' collection.
            AddDraftDocumentParameters(cmd)

            Try

                ''BEGIN UDF''
                Dim strUDFAlias As String = ""
                Dim dt As New DataTable

                ' Here the loop builds one SET fragment instead of separate column and value
                ' lists. Example: a text field with aliasID 3 and a numeric field with aliasID 5
                ' holding "2" give "U_3 = @U_3,U_5 = '2',". The fragment ends with a comma because
                ' it is spliced in before wtaxamount.
                dt = CustomFields(g_TableName)

                ' Field types are handled as on the insert path: "A" values become parameters, and
                ' "N" values are CDbl literals that are skipped with a popup when not numeric.
                For Each dataRow1 As Object In dt.Rows
                    If dataRow1("dataType") = "A" Then
                        Select Case dataRow1("validationType")
                            Case Is = "N" 'EMPTY
                                Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dataRow1("aliasID")), TextBox)
                                cmd.Parameters.AddWithValue("@U_" & dataRow1("aliasID"), Trim(txtUDF.Text))
                                If Trim(strUDFAlias) = "" Then
                                    strUDFAlias = "U_" & dataRow1("aliasID") & " = @U_" & dataRow1("aliasID") & ","
                                Else
                                    strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & " = @U_" & dataRow1("aliasID") & ","
                                End If

                            Case Is = "V" 'Data
                                Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dataRow1("aliasID")), DropDownList)
                                cmd.Parameters.AddWithValue("@U_" & dataRow1("aliasID"), Trim(cboUDF.SelectedValue))
                                If Trim(strUDFAlias) = "" Then
                                    strUDFAlias = "U_" & dataRow1("aliasID") & " = @U_" & dataRow1("aliasID") & ","
                                Else
                                    strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & " = @U_" & dataRow1("aliasID") & ","
                                End If

                        End Select

                    ElseIf dataRow1("dataType") = "N" Then
                        Select Case dataRow1("validationType")
                            Case Is = "N" 'EMPTY
                                Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dataRow1("aliasID")), TextBox)
                                ' Example: "0.75" in the text box appends "U_<aliasID> = '0.75',";
                                ' "abc" shows the popup and leaves that column unchanged.
                                If IsNumeric(txtUDF.Text) Then
                                    If Trim(strUDFAlias) = "" Then
                                        strUDFAlias = "U_" & dataRow1("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    Else
                                        strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dataRow1("descr"), "'", ""), "Invalid entry")
                                End If

                            Case Is = "V" 'Data
                                Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dataRow1("aliasID")), DropDownList)
                                If IsNumeric(cboUDF.SelectedValue) Then
                                    If Trim(strUDFAlias) = "" Then
                                        strUDFAlias = "U_" & dataRow1("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    Else
                                        strUDFAlias = strUDFAlias & "U_" & dataRow1("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dataRow1("descr"), "'", ""), "Invalid entry")
                                End If

                        End Select
                    End If
                Next
                ''END UDF''

                sqlstring = "" & _
                "Update arcreditmemoh Set " & _
                       "   brcode = @brcode, " & _
                       "   status = 'Draft', " & _
                       "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                       "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                       "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                       "   customercode = @customerCode, " & _
                       "   doctype = @docType, " & _
                       "   customerRefNo = @customerRefNo, " & _
                       "   remarks = @remarks, " & _
                       "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                       "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                       "   freight = '" & CDbl(txtFreight.Text) & "', " & _
                       "   tax = '" & CDbl(txtTax.Text) & "', " & _
                       strUDFAlias & _
                       "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " & _
                       "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                       "   salesPerson = @salesPerson, " & _
                       "   paymentTerms = @paymentTerms, " & _
                       "   currencyCode = @currencyCode, " & _
                       "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                       "   dtLastModified  = now(), " & _
                       "   lastModifiedByUser = @usercd " & _
                       " where draftNo = @draftNo "
                ' Updates the header row whose draftNo equals the trimmed session number. Compared
                ' with the insert, this statement also sets freight but leaves draftNo, invType,
                ' downpayment, amountPaid and amountBalance as stored. No exchange-rate default
                ' runs on this path, so a non-numeric rate makes CDbl throw into the Catch.
                cmd.CommandText = sqlstring
                cmd.CommandType = CommandType.Text
                ' Each statement replaces CommandText on the shared command while keeping all
                ' parameters, so the names set at the start stay available.
                cmd.ExecuteNonQuery()

                sqlstring = "Update arcreditmemol set " & _
                  "   transno=@transNo, " & _
                  "   lnstatus='POSTED' where transno='' " & _
                  "       and lnstatus='' " & _
                  "       and brcode=@brcode" & _
                  "       and usercd=@usercd"
                ' Lines added since the last save, still with empty transno and lnstatus for this
                ' branch and user, are stamped with @transNo and marked 'POSTED'. Lines already
                ' attached keep their current values, including openqty.
                cmd.CommandText = sqlstring
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()

                sqlstring = "Update arcmInvoiceWTax set " & _
                  "   transNo = @transNo Where transNo = '' " & _
                  "    and addedByUser = @usercd "
                ' Withholding-tax rows this user added since the last save (empty transNo) are
                ' attached to the draft number.
                cmd.CommandText = sqlstring
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()


                ' Serial records already on the previous number are renumbered, and records still
                ' carrying an empty transno are attached to the draft.
                sqlstring = "Update serialtrans set " & _
                  "   transno=@transNo where (transno='' or transno=@oldTransNo) " & _
                  "       and fromModule = 'ARCM' " & _
                  "       and isActive = '1' " & _
                  "       and addedByUser=@usercd"
                cmd.CommandText = sqlstring
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()

                ' The update path also commits only after the header and all three child
                ' statements have succeeded.
                trans.Commit()

                adp.Dispose()
                cmd.Dispose()
                conn.Close()

                EnableFields(False)

                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                ' This path calls InitializeSession before setting the session status, the reverse
                ' of the insert path's order.
                InitializeSession()
                Session("stat") = "Draft"
                ViewData()
                GetPrintLayout()
                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                ' Print availability again follows the label's value after ViewData has reloaded
                ' the record.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                btnCopyFromReturn.Enabled = False

                ' Add New is shown only when the ActionPanel lookup returns a Button.
                Dim btnAddnew As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(btnAddnew) Then
                    btnAddnew.Visible = True
                End If

                ' The same approval rule as on the insert path decides whether Edit is offered.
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
                ' Only this path resets EditMode, to the string "False", which ends the edit
                ' session that led to this update.
                Session("EditMode") = "False"

            Catch ex As Exception
                ' Same failure handling as the insert path: roll back while the connection is
                ' open, release the objects and show the message without apostrophes.
                If conn.State = ConnectionState.Open Then trans.Rollback()
                adp.Dispose()
                cmd.Dispose()
                conn.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
    End Sub
End Class
