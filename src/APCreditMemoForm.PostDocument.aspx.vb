Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web.UI.WebControls

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

#Region "Procedure"
    ''' <summary>
    ''' Posts an A/P credit memo in one MySQL transaction. It picks a free transaction number and
    ''' writes or promotes the header. It attaches the pending lines and serial rows, builds the
    ''' payment schedule and reduces open quantities on the source return or invoice. It then lowers
    ''' stock and serial balances, offsets the linked invoice balance, commits and locks the form.
    ''' transNo is ByRef, so the number actually used is handed back. A Draft post replaces the
    ''' incoming value; any other post uses it as the first candidate.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)
        ' BasePage is created only to obtain a connection for the database named in
        ' Session("dbName").
        Dim bP As New BasePage
        Dim strSQL As String = ""
        Dim dtTemp As New DataTable
        ' Starts True so the numbering loop below runs at least once. It is cleared on the pass
        ' that finds an unused number, which is also the only pass that posts.
        Dim isNewTransNo As Boolean = True
        Dim conn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim trans As MySqlTransaction
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        ' Holds the largest numeric suffix read for the branch; the next candidate number is
        ' always result + 1.
        Dim result As Long = 0

        ' The connection, command and transaction are shared by every statement in the method.
        ' Each query or update reuses cmd by swapping CommandText, so later reads see writes made
        ' earlier in the same post.
        conn = bP.GetConnection(Session("dbName"))
        conn.Open()
        ' Everything from here either commits together at the end or is rolled back together. That
        ' includes the validation failures that leave early through Exit Sub.
        trans = conn.BeginTransaction(IsolationLevel.Serializable)
        With cmd
            .Connection = conn
            .Transaction = trans
        End With

        'check if new transNo
        If Session("stat") = "Draft" Then
            ' A draft never keeps its draft number. The next number is the largest numeric value
            ' of the last six characters of any transNo in this branch, plus one. With no rows,
            ' ifnull returns 0 and the first number ends in 000001.
            Dim dsMaxTrans As New DataSet
            strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM apcreditmemoh " & _
                     "where brcode='" & Session("brcode") & "'"
            cmd.CommandText = strSQL
            ' Each query and adapter fill is allowed up to 360 seconds.
            cmd.CommandTimeout = 360
            ' A new adapter is created for each query and replaces the previous one; only the last
            ' one is disposed when the method leaves.
            da = New MySqlDataAdapter(cmd)
            da.Fill(dsMaxTrans)
            dtTemp = dsMaxTrans.Tables(0)

            ' The aggregate returns exactly one row, so the loop copies its value and stops.
            For Each dr In dtTemp.Rows
                result = dr("MaxTrans")
                Exit For
            Next dr

            ' Example: branch "01" whose highest suffix is 41 gives "APCM-01-000042". PadLeft only
            ' adds zeros, so a value past 999999 is written with all its digits.
            transNo = "APCM-" & Session("brcode") & "-" & (result + 1).ToString.PadLeft(6, "0")
        End If

        ' Each pass tests the candidate number against existing headers. If it is taken, a new
        ' max-plus-one number is computed and tested on the next pass. When it is free, the post
        ' runs once in the Else branch.
        While isNewTransNo
            Dim ds1 As New DataSet
            ' The trimmed number is used here and in every later write, so this test compares
            ' against exactly what will be stored.
            strSQL = "Select * From apcreditmemoh where transNo = '" & Trim(transNo) & "'"
            cmd.CommandText = strSQL
            cmd.CommandTimeout = 360
            da = New MySqlDataAdapter(cmd)
            da.Fill(ds1)
            dtTemp = ds1.Tables(0)

            ' Reached when a non-draft post brings a number already in use, or when a row with the
            ' computed number already exists. In both cases the candidate is replaced by the
            ' branch's current maximum plus one.
            If dtTemp.Rows.Count > 0 Then
                isNewTransNo = True

                Dim ds2 As New DataSet
                ' Same maximum query as the draft case, run again inside this transaction so it
                ' sees the current state of the header table.
                strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM apcreditmemoh " & _
                         "where brcode='" & Session("brcode") & "'"
                cmd.CommandText = strSQL
                cmd.CommandTimeout = 360
                da = New MySqlDataAdapter(cmd)
                da.Fill(ds2)
                dtTemp = ds2.Tables(0)

                For Each dr In dtTemp.Rows
                    result = dr("MaxTrans")
                    Exit For
                Next dr

                transNo = "APCM-" & Session("brcode") & "-" & (result + 1).ToString.PadLeft(6, "0")
            Else
                ' The flag is cleared before the Try, so neither a successful post nor a rollback
                ' in the Catch sends control round the loop again.
                isNewTransNo = False
                Try
                    ' There are two posting modes. A draft that already has a session number is
                    ' promoted in place: its header, found by draftno, gets the new number, and
                    ' its lines and serial rows are renamed from the draft number. Anything else
                    ' inserts a fresh header and claims lines and serials staged with an empty
                    ' transno.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then
                        ' Collects "U_alias = 'value'," fragments for the custom header fields.
                        ' Each ends in a comma because the whole string is spliced into the SET
                        ' list between tax and wtaxamount.
                        Dim udfValues As String = ""
                        Dim dtCUDF As New DataTable
                        ' Each row from CustomFields describes one custom field by aliasID,
                        ' dataType, validationType and descr. Its input control in pnlUDF is named
                        ' txtU_ or cboU_ followed by the aliasID.
                        dtCUDF = CustomFields(Me.g_TableName)
                        For Each drCUDF In dtCUDF.Rows
                            ' On this path only dataType "A" and "N" are written. A field of any
                            ' other type adds nothing to udfValues, so its column keeps its stored
                            ' value.
                            If drCUDF("dataType") = "A" Then
                                ' validationType "N" reads a text box and "V" reads a drop-down's
                                ' selected value; any other validation type contributes nothing.
                                ' String values pass through MySqlHelper.EscapeString before being
                                ' quoted.
                                Select Case drCUDF("validationType")
                                    Case "N"
                                        Dim ctrlTextBox As TextBox = pnlUDF.FindControl("txtU_" & drCUDF("aliasID"))
                                        If Trim(udfValues) = "" Then
                                            udfValues = "U_" & drCUDF("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(ctrlTextBox.Text)) & "',"
                                        Else
                                            udfValues = udfValues & "U_" & drCUDF("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(ctrlTextBox.Text)) & "',"
                                        End If
                                    Case "V"
                                        Dim ctrlDropDownList As DropDownList = pnlUDF.FindControl("cboU_" & drCUDF("aliasID"))
                                        If Trim(udfValues) = "" Then
                                            udfValues = "U_" & drCUDF("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(ctrlDropDownList.SelectedValue)) & "',"
                                        Else
                                            udfValues = udfValues & "U_" & drCUDF("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(ctrlDropDownList.SelectedValue)) & "',"
                                        End If
                                    Case Else

                                End Select
                            ElseIf drCUDF("dataType") = "N" Then
                                Select Case drCUDF("validationType")
                                    Case "N"
                                        Dim ctrlTextBoxN As TextBox = pnlUDF.FindControl("txtU_" & drCUDF("aliasID"))
                                        ' Numeric fields must pass IsNumeric, so a blank box
                                        ' blocks the post. The value is normalised through CDbl
                                        ' and written as a quoted string; for example " 12.50"
                                        ' becomes '12.5'.
                                        If IsNumeric(ctrlTextBoxN.Text) Then
                                            If Trim(udfValues) = "" Then
                                                udfValues = "U_" & drCUDF("aliasID") & " = '" & CDbl(ctrlTextBoxN.Text) & "',"
                                            Else
                                                udfValues = udfValues & "U_" & drCUDF("aliasID") & " = '" & CDbl(ctrlTextBoxN.Text) & "',"
                                            End If
                                        Else
                                            ' A bad value ends the post. Every custom field is
                                            ' checked before the header statement is built, so
                                            ' nothing has been written on this pass and the
                                            ' rollback only releases the transaction. The field's
                                            ' descr is shown with apostrophes removed.
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drCUDF("descr"), "'", ""), "Invalid entry")
                                            trans.Rollback()
                                            da.Dispose()
                                            cmd.Dispose()
                                            conn.Close()
                                            Exit Sub
                                        End If
                                    Case "V"
                                        Dim ctrlDropDownListN As DropDownList = pnlUDF.FindControl("cboU_" & drCUDF("aliasID"))
                                        If IsNumeric(ctrlDropDownListN.SelectedValue) Then
                                            If Trim(udfValues) = "" Then
                                                ' Drop-down numeric fragments end in ", " rather
                                                ' than ","; the extra space does not change the SQL.
                                                udfValues = "U_" & drCUDF("aliasID") & " = '" & CDbl(ctrlDropDownListN.SelectedValue) & "', "
                                            Else
                                                udfValues = udfValues & "U_" & drCUDF("aliasID") & " = '" & CDbl(ctrlDropDownListN.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drCUDF("descr"), "'", ""), "Invalid entry")
                                            trans.Rollback()
                                            da.Dispose()
                                            cmd.Dispose()
                                            conn.Close()
                                            Exit Sub
                                        End If
                                    Case Else

                                End Select
                            End If
                        Next drCUDF

                        ' Promotes the draft header in place. Number, branch, status Open, dates
                        ' and totals are rewritten from the form, amountPaid is reset to 0 and
                        ' amountBalance is set to the full payment due. CDate and CDbl throw on
                        ' input they cannot parse, and the Catch below turns that into a rollback.
                        strSQL = "Update apcreditmemoh " & _
                                "Set    transno = '" & Trim(transNo) & "', " & _
                                "   brcode = '" & Session("brcode") & "', " & _
                                "   status = 'Open', " & _
                                "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                "   invType = 'A/P Credit Memo', " & _
                                "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                "   vendorcode = '" & MySqlHelper.EscapeString(Trim(txtVendorCode.Text)) & "', " & _
                                "   vendorRefNo = '" & MySqlHelper.EscapeString(Trim(txtVendorRefNo.Text)) & "', " & _
                                "   remarks = '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                                "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                                "   tax = '" & CDbl(txtTax.Text) & "', " & udfValues & _
                                "   wtaxamount  = '" & CDbl(txtWtaxAmount.Text) & "', " & _
                                "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                "   salesPerson = '" & MySqlHelper.EscapeString(cbosalesPerson.SelectedValue) & "', " & _
                                "   paymentTerms = '" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "', " & _
                                "   amountPaid = '0', " & _
                                "   amountBalance = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                "   docType = '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " & _
                                "   currencyCode = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "   dtlastModified = now(), " & _
                                "   lastModifiedByUser = '" & Session("usercd") & "' " & _
                                " Where draftno = '" & Session("transNo") & "' "
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Lines still carry the draft number, so they move to the new number.
                        ' openqty is reset to qty so the whole quantity counts as open; a line of
                        ' 8 starts with 8 open.
                        strSQL = "Update apcreditmemol " & _
                                "set    transno='" & Trim(transNo) & "', " & _
                                "   openqty=qty " & _
                                "where transno='" & Session("transno") & "' "
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Serial rows are renamed the same way. This must happen before the
                        ' per-line serial query further down, which finds them only by the new
                        ' number.
                        strSQL = "Update serialtrans " & _
                                "set    transno='" & Trim(transNo) & "' where transno='" & Session("transno") & "' "
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                    Else
                        ' For a new header, the custom-field column list and value list are built
                        ' side by side, each entry ending in a comma so both lists slot in after
                        ' tax. Every field adds a column name, so each must also add exactly one
                        ' value, or the INSERT fails and the Catch rolls back.
                        Dim udfAliasIDHeader As String = ""
                        Dim udfValuesHeader As String = ""
                        Dim dtCUDF As New DataTable
                        dtCUDF = CustomFields(Me.g_TableName)
                        For Each drCUDF In dtCUDF.Rows
                            If Trim(udfAliasIDHeader) = "" Then
                                udfAliasIDHeader = "U_" & drCUDF("aliasID") & ","
                            Else
                                udfAliasIDHeader = udfAliasIDHeader & "U_" & drCUDF("aliasID") & ","
                            End If

                            ' dataType "A" and "T" are both written as escaped, quoted strings.
                            If drCUDF("dataType") = "A" OrElse drCUDF("dataType") = "T" Then
                                Select Case drCUDF("validationType")
                                    Case "N"
                                        Dim ctrlTextBox As TextBox = pnlUDF.FindControl("txtU_" & drCUDF("aliasID"))
                                        If Trim(udfValuesHeader) = "" Then
                                            udfValuesHeader = "'" & Trim(MySqlHelper.EscapeString(ctrlTextBox.Text)) & "',"
                                        Else
                                            udfValuesHeader = udfValuesHeader & "'" & Trim(MySqlHelper.EscapeString(ctrlTextBox.Text)) & "',"
                                        End If
                                    Case "V"
                                        Dim ctrlDropDownList As DropDownList = pnlUDF.FindControl("cboU_" & drCUDF("aliasID"))
                                        If Trim(udfValuesHeader) = "" Then
                                            udfValuesHeader = "'" & Trim(MySqlHelper.EscapeString(ctrlDropDownList.SelectedValue)) & "',"
                                        Else
                                            udfValuesHeader = udfValuesHeader & "'" & Trim(MySqlHelper.EscapeString(ctrlDropDownList.SelectedValue)) & "',"
                                        End If
                                    Case Else

                                End Select
                            ElseIf drCUDF("dataType") = "D" Then
                                Dim ctrlDate As TextBox = pnlUDF.FindControl("txtU_" & drCUDF("aliasID"))
                                ' A blank date field is written as NULL without quotes. Otherwise
                                ' the text is parsed by CDate and written as a full datetime in
                                ' yyyy-MM-dd HH:mm:ss form.
                                udfValuesHeader = udfValuesHeader & If(Trim(ctrlDate.Text) = "", "NULL,", "'" & Format(CDate(ctrlDate.Text), "yyyy-MM-dd HH:mm:ss") & "',")
                            ElseIf drCUDF("dataType") = "N" Then
                                Select Case drCUDF("validationType")
                                    Case "N"
                                        Dim ctrlTextBoxN As TextBox = pnlUDF.FindControl("txtU_" & drCUDF("aliasID"))
                                        If IsNumeric(ctrlTextBoxN.Text) Then
                                            If Trim(udfValuesHeader) = "" Then
                                                udfValuesHeader = "'" & CDbl(ctrlTextBoxN.Text) & "',"
                                            Else
                                                udfValuesHeader = udfValuesHeader & "'" & CDbl(ctrlTextBoxN.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drCUDF("descr"), "'", ""), "Invalid entry")
                                            trans.Rollback()
                                            da.Dispose()
                                            cmd.Dispose()
                                            conn.Close()
                                            Exit Sub
                                        End If
                                    Case "V"
                                        Dim ctrlDropDownListN As DropDownList = pnlUDF.FindControl("cboU_" & drCUDF("aliasID"))
                                        If IsNumeric(ctrlDropDownListN.SelectedValue) Then
                                            If Trim(udfValuesHeader) = "" Then
                                                udfValuesHeader = "'" & CDbl(ctrlDropDownListN.SelectedValue) & "', "
                                            Else
                                                udfValuesHeader = udfValuesHeader & "'" & CDbl(ctrlDropDownListN.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drCUDF("descr"), "'", ""), "Invalid entry")
                                            trans.Rollback()
                                            da.Dispose()
                                            cmd.Dispose()
                                            conn.Close()
                                            Exit Sub
                                        End If
                                    Case Else

                                End Select
                            End If
                        Next drCUDF

                        ' Inserts the new header with status Open, amountPaid '0' and
                        ' amountBalance equal to totalPaymentDue. The custom field names and
                        ' values sit at the same position in both lists, so they pair up column
                        ' for value.
                        strSQL = "Insert Into apcreditmemoh ( " & _
                                    "transno, " & _
                                    " brcode, " & _
                                    " status, " & _
                                    " transDate, " & _
                                    " invType, " & _
                                    " deliveryDate, " & _
                                    " documentDate, " & _
                                    " vendorcode, " & _
                                    " vendorRefNo, " & _
                                    " remarks, " & _
                                    " totalBeforeDiscount, " & _
                                    " discount, " & _
                                    " downpayment, " & _
                                    " tax, " & _
                                    udfAliasIDHeader & _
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
                                    " '" & Trim(transNo) & "', " & _
                                    " '" & Session("brcode") & "', " & _
                                    " 'Open', " & _
                                    " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                    " 'A/P Credit Memo', " & _
                                    " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                    " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                    " '" & MySqlHelper.EscapeString(Trim(txtVendorCode.Text)) & "', " & _
                                    " '" & MySqlHelper.EscapeString(Trim(txtVendorRefNo.Text)) & "', " & _
                                    " '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                                    " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                    " '" & CDbl(txtDiscount.Text) & "', " & _
                                    " '" & CDbl(txtDownPayment.Text) & "', " & _
                                    " '" & CDbl(txtTax.Text) & "', " & _
                                    udfValuesHeader & _
                                    " '" & CDbl(txtWtaxAmount.Text) & "', " & _
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                    " '" & MySqlHelper.EscapeString(cbosalesPerson.SelectedValue) & "', " & _
                                    " '" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "', " & _
                                    " '0', " & _
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                    " '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " & _
                                    " '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                    " '" & CDbl(txtExchangeRate.Text) & "', " & _
                                    " now(), " & _
                                    " '" & Session("usercd") & "' " & _
                                " ) "
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Lines entered before posting are stored with an empty transno and tagged
                        ' by branch and user. This claims all of them for the new number and opens
                        ' their full quantity. Pending lines of other users in the same branch are
                        ' not touched.
                        strSQL = "Update apcreditmemol " & _
                                "set    transno='" & Trim(transNo) & "', " & _
                                "   openqty=qty " & _
                                "where transno=''" & _
                                "       and brcode='" & Session("brcode") & "'" & _
                                "       and usercd='" & Session("usercd") & "'"
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Pending serial rows are claimed by user, module 'APCM' and isActive '1'.
                        ' Unlike the lines, no branch filter applies here.
                        strSQL = "Update serialtrans " & _
                                "set    transno='" & Trim(transNo) & "' where transno=''" & _
                                "        and fromModule = 'APCM'" & _
                                "        and isActive = '1'" & _
                                "        and addedByUser='" & Session("usercd") & "'"
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                    End If

                    ' The selected payment term decides the schedule rows. ds is the method-level
                    ' DataSet, still empty at this point. If no paymentterms row matches the code,
                    ' no schedule row is written.
                    Dim drDueDateSetup As DataTable
                    drDueDateSetup = New DataTable
                    strSQL = " Select DueDateBasedOn," & _
                             "        StartMonths," & _
                             "        StartDays," & _
                             "        NoOfInstallments " & _
                             " From paymentterms  " & _
                             " where paymentTypeCode ='" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "' "
                    cmd.CommandText = strSQL
                    cmd.CommandTimeout = 360
                    da = New MySqlDataAdapter(cmd)
                    da.Fill(ds)
                    drDueDateSetup = ds.Tables(0)

                    ' Each matching payment-term row writes its own schedule.
                    For Each drD In drDueDateSetup.Rows
                        ' More than one installment produces one schedule row per installment,
                        ' using percentages from paymenttermsschedule. Otherwise a single row
                        ' carries the whole amount.
                        If drD("NoOfInstallments") > 1 Then

                            Dim xDate As Date
                            ' The base date is the posting date for "Posting Date", today for
                            ' "System Date", and the document date for any other value, including
                            ' blank.
                            Select Case Trim(drD("DueDateBasedOn"))
                                Case "Posting Date"
                                    xDate = CDate(txtTransDate.Text)
                                Case "System Date"
                                    xDate = Date.Today
                                Case Else
                                    xDate = CDate(txtDocumentDate.Text)
                            End Select

                            ' Offsets are applied months first, then days, and only when positive;
                            ' zero or negative values leave the date unchanged. Example: a base on
                            ' the 10th with StartMonths 1 and StartDays 5 gives the 15th of the
                            ' following month.
                            If CInt(drD("StartMonths")) > 0 Then
                                xDate = DateAdd(DateInterval.Month, drD("StartMonths"), xDate)
                            End If

                            If CInt(drD("StartDays")) > 0 Then
                                xDate = DateAdd(DateInterval.Day, drD("StartDays"), xDate)
                            End If

                            ' Installment i uses the percentage whose months column equals i. With
                            ' no such row the percentage stays 0 and the installment is written
                            ' with a zero amount. If several rows match, the last one read wins.
                            For i As Integer = 1 To drD("NoOfInstallments")
                                Dim drScheduledPerc As New DataTable
                                Dim dsScheduledPerc As New DataSet
                                Dim currentScheduledPerc As Double = 0

                                strSQL = " Select ifnull(percentage,0) as pcent " & _
                                         " From paymenttermsschedule  " & _
                                         " where paymentTermsCode ='" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "'" & _
                                         "        and months = '" & i & "'"

                                cmd.CommandText = strSQL
                                cmd.CommandTimeout = 360
                                da = New MySqlDataAdapter(cmd)
                                da.Fill(dsScheduledPerc)
                                drScheduledPerc = dsScheduledPerc.Tables(0)

                                For Each drSP In drScheduledPerc.Rows
                                    currentScheduledPerc = drSP("pcent")
                                Next drSP

                                ' Each installment falls due one day before the same day of the
                                ' next month; a start on the 15th is due on the 14th of the
                                ' following month. DateAdd clamps to month ends, so a start on the
                                ' 31st before a 30-day month goes to the 30th, then back to the
                                ' 29th.
                                Dim endOfPostingMonthDate As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, xDate))
                                ' Amount is the total payment due times the percentage; 10,000 at
                                ' 25 gives 2,500. The percentages are used as read, with no check
                                ' that they add up to 100.
                                Dim scheduledAmount As Double = CDbl(txtTotalPaymentDue.Text) * (currentScheduledPerc / 100)

                                ' The installment's transDate column holds its start date (xDate),
                                ' not the header date, and sched reads like "2 of 3".
                                ' amountBalance starts equal to amountDue, with nothing paid.
                                strSQL = "Insert Into apcreditmemoSchedule ( " & _
                                            "invType, " & _
                                            " brcode, " & _
                                            " transNo, " & _
                                            " transDate, " & _
                                            " vendorcode, " & _
                                            " sched, " & _
                                            " duedate, " & _
                                            " amountDue, " & _
                                            " amountPaid, " & _
                                            " amountBalance, " & _
                                            " dtAdded, " & _
                                            " addedByUser " & _
                                            " ) Values ( " & _
                                            " 'A/P Credit Memo', " & _
                                            " '" & Session("brcode") & "', " & _
                                            " '" & Trim(transNo) & "', " & _
                                            " '" & Format(CDate(xDate), "yyyy-MM-dd") & "', " & _
                                            " '" & MySqlHelper.EscapeString(Trim(txtVendorCode.Text)) & "', " & _
                                            " '" & i & " of " & CInt(drD("NoOfInstallments")) & "', " & _
                                            " '" & Format(CDate(endOfPostingMonthDate), "yyyy-MM-dd") & "', " & _
                                            " '" & scheduledAmount & "', " & _
                                            " '0', " & _
                                            " '" & scheduledAmount & "', " & _
                                            " now(), " & _
                                            " '" & Session("usercd") & "' " & _
                                            " ) "

                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                                ' The next installment starts one month later. Three installments
                                ' from the 15th therefore start on the 15th of successive months,
                                ' each due on the following 14th.
                                xDate = DateAdd(DateInterval.Month, 1, xDate)
                            Next
                        Else
                            ' For a single payment, the same base-date and offset rules apply. The
                            ' due date is xDate itself, with no month-end adjustment, and
                            ' transDate is the header's posting date. The row carries the whole
                            ' total as "1 of 1"; StartDays 30 with no months gives a due date 30
                            ' days after the base.
                            Dim xDate As Date
                            Select Case Trim(drD("DueDateBasedOn"))
                                Case "Posting Date"
                                    xDate = CDate(txtTransDate.Text)
                                Case "System Date"
                                    xDate = Date.Today
                                Case Else
                                    xDate = CDate(txtDocumentDate.Text)
                            End Select

                            If CInt(drD("StartMonths")) > 0 Then
                                xDate = DateAdd(DateInterval.Month, drD("StartMonths"), xDate)
                            End If

                            If CInt(drD("StartDays")) > 0 Then
                                xDate = DateAdd(DateInterval.Day, drD("StartDays"), xDate)
                            End If


                            strSQL = "Insert Into apcreditmemoSchedule ( " & _
                                        "invType, " & _
                                        " brcode, " & _
                                        " transNo, " & _
                                        " transDate, " & _
                                        " vendorcode, " & _
                                        " sched, " & _
                                        " duedate, " & _
                                        " amountDue, " & _
                                        " amountPaid, " & _
                                        " amountBalance, " & _
                                        " dtAdded, " & _
                                        " addedByUser " & _
                                        " ) Values ( " & _
                                        " 'A/P Credit Memo', " & _
                                        " '" & Session("brcode") & "', " & _
                                        " '" & Trim(transNo) & "', " & _
                                        " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                        " '" & MySqlHelper.EscapeString(Trim(txtVendorCode.Text)) & "', " & _
                                        " '1 of 1', " & _
                                        " '" & Format(CDate(xDate), "yyyy-MM-dd") & "', " & _
                                        " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        " '0', " & _
                                        " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        " now(), " & _
                                        " '" & Session("usercd") & "' " & _
                                        " ) "

                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        End If
                    Next

                    'update referenced transaction
                    Dim isApplyToAnyAR As Boolean = False
                    ' isApplyToAnyAR and appliedToTransNo are overwritten line by line. An A/P
                    ' INVOICE line sets them, a RETURN line clears them and blank-basis lines
                    ' leave them alone. So the last RETURN or A/P INVOICE line decides whether,
                    ' and against which invoice, the balance is offset below.
                    Dim appliedToTransNo As String = ""
                    Dim dt As New DataTable
                    ds = New DataSet
                    Dim dtItmBr As New DataTable

                    ' Runs after the lines were renamed or claimed, so it returns exactly this
                    ' memo's lines. The left join keeps lines whose item code is missing from
                    ' Item. For those, ManageItemBy defaults to 'NONE', itemsperunit to 1 and
                    ' invntItem to 0, so they move no stock.
                    strSQL = " select qty, wrhse, id, " & _
                                "        t.serno, " & _
                                "        ifnull(t.basedfrom,'') as basedfrom, " & _
                                "        ifnull(t.basedtransno,'') as basedtransno, " & _
                                "        ifnull(t.basedlineID,'') as basedlineID, " & _
                                "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " & _
                                "        ifnull(i.itmnme,'') as itemname, " & _
                                "        ifnull(t.unitPrice,'0') as unitPrice, " & _
                                "        ifnull(t.itemsperunit,'1') as itemsperunit, " & _
                                "        t.itemcd, " & _
                                "        ifnull(i.invntItem,0) as invntItem " & _
                                " from apcreditmemol t " & _
                                " Left outer Join Item i on t.itemcd=i.itmcode " & _
                                " where transno='" & Trim(transNo) & "' "
                    cmd.CommandText = strSQL
                    cmd.CommandTimeout = 360
                    da = New MySqlDataAdapter(cmd)
                    da.Fill(ds)
                    dt = ds.Tables(0)

                    ' Lines whose basedFrom is anything other than RETURN, A/P INVOICE or blank
                    ' fall through every branch and change nothing.
                    For Each dr In dt.Rows
                        Dim multiplierToBase As Double = 0
                        Dim currOnhand As Double = 0

                        ' RETURN-based lines reduce the open quantity of the goods return line
                        ' they came from and may close that return. They do not change stock in
                        ' this method.
                        If dr("basedFrom") = "RETURN" Then
                            isApplyToAnyAR = False
                            appliedToTransNo = ""

                            ' Open quantity drops by the memo quantity, then the next update
                            ' floors it at zero. Open 10 with qty 4 leaves 6; qty 12 leaves 0
                            ' instead of -2.
                            strSQL = "Update goodsreturnl " & _
                                        "set    openQty = (openQty - " & CDbl(dr("qty")) & ") " & _
                                        " where grlID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                        "   and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'"
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            strSQL = "Update goodsreturnl " & _
                                    "set    openQty = 0 " & _
                                    " where grlID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                    "   and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'" & _
                                    "  and openQty < 0 "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            ' The return header closes when its lines' open quantities sum to 0,
                            ' and also when it has no lines, through ifnull. MySQL applies
                            ' single-table UPDATE assignments left to right, so dtClosed,
                            ' closedByuser and closedFromModule see the status just set. Headers
                            ' already Closed are left as they are.
                            strSQL = "Update goodsreturnh " & _
                                    "set    `status` = (Case ifnull((Select sum(openQty) " & _
                                    "                           From goodsreturnl  " & _
                                    "                           Where TransNo = '" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'),0) " & _
                                    "                   When 0 then 'Closed' " & _
                                    "                   Else 'Open'" & _
                                    "              End), " & _
                                    "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                    "   closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                                    "   closedFromModule = if(`status` = 'Closed', 'ap credit memo', closedFromModule) " & _
                                    " where transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "' " & _
                                    "   and `status` <> 'Closed' "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                        ElseIf dr("basedFrom") = "A/P INVOICE" Or Trim(dr("basedFrom")) = "" Then
                            ' A/P INVOICE lines mark their invoice for the balance offset below.
                            ' They reduce the invoice line's open quantity the same way, floored
                            ' at zero.
                            If dr("basedFrom") = "A/P INVOICE" Then
                                isApplyToAnyAR = True
                                appliedToTransNo = dr("basedTransNo")

                                strSQL = "Update apinvoicel " & _
                                            "set    openQty = (openQty - " & CDbl(dr("qty")) & ") " & _
                                            " where ID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                            "   and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'"
                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                                strSQL = "Update apinvoicel " & _
                                        "set    openQty = 0 " & _
                                        " where ID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                        "   and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'" & _
                                        "  and openQty < 0 "
                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                                ' Uses the same closing rule as for returns, except that only
                                ' invoice lines with qty >= 0 are summed, so negative-quantity
                                ' lines cannot keep the invoice open.
                                strSQL = "Update apinvoiceh " & _
                                            "set    `status` = (Case ifnull((Select sum(openQty) " & _
                                            "                           From apinvoicel  " & _
                                            "                           Where  qty >= 0 and TransNo = '" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'),0) " & _
                                            "                   When 0 then 'Closed' " & _
                                            "                   Else 'Open'" & _
                                            "              End), " & _
                                            "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                            "   closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                                            "   closedFromModule = if(`status` = 'Closed', 'ap credit memo', closedFromModule) " & _
                                            " where transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "' " & _
                                            "   and `status` <> 'Closed' "
                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()
                            End If

                            'update onhand for invty item
                            If cboDocType.SelectedValue = "Item" Then
                                ' Stock moves only when the document type is "Item" and the item
                                ' has invntItem = 1. This covers both invoice-based and unbased
                                ' lines.
                                If Trim(dr("invntItem")) = "1" Then
                                    ' Quantities are converted to base units by itemsperunit; 3
                                    ' units of 12 take 36 out of stock.
                                    multiplierToBase = CDbl(dr("itemsperunit"))

                                    Dim dsItmBr As New DataSet
                                    ' Reads the branch and warehouse stock row before changing it;
                                    ' its onhand becomes beginQty in the movement log.
                                    strSQL = " Select itemcode, " & _
                                             "         ifnull(onhand,0) as onhand " & _
                                             " From itemBranch  " & _
                                             " where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "'" & _
                                             "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" & _
                                             "   and warehouse ='" & Replace(Trim(dr("wrhse")), "'", "''") & "' "

                                    cmd.CommandText = strSQL
                                    cmd.CommandTimeout = 360
                                    da = New MySqlDataAdapter(cmd)
                                    da.Fill(dsItmBr)
                                    dtItmBr = dsItmBr.Tables(0)

                                    ' With no branch stock row, one is created with zero stock and
                                    ' is not reduced on this post. currOnhand stays 0, so the log
                                    ' records a begin of 0 and an end of minus the base quantity.
                                    If dtItmBr.Rows.Count = 0 Then
                                        strSQL = "Insert into itemBranch ( " & _
                                                        "itemcode, " & _
                                                        " brcode, " & _
                                                        " warehouse, " & _
                                                        " onHand, " & _
                                                        " isComitted, " & _
                                                        " onOrder, " & _
                                                        " stat " & _
                                                        " ) Values ( " & _
                                                        " '" & Replace(Trim(dr("itemcd")), "'", "''") & "', " & _
                                                        " '" & Session("brcode") & "', " & _
                                                        " '" & dr("wrhse") & "', " & _
                                                        " '0', " & _
                                                        " '0', " & _
                                                        " '0', " & _
                                                        " '1' " & _
                                                        " ) "
                                        cmd.CommandText = strSQL
                                        cmd.CommandType = CommandType.Text
                                        cmd.ExecuteNonQuery()
                                    Else
                                        ' Column 1 of the stock query is onhand; column 0 is
                                        ' itemcode.
                                        currOnhand = dtItmBr.Rows(0)(1)
                                        strSQL = "Update itemBranch " & _
                                                    "set    onHand = (onHand - " & (CDbl(dr("qty")) * multiplierToBase) & ") " & _
                                                    " where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "'" & _
                                                    "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" & _
                                                    "   and warehouse ='" & Replace(Trim(dr("wrhse")), "'", "''") & "' "
                                        cmd.CommandText = strSQL
                                        cmd.CommandType = CommandType.Text
                                        cmd.ExecuteNonQuery()
                                    End If

                                    ' The item master's total onhand is reduced by the base
                                    ' quantity whether or not a branch row existed.
                                    strSQL = "Update item " & _
                                                "set    onHand = (onHand - " & (CDbl(dr("qty")) * multiplierToBase) & ") " & _
                                                " where itmcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "' "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()

                                    'insert to inventory movement table
                                    strSQL = "Insert Into InventoryMovement ( " & _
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
                                                    "   'APCM', " & _
                                                    "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                                                    "   '" & dr("ID") & "', " & _
                                                    "   '0', " & _
                                                    "   '" & (CDbl(dr("qty")) * multiplierToBase) & "', " & _
                                                    "   '" & CDbl(dr("unitprice")) & "', " & _
                                                    "   '" & MySqlHelper.EscapeString(Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue))) & "', " & _
                                                    "   '', " & _
                                                    "   '" & Replace(Trim(dr("wrhse")), "'", "''") & "', " & _
                                                    "   now(), " & _
                                                    "   '" & Session("usercd") & "', " & _
                                                    "   '" & currOnhand & "', " & _
                                                    "   '" & (currOnhand - (CDbl(dr("qty")) * multiplierToBase)) & "' " & _
                                                    "  )     "
                                    ' The log row records the base quantity as OutQty, with InQty
                                    ' 0. Begin and end come from the branch stock read earlier, so
                                    ' 50 on hand and 36 out gives 50 and 14. Currency falls back
                                    ' to "PHP" when none is selected, and serialNo stays blank
                                    ' because per-serial movements are logged separately below.
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()


                                    ' Items with any ManageItemBy other than NONE, compared in
                                    ' upper case, also reduce the remaining quantity of each of
                                    ' their serials.
                                    If UCase(dr("ManageItemBy")) <> "NONE" Then
                                        Dim ds_SN As New DataSet
                                        Dim dt_SN As New DataTable
                                        ' Serial rows are matched by item, line ID and the new
                                        ' number. They are found only because the rename or claim
                                        ' earlier in this transaction already gave them that
                                        ' number.
                                        strSQL = "Select serialNo, " & _
                                                "        itemcode, " & _
                                                "        transID, " & _
                                                "        expirationDate, " & _
                                                "        qty, " & _
                                                "        ifnull((select wrhse from apcreditmemol where id=S.lid),'') as wrhse " & _
                                                " From SerialTrans S " & _
                                                " where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "' " & _
                                                "        and LID = '" & dr("ID") & "' " & _
                                                "       and transNo ='" & Replace(Trim(transNo), "'", "''") & "'"

                                        cmd.CommandText = strSQL
                                        cmd.CommandTimeout = 360
                                        da = New MySqlDataAdapter(cmd)
                                        da.Fill(ds_SN)
                                        dt_SN = ds_SN.Tables(0)

                                        For Each drSN In dt_SN.Rows
                                            Dim ds_ItmBch_SN As New DataSet
                                            Dim dt_ItmBch_SN As New DataTable
                                            Dim currOnhand_SN As Double = 0

                                            ' Each serial must exist in OSRI for the same item and
                                            ' the line's warehouse. remQty is read first so it can
                                            ' be logged as the begin quantity.
                                            strSQL = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                                    " From OSRI " & _
                                                    " where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "' " & _
                                                    "   and serialNo='" & Replace(Trim(drSN("serialNo")), "'", "''") & "' " & _
                                                    "   and warehouseCode ='" & Replace(Trim(dr("wrhse")), "'", "''") & "' "
                                            cmd.CommandText = strSQL
                                            cmd.CommandTimeout = 360
                                            da = New MySqlDataAdapter(cmd)
                                            da.Fill(ds_ItmBch_SN)
                                            dt_ItmBch_SN = ds_ItmBch_SN.Tables(0)

                                            ' An unknown serial aborts the whole post. Everything
                                            ' written so far in this transaction, including the
                                            ' header and stock changes, is rolled back.
                                            If dt_ItmBch_SN.Rows.Count = 0 Then
                                                ShowPopupMessage("Serial/Batch No " & Replace(drSN("serialNo"), "'", "") & " does not exists.", "Invalid serial/batch no")
                                                trans.Rollback()
                                                da.Dispose()
                                                cmd.Dispose()
                                                conn.Close()
                                                Exit Sub
                                            Else
                                                currOnhand_SN = dt_ItmBch_SN.Rows(0)(1)
                                                ' remQty falls by the serial's quantity, and status
                                                ' becomes '1' only when the result is exactly 0.
                                                ' Remaining 5 minus 5 gives 0 and '1'; 5 minus 3
                                                ' gives 2 and '0'. The CASE is assigned first, so it
                                                ' reads remQty before the later assignment changes
                                                ' it.
                                                strSQL = "Update OSRI " & _
                                                            "set    `status`= (case (`remQty` - " & CDbl(drSN("qty")) & ")" & _
                                                            "   when 0 then '1' else '0' " & _
                                                            " end)," & _
                                                            "   `remQty`= (`remQty` - " & CDbl(drSN("qty")) & ") " & _
                                                            " where itemcode='" & Replace(Trim(drSN("itemcode")), "'", "''") & "' " & _
                                                            "   and serialNo='" & Replace(Trim(drSN("serialNo")), "'", "''") & "' " & _
                                                            "   and warehouseCode ='" & Replace(Trim(dr("wrhse")), "'", "''") & "' "
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()
                                            End If

                                            'insert to serial/batch inventory movement table
                                            strSQL = "Insert Into serialbatchinventorymovement ( " & _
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
                                                            "   'APCM', " & _
                                                            "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                                                            "   '" & dr("id") & "', " & _
                                                            "   '0', " & _
                                                            "   '" & (CDbl(drSN("qty"))) & "', " & _
                                                            "   '" & CDbl(dr("unitprice")) & "', " & _
                                                            "   '" & MySqlHelper.EscapeString(Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue))) & "', " & _
                                                            "   '" & Replace(Trim(drSN("serialNo")), "'", "''") & "', " & _
                                                            "   '" & Replace(Trim(dr("wrhse")), "'", "''") & "', " & _
                                                            "   now(), " & _
                                                            "   '" & Session("usercd") & "', " & _
                                                            "   '" & currOnhand_SN & "', " & _
                                                            "   '" & (currOnhand_SN - CDbl(drSN("qty"))) & "' " & _
                                                            "  )     "
                                            ' The serial log row records this serial's quantity as
                                            ' out, with begin and end taken from its remQty; 5
                                            ' remaining and 3 out gives 5 and 2.
                                            cmd.CommandText = strSQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Offsets the memo against the last referenced invoice. If that invoice is
                    ' missing, its balance stays 0, which sends the post down the Else branch.
                    If isApplyToAnyAR Then
                        Dim ds_RS As New DataSet
                        Dim dt_RS As New DataTable
                        Dim currentAmountBalance_RS As Double = 0

                        strSQL = "Select ifnull(amountBalance,0) as amountBalance From apinvoiceh  " & _
                                 " where transNo ='" & Replace(Trim(appliedToTransNo), "'", "''") & "' "
                        cmd.CommandText = strSQL
                        cmd.CommandTimeout = 360
                        da = New MySqlDataAdapter(cmd)
                        da.Fill(ds_RS)
                        dt_RS = ds_RS.Tables(0)

                        If dt_RS.Rows.Count > 0 Then
                            For Each dr In dt_RS.Rows
                                currentAmountBalance_RS = dr("amountBalance")
                                Exit For
                            Next dr
                        End If

                        ' When the invoice balance covers the memo total, the memo closes and the
                        ' invoice is paid down by the full total. The invoice closes only if its
                        ' balance reaches exactly 0. Balance 5,000 against a memo of 3,000 leaves
                        ' the invoice Open at 2,000 and the memo Closed.
                        If (currentAmountBalance_RS - CDbl(txtTotalPaymentDue.Text)) >= 0 Then
                            strSQL = "Update apcreditmemoh " & _
                                    "set    `status` = 'Closed', " & _
                                    "   dtClosed = now(), " & _
                                    "   closedByuser = '" & Session("usercd") & "', " & _
                                    "   closedFromModule = 'ap credit memo' " & _
                                    " where transNo ='" & Replace(Trim(transNo), "'", "''") & "' " & _
                                    "   and `status` <> 'Closed' "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            strSQL = "Update apinvoiceh " & _
                                        "set    `status` = '" & IIf((currentAmountBalance_RS - CDbl(txtTotalPaymentDue.Text)) = 0, "Closed", "Open") & "', " & _
                                        "   amountpaid = (ifnull(amountPaid,0) + " & CDbl(txtTotalPaymentDue.Text) & "), " & _
                                        "   amountBalance = (ifnull(amountBalance,0) - " & CDbl(txtTotalPaymentDue.Text) & ") " & _
                                        " where transNo ='" & Replace(Trim(appliedToTransNo), "'", "''") & "' "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        Else
                            ' Otherwise the invoice is cleared and the memo stays Open for the
                            ' remainder. Balance 2,000 against a memo of 3,000 closes the invoice
                            ' with 2,000 more paid and leaves 1,000 on the memo.
                            strSQL = "Update apcreditmemoh " & _
                                        "set    `status` = 'Open', " & _
                                        "   amountBalance = '" & CDbl(txtTotalPaymentDue.Text) - currentAmountBalance_RS & "', " & _
                                        "   dtClosed = null, " & _
                                        "   closedByuser = '', " & _
                                        "   closedFromModule = '' " & _
                                        " where transNo ='" & Replace(Trim(transNo), "'", "''") & "' "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            strSQL = "Update apinvoiceh " & _
                                        "set    `status` = 'Closed', " & _
                                        "   amountpaid = (ifnull(amountPaid,0) + " & currentAmountBalance_RS & "), " & _
                                        "   amountBalance = 0 " & _
                                        " where transNo ='" & Replace(Trim(appliedToTransNo), "'", "''") & "' "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        End If
                    End If

                    ' The commit is reached only after every write above has succeeded; the
                    ' database resources are released before the page is refreshed.
                    trans.Commit()
                    da.Dispose()
                    cmd.Dispose()
                    conn.Close()

                    ' The posted number goes into the session before the refresh calls below, so
                    ' it is already there when they run.
                    Session("transNo") = transNo
                    ' Locks the form for the posted record: fields, number and date are disabled
                    ' and the status label is set to Open before the refresh calls.
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    InitializeSession()
                    ViewData()
                    GetPrintLayout()
                    btnPost.Visible = False
                    btnCancel.Visible = False

                    ' The print button is enabled only for Draft, Closed or Open. The label is
                    ' checked after the refresh calls, so whatever value they leave decides it.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If
                    ' The remaining controls that edit, save or close the document are disabled or
                    ' hidden, and vendor search is hidden through its display style.
                    btnEdit.Enabled = False
                    btnSaveAsDraft.Visible = False
                    btnClose.Visible = False
                    lnkSearchVendor.Style("display") = "none"
                    PopulateItems()

                    ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    ' The line grid and its edit buttons are disabled after the success message is
                    ' queued, ending the post's changes to the page.
                    EnableDisableGvList(False)
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                Catch ex As Exception
                    ' Any exception inside the Try rolls back every write of this post. Examples
                    ' are an unparseable date or amount, a failed SQL statement or a column and
                    ' value count mismatch. The message is shown with apostrophes removed, and
                    ' since the loop flag is already cleared, the method then ends.
                    trans.Rollback()
                    da.Dispose()
                    cmd.Dispose()
                    conn.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If
        End While
    End Sub
#End Region

End Class
