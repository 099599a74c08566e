' Saves an A/P invoice from the page's controls into MySQL as a draft, inside one ReadCommitted
' transaction. When the session transNo is empty, a draft number is generated and regenerated
' until no header row uses it. A header row is then inserted with any user-defined field columns,
' and this user's pending lines, down payments and withholding tax rows, which carry an empty key,
' are stamped with that number. When transNo is set, the header matched on that number is updated
' and the user's withholding tax rows are re-keyed. After the commit the page controls, grids and
' session flags are reset to a read-only saved view.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json

Partial Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves the invoice on the form as a draft: insert for a new invoice, update for an existing
    ''' one, with user-defined fields in either case. On success it locks the form, reloads the
    ''' record and shows the buttons for a saved draft. On an error before the commit it rolls back
    ''' and leaves the form as it was.
    ''' </summary>
    Public Sub SaveDraftDocument()
        ' The BasePage instance is used only for two helpers: GetSQLQuery runs the draft-number
        ' lookup and GetConnection supplies the connection, both against the database named in
        ' Session("dbName").
        Dim rptLayout As New BasePage
        Dim strAutoNum As String = ""
        Dim dtExist As New DataTable
        Dim isLoop As Boolean = True
        Dim myConnection As MySqlConnection
        Dim myCommand As MySqlCommand
        Dim myDaAdapter As MySqlDataAdapter
        Dim mydataset As DataSet
        ' UDFFields and UDFValues hold the user-defined-field part of the SQL. On insert they are
        ' a column list and a matching placeholder list, with every entry ending in a comma. On
        ' update UDFValues is a SET fragment such as "U_1 = @U_1," and UDFFields is not used.
        Dim UDFFields As String
        Dim UDFValues As String

        ' An empty session transNo means the form holds a new invoice, so a draft number is
        ' generated and a header row inserted. Otherwise the draft already exists and the Else
        ' branch at the bottom of the method updates it.
        If Session("transNo") = "" Then
            txtTransNo.Text = GenerateNewDraftNo()
            ' The loop keeps drawing numbers until one has no apinvoiceh row with that draftNo.
            ' The check runs through GetSQLQuery before the connection and transaction below are
            ' opened.
            While isLoop = True
                strAutoNum = "Select * From apinvoiceh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                dtExist = rptLayout.GetSQLQuery(strAutoNum, Session("dbName"))
                If dtExist.Rows.Count > 0 Then    'Document no already exist
                    isLoop = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    ' isLoop is cleared before the save is attempted, so the While ends after this
                    ' pass whether the save succeeds or fails. A failed save is not retried with a
                    ' new number.
                    isLoop = False
                    myConnection = New MySqlConnection
                    myCommand = New MySqlCommand
                    myDaAdapter = New MySqlDataAdapter
                    mydataset = New DataSet

                    myConnection = rptLayout.GetConnection(Session("dbName"))
                    myConnection.Open()
                    ' Every statement after this shares one transaction. The header, line, down
                    ' payment and withholding tax changes therefore commit together, or are all
                    ' rolled back in the Catch.
                    Dim myTrans As MySqlTransaction = myConnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    Dim isCommitted As Boolean = False
                    With myCommand
                        .Connection = myConnection
                        .Transaction = myTrans
                    End With
                    Try


                        ' A blank or non-numeric exchange rate is replaced with "1" before CDbl
                        ' reads it for @exchangeRate. For example, an empty box stores a rate of 1
                        ' instead of making the save fail.
                        If IsNumeric(txtExchangeRate.Text) = False Then
                            txtExchangeRate.Text = "1"
                        End If

                        If Trim(Session("transNo")) = "" Then
                            UDFFields = ""
                            UDFValues = ""

                            'Get UDF DEFINITION
                            Dim dtudf As New DataTable
                            ' CustomFields returns one row per user-defined field of g_TableName.
                            ' Each row's aliasID names both the column U_<aliasID> and the control
                            ' txtU_ or cboU_ in pnlUDF that holds its value. dataType chooses
                            ' string or Double binding, and validationType chooses a text box or a
                            ' drop-down.
                            dtudf = CustomFields(g_TableName)
                            For Each drow As DataRow In dtudf.Rows
                                ' The column list and parameter count are saved before this row is
                                ' handled. This lets the check at the bottom of the loop undo the
                                ' column if no value ends up bound.
                                Dim udfPrevFields As String = UDFFields
                                Dim udfParamCount As Integer = myCommand.Parameters.Count
                                If Trim(UDFFields) = "" Then
                                    ' The column name is appended before the code knows whether
                                    ' the value is usable. The count check at the end of the
                                    ' iteration removes it again when no parameter was added.
                                    UDFFields = "U_" & drow("aliasID") & ","
                                Else
                                    UDFFields = UDFFields & "U_" & drow("aliasID") & ","
                                End If

                                If drow("dataType") = "A" Then
                                    Select Case drow("validationType")
                                        Case "N"
                                            ' If pnlUDF has no control with this name, TryCast
                                            ' yields Nothing and reading Text throws. The Catch
                                            ' turns that into a rollback and a "Not Saved!"
                                            ' message.
                                            Dim txtU_UDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drow("aliasID")), TextBox)
                                            If Trim(UDFValues) = "" Then
                                                UDFValues = "@U_" & drow("aliasID") & ","
                                            Else
                                                UDFValues = UDFValues & "@U_" & drow("aliasID") & ","
                                            End If
                                            ' Values of dataType "A" are bound as trimmed strings,
                                            ' with no check on their content.
                                            myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), Trim(txtU_UDF.Text))
                                        Case "V"
                                            Dim cboU_UDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drow("aliasID")), DropDownList)
                                            If Trim(UDFValues) = "" Then
                                                UDFValues = "@U_" & drow("aliasID") & ","
                                            Else
                                                UDFValues = UDFValues & "@U_" & drow("aliasID") & ","
                                            End If
                                            myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), Trim(cboU_UDF.SelectedValue))
                                    End Select
                                ElseIf drow("dataType") = "N" Then
                                    Select Case drow("validationType")
                                        Case "N"
                                            Dim txtU_UDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drow("aliasID")), TextBox)

                                            ' A value of dataType "N" is bound only if IsNumeric
                                            ' accepts it, and is converted with CDbl. Otherwise
                                            ' neither a placeholder nor a parameter is added for
                                            ' it.
                                            If IsNumeric(txtU_UDF.Text) Then
                                                If Trim(UDFValues) = "" Then
                                                    UDFValues = "@U_" & drow("aliasID") & ","
                                                Else
                                                    UDFValues = UDFValues & "@U_" & drow("aliasID") & ","
                                                End If
                                                myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), CDbl(txtU_UDF.Text))
                                            Else
                                                ' The message does not stop the save. The loop goes
                                                ' on, the field is left out of the insert, and the
                                                ' header row is written without it.
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                            End If
                                        Case "V"
                                            Dim cboU_UDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drow("aliasID")), DropDownList)

                                            If IsNumeric(cboU_UDF.SelectedValue) Then
                                                If Trim(UDFValues) = "" Then
                                                    UDFValues = "@U_" & drow("aliasID") & ", "
                                                Else
                                                    UDFValues = UDFValues & "@U_" & drow("aliasID") & ", "
                                                End If
                                                myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), CDbl(cboU_UDF.SelectedValue))
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                            End If
                                    End Select
                                End If
                                ' This keeps the column list and the placeholder list the same
                                ' length. Example: take UDFs with aliasID 1 and 2, where field 2
                                ' fails IsNumeric. UDFFields becomes "U_1,U_2," but the parameter
                                ' count did not rise, so it goes back to "U_1," to match UDFValues
                                ' "@U_1,". The same happens for any dataType or validationType the
                                ' Select does not handle.
                                If myCommand.Parameters.Count = udfParamCount Then UDFFields = udfPrevFields
                            Next

                            ' UDFFields and UDFValues each end in a comma, so they slot in right
                            ' after tax and before wtaxamount. With UDFFields "U_1," the columns
                            ' read "tax, U_1, wtaxamount" and the values "@tax, @U_1,
                            ' @wtaxamount". transno is written empty, status and invType are
                            ' literals, and dtAdded comes from the server clock through now().
                            strAutoNum = "Insert Into apinvoiceh ( " & _
                                                    "transno, " & _
                                                    " draftNo, " & _
                                                    " brcode, " & _
                                                    " status, " & _
                                                    " transDate, " & _
                                                    " invType, " & _
                                                    " deliveryDate, " & _
                                                    " documentDate, " & _
                                                    " Vendorcode, " & _
                                                    " VendorRefNo, " & _
                                                    " remarks, " & _
                                                    " totalBeforeDiscount, " & _
                                                    " discount, " & _
                                                    " downpayment, " & _
                                                    " tax, " & _
                                                    UDFFields & _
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
                                                    " addedByuser " & _
                                                    " ) Values ( " & _
                                                    " '', " & _
                                                    " @draftNo, " & _
                                                    " @brcode, " & _
                                                    " 'Draft', " & _
                                                    " @transDate, " & _
                                                    " 'A/P Invoice', " & _
                                                    " @deliveryDate, " & _
                                                    " @documentDate, " & _
                                                    " @vendorCode, " & _
                                                    " @vendorRefNo, " & _
                                                    " @remarks, " & _
                                                    " @totalBeforeDiscount, " & _
                                                    " @discount, " & _
                                                    " @downpayment, " & _
                                                    " @tax, " & _
                                                       UDFValues & _
                                                    " @wtaxamount, " & _
                                                    " @totalPaymentDue, " & _
                                                    " @salesPerson, " & _
                                                    " @paymentTerms, " & _
                                                    " '0', " & _
                                                    " @amountBalance, " & _
                                                    " @docType, " & _
                                                    " @currencyCode, " & _
                                                    " @exchangeRate, " & _
                                                    " now(), " & _
                                                    " @usercd " & _
                                                    " ) "
                            ' These named parameters join the UDF parameters already on the
                            ' command. The command matches them by name, so their order in the
                            ' collection does not matter.
                            With myCommand.Parameters
                                .AddWithValue("@draftNo", Trim(txtTransNo.Text))
                                .AddWithValue("@brcode", Session("brcode"))
                                ' CDate parses each date box using the current culture, and Format
                                ' turns the result into a yyyy-MM-dd string. A blank or unparsable
                                ' date throws here, inside the Try, and the whole transaction is
                                ' rolled back.
                                .AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                                .AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                                .AddWithValue("@remarks", Trim(txtRemarks.Text))
                                ' CDbl throws on blank or non-numeric text. Each amount box must
                                ' therefore hold a number, or the insert never runs and nothing is
                                ' saved.
                                .AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .AddWithValue("@downpayment", CDbl(txtDownPayment.Text))
                                .AddWithValue("@tax", CDbl(txtTax.Text))
                                .AddWithValue("@wtaxamount", CDbl(txtWtaxAmount.Text))
                                .AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                                .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                ' The balance starts equal to the total payment due, matching
                                ' amountPaid being written as '0' above. For example, a total due
                                ' of 1500 stores a balance of 1500.
                                .AddWithValue("@amountBalance", CDbl(txtTotalPaymentDue.Text))
                                .AddWithValue("@docType", cboDocType.SelectedValue)
                                .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                                .AddWithValue("@usercd", Session("usercd"))
                            End With
                            myCommand.CommandText = strAutoNum
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                            ' Parameters are cleared after each statement. This lets the next
                            ' statement reuse the same command and names such as @transNo and
                            ' @usercd without clashing with earlier ones.
                            myCommand.Parameters.Clear()

                            ' This claims the user's pending invoice lines. Rows in apinvoicel
                            ' with empty transno and lnstatus, for the same branch and user, get
                            ' the new draft number, openqty reset to qty, and lnstatus POSTED.
                            ' Because it runs in the same transaction, the lines are tied to the
                            ' header only if the header insert also commits.
                            strAutoNum = "Update apinvoicel set " & _
                                         "   transno=@transNo, " & _
                                         "   openqty=qty, " & _
                                         "   lnstatus='POSTED' " & _
                                         "where transno='' " & _
                                         "       and lnstatus='' " & _
                                         "       and brcode=@brcode" & _
                                         "       and usercd=@usercd"
                            myCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            myCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                            myCommand.Parameters.AddWithValue("@usercd", Session("usercd"))

                            myCommand.CommandText = strAutoNum
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                            myCommand.Parameters.Clear()

                            ' Down payment rows this user added with an empty invtransno are
                            ' linked to the new draft number. Unlike the line update, this match
                            ' does not filter by branch.
                            strAutoNum = "Update apinvoiceDP set " & _
                                         "   invtransno=@transNo " & _
                                         "where invtransno='' " & _
                                         "       and addedByUser=@usercd"
                            myCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            myCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                            myCommand.CommandText = strAutoNum
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                            myCommand.Parameters.Clear()

                            ' Withholding tax rows added by this user with an empty transNo are
                            ' linked the same way. After this, the child rows carry the same
                            ' number as the header's draftNo.
                            strAutoNum = "Update apInvoiceWTax set " & _
                            "   transNo = @transNo " & _
                            "Where transNo = '' " & _
                            "    and addedByUser = @usercd "
                            myCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            myCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                            myCommand.CommandText = strAutoNum
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                            myCommand.Parameters.Clear()

                        Else
                            'UPDATE DRAFT
                            UDFValues = ""

                            'Get UDF DEFINITION
                            Dim dtudf As New DataTable
                            dtudf = CustomFields(g_TableName)
                            For Each drow As DataRow In dtudf.Rows
                                If drow("dataType") = "A" Then
                                    Select Case drow("validationType")
                                        Case "N"
                                            Dim txtU_UDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drow("aliasID")), TextBox)
                                            If Trim(UDFValues) = "" Then
                                                UDFValues = "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                            Else
                                                UDFValues = UDFValues & "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                            End If
                                            myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), Trim(txtU_UDF.Text))
                                        Case "V"
                                            Dim cboU_UDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drow("aliasID")), DropDownList)
                                            If Trim(UDFValues) = "" Then
                                                UDFValues = "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                            Else
                                                UDFValues = UDFValues & "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                            End If
                                            myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), Trim(cboU_UDF.SelectedValue))
                                    End Select
                                ElseIf drow("dataType") = "N" Then
                                    Select Case drow("validationType")
                                        Case "N"
                                            Dim txtU_UDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drow("aliasID")), TextBox)

                                            If IsNumeric(txtU_UDF.Text) Then
                                                If Trim(UDFValues) = "" Then
                                                    UDFValues = "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                                Else
                                                    UDFValues = UDFValues & "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                                End If
                                                myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), CDbl(txtU_UDF.Text))
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                            End If
                                        Case "V"
                                            Dim cboU_UDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drow("aliasID")), DropDownList)

                                            If IsNumeric(cboU_UDF.SelectedValue) Then
                                                If Trim(UDFValues) = "" Then
                                                    UDFValues = "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ", "
                                                Else
                                                    UDFValues = UDFValues & "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ", "
                                                End If
                                                myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), CDbl(cboU_UDF.SelectedValue))
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                            End If
                                    End Select
                                End If
                            Next

                            strAutoNum = "Update apinvoiceh set " & _
                                            "   draftNo = @draftNo, " & _
                                            "   brcode = @brcode, " & _
                                            "   status = 'Draft', " & _
                                            "   transDate = @transDate, " & _
                                            "   invType = 'A/P Invoice', " & _
                                            "   deliveryDate = @deliveryDate, " & _
                                            "   documentDate = @documentDate, " & _
                                            "   Vendorcode = @vendorCode, " & _
                                            "   VendorRefNo = @vendorRefNo, " & _
                                            "   remarks = @remarks, " & _
                                            "   totalBeforeDiscount = @totalBeforeDiscount, " & _
                                            "   discount = @discount, " & _
                                            "   downpayment = @downpayment, " & _
                                            "   tax = @tax, " & _
                                            UDFValues & _
                                            "   wtaxamount  = @wtaxamount, " & _
                                            "   totalPaymentDue = @totalPaymentDue, " & _
                                            "   salesPerson = @salesPerson, " & _
                                            "   paymentTerms = @paymentTerms, " & _
                                            "   amountPaid = '0', " & _
                                            "   amountBalance = @amountBalance, " & _
                                            "   docType = @docType, " & _
                                            "   currencyCode = @currencyCode, " & _
                                            "   exchangeRate = @exchangeRate, " & _
                                            "   dtlastModified = now(), " & _
                                            "   lastmodifiedByUser = @usercd  " & _
                                            "Where draftNo = @oldTransNo "
                            With myCommand.Parameters
                                .AddWithValue("@draftNo", Trim(txtTransNo.Text))
                                .AddWithValue("@brcode", Session("brcode"))
                                .AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                                .AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                                .AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .AddWithValue("@downpayment", CDbl(txtDownPayment.Text))
                                .AddWithValue("@tax", CDbl(txtTax.Text))
                                .AddWithValue("@wtaxamount", CDbl(txtWtaxAmount.Text))
                                .AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                                .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .AddWithValue("@amountBalance", CDbl(txtTotalPaymentDue.Text))
                                .AddWithValue("@docType", cboDocType.SelectedValue)
                                .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                                .AddWithValue("@usercd", Session("usercd"))
                                .AddWithValue("@oldTransNo", Session("transNo"))
                            End With
                            myCommand.CommandText = strAutoNum
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                            myCommand.Parameters.Clear()

                            strAutoNum = "Update apinvoicel set " & _
                                         "   transno=@transNo " & _
                                         "Where transNo = @oldTransNo "
                            myCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            myCommand.Parameters.AddWithValue("@oldTransNo", Session("transNo"))
                            myCommand.CommandText = strAutoNum
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                            myCommand.Parameters.Clear()

                            strAutoNum = "Update apinvoiceDP set " & _
                                         "   invtransno=@transNo " & _
                                         "Where invtransno = @oldTransNo "
                            myCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            myCommand.Parameters.AddWithValue("@oldTransNo", Session("transNo"))
                            myCommand.CommandText = strAutoNum
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                            myCommand.Parameters.Clear()

                            strAutoNum = "Update apInvoiceWTax set " & _
                            "   transNo = @transNo " & _
                            "Where transNo = @oldTransNo " & _
                            "    and addedByUser = @usercd "
                            myCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            myCommand.Parameters.AddWithValue("@oldTransNo", Session("transNo"))
                            myCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                            myCommand.CommandText = strAutoNum
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                            myCommand.Parameters.Clear()
                        End If

                        ' isCommitted is set right after Commit. A failure in the page refresh
                        ' below then skips the Rollback in the Catch, and the error is reported
                        ' under the title "Saved!".
                        myTrans.Commit()
                        isCommitted = True
                        ' The adapter, command and connection are released right after the commit,
                        ' because everything below only updates the page and session.
                        myDaAdapter.Dispose()
                        myCommand.Dispose()
                        myConnection.Close()

                        ' Storing the draft number in the session makes the check at the top of
                        ' this method see a non-empty value. A later save with it still set goes
                        ' to the update branch instead of inserting again.
                        Session("transNo") = txtTransNo.Text
                        ' The header fields, number and date are locked, so the saved draft is
                        ' shown read-only until Edit is chosen.
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Draft"
                        Session("stat") = "Draft"

                        ' These calls run before the button logic below. That logic reads
                        ' lblStatus and lblApprovalStatus as they stand after this refresh, not as
                        ' set a few lines above.
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()

                        ' Post, Save as Draft and Cancel are hidden once the draft is stored.
                        ' Further changes go through the Edit button decided below.
                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False

                        ' Printing is allowed when the status label reads Draft, Closed or Open;
                        ' any other text disables the print button.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False
                        ' btnAddNew is looked up inside ActionPanel rather than referenced
                        ' directly. The Nothing check skips it when the panel has no such button.
                        Dim button As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(button) Then
                            button.Visible = True
                        End If

                        ' Edit is offered only when the approval status label is empty or "For
                        ' Edit"; any other approval state keeps the draft locked.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        ' The vendor search link is hidden through its inline display style, so a
                        ' vendor cannot be picked again on the locked form.
                        lnkSearchVendor.Style.Item("display") = "none"
                        ' The item, schedule and down payment grids are refilled after the commit,
                        ' so they are read again rather than kept from before the save.
                        PopulateItems(Nothing)
                        PopulateSchedule()
                        PopulateDP()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")

                        ' The item grid and its edit buttons are turned off, matching the
                        ' read-only header fields above.
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                    Catch ex As Exception
                        ' Rollback runs only for failures before the commit. An error raised
                        ' during the refresh leaves the committed draft in place.
                        If Not isCommitted Then
                            myTrans.Rollback()
                        End If
                        myDaAdapter.Dispose()
                        myCommand.Dispose()
                        myConnection.Close()
                        ' Apostrophes are stripped from the exception message before display. The
                        ' popup title tells the user whether the data had already been committed.
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), If(isCommitted, "Saved!", "Not Saved!"))
                    End Try
                End If
            End While
        Else
            'UPDATE DRAFT
            myConnection = New MySqlConnection
            myCommand = New MySqlCommand
            myDaAdapter = New MySqlDataAdapter
            mydataset = New DataSet

            ' This branch updates an existing draft, found by the number kept in
            ' Session("transNo"). It opens its own connection and transaction in the same way as
            ' the insert path.
            myConnection = rptLayout.GetConnection(Session("dbName"))
            myConnection.Open()
            Dim myTrans As MySqlTransaction = myConnection.BeginTransaction(IsolationLevel.ReadCommitted)
            Dim isCommitted As Boolean = False
            With myCommand
                .Connection = myConnection
                .Transaction = myTrans
            End With

            Try
                ' UDFValues collects a SET fragment such as "U_1 = @U_1," for each field that gets
                ' a bound value.
                UDFValues = ""

                'Get UDF DEFINITION
                Dim dtudf As New DataTable
                dtudf = CustomFields(g_TableName)
                ' Each fragment and its parameter are added together here. A numeric field that
                ' fails IsNumeric is simply left out, and its column keeps its stored value, so no
                ' undo step like the insert's is needed.
                For Each drow As DataRow In dtudf.Rows
                    If drow("dataType") = "A" Then
                        Select Case drow("validationType")
                            Case "N"
                                Dim txtU_UDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drow("aliasID")), TextBox)
                                If Trim(UDFValues) = "" Then
                                    UDFValues = "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                Else
                                    UDFValues = UDFValues & "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                End If
                                myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), Trim(txtU_UDF.Text))
                            Case "V"
                                Dim cboU_UDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drow("aliasID")), DropDownList)
                                If Trim(UDFValues) = "" Then
                                    UDFValues = "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                Else
                                    UDFValues = UDFValues & "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                End If
                                myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), Trim(cboU_UDF.SelectedValue))
                        End Select
                    ElseIf drow("dataType") = "N" Then
                        Select Case drow("validationType")
                            Case "N"
                                Dim txtU_UDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drow("aliasID")), TextBox)

                                If IsNumeric(txtU_UDF.Text) Then
                                    If Trim(UDFValues) = "" Then
                                        UDFValues = "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                    Else
                                        UDFValues = UDFValues & "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ","
                                    End If
                                    myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), CDbl(txtU_UDF.Text))
                                Else
                                    ' The warning does not abort anything. The update still runs
                                    ' and commits, leaving this field unchanged.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim cboU_UDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drow("aliasID")), DropDownList)

                                If IsNumeric(cboU_UDF.SelectedValue) Then
                                    If Trim(UDFValues) = "" Then
                                        UDFValues = "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ", "
                                    Else
                                        UDFValues = UDFValues & "U_" & drow("aliasID") & " = @U_" & drow("aliasID") & ", "
                                    End If
                                    myCommand.Parameters.AddWithValue("@U_" & drow("aliasID"), CDbl(cboU_UDF.SelectedValue))
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next

                ' With UDFValues "U_1 = @U_1," the SET list reads "tax = @tax, U_1 = @U_1,
                ' wtaxamount = @wtaxamount"; with no fields it goes straight from tax to
                ' wtaxamount. Unlike the insert, this statement sets freight and leaves draftNo,
                ' invType, downpayment, amountPaid and amountBalance as stored.
                strAutoNum = "Update apinvoiceh Set " & _
                                 "   brcode = @brcode, " & _
                                 "   status = 'Draft', " & _
                                 "   transDate = @transDate, " & _
                                 "   deliveryDate = @deliveryDate, " & _
                                 "   documentDate = @documentDate, " & _
                                 "   Vendorcode = @vendorCode, " & _
                                 "   doctype = @docType, " & _
                                 "   VendorRefNo = @vendorRefNo, " & _
                                 "   remarks = @remarks, " & _
                                 "   totalBeforeDiscount = @totalBeforeDiscount, " & _
                                 "   discount = @discount, " & _
                                 "   freight = @freight, " & _
                                 "   tax = @tax, " & _
                                 UDFValues & _
                             "   wtaxamount  = @wtaxamount, " & _
                                 "   totalPaymentDue = @totalPaymentDue, " & _
                                 "   salesPerson = @salesPerson, " & _
                                 "   paymentTerms = @paymentTerms, " & _
                                 "   currencyCode = @currencyCode, " & _
                                 "   exchangerate = @exchangeRate, " & _
                                 "   dtLastModified  = now(), " & _
                                 "   lastModifiedByUser = @usercd " & _
                                 " where draftNo = @oldTransNo "
                With myCommand.Parameters
                    .AddWithValue("@brcode", Session("brcode"))
                    .AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                    .AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                    .AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                    .AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                    .AddWithValue("@docType", cboDocType.SelectedValue)
                    .AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                    .AddWithValue("@remarks", Trim(txtRemarks.Text))
                    .AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                    .AddWithValue("@discount", CDbl(txtDiscount.Text))
                    ' Freight is read only in this branch. CDbl throws on a blank or non-numeric
                    ' box, which rolls the update back.
                    .AddWithValue("@freight", CDbl(txtFreight.Text))
                    .AddWithValue("@tax", CDbl(txtTax.Text))
                    .AddWithValue("@wtaxamount", CDbl(txtWtaxAmount.Text))
                    .AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                    .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                    .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                    .AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                    .AddWithValue("@usercd", Session("usercd"))
                    ' The header row is matched on draftNo equal to the trimmed session value. The
                    ' affected-row count is not checked, so if no row matches, nothing changes and
                    ' the success path still runs.
                    .AddWithValue("@oldTransNo", Trim(Session("transNo")))
                End With
                myCommand.CommandText = strAutoNum
                myCommand.CommandType = CommandType.Text
                myCommand.ExecuteNonQuery()
                myCommand.Parameters.Clear()

                ' In this branch only the withholding tax rows are re-keyed, limited to rows this
                ' user added. They move from the session number to the number in txtTransNo; when
                ' the two are equal, the rows keep the same value. Lines and down payments keep
                ' their keys.
                strAutoNum = "Update apInvoiceWTax set " & _
                            "   transNo = @transNo " & _
                            "Where transNo = @oldTransNo " & _
                            "    and addedByUser = @usercd "
                myCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                myCommand.Parameters.AddWithValue("@oldTransNo", Session("transNo"))
                myCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                myCommand.CommandText = strAutoNum
                myCommand.CommandType = CommandType.Text
                myCommand.ExecuteNonQuery()
                myCommand.Parameters.Clear()

                ' As in the insert path, the flag records that the data is committed, so the Catch
                ' does not roll back after a later error in the page refresh.
                myTrans.Commit()
                isCommitted = True
                myDaAdapter.Dispose()
                myCommand.Dispose()
                myConnection.Close()

                ' Unlike the insert path, Session("transNo") is left as it was. Session("stat") is
                ' set only after InitializeSession has run.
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

                ' The print button follows the same rule as after an insert: enabled for Draft,
                ' Closed or Open, disabled for any other status text.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                Dim button As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(button) Then
                    button.Visible = True
                End If

                ' Edit reappears only for an empty or "For Edit" approval status, so an update
                ' does not reopen a draft in another approval state.
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If

                lnkSearchVendor.Style.Item("display") = "none"
                PopulateItems(Nothing)
                PopulateSchedule()
                PopulateDP()
                ShowPopupMessage("Record Successfully Updated!", "Updated!")

                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False

                ' EditMode is set back to the string "False" only after a successful update. A
                ' failed save reaches the Catch first, so the flag keeps its previous value.
                Session("EditMode") = "False"
            Catch ex As Exception
                If Not isCommitted Then
                    myTrans.Rollback()
                End If
                myDaAdapter.Dispose()
                myCommand.Dispose()
                myConnection.Close()
                ' A failure before the commit is rolled back and titled "Not Saved!". A failure
                ' after it, in the refresh above, leaves the update in place and is titled
                ' "Saved!".
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), If(isCommitted, "Saved!", "Not Saved!"))
            End Try
        End If
    End Sub

End Class
