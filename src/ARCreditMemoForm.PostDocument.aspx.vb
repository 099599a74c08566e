Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posts the credit memo in one database transaction. It settles on a free ARCM number, writes
    ''' the header, and moves the draft lines, withholding rows and serials onto that number. It
    ''' then builds the payment schedule, reduces open quantities on the base return or invoice,
    ''' adds stock for inventory items and applies the credit to the base invoice balance. Finally
    ''' it commits and reloads the page. transNo is ByRef, so the caller sees the number actually
    ''' used; this can differ from the one passed in when that number already has a header.
    ''' </summary>
    Sub PostDocument(ByRef transNo As String)

        Dim gCon As New BasePage
        Dim Sql As String = ""
        Dim dtTrans As New DataTable
        ' IsSelect keeps the numbering loop running while the candidate number already exists in
        ' arcreditmemoh. It turns False once a free number is found.
        Dim IsSelect As Boolean = True
        Dim myConnection As New MySqlConnection
        Dim myCommand As New MySqlCommand
        Dim Mytran As MySqlTransaction
        Dim mydataadapter As New MySqlDataAdapter
        Dim myds As New DataSet
        ' Holds the highest six-digit suffix found for the branch. It is 0 when the branch has no
        ' headers, so the first number ends in 000001.
        Dim MaxTrans As Long = 0

        ' Every statement up to Commit runs on this one connection and transaction. A rollback in
        ' a validation exit or in Catch therefore undoes all header, line, stock and balance
        ' changes together.
        myConnection = gCon.GetConnection(Session("dbName"))
        myConnection.Open()
        Mytran = myConnection.BeginTransaction(IsolationLevel.Serializable)

        ' All queries reuse this single command, and its Parameters collection is never cleared.
        ' The header parameters bound once below, such as @customercode and @paymentTerms, stay
        ' available to the payment-term lookup and the schedule inserts later on.
        With myCommand
            .Connection = myConnection
            .Transaction = Mytran
        End With

        ' Only drafts get a newly generated number here. Otherwise transNo keeps the caller's
        ' value, and the loop below replaces it only if it already has a header. Example: for
        ' branch B1 with highest suffix 41, the number becomes ARCM-B1-000042.
        If Session("stat") = "Draft" Then
            Dim dsMax As New DataSet
            ' right(transNo,6) cast to unsigned reads the numeric tail of every header in the
            ' branch. max over no rows is null, which ifnull turns into 0. Once the counter passes
            ' 999999, PadLeft leaves seven digits while this query still reads only the last six.
            Sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                    "FROM arcreditmemoh where brcode='" & Session("brcode") & "'"
            myCommand.CommandText = Sql
            myCommand.CommandTimeout = 360
            mydataadapter = New MySqlDataAdapter(myCommand)
            mydataadapter.Fill(dsMax)
            dtTrans = dsMax.Tables(0)
            ' The aggregate returns a single row, and Exit For makes that first row the only one
            ' read.
            For Each row In dtTrans.Rows
                MaxTrans = row("MaxTrans")
                Exit For
            Next

            ' PadLeft pads the counter to six digits, so 7 becomes 000007.
            transNo = "ARCM-" & Session("brcode") & "-" & (MaxTrans + 1).ToString.PadLeft(6, "0")

        End If

        ' Each pass checks whether the candidate number already has a header. If it does, the
        ' number is recomputed from the branch maximum and checked again. If not, the posting runs
        ' once and the flag ends the loop.
        While IsSelect = True
            Dim ds As New DataSet

            ' The candidate is trimmed here and in every write below, so stored numbers carry no
            ' surrounding spaces.
            Sql = "Select * From arcreditmemoh where transNo = '" & Trim(transNo) & "'"

            myCommand.CommandText = Sql
            myCommand.CommandTimeout = 360
            mydataadapter = New MySqlDataAdapter(myCommand)
            mydataadapter.Fill(ds)
            dtTrans = ds.Tables(0)
            ' The number already has a header, so a fresh max+1 is built and the While tests it on
            ' the next pass.
            If dtTrans.Rows.Count > 0 Then ' DocNo is already in table
                IsSelect = True
                Dim ds2 As New DataSet

                Sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                        "FROM arcreditmemoh where brcode='" & Session("brcode") & "'"

                myCommand.CommandText = Sql
                myCommand.CommandTimeout = 360
                mydataadapter = New MySqlDataAdapter(myCommand)
                mydataadapter.Fill(ds2)
                dtTrans = ds2.Tables(0)
                For Each row In dtTrans.Rows
                    MaxTrans = row("MaxTrans")
                    Exit For
                Next

                transNo = "ARCM-" & Session("brcode") & "-" & (MaxTrans + 1).ToString.PadLeft(6, "0")
            Else
                ' The flag is cleared before the posting so the While stops after this pass,
                ' whether the Try commits or ends in Catch. The validation failures leave through
                ' Exit Sub instead.
                IsSelect = False

                Try

                    ' These values are sent as parameters rather than spliced into the text. They
                    ' are added once to the shared command and reused by the header update or
                    ' insert, the payment-term query and the schedule inserts.
                    myCommand.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                    myCommand.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                    myCommand.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                    myCommand.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                    myCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    myCommand.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                    myCommand.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                    ' Inventory movement rows use this currency. An empty or blank selection
                    ' becomes PHP, and any other code is kept trimmed.
                    myCommand.Parameters.AddWithValue("@movementCurrency", Trim(CStr(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue))))

                    ' A draft already saved under a number (Session("transNo") non-empty) is
                    ' promoted by updating its header row, found by draftno, and re-keying its
                    ' children from the draft number. Anything else inserts a new header and
                    ' claims the user's unsaved rows, which carry an empty transno.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then

                        Dim udfSql As String = ""
                        Dim tbludf As New DataTable
                        ' Header custom fields come from g_TableName rather than the line table.
                        ' Text fields (dataType A) are bound as @U_ parameters, and numeric fields
                        ' (dataType N) are checked with IsNumeric and written as quoted literals.
                        ' Validation types other than N and V add nothing, so those columns keep
                        ' their draft values.
                        tbludf = CustomFields(g_TableName)
                        For Each row As DataRow In tbludf.Rows
                            If row("dataType") = "A" Then
                                Select Case row("validationType")
                                    Case "N"
                                        ' N reads a text box named txtU_ plus the alias, and V
                                        ' reads a drop-down named cboU_ plus the alias. TryCast
                                        ' gives Nothing when pnlUDF has no such control of that
                                        ' type. Reading it then throws, and the Catch turns that
                                        ' into a rollback.
                                        Dim txtU As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        myCommand.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtU.Text))
                                        ' Each fragment ends with a comma. The joined list is
                                        ' spliced before wtaxamount in the Update, so it is never
                                        ' the last assignment.
                                        If Trim(udfSql) = "" Then
                                            udfSql = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                        Else
                                            udfSql = udfSql & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                        End If

                                    Case "V"
                                        Dim cboU As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        myCommand.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(cboU.SelectedValue))
                                        If Trim(udfSql) = "" Then
                                            udfSql = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                        Else
                                            udfSql = udfSql & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                        End If

                                End Select
                            ElseIf row("dataType") = "N" Then 'Numbers
                                Select Case row("validationType")
                                    Case "N"
                                        Dim txtU As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        If IsNumeric(txtU.Text) = True Then
                                            If Trim(udfSql) = "" Then
                                                ' CDbl parses the text in the current culture, and
                                                ' the number is turned back into text the same way.
                                                ' For example, input " 12.50 " is written as '12.5'.
                                                udfSql = "U_" & row("aliasID") & " = '" & CDbl(txtU.Text) & "',"
                                            Else
                                                udfSql = udfSql & "U_" & row("aliasID") & " = '" & CDbl(txtU.Text) & "',"
                                            End If
                                        Else
                                            ' A non-numeric value stops the post. Nothing has been
                                            ' written in this transaction yet, so the rollback
                                            ' only releases it. The connection is closed, and Exit
                                            ' Sub skips the rest of the loop and the Try.
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                            Mytran.Rollback()
                                            myConnection.Close()
                                            Exit Sub
                                        End If

                                    Case "V"
                                        Dim cboU As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If IsNumeric(cboU.SelectedValue) Then
                                            If Trim(udfSql) = "" Then
                                                ' Drop-down numeric values follow the same rule.
                                                ' This fragment ends with a comma and a space, which
                                                ' SQL ignores.
                                                udfSql = "U_" & row("aliasID") & " = '" & CDbl(cboU.SelectedValue) & "', "
                                            Else
                                                udfSql = udfSql & "U_" & row("aliasID") & " = '" & CDbl(cboU.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                            Mytran.Rollback()
                                            myConnection.Close()
                                            Exit Sub
                                        End If

                                End Select
                            End If
                        Next

                        ' Turns the draft header into the posted document. It gets the final
                        ' transno, status Open, invType A/R Credit Memo, amountPaid 0 and
                        ' amountBalance equal to the total, so the credit starts fully open until
                        ' the invoice step below adjusts it. totalBeforeDiscount is filled from
                        ' txtTotalPaymentDue, the same box used for totalPaymentDue. The date
                        ' boxes are parsed with CDate in the current culture and written as
                        ' yyyy-MM-dd; an unparseable date throws into Catch.
                        Sql = "Update arcreditmemoh Set " & _
                            "   transno = '" & Trim(transNo) & "', " & _
                            "   brcode = '" & Session("brcode") & "', " & _
                            "   status = 'Open', " & _
                            "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                            "   invType = 'A/R Credit Memo', " & _
                            "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                            "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                            "   customercode = @customercode, " & _
                            "   customerRefNo = @customerRefNo, " & _
                            "   remarks = @remarks, " & _
                            "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                            "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                            "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                            "   tax = '" & CDbl(txtTax.Text) & "', " & _
                            udfSql & _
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
                            "   lastModifiedByUser = '" & Session("usercd") & "' " & _
                            " Where draftno = '" & Session("transNo") & "' "

                        ' Runs with the parameters bound above, including the @U_ values for text
                        ' custom fields.
                        myCommand.CommandText = Sql
                        myCommand.CommandType = CommandType.Text
                        myCommand.ExecuteNonQuery()

                        ' Re-keys this user's draft lines to the final number and resets openqty
                        ' to the full qty, so each posted line starts fully open. Session keys are
                        ' case-insensitive, so transno here reads the same value as transNo.
                        Sql = "Update arcreditmemol set " & _
                                "   transno='" & Trim(transNo) & "', " & _
                                "   openqty=qty where transno='" & Session("transno") & "' " & _
                                    "    and usercd = '" & Session("usercd") & "' "

                        myCommand.CommandText = Sql
                        myCommand.CommandType = CommandType.Text
                        myCommand.ExecuteNonQuery()

                        ' Withholding-tax rows this user saved under the draft number move to the
                        ' final number as well.
                        Sql = "Update arcmInvoiceWTax set " & _
                                "   transNo = '" & Trim(transNo) & "' Where transNo = '" & Session("transNo") & "' " & _
                                    "    and addedByUser = '" & Session("usercd") & "' "

                        myCommand.CommandText = Sql
                        myCommand.CommandType = CommandType.Text
                        myCommand.ExecuteNonQuery()

                        ' This user's active ARCM serial rows follow the lines. The serial lookup
                        ' further down finds them by the final transNo, so this re-key has to run
                        ' first.
                        Sql = "Update serialtrans set " & _
                                "   transno='" & Trim(transNo) & "' Where transNo = '" & Session("transNo") & "' " & _
                                "       and fromModule = 'ARCM' " & _
                                "       and isActive = '1' " & _
                                "       and addedByUser='" & Session("usercd") & "'"
                        myCommand.CommandText = Sql
                        myCommand.CommandType = CommandType.Text
                        myCommand.ExecuteNonQuery()


                    Else

                        'get UDF
                        Dim data0 As String = ""
                        ' data0 collects the custom column names and data1 the matching values,
                        ' one entry per custom field in the same order. Fields that get no value
                        ' still add a column to data0 and DEFAULT to data1, so the two lists keep
                        ' equal length.
                        Dim data1 As String = ""
                        Dim dtudf As New DataTable
                        dtudf = CustomFields(g_TableName)
                        For Each row As DataRow In dtudf.Rows
                            ' Every custom field adds its column name whatever its type, so the
                            ' value branches below must always add exactly one entry too.
                            If Trim(data0) = "" Then
                                data0 = "U_" & row("aliasID") & ","
                            Else
                                data0 = data0 & "U_" & row("aliasID") & ","
                            End If
                            If row("dataType") = "A" Then
                                Select Case row("validationType")
                                    Case "N"
                                        Dim txtU As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        myCommand.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtU.Text))
                                        If Trim(data1) = "" Then
                                            data1 = "@U_" & row("aliasID") & ","
                                        Else
                                            data1 = data1 & "@U_" & row("aliasID") & ","
                                        End If
                                    Case "V"
                                        Dim cboU As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        myCommand.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(cboU.SelectedValue))
                                        If Trim(data1) = "" Then
                                            data1 = "@U_" & row("aliasID") & ","
                                        Else
                                            data1 = data1 & "@U_" & row("aliasID") & ","
                                        End If
                                    Case Else
                                        ' Text fields with any other validation type take the
                                        ' column default, which keeps data1 aligned with data0.
                                        data1 = data1 & "DEFAULT,"
                                End Select
                            ElseIf row("dataType") = "N" Then 'Numbers
                                Select Case row("validationType")
                                    Case "N"
                                        Dim txtU As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        If IsNumeric(txtU.Text) = True Then
                                            If Trim(data1) = "" Then
                                                data1 = "'" & CDbl(txtU.Text) & "',"
                                            Else
                                                data1 = data1 & "'" & CDbl(txtU.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                            Mytran.Rollback()
                                            myConnection.Close()
                                            Exit Sub
                                        End If

                                    Case "V"
                                        Dim cboU As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If IsNumeric(cboU.SelectedValue) = True Then
                                            If Trim(data1) = "" Then
                                                data1 = "'" & CDbl(cboU.SelectedValue) & "', "
                                            Else
                                                data1 = data1 & "'" & CDbl(cboU.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                            Mytran.Rollback()
                                            myConnection.Close()
                                            Exit Sub
                                        End If

                                    Case Else
                                        data1 = data1 & "DEFAULT,"
                                End Select
                            Else
                                ' Data types other than A and N also take the column default.
                                data1 = data1 & "DEFAULT,"
                            End If
                        Next

                        ' Inserts the new header with status Open, amountPaid 0 and amountBalance
                        ' equal to the total. data0 sits after tax in the column list and data1
                        ' after the tax value, at the same position, so each custom value lands in
                        ' its own column. As in the update, totalBeforeDiscount takes the
                        ' txtTotalPaymentDue value.
                        Sql = "Insert Into arcreditmemoh ( " & _
                                    "transno, " & _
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
                                    data0 & _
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
                                    " addedByuser  " & _
                                    ") Values ( " & _
                                    " '" & Trim(transNo) & "', " & _
                                    " '" & Session("brcode") & "', " & _
                                    " 'Open', " & _
                                    " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                    " 'A/R Credit Memo', " & _
                                    " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                    " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                    " @customercode, " & _
                                    " @customerRefNo, " & _
                                    " @remarks, " & _
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                    " '" & CDbl(txtDiscount.Text) & "', " & _
                                    " '" & CDbl(txtDownPayment.Text) & "', " & _
                                    " '" & CDbl(txtTax.Text) & "', " & _
                                    data1 & _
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
                                    " '" & Session("usercd") & "' " & _
                                    " ) "
                        myCommand.CommandText = Sql
                        myCommand.CommandType = CommandType.Text
                        myCommand.ExecuteNonQuery()


                        ' Claims the user's unsaved lines in this branch (those with empty
                        ' transno), giving them the final number and openqty equal to qty. Unlike
                        ' the grid query in PopulateItems, there is no lnstatus or BOM filter, so
                        ' BOM component lines hidden from the grid move too.
                        Sql = "Update arcreditmemol set " & _
                                "   transno='" & Trim(transNo) & "', " & _
                                "   openqty=qty where transno='' " & _
                                "       and brcode='" & Session("brcode") & "'" & _
                                "       and usercd='" & Session("usercd") & "'"

                        myCommand.CommandText = Sql
                        myCommand.CommandType = CommandType.Text
                        myCommand.ExecuteNonQuery()

                        ' Unsaved withholding rows are matched by user only, with no branch
                        ' filter.
                        Sql = "Update arcmInvoiceWTax set " & _
                                "   transNo = '" & Trim(transNo) & "' Where transNo = '' " & _
                                "    and addedByUser = '" & Session("usercd") & "' "

                        myCommand.CommandText = Sql
                        myCommand.CommandType = CommandType.Text
                        myCommand.ExecuteNonQuery()

                        ' The user's unsaved active ARCM serials move to the final number before
                        ' the serial lookup below reads them by it.
                        Sql = "Update serialtrans set " & _
                                "   transno='" & Trim(transNo) & "' where transno='' " & _
                                "       and fromModule = 'ARCM' " & _
                                "       and isActive = '1' " & _
                                "       and addedByUser='" & Session("usercd") & "'"
                        myCommand.CommandText = Sql
                        myCommand.CommandType = CommandType.Text
                        myCommand.ExecuteNonQuery()

                    End If

                    'Payment Terms
                    Dim tbl As New DataTable
                    ' Reads the chosen payment term through the @paymentTerms parameter still
                    ' bound on the command. No matching row means no schedule rows are written;
                    ' each matching row writes its own schedule.
                    Sql = " Select DueDateBasedOn, " & _
                            "        StartMonths, " & _
                            "        StartDays, " & _
                            "        NoOfInstallments " & _
                            " From paymentterms  " & _
                            " where paymentTypeCode = @paymentTerms "

                    myCommand.CommandText = Sql
                    myCommand.CommandTimeout = 360
                    mydataadapter = New MySqlDataAdapter(myCommand)
                    mydataadapter.Fill(myds)
                    tbl = myds.Tables(0)

                    ' Terms with more than one installment get one schedule row per installment.
                    ' Terms with one or fewer get a single 1 of 1 row.
                    For Each row In tbl.Rows
                        If row("NoOfInstallments") > 1 Then

                            Dim d0 As Date
                            ' The base date is the posting date for Posting Date and today's date
                            ' for System Date. Any other setting uses the document date.
                            Select Case Trim(row("DueDateBasedOn"))
                                Case "Posting Date"
                                    d0 = CDate(txtTransDate.Text)
                                Case "System Date"
                                    d0 = Date.Today
                                Case Else
                                    d0 = CDate(txtDocumentDate.Text)
                            End Select

                            ' StartMonths and StartDays shift the base date only when positive,
                            ' with months added before days. DateAdd by month keeps the day
                            ' number, clamped to the last day of a shorter month.
                            If CInt(row("StartMonths")) > 0 Then
                                d0 = DateAdd(DateInterval.Month, CDbl(row("StartMonths")), d0)
                            End If
                            If CInt(row("StartDays")) > 0 Then
                                d0 = DateAdd(DateInterval.Day, CDbl(row("StartDays")), d0)
                            End If
                            'Insert Schedule
                            For ss As Integer = 1 To CInt(row("NoOfInstallments"))

                                Dim tblSched As New DataTable
                                Dim mydsS As New DataSet
                                Dim cPercent As Double = 0

                                ' The percentage for installment ss comes from the schedule row
                                ' whose months value equals ss. With several matches the last one
                                ' read wins. With none, cPercent stays 0 and the installment
                                ' amount is 0.
                                Sql = " Select ifnull(percentage,0) as pcent " & _
                                        " From paymenttermsschedule  " & _
                                        " where paymentTermsCode = @paymentTerms " & _
                                        "       and months = '" & ss & "'"
                                myCommand.CommandText = Sql
                                myCommand.CommandTimeout = 360
                                mydataadapter = New MySqlDataAdapter(myCommand)
                                mydataadapter.Fill(mydsS)
                                tblSched = mydsS.Tables(0)

                                For Each drow In tblSched.Rows
                                    cPercent = drow("pcent")
                                Next

                                ' Each installment is due one month after its start date, less one
                                ' day. For example, an installment starting on the 15th of a month
                                ' is due on the 14th of the next.
                                Dim dSchedDate As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, d0))
                                ' Example: total due 9000 and percentage 40 give 3600 for this
                                ' installment, and its amountBalance starts equal to that.
                                Dim docSchedAmount As Double = CDbl(txtTotalPaymentDue.Text) * (cPercent / 100)

                                ' transDate here is the installment's start date, not the posting
                                ' date. sched is text such as 2 of 3.
                                Sql = "Insert Into arcreditmemoSchedule ( " & _
                                        " invType, " & _
                                        " brcode, " & _
                                        " transNo, " & _
                                        " transDate, " & _
                                        " customercode, " & _
                                        " sched, " & _
                                        " duedate, " & _
                                        " amountDue, " & _
                                        " amountPaid, " & _
                                        " amountBalance, " & _
                                        " dtAdded, " & _
                                        " addedByUser  " & _
                                        ") Values ( " & _
                                        " 'A/R Credit Memo', " & _
                                        " '" & Session("brcode") & "', " & _
                                        " '" & Trim(transNo) & "', " & _
                                        " '" & Format(d0, "yyyy-MM-dd") & "', " & _
                                        " @customercode, " & _
                                        " '" & ss & " of " & CInt(row("NoOfInstallments")) & "', " & _
                                        " '" & Format(dSchedDate, "yyyy-MM-dd") & "', " & _
                                        " '" & (docSchedAmount) & "', " & _
                                        " '0', " & _
                                        " '" & (docSchedAmount) & "', " & _
                                        " now(), " & _
                                        " '" & Session("usercd") & "' " & _
                                        " ) "
                                myCommand.CommandText = Sql
                                myCommand.CommandType = CommandType.Text
                                myCommand.ExecuteNonQuery()

                                ' The next installment starts one month later. With StartDays 30
                                ' and three installments, the starts are base plus 30 days, then
                                ' one and two months after that.
                                d0 = DateAdd(DateInterval.Month, 1, d0)
                            Next

                        Else

                            ' Single-installment terms use the same base-date choice and the same
                            ' positive-only offsets.
                            Dim d0 As Date
                            Select Case Trim(row("DueDateBasedOn"))
                                Case "Posting Date"
                                    d0 = CDate(txtTransDate.Text)
                                Case "System Date"
                                    d0 = Date.Today
                                Case Else
                                    d0 = CDate(txtDocumentDate.Text)
                            End Select

                            If CInt(row("StartMonths")) > 0 Then
                                d0 = DateAdd(DateInterval.Month, CDbl(row("StartMonths")), d0)
                            End If
                            If CInt(row("StartDays")) > 0 Then
                                d0 = DateAdd(DateInterval.Day, CDbl(row("StartDays")), d0)
                            End If
                            'Insert Schedule
                            Sql = "Insert Into arcreditmemoSchedule ( " & _
                                        " invType, " & _
                                        " brcode, " & _
                                        " transNo, " & _
                                        " transDate, " & _
                                        " customercode, " & _
                                        " sched, " & _
                                        " duedate, " & _
                                        " amountDue, " & _
                                        " amountPaid, " & _
                                        " amountBalance, " & _
                                        " dtAdded, " & _
                                        " addedByUser  " & _
                                        ") Values ( " & _
                                        " 'A/R Credit Memo', " & _
                                        " '" & Session("brcode") & "', " & _
                                        " '" & Trim(transNo) & "', " & _
                                        " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                        " @customercode, " & _
                                        " '1 of 1', " & _
                                        " '" & Format(d0, "yyyy-MM-dd") & "', " & _
                                        " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        " '0', " & _
                                        " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        " now(), " & _
                                        " '" & Session("usercd") & "' " & _
                                        " ) "
                            ' The single row is 1 of 1 and covers the whole total. Its transDate
                            ' is the posting date, and its due date is the shifted base date
                            ' itself, without the one-month step used for installments.
                            myCommand.CommandText = Sql
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()

                        End If

                    Next


                    ' isInvoice and InvNo are overwritten per line. A RETURN line clears them, an
                    ' A/R INVOICE line sets them, and a standalone line leaves them as they are.
                    ' After the loop they describe the last such line in the order the query
                    ' returns (it has no Order By), and only that invoice is credited below.
                    Dim isInvoice As Boolean = False
                    Dim InvNo As String = ""

                    Dim dtDtl As New DataTable
                    Dim dsDtl As New DataSet
                    Dim dtsOh As New DataTable
                    ' Reads the posted lines by their final number. The left join keeps lines
                    ' without an Item row, such as service lines keyed by account code. Those get
                    ' ManageItemBy NONE and invntItem 0, so no stock is touched for them;
                    ' itemsperunit defaults to 1.
                    Sql = " select qty, wrhse, invlID, " & _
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
                            " from arcreditmemol t " & _
                            " Left outer Join Item i on t.itemcd=i.itmcode " & _
                            " where transno='" & Trim(transNo) & "' "

                    myCommand.CommandText = Sql
                    myCommand.CommandTimeout = 360
                    mydataadapter = New MySqlDataAdapter(myCommand)
                    mydataadapter.Fill(dsDtl)
                    dtDtl = dsDtl.Tables(0)

                    ' cPieces and cOnhandWhse are reset for each line, so a line that adds no
                    ' stock leaves nothing behind for the next.
                    For Each row In dtDtl.Rows

                        Dim cPieces As Double = 0
                        Dim cOnhandWhse As Double = 0

                        ' basedFrom is compared exactly: RETURN reduces the base return, A/R
                        ' INVOICE the base invoice, and empty means a standalone line. Any other
                        ' value skips both the base update and the stock update.
                        If row("basedFrom") = "RETURN" Then

                            isInvoice = False
                            InvNo = ""
                            ' The credited qty comes off the return line's openQty. Example:
                            ' openQty 5 with qty 3 leaves 2, while qty 7 gives -2, which the next
                            ' statement clamps to 0.
                            Sql = "Update returnl set " & _
                                "   openQty = (openQty - " & CDbl(row("qty")) & ") " & _
                                " where dellid='" & Replace(Trim(row("basedLineID")), "'", "''") & "' " & _
                                "   and transNo ='" & Replace(Trim(row("basedTransNo")), "'", "''") & "'"
                            myCommand.CommandText = Sql
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()

                            Sql = "Update returnl set " & _
                                "   openQty = 0 " & _
                                " where dellid='" & Replace(Trim(row("basedLineID")), "'", "''") & "' " & _
                                "   and transNo ='" & Replace(Trim(row("basedTransNo")), "'", "''") & "' " & _
                                "  and openQty < 0 "

                            myCommand.CommandText = Sql
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()

                            ' The return header closes when its lines' openQty sums to 0 and stays
                            ' Open otherwise. MySQL applies single-table SET assignments left to
                            ' right, so the if(`status` = 'Closed') tests see the status just
                            ' assigned. Headers already Closed are left alone.
                            Sql = "Update returnh set " & _
                                  "   `status` = (Case ifnull((Select sum(openQty) " & _
                                  "                           From returnl " & _
                                  "                            Where TransNo = '" & Replace(Trim(row("basedTransNo")), "'", "''") & "'),0) " & _
                                  "                   When 0 then 'Closed' " & _
                                  "                   Else 'Open' " & _
                                  "              End), " & _
                                  "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                  "   closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                                  "   closedFromModule = if(`status` = 'Closed', 'ar credit memo', closedFromModule) " & _
                                  " where transNo ='" & Replace(Trim(row("basedTransNo")), "'", "''") & "' " & _
                                  "   and `status` <> 'Closed' "
                            myCommand.CommandText = Sql
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()

                        ElseIf row("basedFrom") = "A/R INVOICE" Or Trim(row("basedFrom")) = "" Then

                            ' Only this branch reaches the stock update below, so lines based on a
                            ' return add no stock here. Standalone lines skip the invoice update
                            ' but still go on to it.
                            If row("basedFrom") = "A/R INVOICE" Then

                                isInvoice = True
                                InvNo = row("basedTransNo")

                                ' Applies the same open-quantity reduction and clamp as for
                                ' returns, here on the base invoice line.
                                Sql = "Update invoicel set " & _
                                    "   openQty = (openQty - " & CDbl(row("qty")) & ") " & _
                                    " where invlID='" & Replace(Trim(row("basedLineID")), "'", "''") & "' " & _
                                    "   and transNo ='" & Replace(Trim(row("basedTransNo")), "'", "''") & "'"
                                myCommand.CommandText = Sql
                                myCommand.CommandType = CommandType.Text
                                myCommand.ExecuteNonQuery()

                                Sql = "Update invoicel set " & _
                                    "   openQty = 0 " & _
                                    " where invlID='" & Replace(Trim(row("basedLineID")), "'", "''") & "' " & _
                                    "   and transNo ='" & Replace(Trim(row("basedTransNo")), "'", "''") & "' " & _
                                    "  and openQty < 0 "

                                myCommand.CommandText = Sql
                                myCommand.CommandType = CommandType.Text
                                myCommand.ExecuteNonQuery()

                                ' The invoice header closes when the open quantity of its lines
                                ' with qty >= 0 sums to 0, so negative-quantity lines are left out
                                ' of the test. The same left-to-right SET rule applies as for
                                ' returns.
                                Sql = "Update invoiceh set " & _
                                      "   `status` = (Case ifnull((Select sum(openQty) " & _
                                      "                           From invoicel " & _
                                      "                            Where  qty >= 0 and TransNo = '" & Replace(Trim(row("basedTransNo")), "'", "''") & "'),0) " & _
                                      "                   When 0 then 'Closed' " & _
                                      "                   Else 'Open' " & _
                                      "              End), " & _
                                      "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                      "   closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                                      "   closedFromModule = if(`status` = 'Closed', 'ar credit memo', closedFromModule) " & _
                                      " where transNo ='" & Replace(Trim(row("basedTransNo")), "'", "''") & "' " & _
                                      "   and `status` <> 'Closed' "
                                myCommand.CommandText = Sql
                                myCommand.CommandType = CommandType.Text
                                myCommand.ExecuteNonQuery()

                            End If

                            ' Stock moves only for Item documents, and only for lines whose Item
                            ' row has invntItem 1. Trim turns the column into text for the
                            ' compare.
                            If cboDocType.SelectedValue = "Item" Then

                                If Trim(row("invntItem")) = "1" Then

                                    ' Stock is counted in pieces, qty times itemsperunit. Example:
                                    ' qty 3 with 12 per unit adds 36.
                                    cPieces = row("itemsperunit")

                                    'Update ItemBranch 

                                    Dim dtsOnhand As New DataSet
                                    ' Looks up the branch-warehouse stock row. Its onhand, read
                                    ' before the change, becomes the beginQty of the movement.
                                    Sql = " Select itemcode, " & _
                                            "         ifnull(onhand,0) as onhand " & _
                                            " From itemBranch  " & _
                                            " where itemcode='" & Replace(Trim(row("itemcd")), "'", "''") & "' " & _
                                            "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " & _
                                            "   and warehouse ='" & Replace(Trim(row("wrhse")), "'", "''") & "' "

                                    myCommand.CommandText = Sql
                                    myCommand.CommandTimeout = 360
                                    mydataadapter = New MySqlDataAdapter(myCommand)
                                    mydataadapter.Fill(dtsOnhand)
                                    dtsOh = dtsOnhand.Tables(0)
                                    ' With no row yet, one is created with onHand equal to the
                                    ' pieces added. cOnhandWhse stays 0, so the movement begins at
                                    ' 0.
                                    If dtsOh.Rows.Count = 0 Then
                                        Sql = "Insert into itemBranch ( " & _
                                                " itemcode, " & _
                                                " brcode, " & _
                                                " warehouse, " & _
                                                " onHand, " & _
                                                " isComitted, " & _
                                                " onOrder, " & _
                                                " stat  " & _
                                                ") Values ( " & _
                                                " '" & Replace(Trim(row("itemcd")), "'", "''") & "', " & _
                                                " '" & Session("brcode") & "', " & _
                                                " '" & row("wrhse") & "', " & _
                                                " '" & (CDbl(row("qty")) * cPieces) & "', " & _
                                                " '0', " & _
                                                " '0', " & _
                                                " '1' " & _
                                                " ) "
                                        myCommand.CommandText = Sql
                                        myCommand.CommandType = CommandType.Text
                                        myCommand.ExecuteNonQuery()

                                    Else
                                        ' Column index 1 is onhand in the select above, so
                                        ' reordering that query's columns changes what is read
                                        ' here.
                                        cOnhandWhse = dtsOh.Rows(0)(1)

                                        ' Adds the pieces to the existing row. Example: onhand 10
                                        ' plus 36 gives 46.
                                        Sql = "Update itemBranch set " & _
                                                "   onHand = (onHand + " & (CDbl(row("qty")) * cPieces) & ") " & _
                                                " where itemcode='" & Replace(Trim(row("itemcd")), "'", "''") & "' " & _
                                                "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " & _
                                                "   and warehouse ='" & Replace(Trim(row("wrhse")), "'", "''") & "' "
                                        myCommand.CommandText = Sql
                                        myCommand.CommandType = CommandType.Text
                                        myCommand.ExecuteNonQuery()

                                    End If

                                    ' The item's total onHand rises by the same pieces, regardless
                                    ' of branch and warehouse.
                                    Sql = "Update item set " & _
                                            "   onHand = (onHand + " & (CDbl(row("qty")) * cPieces) & ") " & _
                                            " where itmcode='" & Replace(Trim(row("itemcd")), "'", "''") & "' "
                                    myCommand.CommandText = Sql
                                    myCommand.CommandType = CommandType.Text
                                    myCommand.ExecuteNonQuery()

                                    'Insert InventoryMovement
                                    Sql = "Insert Into InventoryMovement ( " & _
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
                                           "   '" & Replace(Trim(row("itemcd")), "'", "''") & "', " & _
                                           "   '" & Replace(Trim(row("itemname")), "'", "''") & "', " & _
                                           "   'ARCM', " & _
                                           "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                                           "   '" & row("invlID") & "', " & _
                                           "   '" & (CDbl(row("qty")) * cPieces) & "', " & _
                                           "   '0', " & _
                                           "   '" & CDbl(row("unitprice")) & "', " & _
                                           "   @movementCurrency, " & _
                                           "   '', " & _
                                           "   '" & Replace(Trim(row("wrhse")), "'", "''") & "', " & _
                                           "   now(), " & _
                                           "   '" & Session("usercd") & "', " & _
                                           "   '" & cOnhandWhse & "', " & _
                                           "   '" & (cOnhandWhse + (CDbl(row("qty")) * cPieces)) & "' " & _
                                           "  )     "
                                    ' Records the stock-in. InQty is the pieces, OutQty is 0,
                                    ' serialNo is empty and the currency comes from
                                    ' @movementCurrency. beginQty and endQty bracket the warehouse
                                    ' on-hand, e.g. 10 and 46.
                                    myCommand.CommandText = Sql
                                    myCommand.CommandType = CommandType.Text
                                    myCommand.ExecuteNonQuery()

                                    ' Items managed by serial or batch (any ManageItemBy other
                                    ' than NONE, compared in upper case) also update per-serial
                                    ' stock.
                                    If UCase(row("ManageItemBy")) <> "NONE" Then

                                        Dim dsSerial As New DataSet
                                        Dim dtL As New DataTable

                                        ' Finds this line's serial rows by item, by line id (LID =
                                        ' invlID) and by the final transNo, which the serialtrans
                                        ' update earlier in this transaction gave them.
                                        Sql = "Select serialNo,  " & _
                                                "        itemcode, " & _
                                                "        transID, " & _
                                                "        expirationDate, " & _
                                                "        qty, " & _
                                                "        ifnull((select wrhse from arcreditmemol where invlID=S.lid),'') as wrhse" & _
                                                " From SerialTrans S " & _
                                                " where itemcode='" & Replace(Trim(row("itemcd")), "'", "''") & "' " & _
                                                "       and LID = '" & row("invlID") & "' " & _
                                                "       and transNo ='" & Replace(Trim(transNo), "'", "''") & "'"

                                        myCommand.CommandText = Sql
                                        myCommand.CommandTimeout = 360
                                        mydataadapter = New MySqlDataAdapter(myCommand)
                                        mydataadapter.Fill(dsSerial)
                                        dtL = dsSerial.Tables(0)

                                        For Each x As DataRow In dtL.Rows

                                            Dim ds1 As New DataSet
                                            Dim dtsOSRI As New DataTable

                                            Dim cBegOnhand As Double = 0

                                            ' Reads the current remaining quantity of this serial
                                            ' in the line's warehouse; it becomes the beginQty of
                                            ' the serial movement.
                                            Sql = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                                    " From OSRI  " & _
                                                    " where itemcode='" & Replace(Trim(row("itemcd")), "'", "''") & "' " & _
                                                    "   and serialNo='" & Replace(Trim(x("serialNo")), "'", "''") & "' " & _
                                                    "   and warehouseCode ='" & Replace(Trim(row("wrhse")), "'", "''") & "' "
                                            myCommand.CommandText = Sql
                                            myCommand.CommandTimeout = 360
                                            mydataadapter = New MySqlDataAdapter(myCommand)
                                            mydataadapter.Fill(ds1)
                                            dtsOSRI = ds1.Tables(0)

                                            ' An unseen serial gets a new OSRI row with status '0'
                                            ' and with qty and remqty both equal to the credited
                                            ' qty. sysserial takes the serial row's transID, and
                                            ' expirationDate is written as null when the stored
                                            ' value is not a date.
                                            If dtsOSRI.Rows.Count = 0 Then
                                                Dim dExpiration As Date?
                                                If IsDate(x("expirationDate")) Then
                                                    dExpiration = CDate(x("expirationDate"))
                                                Else
                                                    dExpiration = Nothing
                                                End If
                                                Sql = "Insert Into osri ( " & _
                                                        "   itemCode, " & _
                                                        "   sysserial, " & _
                                                        "   serialno, " & _
                                                        "   `status`, " & _
                                                        "   brcode, " & _
                                                        "   dtAdded, " & _
                                                        "   isLayAway, " & _
                                                        "   qty, " & _
                                                        "   remqty, " & _
                                                        "   warehousecode, " & _
                                                        "   expirationDate " & _
                                                        "   ) Values ( " & _
                                                        "       '" & Replace(Trim(x("itemcode")), "'", "''") & "', " & _
                                                        "       '" & Replace(Trim(x("transID")), "'", "''") & "', " & _
                                                        "       '" & Replace(Trim(x("serialNo")), "'", "''") & "', " & _
                                                        "       '0', " & _
                                                        "       '" & Session("brcode") & "', " & _
                                                        "       now(), " & _
                                                        "       '0', " & _
                                                        "       '" & CDbl(x("qty")) & "', " & _
                                                        "       '" & CDbl(x("qty")) & "', " & _
                                                        "       '" & Replace(Trim(row("wrhse")), "'", "''") & "', " & _
                                                        "      " & IIf(IsNothing(dExpiration), "null", "'" & Format(dExpiration, "yyyy-MM-dd") & "'") & " " & _
                                                        "  )     "

                                                myCommand.CommandText = Sql
                                                myCommand.CommandType = CommandType.Text
                                                myCommand.ExecuteNonQuery()

                                            Else

                                                ' Column index 1 is remQty. It stays 0 for a new
                                                ' serial, so that serial's movement begins at 0.
                                                cBegOnhand = dtsOSRI.Rows(0)(1)

                                                ' Adds the qty to both qty and remQty. Status is '1'
                                                ' when the new remaining quantity is 0 and '0'
                                                ' otherwise. The sum is written out in full because
                                                ' `remQty` is assigned after `status` in the same
                                                ' SET list. Example: remQty 2 plus 1 gives 3 and
                                                ' status '0'.
                                                Sql = "Update OSRI set " & _
                                                        "   `status`= (case (`remQty` + " & CDbl(x("qty")) & ") when 0 then '1' else '0'  end), " & _
                                                        "   `qty`= (`qty` + " & CDbl(x("qty")) & "), " & _
                                                        "   `remQty`= (`remQty` + " & CDbl(x("qty")) & ") " & _
                                                        " where itemcode='" & Replace(Trim(x("itemcode")), "'", "''") & "' " & _
                                                        "   and serialNo='" & Replace(Trim(x("serialNo")), "'", "''") & "' " & _
                                                        "   and warehouseCode ='" & Replace(Trim(row("wrhse")), "'", "''") & "' "
                                                myCommand.CommandText = Sql
                                                myCommand.CommandType = CommandType.Text
                                                myCommand.ExecuteNonQuery()
                                            End If

                                            Sql = "Insert Into serialbatchinventorymovement ( " & _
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
                                                       "   '" & Replace(Trim(row("itemcd")), "'", "''") & "', " & _
                                                       "   '" & Replace(Trim(row("itemname")), "'", "''") & "', " & _
                                                       "   'ARCM', " & _
                                                       "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                                                       "   '" & row("invlID") & "', " & _
                                                       "   '" & CDbl(x("qty")) & "', " & _
                                                       "   '0', " & _
                                                       "   '" & CDbl(row("unitprice")) & "', " & _
                                                       "   @movementCurrency, " & _
                                                       "   '" & Replace(Trim(x("serialNo")), "'", "''") & "', " & _
                                                       "   '" & Replace(Trim(row("wrhse")), "'", "''") & "', " & _
                                                       "   now(), " & _
                                                       "   '" & Session("usercd") & "', " & _
                                                       "   '" & cBegOnhand & "', " & _
                                                       "   '" & (cBegOnhand + CDbl(x("qty"))) & "' " & _
                                                       "  )     "
                                            ' Writes the per-serial movement row. InQty is the
                                            ' serial's qty, beginQty the prior remQty and endQty
                                            ' that plus the qty, e.g. 2 and 3.
                                            myCommand.CommandText = Sql
                                            myCommand.CommandType = CommandType.Text
                                            myCommand.ExecuteNonQuery()

                                        Next

                                    End If

                                End If

                            End If

                        End If
                    Next

                    ' Applies the credit to the invoice recorded by the line loop, using
                    ' txtTotalPaymentDue as the credit amount. If invoiceh has no such row,
                    ' cBalOld stays 0, so a positive credit takes the else path, whose invoice
                    ' update then matches no row.
                    If isInvoice = True Then
                        Dim myds0 As New DataSet
                        Dim dt0 As New DataTable
                        Dim cBalOld As Double = 0
                        Sql = "Select ifnull(amountBalance,0) as amountBalance From invoiceh  " & _
                                " where transNo ='" & Replace(Trim(InvNo), "'", "''") & "' "
                        myCommand.CommandText = Sql
                        myCommand.CommandTimeout = 360
                        mydataadapter = New MySqlDataAdapter(myCommand)
                        mydataadapter.Fill(myds0)
                        dt0 = myds0.Tables(0)

                        If dt0.Rows.Count > 0 Then
                            For Each xrow In dt0.Rows
                                cBalOld = xrow("amountBalance")
                                Exit For
                            Next
                        End If

                        ' This path runs when the credit fits inside the invoice balance. Example:
                        ' with balance 5000 and credit 2000, the memo closes, and the invoice gets
                        ' amountPaid +2000, balance 3000 and stays Open.
                        If (cBalOld - CDbl(txtTotalPaymentDue.Text)) >= 0 Then
                            Sql = "Update arcreditmemoh set " & _
                                    "   `status` = 'Closed', " & _
                                    "   dtClosed = now(), " & _
                                    "   closedByuser = '" & Session("usercd") & "', " & _
                                    "   closedFromModule = 'ar credit memo' " & _
                                    " where transNo ='" & Replace(Trim(transNo), "'", "''") & "' " & _
                                    "   and `status` <> 'Closed' "
                            myCommand.CommandText = Sql
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()

                            ' The invoice closes only when the credit equals its balance exactly;
                            ' any remainder leaves it Open.
                            Sql = "Update invoiceh set " & _
                                    "   `status` = '" & IIf((cBalOld - CDbl(txtTotalPaymentDue.Text)) = 0, "Closed", "Open") & "', " & _
                                    "   amountpaid = (ifnull(amountPaid,0) + " & CDbl(txtTotalPaymentDue.Text) & "), " & _
                                    "   amountBalance = (ifnull(amountBalance,0) - " & CDbl(txtTotalPaymentDue.Text) & ") " & _
                                    " where transNo ='" & Replace(Trim(InvNo), "'", "''") & "' "
                            myCommand.CommandText = Sql
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()

                        Else
                            ' This path runs when the credit exceeds the invoice balance. Example:
                            ' with balance 1500 and credit 2000, the memo stays Open with
                            ' amountBalance 500 and its closing fields cleared.
                            Sql = "Update arcreditmemoh set " & _
                                "   `status` = 'Open', " & _
                                "   amountBalance = '" & CDbl(txtTotalPaymentDue.Text) - cBalOld & "', " & _
                                "   dtClosed = null, " & _
                                "   closedByuser = '', " & _
                                "   closedFromModule = ''  " & _
                                " where transNo ='" & Replace(Trim(transNo), "'", "''") & "' "
                            myCommand.CommandText = Sql
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()

                            ' The invoice is paid off with its old balance, not the full credit,
                            ' and the rest stays on the memo as amountBalance. In the example, the
                            ' invoice receives 1500, balance 0 and status Closed.
                            Sql = "Update invoiceh set " & _
                                    "   `status` = 'Closed', " & _
                                    "   amountpaid = (ifnull(amountPaid,0) + " & cBalOld & "), " & _
                                    "   amountBalance = 0 " & _
                                    " where transNo ='" & Replace(Trim(InvNo), "'", "''") & "' "

                            myCommand.CommandText = Sql
                            myCommand.CommandType = CommandType.Text
                            myCommand.ExecuteNonQuery()
                        End If

                    End If

                    ' Commit makes every change above permanent at once. Until this point, any
                    ' failure rolls all of them back.
                    Mytran.Commit()

                    mydataadapter.Dispose()
                    myCommand.Dispose()
                    myConnection.Close()

                    ' The posted number is stored before the reload calls, since PopulateItems
                    ' loads by Session("transNo") when it is non-empty, provided the calls in
                    ' between leave it unchanged.
                    Session("transNo") = (transNo)
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False

                    ' Editing, posting and cancelling controls are turned off because the document
                    ' is now Open.
                    lblStatus.Text = "Open"
                    InitializeSession()
                    ViewData()
                    GetPrintLayout()
                    btnPost.Visible = False
                    btnCancel.Visible = False


                    ' Printing is enabled when the label reads Draft, Closed or Open, as it stands
                    ' after the calls above.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If

                    btnEdit.Enabled = False
                    btnSaveAsDraft.Visible = False
                    btnClose.Visible = False
                    lnkSearchCustomer.Style("display") = "none"

                    ' Rebinds the grid and recomputes totals from the posted lines. With transNo
                    ' set, it also hides the add-item button.
                    PopulateItems()

                    ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    EnableDisableGvList(False)
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False

                Catch ex As Exception
                    ' Rollback runs only while the connection is open. An exception raised after
                    ' Commit, for example in the reload calls, also lands here. The connection is
                    ' closed by then, so the posted data stays and the not-saved message is still
                    ' shown.
                    If myConnection.State = ConnectionState.Open Then Mytran.Rollback()

                    mydataadapter.Dispose()
                    myCommand.Dispose()
                    myConnection.Close()

                    ' Single quotes are removed from the message before display, as with the field
                    ' description in the validation messages.
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If
        End While
    End Sub

End Class
