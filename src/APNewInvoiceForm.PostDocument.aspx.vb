Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Drawing.Imaging
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posts the A/P invoice on the form inside one serializable transaction. It picks a free
    ''' document number and writes the header, either updating the saved draft or inserting a new
    ''' row. It moves lines, downpayments and withholding-tax rows onto that number, draws down the
    ''' applied downpayments, builds the payment schedule and reduces open quantities on source
    ''' sales order or GRPO lines. It then commits, locks the form and reloads its grids. transNo is
    ''' ByRef, so the caller sees the number actually used, which can differ from the one passed in.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)
        Dim mydbHelper As New BasePage(), strSQL As String = "", dtCnt As New DataTable
        Dim AllowedToSave As Boolean = True
        Dim mycon As New MySqlConnection, mycmd As New MySqlCommand, mytrans As MySqlTransaction
        Dim myAdapter As New MySqlDataAdapter, mydataset As New DataSet, intCount As Long = 0
        ' isCommitted lets the Catch below tell a failure before the commit apart from one raised
        ' by the screen refresh after it.
        Dim isCommitted As Boolean = False

        mycon = mydbHelper.GetConnection(Session("dbName"))

        mycon.Open()
        ' Every later statement runs through mycmd, which is bound to this transaction, so a
        ' rollback undoes every write made in this call.
        mytrans = mycon.BeginTransaction(IsolationLevel.Serializable)

        With mycmd
            .Connection = mycon
            .Transaction = mytrans
        End With

        ' Only a draft gets a freshly computed number here. For any other status the number passed
        ' in is kept, and the loop below checks it first.
        If Session("stat") = "Draft" Then
            Dim leadCount As New DataSet
            ' The last six characters of each number in this branch are read as an unsigned
            ' integer and the largest is taken. ifnull yields 0 when the branch has no invoices
            ' yet, so the first number ends in 000001.
            strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
                                " FROM apinvoiceh where brcode='" & Session("brcode") & "'"
            mycmd.CommandText = strSQL
            mycmd.CommandTimeout = 360
            myAdapter = New MySqlDataAdapter(mycmd)
            myAdapter.Fill(leadCount)
            dtCnt = leadCount.Tables(0)

            ' The aggregate returns a single row, and Exit For keeps only the first.
            For Each dr In dtCnt.Rows
                intCount = dr("MaxTrans")
                Exit For
            Next
            ' Example: branch "01" with a highest suffix of 42 gives "AP-01-000043". PadLeft fills
            ' to six digits but does not cut longer values, so a suffix past 999999 yields seven
            ' digits.
            transNo = "AP-" & Session("brcode") & "-" & (intCount + 1).ToString.PadLeft(6, "0")
        End If

        ' The loop keeps drawing the next number until it finds one not present in apinvoiceh,
        ' then runs the save once. The save branch leaves the loop through AllowedToSave = False,
        ' and its error paths leave it through Exit Sub.
        While AllowedToSave = True
            Dim dsCnt As New DataSet
            strSQL = "Select * From apinvoiceh where transNo = @transNo"
            ' Parameters are cleared on each pass, so @transNo always holds the current candidate.
            ' It stays on the command afterwards, and every later statement that names @transNo
            ' relies on it.
            mycmd.Parameters.Clear()
            mycmd.Parameters.AddWithValue("@transNo", Trim(transNo))
            mycmd.CommandText = strSQL
            mycmd.CommandTimeout = 360
            myAdapter = New MySqlDataAdapter(mycmd)
            myAdapter.Fill(dsCnt)
            dtCnt = dsCnt.Tables(0)

            ' A header with this number already exists, so the next number is recomputed from the
            ' branch maximum and the loop tests it again.
            If dtCnt.Rows.Count > 0 Then
                AllowedToSave = True
                Dim leadCount As New DataSet
                strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
                                    " FROM apinvoiceh where brcode='" & Session("brcode") & "'"
                mycmd.CommandText = strSQL
                mycmd.CommandTimeout = 360
                myAdapter = New MySqlDataAdapter(mycmd)
                myAdapter.Fill(leadCount)
                dtCnt = leadCount.Tables(0)

                For Each dr In dtCnt.Rows
                    intCount = dr("MaxTrans")
                    Exit For
                Next

                transNo = "AP-" & Session("brcode") & "-" & (intCount + 1).ToString.PadLeft(6, "0")
            Else
                ' This is set before the Try, so the loop ends after this attempt even when the
                ' save fails.
                AllowedToSave = False
                Try
                    ' These parameters stay on mycmd for the rest of the call and later statements
                    ' reuse them. For example, the schedule lookups use @paymentTerms and the
                    ' schedule inserts use @vendorCode.
                    mycmd.Parameters.AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                    mycmd.Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                    mycmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                    mycmd.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                    mycmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    mycmd.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                    mycmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)

                    ' A draft that was already saved has a header row keyed by draftNo, and that
                    ' row is updated in place. Otherwise a new header is inserted, and the rows
                    ' held under an empty number are claimed.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then
                        mycmd.Parameters.AddWithValue("@draftNo", Session("transNo"))
                        Dim strItems As String = ""
                        ' Each row of the returned table describes one user-defined header field.
                        ' Its aliasID names both the column U_aliasID and the control txtU_ or
                        ' cboU_ inside pnlUDF, and dataType with validationType decide how the
                        ' value is read. A combination not matched below adds no assignment, so
                        ' that column is left unchanged by the update.
                        Dim udfLineTable As DataTable = CustomFields(g_TableName)
                        For Each dr In udfLineTable.Rows
                            Select Case dr("dataType")
                                ' Text fields build "U_x = @U_x," fragments and pass the value as
                                ' a parameter. The trailing comma is needed because the fragment
                                ' is spliced in just before the wtaxamount assignment. For an
                                ' aliasID of "Ref" the fragment is "U_Ref = @U_Ref,".
                                Case "A", "T"
                                    Select Case dr("validationType")
                                        Case "N"
                                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & dr("aliasID"))
                                            If Trim(strItems) = "" Then
                                                strItems = "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                            Else
                                                strItems = strItems & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                            End If
                                            ' The text is trimmed, so a blank box is stored as an
                                            ' empty string rather than NULL.
                                            mycmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txt.Text))
                                        Case "V"
                                            Dim ddl As DropDownList = pnlUDF.FindControl("cboU_" & dr("aliasID"))
                                            If Trim(strItems) = "" Then
                                                strItems = "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                            Else
                                                strItems = strItems & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                            End If
                                            mycmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(ddl.SelectedValue))
                                    End Select
                                ' Date fields bind NULL when the box is blank, and otherwise the
                                ' CDate value formatted as "yyyy-MM-dd HH:mm:ss". Text that CDate
                                ' cannot parse throws, and the Catch below rolls back.
                                Case "D"
                                    Dim txtDate As TextBox = pnlUDF.FindControl("txtU_" & dr("aliasID"))
                                    strItems = strItems & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                    mycmd.Parameters.AddWithValue("@U_" & dr("aliasID"), If(Trim(txtDate.Text) = "", CObj(DBNull.Value), Format(CDate(txtDate.Text), "yyyy-MM-dd HH:mm:ss")))
                                ' Numeric fields are checked with IsNumeric and written as a
                                ' quoted literal of the CDbl value instead of a parameter. A blank
                                ' box is not numeric, so an empty numeric field also stops the
                                ' post.
                                Case "N"
                                    Select Case dr("validationType")
                                        Case "N"
                                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & dr("aliasID"))
                                            If IsNumeric(txt.Text) Then
                                                If Trim(strItems) = "" Then
                                                    strItems = "U_" & dr("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                                Else
                                                    strItems = strItems & "U_" & dr("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                                End If
                                            Else
                                                ' Only lookups have run in this pass, so the
                                                ' rollback discards nothing written; it ends the
                                                ' transaction before the connection is closed and
                                                ' the method returns without posting. Apostrophes
                                                ' are removed from the field description before it
                                                ' goes into the message.
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                                mytrans.Rollback()
                                                myAdapter.Dispose()
                                                mycmd.Dispose()
                                                mycon.Close()
                                                Exit Sub
                                            End If
                                        Case "V"
                                            Dim ddl As DropDownList = pnlUDF.FindControl("cboU_" & dr("aliasID"))
                                            ' This applies the same check to a numeric field
                                            ' chosen from a drop-down. Its fragment ends with ",
                                            ' ", and the extra space does not change the SQL.
                                            If IsNumeric(ddl.SelectedValue) Then
                                                If Trim(strItems) = "" Then
                                                    strItems = "U_" & dr("aliasID") & " = '" & CDbl(ddl.SelectedValue) & "', "
                                                Else
                                                    strItems = strItems & "U_" & dr("aliasID") & " = '" & CDbl(ddl.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                                mytrans.Rollback()
                                                myAdapter.Dispose()
                                                mycmd.Dispose()
                                                mycon.Close()
                                                Exit Sub
                                            End If
                                    End Select
                            End Select
                        Next

                        ' The draft row becomes an Open A/P invoice under the new number.
                        ' amountPaid starts at 0 and amountBalance equals totalPaymentDue. CDate
                        ' and CDbl on the form's boxes throw on invalid text, which lands in the
                        ' Catch and rolls back everything.
                        strSQL = "Update apinvoiceh " & _
                                        "set    transNo = @transNo, " & _
                                        "   brcode = '" & Session("brcode") & "', " & _
                                        "   status = 'Open', " & _
                                        "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                        "   invType = 'A/P Invoice', " & _
                                        "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                        "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                        "   Vendorcode = @vendorCode, " & _
                                        "   VendorRefNo = @vendorRefNo, " & _
                                        "   remarks = @remarks, " & _
                                        "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                        "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                        "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                                        "   tax = '" & CDbl(txtTax.Text) & "', " & _
                                        "" & strItems & "" & _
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
                                        "   lastmodifiedByUser = '" & Session("usercd") & "'  " & _
                                        "Where draftNo = @draftNo "
                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()

                        'ITEM DETAILS
                        strSQL = "Update apinvoicel " & _
                                    "set    transno=@transNo, " & _
                                    "   openqty=qty " & _
                                    "Where transNo = @draftNo "
                        ' Lines saved under the draft number move to the posted number. openqty is
                        ' reset to the full qty so later documents can draw on the whole quantity.
                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()

                        strSQL = "Update apinvoiceDP " & _
                                    "set    invtransno=@transNo " & _
                                    "Where invtransno = @draftNo "
                        ' Downpayment applications recorded against the draft move to the posted
                        ' number, so the read-back further down finds them.
                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()

                        ' Withholding-tax rows move too, but only those added by the current user.
                        strSQL = "Update apInvoiceWTax " & _
                                 "set    transNo = @transNo " & _
                                 "Where transNo = @draftNo " & _
                                 "    and addedByUser = '" & Session("usercd") & "' "

                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()
                    Else
                        ' strItems collects a column name for every field row. strItemValues
                        ' collects a parameter or an inlined number only for the type combinations
                        ' handled below. Both keep trailing commas because they are spliced in
                        ' just before wtaxamount and its value.
                        Dim strItems As String = ""
                        Dim strItemValues As String = ""
                        Dim udfLineTable As DataTable = CustomFields(g_TableName)
                        For Each dr In udfLineTable.Rows
                            If Trim(strItems) = "" Then
                                strItems = "U_" & dr("aliasID") & ","
                            Else
                                strItems = strItems & "U_" & dr("aliasID") & ","
                            End If

                            Select Case dr("dataType")
                                Case "A", "T"
                                    Select Case dr("validationType")
                                        Case "N"
                                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & dr("aliasID"))
                                            If Trim(strItemValues) = "" Then
                                                strItemValues = "@U_" & dr("aliasID") & ","
                                            Else
                                                strItemValues = strItemValues & _
                                                                "@U_" & dr("aliasID") & ","
                                            End If
                                            mycmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txt.Text))
                                        Case "V"
                                            Dim ddl As DropDownList = pnlUDF.FindControl("cboU_" & dr("aliasID"))
                                            If Trim(strItemValues) = "" Then
                                                strItemValues = "@U_" & dr("aliasID") & ","
                                            Else
                                                strItemValues = strItemValues & _
                                                                "@U_" & dr("aliasID") & ","
                                            End If
                                            mycmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(ddl.SelectedValue))
                                    End Select
                                ' Date fields follow the same rule as in the draft update: a blank
                                ' box becomes NULL, and anything else is parsed and formatted.
                                Case "D"
                                    Dim txtDate As TextBox = pnlUDF.FindControl("txtU_" & dr("aliasID"))
                                    strItemValues = strItemValues & "@U_" & dr("aliasID") & ","
                                    mycmd.Parameters.AddWithValue("@U_" & dr("aliasID"), If(Trim(txtDate.Text) = "", CObj(DBNull.Value), Format(CDate(txtDate.Text), "yyyy-MM-dd HH:mm:ss")))
                                ' Numeric values are inlined as quoted literals. Non-numeric or
                                ' blank input aborts the post before any statement has written a
                                ' row.
                                Case "N"
                                    Select Case dr("validationType")
                                        Case "N"
                                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & dr("aliasID"))
                                            If IsNumeric(txt.Text) Then
                                                If Trim(strItemValues) = "" Then
                                                    strItemValues = "'" & CDbl(txt.Text) & "',"
                                                Else
                                                    strItemValues = strItemValues & _
                                                                    "'" & CDbl(txt.Text) & "',"
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                                mytrans.Rollback()
                                                myAdapter.Dispose()
                                                mycmd.Dispose()
                                                mycon.Close()
                                                Exit Sub
                                            End If
                                        Case "V"
                                            Dim ddl As DropDownList = pnlUDF.FindControl("cboU_" & dr("aliasID"))
                                            If IsNumeric(ddl.SelectedValue) Then
                                                If Trim(strItemValues) = "" Then
                                                    strItemValues = "'" & CDbl(ddl.SelectedValue) & "', "
                                                Else
                                                    strItemValues = strItemValues & _
                                                                    "'" & CDbl(ddl.SelectedValue) & "', "
                                                End If
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                                mytrans.Rollback()
                                                myAdapter.Dispose()
                                                mycmd.Dispose()
                                                mycon.Close()
                                                Exit Sub
                                            End If
                                    End Select
                            End Select
                        Next

                        ' The new header gets status Open, type 'A/P Invoice', amountPaid 0 and
                        ' amountBalance equal to totalPaymentDue. dtAdded comes from the database
                        ' clock and addedByuser from the session user.
                        strSQL = "Insert Into apinvoiceh ( " & _
                                       "transno, " & _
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
                                       "" & strItems & "" & _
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
                                       " ) " & _
                                       " Values " & _
                                       " ( " & _
                                       "  @transNo, " & _
                                       "  '" & Session("brcode") & "', " & _
                                       "  'Open', " & _
                                       "  '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                       "  'A/P Invoice', " & _
                                       "  '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                       "  '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                       "  @vendorCode, " & _
                                       "  @vendorRefNo, " & _
                                       "  @remarks, " & _
                                       "  '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                       "  '" & CDbl(txtDiscount.Text) & "', " & _
                                       "  '" & CDbl(txtDownPayment.Text) & "', " & _
                                       "  '" & CDbl(txtTax.Text) & "', " & _
                                       "  " & strItemValues & "" & _
                                       "  '" & CDbl(txtWtaxAmount.Text) & "', " & _
                                       "  '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                       "  @salesPerson, " & _
                                       "  @paymentTerms, " & _
                                       "  '0', " & _
                                       "  '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                       "  @docType, " & _
                                       "  @currencyCode, " & _
                                       "  '" & CDbl(txtExchangeRate.Text) & "', " & _
                                       "  now(), " & _
                                       "  '" & Session("usercd") & "' " & _
                                       " ) "
                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()

                        'ITEM DETAILS
                        strSQL = "Update apinvoicel " & _
                                    "set    transno=@transNo, " & _
                                    "   openqty=qty " & _
                                    "where transno='" & "" & "' " & _
                                    "       and brcode='" & Session("brcode") & "'" & _
                                    "       and usercd='" & Session("usercd") & "'"
                        ' Lines entered before the first save are held with an empty transno,
                        ' scoped by branch and user. This claims all of them for the new number
                        ' and opens their full qty. Lines that another user keyed in the same
                        ' branch are left alone.
                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()

                        strSQL = "Update apinvoiceDP " & _
                           "set    invtransno=@transNo " & _
                           "where invtransno='" & "" & "' " & _
                           "       and addedByUser ='" & Session("usercd") & "'"
                        ' Downpayment applications not yet tied to an invoice (empty invtransno)
                        ' and added by this user are attached to the new invoice.
                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()

                        strSQL = "Update apInvoiceWTax " & _
                                 "set    transNo = @transNo " & _
                                 "Where transNo = '" & "" & "' " & _
                                 "    and addedByUser = '" & Session("usercd") & "' "

                        ' The same applies to withholding-tax rows with an empty transNo added by
                        ' this user.
                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()
                    End If

                    'AP DOWNPAYMENT FOR APPLICATION
                    Dim dtAP As New DataTable, dsAP As New DataSet
                    ' This reads back every downpayment application now linked to the posted
                    ' number, whichever branch above linked it.
                    strSQL = "SELECT dpTransNo,        appliedDP from apinvoiceDP Where invTransNo = @transNo"
                    mycmd.CommandText = strSQL
                    mycmd.CommandTimeout = 360
                    myAdapter = New MySqlDataAdapter(mycmd)
                    myAdapter.Fill(dsAP)
                    dtAP = dsAP.Tables(0)

                    ' MySQL evaluates single-table SET assignments left to right, so the CASE sees
                    ' remainingDP after the subtraction. Example: remainingDP 1000 with 1000
                    ' applied and amountBalance 0 leaves remainingDP 0 and status Closed; with 400
                    ' applied it leaves 600 and status Open. A NULL remainingDP is treated as 0.
                    For Each dr In dtAP.Rows
                        strSQL = "Update apdownpaymentinvoiceh " & _
                                 "set    remainingDP = (ifnull(remainingDP,0) - " & CDbl(dr("appliedDP")) & "), " & _
                                 "   `status` = (Case when remainingDP=0 and amountBalance=0 then 'Closed' else 'Open' end) " & _
                                 "Where transNo = '" & dr("dpTransNo") & "'"
                        mycmd.CommandText = strSQL
                        mycmd.CommandType = CommandType.Text
                        mycmd.ExecuteNonQuery()
                    Next

                    'SCHEDULE
                    Dim dtPayterms As New DataTable
                    ' @paymentTerms is still bound from the header step. If no term row matches,
                    ' for example when the term is blank, no schedule rows are written.
                    strSQL = " Select DueDateBasedOn, " & _
                            "        StartMonths, " & _
                            "        StartDays, " & _
                            "        NoOfInstallments " & _
                            " From paymentterms " & _
                            "  where paymentTypeCode = @paymentTerms "
                    mycmd.CommandText = strSQL
                    mycmd.CommandTimeout = 360
                    myAdapter = New MySqlDataAdapter(mycmd)
                    ' mydataset is filled only here, so Tables(0) holds just the term rows.
                    myAdapter.Fill(mydataset)
                    dtPayterms = mydataset.Tables(0)

                    For Each drPay In dtPayterms.Rows
                        ' More than one installment writes one row per installment. A count of
                        ' one, zero or less falls to the Else branch and writes a single row.
                        If drPay("NoOfInstallments") > 1 Then
                            Dim myduedate As Date
                            ' The base date is the posting date for "Posting Date" and today for
                            ' "System Date". Any other text uses the document date.
                            Select Case Trim(drPay("DueDateBasedOn"))
                                Case "Posting Date"
                                    myduedate = CDate(txtTransDate.Text)
                                Case "System Date"
                                    myduedate = Date.Today
                                Case Else
                                    myduedate = CDate(txtDocumentDate.Text)
                            End Select

                            ' Positive month and day offsets are added, months first, which can
                            ' give a different day near month ends than adding days first. Zero or
                            ' negative offsets are ignored.
                            If CInt(drPay("StartMonths")) > 0 Then
                                myduedate = DateAdd(DateInterval.Month, CDbl(drPay("StartMonths")), myduedate)
                            End If

                            If CInt(drPay("StartDays")) > 0 Then
                                myduedate = DateAdd(DateInterval.Day, CDbl(drPay("StartDays")), myduedate)
                            End If

                            ' Installments are numbered from 1, and i also selects the schedule
                            ' row whose months value equals it.
                            For i = 1 To CInt(drPay("NoOfInstallments"))
                                Dim dtSched As New DataTable, dsSched As New DataSet
                                Dim pcent As Double = 0

                                strSQL = " Select ifnull(percentage,0) as pcent " & _
                                         " From paymenttermsschedule " & _
                                         "  where paymentTermsCode = @paymentTerms " & _
                                         "        and months = '" & i & "'"
                                mycmd.CommandText = strSQL
                                mycmd.CommandTimeout = 360
                                myAdapter = New MySqlDataAdapter(mycmd)
                                myAdapter.Fill(dsSched)
                                dtSched = dsSched.Tables(0)

                                ' A missing schedule row leaves pcent at 0, so that installment is
                                ' written with an amount of 0. If several rows match, the last one
                                ' wins.
                                For Each drSched In dtSched.Rows
                                    pcent = drSched("pcent")
                                Next

                                ' The due date is the installment's start plus one month, minus
                                ' one day. A start on the 10th falls due on the 9th of the next
                                ' month.
                                Dim newDocDate As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, myduedate))
                                ' Example: a total of 10,000 with 25 percent gives 2,500. The
                                ' amount is not rounded, and the installments add up to the total
                                ' only when the term's percentages sum to 100.
                                Dim docamt As Double = CDbl(txtTotalPaymentDue.Text) * (pcent / 100)

                                ' For installments, transDate holds the installment's start date
                                ' and duedate the end date computed above. sched reads like "2 of
                                ' 3".
                                strSQL = "Insert Into apinvoiceschedule ( " & _
                                           " invType, " & _
                                           " brcode, " & _
                                           " transNo, " & _
                                           " transDate, " & _
                                           " Vendorcode, " & _
                                           " sched, " & _
                                           " duedate, " & _
                                           " amountDue, " & _
                                           " amountPaid, " & _
                                           " amountBalance, " & _
                                           " dtAdded, " & _
                                           " addedByUser " & _
                                           " ) " & _
                                           " Values " & _
                                           " ( " & _
                                           "  'A/P Invoice', " & _
                                           "  '" & Session("brcode") & "', " & _
                                           "  @transNo, " & _
                                           "  '" & Format(myduedate, "yyyy-MM-dd") & "', " & _
                                           "  @vendorCode, " & _
                                           "  '" & i & " of " & CInt(drPay("NoOfInstallments")) & "', " & _
                                           "  '" & Format(newDocDate, "yyyy-MM-dd") & "', " & _
                                           "  '" & docamt & "', " & _
                                           "  '0', " & _
                                           "  '" & docamt & "', " & _
                                           "  now(), " & _
                                           "  '" & Session("usercd") & "' " & _
                                           " ) "
                                mycmd.CommandText = strSQL
                                mycmd.CommandType = CommandType.Text
                                mycmd.ExecuteNonQuery()

                                ' Each following installment starts one month after the previous
                                ' one.
                                myduedate = DateAdd(DateInterval.Month, 1, myduedate)

                            Next
                        Else
                            ' The single row carries the whole totalPaymentDue. Its transDate is
                            ' the posting date, and its duedate is the offset base date with no
                            ' month-end adjustment.
                            Dim myduedate As Date
                            Select Case Trim(drPay("DueDateBasedOn"))
                                Case "Posting Date"
                                    myduedate = CDate(txtTransDate.Text)
                                Case "System Date"
                                    myduedate = Date.Today
                                Case Else
                                    myduedate = CDate(txtDocumentDate.Text)
                            End Select

                            If CInt(drPay("StartMonths")) > 0 Then
                                myduedate = DateAdd(DateInterval.Month, CDbl(drPay("StartMonths")), myduedate)
                            End If

                            If CInt(drPay("StartDays")) > 0 Then
                                myduedate = DateAdd(DateInterval.Day, CDbl(drPay("StartDays")), myduedate)
                            End If

                            strSQL = "Insert Into apinvoiceschedule ( " & _
                                       " invType, " & _
                                       " brcode, " & _
                                       " transNo, " & _
                                       " transDate, " & _
                                       " Vendorcode, " & _
                                       " sched, " & _
                                       " duedate, " & _
                                       " amountDue, " & _
                                       " amountPaid, " & _
                                       " amountBalance, " & _
                                       " dtAdded, " & _
                                       " addedByUser " & _
                                       " ) " & _
                                       " Values " & _
                                       " ( " & _
                                       "  'A/P Invoice', " & _
                                       "  '" & Session("brcode") & "', " & _
                                       "  @transNo, " & _
                                       "  '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                       "  @vendorCode, " & _
                                       "  '1 of 1', " & _
                                       "  '" & Format(myduedate, "yyyy-MM-dd") & "', " & _
                                       "  '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                       "  '0', " & _
                                       "  '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                       "  now(), " & _
                                       "  '" & Session("usercd") & "' " & _
                                       " ) "
                            mycmd.CommandText = strSQL
                            mycmd.CommandType = CommandType.Text
                            mycmd.ExecuteNonQuery()

                        End If
                    Next

                    ' This reads the invoice lines now under the posted number. ifnull gives lines
                    ' without a source basedfrom '' and basedLineID '0', so they match neither
                    ' branch below and touch no other document.
                    Dim dtPOItems As New DataTable, dsPOItems As New DataSet
                    Dim dtBP As New DataTable
                    strSQL = " select qty, unitprice, wrhse, " & _
                    "        t.serno, " & _
                    "        ifnull(t.basedLineID,'0') as basedLineID, " & _
                    "        ifnull(t.basedfrom,'') as basedfrom, " & _
                    "        ifnull(t.basedtransno,'') as basedtransno, " & _
                    "        t.itemcd " & _
                    " from apinvoicel t " & _
                    " where transno=@transNo "

                    mycmd.CommandText = strSQL
                    mycmd.CommandTimeout = 360
                    myAdapter = New MySqlDataAdapter(mycmd)
                    myAdapter.Fill(dsPOItems)
                    dtPOItems = dsPOItems.Tables(0)

                    'sales order
                    For Each dr In dtPOItems.Rows
                        ' A line copied from a sales order reduces that order line's openQty by
                        ' the invoiced qty. The second statement clamps a negative result to 0, so
                        ' 10 open with 12 invoiced becomes 0 rather than -2.
                        If dr("basedFrom") = "SO" Then
                            strSQL = "Update salesOrderl " & _
                                    "set    openQty = (openQty - " & CDbl(dr("qty")) & ") " & _
                                    " where solID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                    "    and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'"
                            mycmd.CommandText = strSQL
                            mycmd.CommandType = CommandType.Text
                            mycmd.ExecuteNonQuery()

                            strSQL = "Update salesOrderl " & _
                                    "set    openQty = 0 " & _
                                    " where solID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                    "    and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "' " & _
                                    "   and openQty < 0 "
                            mycmd.CommandText = strSQL
                            mycmd.CommandType = CommandType.Text
                            mycmd.ExecuteNonQuery()

                            ' The order header closes when the open quantity summed over its lines
                            ' with qty >= 0 is 0, or when no such line exists; otherwise it stays
                            ' Open. Assignments run left to right, so the dtClosed, closedByuser
                            ' and closedFromModule tests see the new status and are stamped only
                            ' when it became Closed. Headers already Closed are skipped.
                            strSQL = "Update salesOrderh " & _
                                    "set    `status` = (Case ifnull((Select sum(openQty) " & _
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
                            mycmd.CommandText = strSQL
                            mycmd.CommandType = CommandType.Text
                            mycmd.ExecuteNonQuery()

                        ElseIf dr("basedFrom") = "GRPO" Then
                            ' Lines based on a GRPO follow the same three steps on grpol and
                            ' grpoh, keyed by grpolID.
                            strSQL = "Update grpol " & _
                                    "set    openQty = (openQty - " & CDbl(dr("qty")) & ") " & _
                                    " where grpolID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                    "    and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'"
                            mycmd.CommandText = strSQL
                            mycmd.CommandType = CommandType.Text
                            mycmd.ExecuteNonQuery()

                            strSQL = "Update grpol " & _
                                    "set    openQty = 0 " & _
                                    " where grpolID='" & Replace(Trim(dr("basedLineID")), "'", "''") & "' " & _
                                    "    and transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "' " & _
                                    "   and openQty < 0 "
                            mycmd.CommandText = strSQL
                            mycmd.CommandType = CommandType.Text
                            mycmd.ExecuteNonQuery()

                            ' Closure works as for sales orders, but the header records 'ar
                            ' invoice' as closedFromModule.
                            strSQL = "Update grpoh " & _
                                    "set    `status` = (Case ifnull((Select sum(openQty) " & _
                                    "                           From grpol " & _
                                    "                            Where  qty >= 0 and TransNo = '" & Replace(Trim(dr("basedTransNo")), "'", "''") & "'),0) " & _
                                    "                   When 0 then 'Closed' " & _
                                    "                   Else 'Open' " & _
                                    "              End), " & _
                                    "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                    "   closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                                    "   closedFromModule = if(`status` = 'Closed', 'ar invoice', closedFromModule) " & _
                                    " where transNo ='" & Replace(Trim(dr("basedTransNo")), "'", "''") & "' " & _
                                    "   and `status` <> 'Closed' "
                            mycmd.CommandText = strSQL
                            mycmd.CommandType = CommandType.Text
                            mycmd.ExecuteNonQuery()

                        End If
                    Next

                    ' After the commit every write above is permanent. isCommitted keeps the Catch
                    ' from calling Rollback if any later screen step throws.
                    mytrans.Commit()
                    isCommitted = True
                    myAdapter.Dispose()
                    mycmd.Dispose()
                    mycon.Close()

                    Session("transNo") = transNo

                    ' From here the posted invoice is shown read-only: fields, dates, posting,
                    ' editing, draft, close and vendor search are disabled or hidden.
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    InitializeSession()
                    ViewData()
                    GetPrintLayout()
                    btnPost.Visible = False
                    btnCancel.Visible = False

                    ' This applies the same print rule as DisableButtons: printing is enabled only
                    ' for Draft, Closed or Open.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If

                    btnEdit.Enabled = False
                    btnSaveAsDraft.Visible = False
                    btnClose.Visible = False
                    lnkSearchVendor.Style("display") = "none"

                    ' The item, schedule and downpayment grids are reloaded so they show the rows
                    ' written in this transaction.
                    PopulateItems(Nothing)
                    PopulateSchedule()
                    PopulateDP()

                    ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    EnableDisableGvList(False)
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                Catch ex As Exception
                    ' Only a transaction that was not committed is rolled back. If the error came
                    ' after the commit, the data stays and the popup is titled "Saved!" even
                    ' though its message reports the error.
                    If Not isCommitted Then
                        mytrans.Rollback()
                    End If
                    myAdapter.Dispose()
                    mycmd.Dispose()
                    mycon.Close()

                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), If(isCommitted, "Saved!", "Not Saved!"))
                    Exit Sub
                End Try
            End If
        End While
    End Sub

End Class
