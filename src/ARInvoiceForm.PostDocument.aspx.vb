Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class ARInvoiceForm  
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posts the form as an Open A/R invoice in one transaction. It picks a free number and inserts
    ''' or renumbers the header, then moves the lines, down payments, withholding rows and serial
    ''' rows onto that number. It applies down payments, writes the payment schedule, reduces open
    ''' and committed quantities on source orders and deliveries, and deducts stock with movement
    ''' records. transNo is ByRef, so the caller sees the number last tried, even when posting ends
    ''' in a rollback. Every validation failure or exception rolls the whole posting back.
    ''' </summary>
    Public Sub PostDocument(byref transNo as string)
        Dim goBase As New BasePage
        Dim sqlStr As String = ""
        Dim dtTable As New DataTable
        ' cRecord drives the numbering loop below. It stays True while the candidate number
        ' already exists in invoiceh.
        Dim cRecord As Boolean = True
        Dim sqlConn As New MySql.Data.MySqlClient.MySqlConnection
        Dim sqlComm As New MySql.Data.MySqlClient.MySqlCommand
        Dim sqlTran As MySql.Data.MySqlClient.MySqlTransaction
        Dim adapter As New MySql.Data.MySqlClient.MySqlDataAdapter
        Dim ds As DataSet = New DataSet()
        ' lMax holds the highest numeric suffix found for this branch. The next number is lMax +
        ' 1.
        Dim lMax As Long = 0

        sqlConn = goBase.GetConnection(Session("dbName"))
        Call sqlConn.Open()
        ' Serializable isolation keeps the numbering reads, the stock and serial checks and every
        ' write in one unit. Each early exit below rolls back, so a partial posting never remains.
        ' Every command reuses sqlComm, which is bound to this transaction.
        sqlTran = sqlConn.BeginTransaction(IsolationLevel.Serializable)

        With sqlComm
            .Connection = sqlConn
            .Transaction = sqlTran
        End With

        ' Only drafts get a freshly generated number before the check. For any other status, the
        ' transNo passed in is tried first and is replaced only if it is already taken.
        If Session("stat") = "Draft" Then
            Dim dsMax As New DataSet
            ' The number is the highest value of the last six characters, cast to unsigned, over
            ' this branch's headers, plus one, left-padded to six digits. If the branch's highest
            ' is AR-01-000041, the next is AR-01-000042. With no headers, ifnull yields 0 and the
            ' number ends in 000001.
            sqlStr = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM invoiceh where brcode='" & Session("brcode") & "'"
            sqlComm.CommandText = sqlStr
            sqlComm.CommandTimeout = 360
            ' A new adapter is built for each query because it captures the command text at that
            ' moment. The shared command is then reused for later statements.
            adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
            Call adapter.Fill(dsMax)
            dtTable = dsMax.Tables(0)
            ' The aggregate always returns exactly one row, so only its first row is read.
            For Each dr In dtTable.Rows
                lMax = dr("MaxTrans")
                Exit For
            Next
            transNo = "AR-" & Session("brcode") & "-" & (lMax + 1).ToString.PadLeft(6, "0")
        End If

        ' The loop repeats until the candidate number is absent from invoiceh; a taken number is
        ' replaced by a new max+1 and checked again. Once the number is free, cRecord becomes
        ' False and the posting body runs exactly once. Success, the error handler and every early
        ' Exit Sub all leave the loop.
        While cRecord
            Dim ds1 As New DataSet
            sqlStr = "Select * From invoiceh where transNo = '" & Trim(transNo) & "'"
            sqlComm.CommandText = sqlStr
            sqlComm.CommandTimeout = 360
            adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
            Call adapter.Fill(ds1)
            dtTable = ds1.Tables(0)
            ' The candidate is already used, so it is recomputed from the current branch maximum
            ' and checked again on the next pass.
            If dtTable.Rows.Count > 0 Then
                cRecord = True
                Dim ds2 As New DataSet
                sqlStr = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM invoiceh where brcode='" & Session("brcode") & "'"
                sqlComm.CommandText = sqlStr
                sqlComm.CommandTimeout = 360
                adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                Call adapter.Fill(ds2)
                dtTable = ds2.Tables(0)
                For Each dr In dtTable.Rows
                    lMax = dr("MaxTrans")
                    Exit For
                Next
                transNo = "AR-" & Session("brcode") & "-" & (lMax + 1).ToString.PadLeft(6, "0")
            Else
                cRecord = False
                Try
                    ' Header user fields are read from pnlUDF controls named txtU_alias for
                    ' validation type N and cboU_alias for validation type V. Text fields
                    ' (dataType A) have single quotes doubled. Each pair ends with a comma, so the
                    ' list fits in front of wtaxamount in the update statement. Other data or
                    ' validation types add nothing.
                    Dim strUDF As String = ""
                    Dim dtUDF As New DataTable
                    dtUDF = CustomFields(g_TableName)
                    For Each dr In dtUDF.Rows
                        If dr("dataType") = "A" Then
                            Select Case dr("validationType")
                                Case "N"
                                    Dim strU As TextBox = pnlUDF.FindControl("txtU_" & dr("aliasID"))
                                    If Trim(strUDF) = "" Then
                                        strUDF = "U_" & dr("aliasID") & " = '" & Trim(Replace(strU.Text, "'", "''")) & "',"
                                    Else
                                        strUDF = strUDF & "U_" & dr("aliasID") & " = '" & Trim(Replace(strU.Text, "'", "''")) & "',"
                                    End If

                                Case "V"
                                    Dim strU As DropDownList = pnlUDF.FindControl("cboU_" & dr("aliasID"))
                                    If Trim(strUDF) = "" Then
                                        strUDF = "U_" & dr("aliasID") & " = '" & Trim(Replace(strU.SelectedValue, "'", "''")) & "',"
                                    Else
                                        strUDF = strUDF & "U_" & dr("aliasID") & " = '" & Trim(Replace(strU.SelectedValue, "'", "''")) & "',"
                                    End If
                            End Select
                        ElseIf dr("dataType") = "N" Then
                            ' Numeric fields must pass IsNumeric. The value is written through
                            ' CDbl, so, for example, " 12.50 " is stored as 12.5.
                            Select Case dr("validationType")
                                Case "N"
                                    Dim strU As TextBox = pnlUDF.FindControl("txtU_" & dr("aliasID"))
                                    If IsNumeric(strU.Text) Then
                                        If Trim(strUDF) = "" Then
                                            strUDF = "U_" & dr("aliasID") & " = '" & CDbl(strU.Text) & "',"
                                        Else
                                            strUDF = strUDF & "U_" & dr("aliasID") & " = '" & CDbl(strU.Text) & "',"
                                        End If
                                    Else
                                        ' On a bad numeric entry the user sees which field failed,
                                        ' the transaction is rolled back and the connection is
                                        ' closed before leaving. Nothing written so far in this
                                        ' posting survives.
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        sqlTran.Rollback()
                                        Call adapter.Dispose()
                                        sqlComm.Dispose()
                                        sqlConn.Close()
                                        Exit Sub
                                    End If

                                Case "V"
                                    Dim strU As DropDownList = pnlUDF.FindControl("cboU_" & dr("aliasID"))
                                    If IsNumeric(strU.SelectedValue) Then
                                        If Trim(strUDF) = "" Then
                                            strUDF = "U_" & dr("aliasID") & " = '" & CDbl(strU.SelectedValue) & "', "
                                        Else
                                            strUDF = strUDF & "U_" & dr("aliasID") & " = '" & CDbl(strU.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        sqlTran.Rollback()
                                        Call adapter.Dispose()
                                        sqlComm.Dispose()
                                        sqlConn.Close()
                                        Exit Sub
                                    End If
                            End Select
                        End If
                    Next

                    ' A draft already saved under Session("transNo") is renumbered in place. Its
                    ' header is found by draftNo, and its lines, down payments, serial rows and
                    ' this user's withholding rows are moved from the draft number to the new one.
                    ' Any other case inserts a fresh header and claims the user's unsaved rows
                    ' instead.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then
                        'UPDATE HEADER
                        sqlStr = "Update invoiceh set " & _
                           "   transNo = '" & transNo & "', " & _
                           "   brcode = '" & Session("brcode") & "', " & _
                           "   status = 'Open', " & _
                           "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                           "   invType = 'A/R Invoice', " & _
                           "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                           "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                           "   customercode = @customerCode, " & _
                           "   customerRefNo = '" & Replace(Trim(txtCustomerRefNo.Text), "'", "''") & "', " & _
                           "   remarks = '" & Replace(Trim(txtRemarks.Text), "'", "''") & "', " & _
                           "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                           "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                           "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                           "   tax = '" & CDbl(txtTax.Text) & "', " & _
                           strUDF & _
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
                           "   lastmodifiedByUser = '" & Session("usercd") & "', " & _
                           "   shipToAddress = @shipToAddress, " & _
                           "   billToAddress = @billToAddress, " & _
                           "   childBP = @childBP " & _
                           "Where draftNo = '" & Session("transNo") & "' "
                        ' The combo values and the customer code go in as parameters. Dates are
                        ' parsed from the text boxes and written as yyyy-MM-dd, so an unparsable
                        ' date throws and reaches the Catch. amountPaid starts at 0 and
                        ' amountBalance equals totalPaymentDue.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        ' Parameters are cleared before and after each parameterised command
                        ' because sqlComm is shared. The following plain-text statements therefore
                        ' run with none attached.
                        sqlComm.Parameters.Clear()
                        sqlComm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                        sqlComm.ExecuteNonQuery()
                        sqlComm.Parameters.Clear()

                        'UPDATE detail
                        sqlStr = "Update invoicel set " & _
                           "   transno='" & Trim(transNo) & "', " & _
                           "   openqty=qty " & _
                           "Where transNo = '" & Session("transNo") & "' "
                        ' openqty is reset to qty, so every posted line starts fully open for
                        ' later documents.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()

                        'Delivery Payment
                        sqlStr = "Update invoiceDP set " & _
                           "   invtransno='" & Trim(transNo) & "' " & _
                           "Where invtransno = '" & Session("transNo") & "' "
                        ' Down-payment rows linked to the draft number follow the invoice to its
                        ' new number.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()

                        'WTAX
                        sqlStr = "Update InvoiceWTax set " & _
                           "   transNo = '" & Trim(transNo) & "' " & _
                           "Where transNo = '" & Session("transNo") & "' " & _
                           "    and addedByUser = '" & Session("usercd") & "' "
                        ' Only the withholding rows this user added move with the draft.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()

                        'SERIAL TRANS
                        sqlStr = "Update serialtrans set " & _
                                 "   transno='" & Trim(transNo) & "' " & _
                                 "where transno='" & Trim(Session("transNo")) & "' "
                        ' Serial rows must carry the posted number before the stock section, which
                        ' reads them by transNo and invoice line.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()
                    Else
                        ' An insert needs a column list and a matching value list. Both are built
                        ' from the same CustomFields rows in the same order, and each item ends in
                        ' a comma so the lists sit in front of wtaxamount. Numeric values are
                        ' checked the same way as on the update path, with the same rollback on
                        ' failure.
                        Dim strUDFF As String = ""
                        Dim strUDFV As String = ""
                        Dim dtForUDF As New DataTable
                        dtForUDF = CustomFields(g_TableName)
                        For Each UDF In dtForUDF.Rows
                            If Trim(strUDFF) = "" Then
                                strUDFF = "U_" & UDF("aliasID") & ","
                            Else
                                strUDFF = strUDFF & "U_" & UDF("aliasID") & ","
                            End If

                            If UDF("dataType") = "A" Then
                                Select Case UDF("validationType")
                                    Case "N"
                                        Dim strU As TextBox = pnlUDF.FindControl("txtU_" & UDF("aliasID"))
                                        If Trim(strUDFV) = "" Then
                                            strUDFV = "'" & Trim(Replace(strU.Text, "'", "''")) & "',"
                                        Else
                                            strUDFV = strUDFV & "'" & Trim(Replace(strU.Text, "'", "''")) & "',"
                                        End If

                                    Case "V"
                                        Dim strU As DropDownList = pnlUDF.FindControl("cboU_" & UDF("aliasID"))
                                        If Trim(strUDFV) = "" Then
                                            strUDFV = "'" & Trim(Replace(strU.SelectedValue, "'", "''")) & "',"
                                        Else
                                            strUDFV = strUDFV & "'" & Trim(Replace(strU.SelectedValue, "'", "''")) & "',"
                                        End If
                                End Select
                            ElseIf UDF("dataType") = "N" Then
                                Select Case UDF("validationType")
                                    Case "N"
                                        Dim strU As TextBox = pnlUDF.FindControl("txtU_" & UDF("aliasID"))
                                        If IsNumeric(strU.Text) Then
                                            If Trim(strUDFV) = "" Then
                                                strUDFV = "'" & CDbl(strU.Text) & "',"
                                            Else
                                                strUDFV = strUDFV & "'" & CDbl(strU.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(UDF("descr"), "'", ""), "Invalid entry")
                                            sqlTran.Rollback()
                                            Call adapter.Dispose()
                                            sqlComm.Dispose()
                                            sqlConn.Close()
                                            Exit Sub
                                        End If

                                    Case "V"
                                        Dim strU As DropDownList = pnlUDF.FindControl("cboU_" & UDF("aliasID"))
                                        If IsNumeric(strU.SelectedValue) Then
                                            If Trim(strUDFV) = "" Then
                                                strUDFV = "'" & CDbl(strU.SelectedValue) & "', "
                                            Else
                                                strUDFV = strUDFV & "'" & CDbl(strU.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(UDF("descr"), "'", ""), "Invalid entry")
                                            sqlTran.Rollback()
                                            Call adapter.Dispose()
                                            sqlComm.Dispose()
                                            sqlConn.Close()
                                            Exit Sub
                                        End If
                                End Select
                            End If
                        Next

                        'INSERT HEADER
                        sqlStr = "Insert Into invoiceh ( " & _
                                  "transno,  " & _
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
                                  "tax, " & _
                                  strUDFF & _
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
                                  "addedByuser,  " & _
                                  "shipToAddress,  " & _
                                  "billToAddress,  " & _
                                  "childBP  " & _
                                  ") Values (  " & _
                                  "'" & Trim(transNo) & "',  " & _
                                  "'" & Session("brcode") & "', " & _
                                  " 'Open', " & _
                                  " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                  " 'A/R Invoice', " & _
                                  " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                  " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                  " @customerCode, " & _
                                  " '" & Replace(Trim(txtCustomerRefNo.Text), "'", "''") & "', " & _
                                  " '" & Replace(Trim(txtRemarks.Text), "'", "''") & "', " & _
                                  " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                  " '" & CDbl(txtDiscount.Text) & "', " & _
                                  " '" & CDbl(txtDownPayment.Text) & "', " & _
                                  " '" & CDbl(txtTax.Text) & "', " & _
                                  strUDFV & _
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
                                  " '" & Session("usercd") & "', " & _
                                  " @shipToAddress, " & _
                                  " @billToAddress, " & _
                                  " @childBP " & _
                                  " ) "
                        ' Parameters fill the combo values and customer code. dtAdded takes the
                        ' server's now(), and addedByuser takes the session user.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.Parameters.Clear()
                        sqlComm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                        sqlComm.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                        sqlComm.ExecuteNonQuery()
                        sqlComm.Parameters.Clear()

                        'UPDATE DETAIL
                        sqlStr = "Update invoicel set " & _
                           "   transno='" & Trim(transNo) & "', " & _
                           "   openqty=qty " & _
                           "where transno=''        and brcode='" & Session("brcode") & "'" & _
                           "       and usercd='" & Session("usercd") & "'"
                        ' Claims every unsaved line for this branch and user, the same rows
                        ' PopulateItems lists while Session("transNo") is empty. It also marks
                        ' them fully open.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()

                        'Delivery Payment
                        sqlStr = "Update invoiceDP set " & _
                           "   invtransno='" & Trim(transNo) & "' " & _
                           "where invtransno=''        and addedByUser ='" & Session("usercd") & "'"
                        ' Unlinked down-payment rows are claimed by user only, whatever the
                        ' branch.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()

                        'WTAX
                        sqlStr = "Update InvoiceWTax set " & _
                                 "   transNo = '" & Trim(transNo) & "' " & _
                                 "Where transNo = '' " & _
                                 "    and addedByUser = '" & Session("usercd") & "' "
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()

                        'SERIAL TRANS
                        sqlStr = "Update serialtrans set " & _
                                 "   transno='" & Trim(transNo) & "' " & _
                                 "where transno=''        and fromModule = 'ARI' " & _
                                 "       and isActive = '1' " & _
                                 "       and addedByUser='" & Session("usercd") & "'"
                        ' Only active serial rows from module 'ARI' that this user added are
                        ' claimed.
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()
                    End If


                    ' From here the posted number is final, and the remaining steps read rows by
                    ' it.
                    txtTransNo.Text = transNo
                    'Delivery Payments
                    Dim dtDP As New DataTable
                    Dim dsDP As New DataSet
                    sqlStr = "SELECT dpTransNo, " & _
                             "       appliedDP from invoiceDP " & _
                             "Where invTransNo = '" & transNo & "'"

                    sqlComm.CommandText = sqlStr
                    sqlComm.CommandTimeout = 360
                    adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                    Call adapter.Fill(dsDP)
                    dtDP = dsDP.Tables(0)
                    For Each DP In dtDP.Rows
                        ' Each down payment applied to this invoice lowers remainingDP on its
                        ' source document. MySQL evaluates single-table SET assignments left to
                        ' right, so the status test sees the reduced remainingDP. For example,
                        ' remaining 500 with 500 applied becomes 0, and the document closes if its
                        ' amountBalance is also 0.
                        sqlStr = "Update ardownpaymentinvoiceh set " & _
                                 "   remainingDP = (ifnull(remainingDP,0) - " & CDbl(DP("appliedDP")) & "), " & _
                                 "   `status` = (Case when remainingDP=0 and amountBalance=0 then 'Closed' else 'Open' end) " & _
                                 "Where transNo = '" & DP("dpTransNo") & "'"
                        sqlComm.CommandText = sqlStr
                        sqlComm.CommandType = Data.CommandType.Text
                        sqlComm.ExecuteNonQuery()
                    Next

                    '=============================PAYMENT TERMS AND SCHEDULE

                    Dim dtpaymentTerms As New DataTable
                    sqlStr = " Select DueDateBasedOn, " & _
                             "        StartMonths, " & _
                             "        StartDays, " & _
                             "        NoOfInstallments " & _
                             " From paymentterms " & _
                             "  where paymentTypeCode = @paymentTerms "
                    ' The terms are looked up by the selected code. With no matching row, no
                    ' schedule rows are written. ds is filled only here.
                    sqlComm.CommandText = sqlStr
                    sqlComm.CommandTimeout = 360
                    sqlComm.Parameters.Clear()
                    sqlComm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                    Call adapter.Fill(ds)
                    sqlComm.Parameters.Clear()
                    dtpaymentTerms = ds.Tables(0)

                    For Each dr In dtpaymentTerms.Rows
                        ' With more than one installment, a base date is chosen: the posting date,
                        ' today, or the document date for any other DueDateBasedOn value. It is
                        ' then shifted by StartMonths and StartDays, each applied only when
                        ' positive. One schedule row is written per installment.
                        If dr("NoOfInstallments") > 1 then
                            Dim cDueDateBasedOn As String = Trim(dr("DueDateBasedOn"))
                            Dim dDueDate As DateTime
                            Select Case cDueDateBasedOn
                                Case "Posting Date"
                                    dDueDate = CDate(txtTransDate.Text)
                                Case "System Date"
                                    dDueDate = Date.Today
                                Case Else
                                    dDueDate = CDate(txtDocumentDate.Text)
                            End Select

                            If CInt(dr("StartMonths")) > 0 Then
                                dDueDate = DateAdd(DateInterval.Month, CDbl(dr("StartMonths")), dDueDate)
                            End If

                            If CInt(dr("StartDays")) > 0 Then
                                dDueDate = DateAdd(DateInterval.Day, CDbl(dr("StartDays")), dDueDate)
                            End If

                            ' Each installment Z reads its percentage from the schedule row whose
                            ' months equals Z. If several rows match, the last one wins; if none
                            ' match, the amount is 0. For example, a total due of 12000 split
                            ' 50/30/20 gives rows labelled "1 of 3" to "3 of 3" for 6000, 3600 and
                            ' 2400.
                            For Z As Integer = 1 To CInt(dr("NoOfInstallments"))

                                Dim dtpaymentSched As New DataTable
                                Dim dsSched As New DataSet
                                Dim pcnt As Double = 0

                                sqlStr = " Select ifnull(percentage,0) as pcent " & _
                                         " From paymenttermsschedule " & _
                                         "  where paymentTermsCode = @paymentTerms " & _
                                         "        and months = '" & Z & "'"
                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandTimeout = 360
                                sqlComm.Parameters.Clear()
                                sqlComm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                                Call adapter.Fill(dsSched)
                                sqlComm.Parameters.Clear()
                                dtpaymentSched = dsSched.Tables(0)

                                For Each ps In dtpaymentSched.Rows
                                    pcnt = CDbl(ps("pcent"))
                                Next
                                Dim dEndDate As DateTime
                                Dim dAmnt As Double
                                ' The period ends a day before the same day next month, so a start
                                ' on the 15th ends on the 14th of the following month. The row's
                                ' transDate column holds that start and its duedate holds the end.
                                dEndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, dDueDate))
                                dAmnt = CDbl(txtTotalPaymentDue.Text) * (pcnt / 100)

                                sqlStr = "Insert Into invoiceSchedule ( " & _
                                        "invType,  " & _
                                        "brcode,  " & _
                                        "transNo,  " & _
                                        "transDate,  " & _
                                        "customercode,  " & _
                                        "sched,  " & _
                                        "duedate,  " & _
                                        "amountDue,  " & _
                                        "amountPaid,  " & _
                                        "amountBalance,  " & _
                                        "dtAdded,  " & _
                                        "addedByUser  " & _
                                        ") Values (  " & _
                                        "'A/R Invoice',  " & _
                                        "'" & Session("brcode") & "', " & _
                                        " '" & Trim(transNo) & "', " & _
                                        " '" & Format(CDate(dDueDate), "yyyy-MM-dd") & "', " & _
                                        " @customerCode, " & _
                                        " '" & Z & " of " & CInt(dr("NoOfInstallments")) & "', " & _
                                        " '" & Format(CDate(dEndDate), "yyyy-MM-dd") & "', " & _
                                        " '" & dAmnt & "', " & _
                                        " '0', " & _
                                        " '" & dAmnt & "', " & _
                                        " now(), " & _
                                        " '" & Session("usercd") & "' " & _
                                        " ) "
                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandType = Data.CommandType.Text
                                sqlComm.Parameters.Clear()
                                sqlComm.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                                sqlComm.ExecuteNonQuery()
                                sqlComm.Parameters.Clear()

                                ' The next installment starts one month later, so consecutive
                                ' periods meet without gaps.
                                dDueDate = DateAdd(DateInterval.Month, 1, dDueDate)

                            Next
                        Else

                            ' With one installment or fewer, a single "1 of 1" row carries the
                            ' whole total due. Its transDate comes from txtTransDate and its
                            ' duedate is the shifted date.
                            Dim cDueDateBasedOn As String = Trim(dr("DueDateBasedOn"))
                            Dim dDueDate As DateTime

                            Select Case cDueDateBasedOn
                                Case "Posting Date"
                                    dDueDate = CDate(txtTransDate.Text)
                                Case "System Date"
                                    dDueDate = Date.Today
                                Case Else
                                    dDueDate = CDate(txtDocumentDate.Text)
                            End Select

                            If CInt(dr("StartMonths")) > 0 Then
                                dDueDate = DateAdd(DateInterval.Month, CDbl(dr("StartMonths")), dDueDate)
                            End If

                            If CInt(dr("StartDays")) > 0 Then
                                dDueDate = DateAdd(DateInterval.Day, CDbl(dr("StartDays")), dDueDate)
                            End If

                            sqlStr = "Insert Into invoiceSchedule ( " & _
                                    "invType,  " & _
                                    "brcode,  " & _
                                    "transNo,  " & _
                                    "transDate,  " & _
                                    "customercode,  " & _
                                    "sched,  " & _
                                    "duedate,  " & _
                                    "amountDue,  " & _
                                    "amountPaid,  " & _
                                    "amountBalance,  " & _
                                    "dtAdded,  " & _
                                    "addedByUser  " & _
                                    ") Values (  " & _
                                    "'A/R Invoice',  " & _
                                    "'" & Session("brcode") & "', " & _
                                    " '" & Trim(transNo) & "', " & _
                                    " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                    " @customerCode, " & _
                                    " '1 of 1', " & _
                                    " '" & Format(CDate(dDueDate), "yyyy-MM-dd") & "', " & _
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                    " '0', " & _
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                    " now(), " & _
                                    " '" & Session("usercd") & "' " & _
                                    " ) "
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = Data.CommandType.Text
                            sqlComm.Parameters.Clear()
                            sqlComm.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                            sqlComm.ExecuteNonQuery()
                            sqlComm.Parameters.Clear()
                        End If


                    Next


                    '=============================PAYMENT TERMS AND SCHEDULE


                    'UPDATE OPEN QTY in SO and other source documents
                    Dim dtTableSO As New DataTable
                    Dim dsSO As New DataSet
                    Dim dtItems As New DataTable
                    ' Reads the posted lines with their source links and item flags. Missing links
                    ' become empty strings or '0', and ManageItemBy defaults to 'NONE' for lines
                    ' without an item master row.
                    sqlStr = " select qty, wrhse, invlID, " & _
                             "        t.serNo, " & _
                             "        ifnull(t.basedFrom,'') as basedFrom, " & _
                             "        ifnull(t.basedLineID,'0') as basedLineID, " & _
                             "        ifnull(t.basedTransNo,'') as basedTransNo, " & _
                             "        ifnull(t.wrhse,'') as wrhse, " & _
                             "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " & _
                             "        ifnull(i.invntItem,'0') as invntItem, " & _
                             "        ifnull(i.itmnme,'') as itemname, " & _
                             "        ifnull(t.unitPrice,'0') as unitPrice, " & _
                             "        ifnull(t.itemsperunit,'1') as itemsperunit, " & _
                             "        t.itemcd  " & _
                             " from invoicel t  " & _
                             " Left outer Join Item i on t.itemcd=i.itmcode  " & _
                             " where transno='" & Trim(transNo) & "' "
                    sqlComm.CommandText = sqlStr
                    sqlComm.CommandTimeout = 360
                    adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                    Call adapter.Fill(dsSO)
                    dtTableSO = dsSO.Tables(0)
                    For Each dr In dtTableSO.Rows
                        ' invItmUnit stays 0 for Service documents, so the committed-quantity
                        ' releases below subtract nothing for them.
                        Dim invItmUnit As Double = 0
                        Dim onhndBase As Double = 0

                        If cboDocType.SelectedValue <> "Service" Then
                            invItmUnit = CDbl(dr("itemsperunit"))
                        End If

                        ' Delivery-based lines only reduce the delivery's open quantity and may
                        ' close it. They do not touch warehouse stock in this method.
                        If dr("basedFrom") = "DEL" Then
                            sqlStr = "Update deliveryl set " & _
                                     "   openQty = (openQty - " & CDbl(dr("qty")) & ") " & _
                                     " where dellID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                     "   and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'"

                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = Data.CommandType.Text
                            sqlComm.ExecuteNonQuery()

                            ' The second update clamps at zero. Invoicing 5 against an open 3
                            ' first leaves -2, which is then set to 0.
                            sqlStr = "Update deliveryl set " & _
                                     "   openQty = 0 " & _
                                     " where dellID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                     "   and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'" & _
                                     "   and openQty < 0 "

                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = Data.CommandType.Text
                            sqlComm.ExecuteNonQuery()

                            ' The header closes when the open quantity of its non-negative lines
                            ' sums to 0, or when it has none. Because status is assigned first,
                            ' the dtClosed, closedByuser and closedFromModule assignments see the
                            ' new status and change only when it became Closed. Headers already
                            ' Closed are left alone.
                            sqlStr = "Update deliveryh set " & _
                                     "   `status` = (Case ifnull((Select sum(openQty) " & _
                                     "                           From deliveryl " & _
                                     "                            Where  qty >= 0 and TransNo = '" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'),0) " & _
                                     "                   When 0 then 'Closed' " & _
                                     "                   Else 'Open' " & _
                                     "              End), " & _
                                     "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                     "   closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                                     "   closedFromModule = if(`status` = 'Closed', 'ar invoice', closedFromModule) " & _
                                     " where transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "' " & _
                                     "   and `status` <> 'Closed' "
                            sqlComm.CommandText = sqlStr
                            sqlComm.CommandType = Data.CommandType.Text
                            sqlComm.ExecuteNonQuery()
                        ElseIf dr("basedFrom") = "SO" Or dr("basedFrom") = "" Then
                            If dr("basedFrom") = "SO" Then
                                Dim openQty As Double = 0
                                If cboDocType.SelectedValue <> "Service" Then
                                    ' For non-service SO lines, committed stock is released by the
                                    ' smaller of the order line's open quantity and the invoiced
                                    ' quantity, times items per unit. For example, open 3,
                                    ' invoiced 5 and 12 per unit release 36. The branch-warehouse
                                    ' row and the item master are both reduced and then clamped at
                                    ' 0. Lines with an empty item or warehouse release nothing.
                                    Dim dsItemWH As New DataSet
                                    Dim dtItemWH As New DataTable

                                    sqlStr = " Select ifnull(itemcd,'') as itemcd, " & _
                                             "        ifnull(wrhse,'') as wrhse, " & _
                                             "        ifnull(openqty,'0') as openqty " & _
                                             " From salesorderl " & _
                                             "  where solID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                             "    and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'"
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandTimeout = 360
                                    adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                                    Call adapter.Fill(dsItemWH)
                                    dtItemWH = dsItemWH.Tables(0)
                                    For Each itWH In dtItemWH.Rows
                                        If Trim(itWH("itemcd")) <> "" And Trim(itWH("wrhse")) <> "" Then
                                            If CDbl(itWH("openqty")) < CDbl(dr("qty")) Then
                                                openQty = CDbl(itWH("openqty"))
                                            Else
                                                openQty = CDbl(dr("qty"))
                                            End If

                                            sqlStr = "Update Itembranch set " & _
                                                     "   isComitted = (isComitted - " & (openQty * invItmUnit) & ") " & _
                                                     " where itemcode = '" & Replace(Trim(itWH("itemcd")), "'", "''") & "' " & _
                                                     "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " & _
                                                     "   and warehouse ='" & Replace(Trim(itWH("wrhse")), "'", "''") & "' "
                                            sqlComm.CommandText = sqlStr
                                            sqlComm.CommandType = Data.CommandType.Text
                                            sqlComm.ExecuteNonQuery()

                                            sqlStr = "Update Itembranch set " & _
                                                     "   isComitted = 0 " & _
                                                     " where itemcode = '" & Replace(Trim(itWH("itemcd")), "'", "''") & "' " & _
                                                     "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " & _
                                                     "   and warehouse ='" & Replace(Trim(itWH("wrhse")), "'", "''") & "' " & _
                                                     "   and isComitted < 0 "
                                            sqlComm.CommandText = sqlStr
                                            sqlComm.CommandType = Data.CommandType.Text
                                            sqlComm.ExecuteNonQuery()

                                            'master item
                                            sqlStr = "Update Item set " & _
                                                     "   isComitted = (isComitted - " & (openQty * invItmUnit) & ") " & _
                                                     " where itmcode = '" & Replace(Trim(itWH("itemcd")), "'", "''") & "' "
                                            sqlComm.CommandText = sqlStr
                                            sqlComm.CommandType = Data.CommandType.Text
                                            sqlComm.ExecuteNonQuery()

                                            sqlStr = "Update Item set " & _
                                                     "   isComitted = 0 " & _
                                                     " where itmcode = '" & Replace(Trim(itWH("itemcd")), "'", "''") & "' " & _
                                                     "   and isComitted < 0 "
                                            sqlComm.CommandText = sqlStr
                                            sqlComm.CommandType = Data.CommandType.Text
                                            sqlComm.ExecuteNonQuery()

                                        End If
                                        ' Only the first matching order line is used.
                                        Exit For
                                    Next
                                End If

                                ' The order line's open quantity drops by the full invoiced qty,
                                ' not the capped amount, and is then clamped at 0 by the next
                                ' update.
                                sqlStr = "Update salesOrderl set " & _
                                         "   openQty = (openQty - " & CDbl(dr("qty")) & ") " & _
                                         " where solID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                         "   and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'"

                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandType = Data.CommandType.Text
                                sqlComm.ExecuteNonQuery()

                                sqlStr = "Update salesOrderl set " & _
                                         "   openQty = 0 " & _
                                         " where solID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                         "   and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'" & _
                                         "   and openQty < 0 "

                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandType = Data.CommandType.Text
                                sqlComm.ExecuteNonQuery()

                                ' Closes the order the same way as a delivery, with
                                ' closedFromModule 'invoice', leaving already-Closed orders
                                ' untouched.
                                sqlStr = "Update salesOrderh set " & _
                                         "   `status` = (Case ifnull((Select sum(openQty) " & _
                                         "                           From salesOrderl " & _
                                         "                            Where  qty >= 0 and TransNo = '" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'),0) " & _
                                         "                   When 0 then 'Closed' " & _
                                         "                   Else 'Open' " & _
                                         "              End), " & _
                                         "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                         "   closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                                         "   closedFromModule = if(`status` = 'Closed', 'invoice', closedFromModule) " & _
                                         " where transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "' " & _
                                         "   and `status` <> 'Closed' "
                                sqlComm.CommandText = sqlStr
                                sqlComm.CommandType = Data.CommandType.Text
                                sqlComm.ExecuteNonQuery()
                            End If

                            'UPDATE WAREHOUSE QTY
                            If cboDocType.SelectedValue = "Item" Then
                                If Trim(dr("invntItem")) = "1" Then
                                    invItmUnit = CDbl(dr("itemsperunit"))
                                    Dim dsOnhand As New DataSet

                                    sqlStr = " Select itemcode, " & _
                                             "         ifnull(onhand,0) as onhand " & _
                                             " From itemBranch  " & _
                                             "  where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "' " & _
                                             "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " & _
                                             "    and warehouse ='" & Replace(Trim(dr("wrhse")), "'", "''") & "' "
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandTimeout = 360
                                    adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                                    Call adapter.Fill(dsOnhand)
                                    dtItems = dsOnhand.Tables(0)
                                    ' Posting is refused when the branch warehouse has no row for
                                    ' the item or holds less than qty times items per unit. For
                                    ' example, on hand 10 with one unit of 12 is refused. Earlier
                                    ' lines' deductions are already in this transaction, so a
                                    ' second line for the same item and warehouse is checked
                                    ' against what remains.
                                    If dtItems.Rows.Count = 0 OrElse CDbl(dtItems.Rows(0).Item(1)) < CDbl(dr("qty")) * invItmUnit Then
                                        ShowPopupMessage("Posting will create a negative quantity for item " & Replace(dr("itemname"), "'", "") & " on warehouse.", "Posting not valid.")
                                        sqlTran.Rollback()
                                        Call adapter.Dispose()
                                        sqlComm.Dispose()
                                        sqlConn.Close()
                                        Exit Sub
                                    Else
                                        onhndBase = CDbl(dtItems.Rows(0).Item(1))
                                    End If

                                    'Detail tbl
                                    sqlStr = "Update itemBranch set " & _
                                             "   onHand = (onHand - " & (CDbl(dr("qty")) * invItmUnit) & ") " & _
                                             " where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "' " & _
                                             "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " & _
                                             "   and warehouse ='" & Replace(Trim(dr("wrhse")), "'", "''") & "' "
                                    ' The quantity in base units is taken from the
                                    ' branch-warehouse row first, then from the item master.
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = Data.CommandType.Text
                                    sqlComm.ExecuteNonQuery()

                                    'Master Item
                                    sqlStr = "Update item set " &
                                             "   onHand = (onHand - " & (CDbl(dr("qty")) * invItmUnit) & ") " &
                                             " where itmcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "' "
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = Data.CommandType.Text
                                    sqlComm.ExecuteNonQuery()

                                    ' The movement row records OutQty in base units. beginQty is
                                    ' the on-hand figure read above and endQty is that figure less
                                    ' the quantity: 20 on hand less 12 logs 20 and 8. An empty
                                    ' currency selection is recorded as 'PHP', and serialNo stays
                                    ' empty.
                                    sqlStr = "Insert Into InventoryMovement ( " & _
                                                    "   itemcode, " & _
                                                    "   itemname, " & _
                                                    "   fromModule, " & _
                                                    "   transno, " & _
                                                    "   lineID, " & _
                                                    "   InQty, " & _
                                                    "   OutQty, " & _
                                                    "   unitPrice, " & _
                                                    "   CurrencyCode, " & _
                                                    "   serialNo, " & _
                                                    "   warehouseCode, " & _
                                                    "   dtAdded, " & _
                                                    "   addedByUser, " & _
                                                    "   beginQty, " & _
                                                    "   endQty " & _
                                                    "   ) Values ( " & _
                                                    "   '" & Replace(Trim(dr("itemcd")), "'", "''") & "', " & _
                                                    "   '" & Replace(Trim(dr("itemname")), "'", "''") & "', " & _
                                                    "   'AR', " & _
                                                    "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                                                    "   '" & dr("invlID") & "', " & _
                                                    "   '0', " & _
                                                    "   '" & CDbl(dr("qty")) * invItmUnit & "', " & _
                                                    "   '" & CDbl(dr("unitprice")) & "', " & _
                                                    "   '" & Replace(Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue)), "'", "''") & "', " & _
                                                    "   '', " & _
                                                    "   '" & Replace(Trim(dr("wrhse")), "'", "''") & "', " & _
                                                    "   now(), " & _
                                                    "   '" & Session("usercd") & "', " & _
                                                    "   '" & onhndBase & "', " & _
                                                    "   '" & (onhndBase - (CDbl(dr("qty")) * invItmUnit)) & "' " & _
                                                    "  )     "
                                    sqlComm.CommandText = sqlStr
                                    sqlComm.CommandType = Data.CommandType.Text
                                    sqlComm.ExecuteNonQuery()

                                    ' Serial- or batch-managed items consume the serial rows
                                    ' linked to this invoice line. Those rows were moved onto
                                    ' transNo earlier in this method, which is why that step must
                                    ' come first.
                                    If UCase(dr("ManageItemBy")) <> "NONE" Then
                                        Dim dsSerial As New DataSet
                                        Dim dtSerial As New DataTable

                                        sqlStr = "Select serialNo," & _
                                                 "         itemcode," & _
                                                 "        transID," & _
                                                 "        expirationDate," & _
                                                 "        qty," & _
                                                 "        ifnull((select wrhse from arcreditmemol where invlID=S.lid),'') as wrhse" & _
                                                 " From SerialTrans S" & _
                                                 "  where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "' " & _
                                                 "        and LID = '" & dr("invlID") & "' " & _
                                                 "       and transNo ='" & Replace(Trim(transNo), "'", "''") & "'"
                                        sqlComm.CommandText = sqlStr
                                        sqlComm.CommandTimeout = 360
                                        adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                                        Call adapter.Fill(dsSerial)
                                        dtSerial = dsSerial.Tables(0)
                                        For Each serialRow In dtSerial.Rows
                                            Dim dsOSRI As New DataSet
                                            Dim dtOSRI As New DataTable
                                            Dim remQty As Double = 0

                                            sqlStr = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                                     " From OSRI  " & _
                                                     "  where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "' " & _
                                                     "    and serialNo='" & Replace(Trim(serialRow("serialNo")), "'", "''") & "' " & _
                                                     "    and warehouseCode ='" & Replace(Trim(dr("wrhse")), "'", "''") & "' "
                                            sqlComm.CommandText = sqlStr
                                            sqlComm.CommandTimeout = 360
                                            adapter = New MySql.Data.MySqlClient.MySqlDataAdapter(sqlComm)
                                            Call adapter.Fill(dsOSRI)
                                            dtOSRI = dsOSRI.Tables(0)
                                            ' Every serial or batch must exist in OSRI for this
                                            ' item and warehouse. Otherwise the posting is rolled
                                            ' back with a message naming it.
                                            If dtOSRI.Rows.Count = 0 Then
                                                ShowPopupMessage("Serial/Batch No " & Replace(serialRow("serialNo"), "'", "") & " does not exists.", "Invalid serial/batch no")
                                                sqlTran.Rollback()
                                                Call adapter.Dispose()
                                                sqlComm.Dispose()
                                                sqlConn.Close()
                                                Exit Sub
                                            Else
                                                remQty = CDbl(dtOSRI.Rows(0).Item(1))
                                            End If

                                            ' status is assigned before remQty and subtracts the
                                            ' qty itself, so it works from the old remaining
                                            ' quantity. For example, remQty 5 less 5 sets status
                                            ' '1', while less 2 sets '0' and leaves 3.
                                            sqlStr = "Update OSRI set " & _
                                                     "   `status`= (case (`remQty` - " & CDbl(serialRow("qty")) & ") when 0 then '1' else '0'  end), " & _
                                                     "   `remQty`= (`remQty` - " & CDbl(serialRow("qty")) & ")  " & _
                                                     " where itemcode='" & Replace(Trim(serialRow("itemcode")), "'", "''") & "' " & _
                                                     "   and serialNo='" & Replace(Trim(serialRow("serialNo")), "'", "''") & "' " & _
                                                     "   and warehouseCode ='" & Replace(Trim(dr("wrhse")), "'", "''") & "' "
                                            sqlComm.CommandText = sqlStr
                                            sqlComm.CommandType = Data.CommandType.Text
                                            sqlComm.ExecuteNonQuery()

                                            sqlStr = "Insert Into serialbatchinventorymovement ( " & _
                                                        "   itemcode, " & _
                                                        "   itemname, " & _
                                                        "   fromModule, " & _
                                                        "   transno, " & _
                                                        "   lineID, " & _
                                                        "   InQty, " & _
                                                        "   OutQty, " & _
                                                        "   unitPrice, " & _
                                                        "   CurrencyCode, " & _
                                                        "   serialNo, " & _
                                                        "   warehouseCode, " & _
                                                        "   dtAdded, " & _
                                                        "   addedByUser, " & _
                                                        "   beginQty, " & _
                                                        "   endQty " & _
                                                        "   ) Values ( " & _
                                                        "   '" & Replace(Trim(dr("itemcd")), "'", "''") & "', " &
                                                        "   '" & Replace(Trim(dr("itemname")), "'", "''") & "', " &
                                                        "   'AR', " &
                                                        "   '" & Replace(Trim(transNo), "'", "''") & "', " &
                                                        "   '" & dr("invlID") & "', " & _
                                                        "   '0', " & _
                                                        "   '" & CDbl(serialRow("qty")) & "', " &
                                                        "   '" & CDbl(dr("unitprice")) & "', " &
                                                        "   '" & Replace(Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue)), "'", "''") & "', " &
                                                        "   '" & Replace(Trim(serialRow("serialNo")), "'", "''") & "', " &
                                                        "   '" & Replace(Trim(dr("wrhse")), "'", "''") & "', " &
                                                        "   now(), " &
                                                        "   '" & Session("usercd") & "', " &
                                                        "   '" & remQty & "', " &
                                                        "   '" & (remQty - CDbl(serialRow("qty"))) & "' " &
                                                        "  )     "

                                            ' The batch movement row mirrors the inventory one:
                                            ' beginQty is the serial's remaining quantity before
                                            ' this line and endQty is what is left after it.
                                            sqlComm.CommandText = sqlStr
                                            sqlComm.CommandType = Data.CommandType.Text
                                            sqlComm.ExecuteNonQuery()
                                        Next
                                    End If


                                End If
                            End If


                        End If
                    Next

                    ' The commit happens only after every line has been processed, so the number,
                    ' header, schedule, source updates and stock change appear together or not at
                    ' all.
                    sqlTran.Commit()
                    Call adapter.Dispose()
                    sqlComm.Dispose()
                    sqlConn.Close()
                    ' The posted number is stored in the session before the reload calls below.
                    ' PopulateItems picks its query by that value.
                    Session("transNo") = transNo

                    ' The form is locked after posting: fields and line editing are disabled, and
                    ' post, cancel, draft and close are hidden. The totals, schedule and down
                    ' payments are then redrawn from the posted rows.
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    Call InitializeSession()
                    Call ViewData()
                    GetPrintLayout()
                    btnPost.Visible = False
                    btnCancel.Visible = False
                    ' btnPrints is enabled only if lblStatus reads Draft after the reload calls
                    ' above.
                    If lblStatus.Text = "Draft" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If
                    btnEdit.Enabled = False
                    btnSaveAsDraft.Visible = False
                    btnClose.Visible = False
                    lnkSearchCustomer.Style("display") = "none"
                    Call PopulateItems(Nothing)
                    Call PopulateSchedule()
                    Call PopulateDP()
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                    Call EnableDisableGvList(False)
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                Catch ex As Exception
                    ' Rollback runs only while the connection is still open. The error text has
                    ' single quotes removed, nothing from this posting is kept, and transNo still
                    ' holds the number last tried.
                    If sqlConn.State = ConnectionState.Open Then sqlTran.Rollback()
                    Call adapter.Dispose()
                    sqlComm.Dispose()
                    sqlConn.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If
        End While
    End Sub

End Class
