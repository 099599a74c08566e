' Posts an A/P down-payment invoice from the page fields in one serializable MySQL transaction. It
' first settles a unique transaction number, then writes the header, the payment schedule and the
' line links, and reduces open quantities on the goods receipts the lines are based on.
' btnPost_Click runs only after ValidateFields passes, and it reads the branch, user and database
' name from Session. One command object carries the transaction and its named parameters through
' every statement, so parameters set at the top of the loop are still there for later queries. On
' success it commits and switches the page to its posted state; on failure it rolls back and
' either shows a popup or rethrows.
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Math
Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        ' BasePage is used only to get the connection for the database named in Session("dbName").
        Dim objCon As New BasePage
        ' Nothing is opened or written unless ValidateFields returns True.
        If ValidateFields() = True Then
            Dim strSQL As String = ""
            Dim Dt As New DataTable
            ' needRefresh keeps the loop running while the number in txtTransNo belongs to an
            ' existing header. It becomes False once a free number is found and posting starts.
            Dim needRefresh As Boolean = True
            Dim Con As New MySqlConnection
            Dim cmd As New MySqlCommand
            Dim Trans As MySqlTransaction
            Dim msda As New MySqlDataAdapter
            Dim mds As New DataSet
            ' Holds the highest numeric suffix found for this branch; the next number is this
            ' value plus one.
            Dim transCode As Long = 0
            Con = objCon.GetConnection(Session("dbName"))
            Con.Open()
            ' The duplicate check, the number lookup and all writes share this one transaction, so
            ' a failure anywhere rolls back every insert and update made here.
            Trans = Con.BeginTransaction(IsolationLevel.Serializable)

            ' Every statement below reuses this command, so it must stay bound to the open
            ' transaction.
            With cmd
                .Connection = Con
                .Transaction = Trans
            End With

            ' Catches failures outside the inner posting block, such as during the number lookup.
            ' It rolls back, closes the connection and rethrows to the caller.
            Try
            ' After a renumber the loop tests the new number again. It exits after one posting
            ' attempt, whether that attempt succeeds or fails, because needRefresh is False by
            ' then.
            While needRefresh = True
                Dim ds As New DataSet
                ' Parameters are cleared on each pass because AddWithValue would otherwise add a
                ' second parameter with the same name. All six are set here although this query
                ' uses only @transNo, because the later insert and terms queries reuse them.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                cmd.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                cmd.Parameters.AddWithValue("@terms", cboPaymentTerms.SelectedValue)
                cmd.Parameters.AddWithValue("@vendorCode", Trim(txtCustomerCode.Text))
                cmd.Parameters.AddWithValue("@vendorRefNo", Trim(txtCustomerRefNo.Text))
                cmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                strSQL = "Select * From apdownpaymentinvoiceh where transNo = @transNo"
                cmd.CommandText = strSQL
                cmd.CommandTimeout = 360
                msda = New MySqlDataAdapter(cmd)
                msda.Fill(ds)
                Dt = ds.Tables(0)
                ' A header already has this number, so a new one is built from the branch's
                ' highest suffix.
                If Dt.Rows.Count > 0 Then
                    needRefresh = True
                    Dim da As New DataSet
                    ' Reads the last six characters of each header number in this branch as an
                    ' unsigned integer. With no headers, ifnull yields 0, so the first number ends
                    ' in 000001.
                    strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM apdownpaymentinvoiceh where brcode='" & Session("brcode") & "'"
                    cmd.CommandText = strSQL
                    cmd.CommandTimeout = 360
                    msda = New MySqlDataAdapter(cmd)
                    msda.Fill(da)
                    Dt = da.Tables(0)
                    ' The aggregate returns a single row, and only its first row is read.
                    For Each row As DataRow In Dt.Rows
                        transCode = row("MaxTrans")
                        Exit For
                    Next
                    ' Example: branch "B1" with highest suffix 41 gives "APDP-B1-000042". The
                    ' suffix is padded with zeros to six digits.
                    txtTransNo.Text = "APDP-" & Session("brcode") & "-" & (transCode + 1).ToString().PadLeft(6, Convert.ToChar("0"))
                Else
                    ' The number is free, so the loop ends after this posting attempt.
                    needRefresh = False

                    ' Failures from here on go to the inner catch, which rolls back and shows a
                    ' message instead of rethrowing.
                    Try


                        ' The header starts with status Open, amountPaid 0 and amountBalance equal
                        ' to the full total due. totalBeforeDiscount is also filled from
                        ' txtTotalPaymentDue. Currency is fixed at PHP with rate 1, and dpm takes
                        ' the down-payment percent. Dates go through CDate and are written as
                        ' yyyy-MM-dd. A text box that does not parse throws, and the inner catch
                        ' handles it.
                        strSQL = "Insert Into apdownpaymentinvoiceh ( " & _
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
                         " addedByuser " & _
                         " ) Values ( " & _
                         " @transNo, " & _
                         " '" & Session("brcode") & "', " & _
                         " 'Open', " & _
                         " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                         " 'Invoice', " & _
                         " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                         " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                         " @vendorCode, " & _
                         " @vendorRefNo, " & _
                         " @remarks, " & _
                         " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                         " '" & CDbl(txtDiscount.Text) & "', " & _
                         " '" & CDbl(txtDownPayment.Text) & "', " & _
                         " '" & CDbl(txtTax.Text) & "', " & _
                         " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                         " @salesPerson, " & _
                         " @terms, " & _
                         " '0', " & _
                         " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                         " 'Item', " & _
                         " 'PHP', " & _
                         " '1', " & _
                         " '" & CDbl(txtDownPaymentPercent.Text) & "', " & _
                         " '" & CDbl(txtWtaxAmount.Text) & "', " & _
                         " now(), " & _
                         " '" & Session("usercd") & "' " & _
                         " ) "


                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                        Dim ls As New DataTable
                        ' Reads the due-date rules for the chosen payment terms. If no row matches
                        ' @terms, the loop below runs zero times and no schedule rows are written.
                        strSQL = " Select DueDateBasedOn, " & _
                                "        StartMonths, " & _
                                "        StartDays, " & _
                                "        NoOfInstallments " & _
                                " From paymentterms  " & _
                                " where paymentTypeCode = @terms "
                        cmd.CommandText = strSQL
                        cmd.CommandTimeout = 360
                        msda = New MySqlDataAdapter(cmd)
                        msda.Fill(mds)
                        ls = mds.Tables(0)

                        For Each row As DataRow In ls.Rows

                            ' More than one installment builds a monthly schedule from
                            ' paymenttermsschedule percentages. One installment or fewer writes a
                            ' single row for the whole amount.
                            If row("NoOfInstallments") > 1 Then


                                Dim basedDate As Date
                                ' "Posting Date" starts from the transaction date, "System Date"
                                ' from today. Any other value starts from the document date.
                                Select Case Trim(row("DueDateBasedOn"))
                                    Case "Posting Date"
                                        basedDate = txtTransDate.Text

                                    Case "System Date"
                                        basedDate = Date.Today
                                    Case Else
                                        basedDate = txtDocumentDate.Text
                                End Select
                                ' Offsets are added only when positive, months first and then
                                ' days. Example: a Posting Date of 10 March with StartMonths 1 and
                                ' StartDays 0 gives a base of 10 April.
                                If CInt(row("StartMonths")) > 0 Then basedDate = DateAdd(DateInterval.Month, row("StartMonths"), basedDate)
                                If CInt(row("StartDays")) > 0 Then basedDate = DateAdd(DateInterval.Day, row("StartDays"), basedDate)


                                'If Scheme is Table and No Of Installments is more than 1
                                For i As Integer = 1 To row("NoOfInstallments")

                                    Dim lt As New DataTable
                                    Dim ls1 As New DataSet
                                    Dim TermsPercent As Double = 0

                                    ' The percentage for installment i is found by matching the
                                    ' months column to i.
                                    strSQL = " Select ifnull(percentage,0) as pcent " & _
                                            " From paymenttermsschedule  " & _
                                            " where paymentTermsCode = @terms" & _
                                            "        and months = '" & i & "'"


                                    cmd.CommandText = strSQL
                                    cmd.CommandTimeout = 360
                                    msda = New MySqlDataAdapter(cmd)
                                    msda.Fill(ls1)
                                    lt = ls1.Tables(0)
                                    ' If several rows match, the last one read wins. If none
                                    ' match, TermsPercent stays 0 and the installment is written
                                    ' with a zero amount.
                                    For Each subrow As DataRow In lt.Rows
                                        TermsPercent = subrow("pcent")
                                    Next

                                    ' The due date is one month after the installment's base date,
                                    ' less one day. Example: a base of 10 April gives 9 May. A
                                    ' base of 31 January gives 28 February, because DateAdd stops
                                    ' at the month's last day, and less one day that is 27
                                    ' February in a 28-day February.
                                    Dim dueDate As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, basedDate))
                                    ' Example: a total due of 10000 at 25 percent gives 2500 for
                                    ' this installment. The amounts add up to the total only if
                                    ' the schedule percentages add up to 100.
                                    Dim rowAmount As Double = CDbl(txtTotalPaymentDue.Text) * (TermsPercent / 100)

                                    ' Each installment row stores its base date in transDate and a
                                    ' label such as "2 of 3". Its balance equals its amount, with
                                    ' nothing paid.
                                    strSQL = "Insert Into apdownpaymentinvoiceSchedule ( " & _
                                         "invType, " & _
                                         " brcode, " & _
                                         " transNo, " & _
                                         " transDate, " & _
                                         " vendorCode, " & _
                                         " sched, " & _
                                         " duedate, " & _
                                         " amountDue, " & _
                                         " amountPaid, " & _
                                         " amountBalance, " & _
                                         " dtAdded, " & _
                                         " addedByUser " & _
                                         " ) Values ( " & _
                                         " 'A/P Downpayment Invoice', " & _
                                         " '" & Session("brcode") & "', " & _
                                         " @transNo, " & _
                                         " '" & Format(basedDate, "yyyy-MM-dd") & "', " & _
                                         " @vendorCode, " & _
                                         " '" & i & " of " & CInt(row("NoOfInstallments")) & "', " & _
                                         " '" & Format(dueDate, "yyyy-MM-dd") & "', " & _
                                         " '" & rowAmount & "', " & _
                                         " '0', " & _
                                         " '" & rowAmount & "', " & _
                                         " now(), " & _
                                         " '" & Session("usercd") & "' " & _
                                         " ) "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()

                                    ' The next installment starts one month later. With three
                                    ' installments from 10 April, the bases are 10 April, 10 May
                                    ' and 10 June, and the due dates are 9 May, 9 June and 9 July.
                                    ' A base pulled back to a month end, such as 28 February from
                                    ' 31 January, carries that day forward.
                                    basedDate = DateAdd(DateInterval.Month, 1, basedDate)


                                Next
                            Else
                                'IF SCHEME IS NORMAL AND NO OF INSTALLMENT IS ONLY 1
                                Dim dueDate As Date

                                ' Uses the same base-date rule as the multi-installment branch,
                                ' but the result is itself the due date, with no
                                ' month-minus-one-day step.
                                Select Case Trim(row("DueDateBasedOn"))
                                    Case "Posting Date"
                                        dueDate = txtTransDate.Text
                                    Case "System Date"
                                        dueDate = Date.Today
                                    Case Else
                                        dueDate = txtDocumentDate.Text
                                End Select

                                If CInt(row("StartMonths")) > 0 Then dueDate = DateAdd(DateInterval.Month, row("StartMonths"), dueDate)
                                If CInt(row("StartDays")) > 0 Then dueDate = DateAdd(DateInterval.Day, row("StartDays"), dueDate)


                                ' Writes a single "1 of 1" row for the full total due. Unlike the
                                ' installment rows, its transDate is the transaction date, not the
                                ' computed date.
                                strSQL = "Insert Into apdownpaymentinvoiceSchedule ( " & _
                                         "invType, " & _
                                         " brcode, " & _
                                         " transNo, " & _
                                         " transDate, " & _
                                         " vendorCode, " & _
                                         " sched, " & _
                                         " duedate, " & _
                                         " amountDue, " & _
                                         " amountPaid, " & _
                                         " amountBalance, " & _
                                         " dtAdded, " & _
                                         " addedByUser " & _
                                         " ) Values ( " & _
                                         " 'A/P Downpayment Invoice', " & _
                                         " '" & Session("brcode") & "', " & _
                                         " @transNo, " & _
                                         " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                         " @vendorCode, " & _
                                         " '1 of 1', " & _
                                         " '" & Format(dueDate, "yyyy-MM-dd") & "', " & _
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
                        ' Claims the line rows this user entered for this branch that have no
                        ' transaction number yet. It attaches them to the header and resets each
                        ' open quantity to its full quantity.
                        strSQL = "Update apdownpaymentinvoicel set  " & _
                                 "  transno=@transNo,  " & _
                                 "  openqty=qty where transno=''  " & _
                                 "      and brcode='" & Session("brcode") & "'" & _
                                 "       and usercd='" & Session("usercd") & "'"

                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        'START UPDATING OTHER TABLES
                        Dim dtGrpo As New DataTable
                        Dim dsGrpo As New DataSet
                        Dim dt1OR As New DataTable
                        ' Reloads the lines now attached to this number. ifnull turns null source
                        ' fields into empty strings, so the GRPO test below compares strings and
                        ' never meets DBNull.
                        strSQL = " select qty, unitprice, wrhse, " & _
                                "        t.serno, " & _
                                "        ifnull(t.basedfrom,'') as basedfrom, " & _
                                "        ifnull(t.basedtransno,'') as basedtransno, " & _
                                "        t.itemcd " & _
                                " from apdownpaymentinvoicel t " & _
                                " where transno=@transNo "
                        cmd.CommandText = strSQL
                        cmd.CommandTimeout = 360
                        msda = New MySqlDataAdapter(cmd)
                        msda.Fill(dsGrpo)
                        dtGrpo = dsGrpo.Tables(0)
                        ' These parameters are added once before the loop and only reassigned for
                        ' each row. Adding them inside the loop would create duplicate names.
                        cmd.Parameters.AddWithValue("@itemcd", "")
                        cmd.Parameters.AddWithValue("@basedTransNo", "")
                        For Each row As DataRow In dtGrpo.Rows
                            ' Only lines based on a goods receipt (GRPO) reduce receipt
                            ' quantities; other lines are left as they are.
                            If row("basedFrom") = "GRPO" Then
                                cmd.Parameters("@itemcd").Value = Trim(row("itemcd"))
                                cmd.Parameters("@basedTransNo").Value = Trim(row("basedTransNo"))

                                ' Subtracts this line's quantity from the matching receipt line,
                                ' matched on item code and receipt number.
                                strSQL = "Update grpol set  " & _
                                      "  openQty = (openQty - " & CDbl(row("qty")) & ")  where itemcd=@itemcd " & _
                                      "   and transNo =@basedTransNo"

                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                                ' Sets any overdrawn quantity back to zero. Example: open 5 minus
                                ' posted 8 gives -3, which becomes 0.
                                strSQL = "Update grpol set  " & _
                                     "  openQty = 0  where itemcd=@itemcd " & _
                                     "   and transNo =@basedTransNo" & _
                                     "   and openQty < 0 "


                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                                ' A receipt closes once all its lines together have no open
                                ' quantity; a receipt with no lines counts as 0 and closes too.
                                ' Receipts already closed are skipped. Otherwise dtClosed and
                                ' closedByuser are stamped only when the status becomes Closed.
                                strSQL = "Update grpoh set    " & _
                                        "`status` = (Case ifnull((Select sum(openQty) " & _
                                        "                           From grpol  " & _
                                        "                           Where TransNo = @basedTransNo),0) " & _
                                        "                   When 0 then 'Closed' " & _
                                        "                   Else 'Open' " & _
                                        "              End), " & _
                                        "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                        "   closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                                        "   closedFromModule = if(`status` = 'Closed', 'apdownpaymentinvoice', closedFromModule) " & _
                                        " where transNo =@basedTransNo " & _
                                        "   and `status` <> 'Closed' "

                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                            End If

                        Next

                        ' Commit comes before any page update, so the rows are final before the
                        ' screen changes.
                        Trans.Commit()
                        msda.Dispose()
                        cmd.Dispose()
                        Con.Close()
                        ' Stores the final number, which may differ from the one first shown if
                        ' the loop renumbered it.
                        Session("transNo") = txtTransNo.Text
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Posted"
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()
                        btnPost.Visible = False
                        btnCancel.Visible = False

                        ' Print is enabled only when the label reads Draft, Closed or Open at this
                        ' point. The label was set to Posted above, so print stays disabled unless
                        ' one of the calls in between changed it.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then btnPrints.Disabled = False Else btnPrints.Disabled = True
                        btnClose.Visible = False
                        btnAddNew.Visible = True
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")


                    Catch ex As Exception
                        ' Undoes the header, schedule, line and receipt changes made in this
                        ' attempt.
                        Trans.Rollback()
                        msda.Dispose()
                        cmd.Dispose()
                        Con.Close()
                        ' Single quotes are removed from the error text before it is shown.
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            End While
            Catch ex As Exception
                Trans.Rollback()
                Con.Close()
                ' After the rollback, the original exception is passed on to the caller unchanged.
                Throw
            End Try

        End If
    End Sub

End Class
