' Posts an A/P reserve invoice from the form to the database in one serializable transaction, then
' locks the form into a read-only "Posted" state. The handler first makes sure the transaction
' number is free and generates the next branch number if it is not. It then inserts the header,
' with any custom U_ fields, and builds payment schedule rows from the chosen payment terms. It
' attaches the lines this user staged for the branch, takes their quantities off the open
' quantities of the purchase orders they came from, and refreshes those orders' status. A single
' command object carries every statement, so its parameter list is cleared or deliberately kept
' between statements. Session supplies the database name, branch code and user code.
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs the whole post on one connection and transaction. Either every insert and update below
    ''' commits together, or the catch block rolls them back as a unit.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim gb As New BasePage
        ' Nothing is opened or written unless ValidateFields returns True. On False the click ends
        ' without touching the database.
        If ValidateFields() Then
            Dim strSQL As String = ""

            Dim dt As New DataTable
            ' Loop flag: it stays True while the number in txtTransNo is already used in
            ' apinvoiceh and is set False once a free number is found and the save is attempted.
            Dim i_ctr As Boolean = True
            Dim conn As New MySql.Data.MySqlClient.MySqlConnection
            Dim objcmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim transaction As MySql.Data.MySqlClient.MySqlTransaction
            Dim objDA As New MySql.Data.MySqlClient.MySqlDataAdapter
            Dim dT_Name As New DataSet
            ' Highest six-digit sequence found for this branch. The next number is this value plus
            ' one.
            Dim i_seedFind As Long = 0

            conn = gb.GetConnection(Session("dbName"))
            conn.Open()
            ' Serializable isolation keeps the existence check, the max-number lookup and all the
            ' writes in one unit. On InnoDB, plain reads inside such a transaction take shared
            ' locks, so concurrent posts touching the same rows wait rather than interleave.
            transaction = conn.BeginTransaction(IsolationLevel.Serializable)
            Try
            With objcmd
                .Connection = conn
                .Transaction = transaction
            End With

            ' Each pass tests the current number. A taken number is replaced and tested again, and
            ' a free one leads to the save followed by exit, because the flag is set False first.
            Do While i_ctr = True
                Dim ds As New DataSet
                strSQL = "Select * From apinvoiceh where transNo = @transNo"
                objcmd.CommandText = strSQL
                objcmd.CommandTimeout = 360
                ' The command object is reused for every statement in this handler, so parameters
                ' left from the previous statement must be cleared before new ones with the same
                ' names are added.
                objcmd.Parameters.Clear()
                objcmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                objDA = New MySql.Data.MySqlClient.MySqlDataAdapter(objcmd)
                objDA.Fill(ds)
                dt = ds.Tables(0)

                ' A matching header row means the number is taken, so a new one is derived from
                ' the branch's highest existing sequence.
                If dt.Rows.Count > 0 Then
                    i_ctr = True
                    Dim ds_find As New DataSet
                    ' Only the last six characters of each branch transNo are read as an unsigned
                    ' number, and ifnull turns an empty branch into 0, so the first number becomes
                    ' 000001.
                    strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM apinvoiceh where brcode=@brcode"
                    objcmd.CommandText = strSQL
                    objcmd.CommandTimeout = 360
                    objcmd.Parameters.Clear()
                    objcmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                    objDA = New MySql.Data.MySqlClient.MySqlDataAdapter(objcmd)
                    objDA.Fill(ds_find)
                    dt = ds_find.Tables(0)
                    ' The aggregate query yields a single row, so only the first row is read.
                    For Each r As DataRow In dt.Rows
                        i_seedFind = r.Item("MaxTrans")
                        Exit For
                    Next
                    ' Builds the candidate number. For example, if the branch maximum is 41, the
                    ' text becomes "AP-", the branch code, "-000042". The Do loop then checks this
                    ' value again before saving.
                    txtTransNo.Text = "AP-" & Session("brcode") & "-" & (i_seedFind + 1).ToString.PadLeft(6, "0")
                Else
                    ' Clearing the flag lets the loop end after this save attempt, whether it
                    ' commits or fails.
                    i_ctr = False
                    ' Errors from here to the commit are caught below. The catch rolls back,
                    ' closes the connection and reports the message instead of letting it reach
                    ' the page.
                    Try

                        Dim v_StrQuery As String = ""
                        Dim v_StrQuery2 As String = ""
                        Dim dtUDF As DataTable = New DataTable
                        ' Each custom field of type A or N, validated N or V, adds a U_<aliasID>
                        ' column and, in the same order, its @U_ placeholder. This keeps the
                        ' column and value lists aligned.
                        ' Both fragments end with a comma because they are spliced between
                        ' fixed columns of the insert.
                        dtUDF = CustomFields(g_TableName)

                        ' Clears the existence-check parameters. The custom-field parameters added
                        ' next and the header parameters added later accumulate on the same
                        ' command without another clear, and the insert needs both sets.
                        objcmd.Parameters.Clear()

                        'to determine cols used in udf & add to insert statement
                        For Each row In dtUDF.Rows
                            ' The column list takes an entry for every A or N field with N or V
                            ' validation, whatever its entered value. Placeholders are added
                            ' separately in the branches below.
                            If (row("dataType") = "A" OrElse row("dataType") = "N") AndAlso (row("validationType") = "N" OrElse row("validationType") = "V") Then
                                If Trim(v_StrQuery) = "" Then
                                    v_StrQuery = "U_" & row("aliasID") & ","
                                Else
                                    v_StrQuery = v_StrQuery & "U_" & row("aliasID") & ","
                                End If
                            End If
                            ' Text fields (type A) are sent trimmed as strings. Numeric fields
                            ' (type N) are converted with CDbl and get a placeholder only when the
                            ' value passes IsNumeric.
                            If row("dataType") = "A" Then
                                Select Case (row("validationType"))
                                    Case "N"
                                        ' Custom-field inputs are found in pnlUDF by convention: a
                                        ' text box named txtU_ plus the alias, or a drop-down
                                        ' named cboU_ plus the alias.
                                        Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        If Trim(v_StrQuery2) = "" Then
                                            v_StrQuery2 = "@U_" & row("aliasID") & ","
                                        Else
                                            v_StrQuery2 = v_StrQuery2 & "@U_" & row("aliasID") & ","
                                        End If
                                        objcmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtbox.Text))
                                    Case "V"
                                        Dim dd As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If Trim(v_StrQuery2) = "" Then
                                            v_StrQuery2 = "@U_" & row("aliasID") & ","
                                        Else
                                            v_StrQuery2 = v_StrQuery2 & "@U_" & row("aliasID") & ","
                                        End If
                                        objcmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(dd.SelectedValue))
                                End Select
                            ElseIf row("dataType") = "N" Then
                                Select Case (row("validationType"))
                                    Case "N"
                                        Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        ' IsNumeric guards the CDbl below. For example, "12.5" is
                                        ' sent as the double 12.5, while "abc" skips the
                                        ' placeholder and parameter and shows the popup.
                                        If IsNumeric(txtbox.Text) Then
                                            If Trim(v_StrQuery2) = "" Then
                                                v_StrQuery2 = "@U_" & row("aliasID") & ","
                                            Else
                                                v_StrQuery2 = v_StrQuery2 & "@U_" & row("aliasID") & ","
                                            End If
                                            objcmd.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(txtbox.Text))
                                        Else
                                            ' The popup names the field by its description with
                                            ' apostrophes removed. Execution is not halted here,
                                            ' and the loop goes on to the next field.
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        End If

                                    Case "V"
                                        Dim dd As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If IsNumeric(dd.SelectedValue) Then
                                            If Trim(v_StrQuery2) = "" Then
                                                ' This branch appends ", " with a trailing space,
                                                ' unlike the other branches. The SQL is unaffected
                                                ' because whitespace between list items is ignored.
                                                v_StrQuery2 = "@U_" & row("aliasID") & ", "
                                            Else
                                                v_StrQuery2 = v_StrQuery2 & "@U_" & row("aliasID") & ", "
                                            End If
                                            objcmd.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(dd.SelectedValue))
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        End If
                                End Select
                            End If


                        Next

                        'save header
                        strSQL = "Insert Into apinvoiceh ( " &
                                 "transno, " &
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
                                    v_StrQuery &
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
                                 " ) Values (  " &
                                 "@transNo, " &
                                 " @brcode, " &
                                 " 'Open', " &
                                 " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                 " 'A/P Reserve Invoice', " &
                                 " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                                 " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                                 " @vendorCode, " &
                                 " @vendorRefNo, " &
                                 " @remarks, " &
                                 " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                 " '" & CDbl(txtDiscount.Text) & "', " &
                                 " '" & CDbl(txtDownPayment.Text) & "', " &
                                 " '" & CDbl(txtTax.Text) & "', " &
                                 v_StrQuery2 &
                                 " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                 " @salesPerson, " &
                                 " @paymentTerms, " &
                                 " '0', " &
                                 " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                 " @docType, " &
                                 " @currencyCode, " &
                                 " '" & CDbl(txtExchangeRate.Text) & "', " &
                                 " now(), " &
                                 " @usercd " &
                                 " ) "
                        ' These fixed header parameters join the custom-field parameters already
                        ' on the command. The dates, amounts, status and invoice type are written
                        ' into the SQL text itself.
                        objcmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                        objcmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                        objcmd.Parameters.AddWithValue("@vendorCode", Trim(txtCustomerCode.Text))
                        objcmd.Parameters.AddWithValue("@vendorRefNo", Trim(txtCustomerRefNo.Text))
                        objcmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        objcmd.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        objcmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        objcmd.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        objcmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        objcmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                        objcmd.CommandText = strSQL
                        objcmd.CommandType = CommandType.Text
                        ' Inserts the header as status 'Open' with amountPaid 0 and amountBalance
                        ' equal to the total payment due.
                        objcmd.ExecuteNonQuery()

                        '***************************************************************************
                        '***************************************************************************
                        '***************************************************************************
                        'insert to payment schedule
                        Dim dtPayment As DataTable
                        ' The payment schedule comes from the paymentterms row whose code matches
                        ' the selected terms. If no row matches, the loop below inserts no
                        ' schedule rows.
                        dtPayment = New DataTable

                        strSQL = " Select DueDateBasedOn, " &
                       "        StartMonths, " &
                       "        StartDays, " &
                       "        NoOfInstallments " &
                       " From paymentterms  " &
                       " where paymentTypeCode =@paymentTerms "
                        objcmd.CommandText = strSQL
                        objcmd.CommandTimeout = 360
                        objcmd.Parameters.Clear()
                        objcmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        objDA = New MySql.Data.MySqlClient.MySqlDataAdapter(objcmd)
                        ' dT_Name is declared once outside the Do loop and used only here, so its
                        ' first table holds the terms rows.
                        objDA.Fill(dT_Name)
                        dtPayment = dT_Name.Tables(0)

                        For Each row In dtPayment.Rows
                            ' More than one installment builds one row per installment from
                            ' percentage rows. A count of 1 or less (including 0) falls to the
                            ' single full-amount row in the Else branch.
                            If row("NoOfInstallments") > 1 Then
                                Dim v_basedate As Date
                                ' "Posting Date" starts from the transaction date text box,
                                ' "System Date" from today; any other value starts from the
                                ' document date.
                                Select Case Trim(row("DueDateBasedOn"))
                                    Case "Posting Date"
                                        v_basedate = CDate(txtTransDate.Text)
                                    Case "System Date"
                                        v_basedate = Date.Today
                                    Case Else
                                        v_basedate = CDate(txtDocumentDate.Text)
                                End Select

                                ' StartMonths and StartDays are applied only when positive, months
                                ' before days, so zero or negative offsets leave the base date
                                ' unchanged.
                                If CInt(row("StartMonths")) > 0 Then 'add months
                                    v_basedate = DateAdd(DateInterval.Month, row("StartMonths"), v_basedate)
                                End If
                                If CInt(row("StartDays")) > 0 Then 'add days
                                    v_basedate = DateAdd(DateInterval.Day, row("StartDays"), v_basedate)
                                End If

                                ' The installment index i runs from 1 to NoOfInstallments and is
                                ' used both to look up the percentage and to label the row as "i
                                ' of n".
                                For i As Integer = 1 To row("NoOfInstallments")
                                    Dim dtSched As DataTable
                                    Dim dt_NameSched As DataSet
                                    Dim v_Percent As Double = 0

                                    dtSched = New DataTable
                                    dt_NameSched = New DataSet

                                    strSQL = " Select ifnull(percentage,0) as pcent " &
                           " From paymenttermsschedule  " &
                           " where paymentTermsCode =@paymentTerms " &
                           "        and months = @months"
                                    objcmd.CommandText = strSQL
                                    objcmd.CommandTimeout = 360
                                    objcmd.Parameters.Clear()
                                    objcmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                    ' The schedule table is matched on its months column using the
                                    ' installment index as a string. Installment 2 therefore reads
                                    ' the paymenttermsschedule row with months = "2".
                                    objcmd.Parameters.AddWithValue("@months", CStr(i))
                                    objDA = New MySql.Data.MySqlClient.MySqlDataAdapter(objcmd)
                                    objDA.Fill(dt_NameSched)
                                    dtSched = dt_NameSched.Tables(0)

                                    ' If several rows match, the last one read wins. If none
                                    ' match, v_Percent stays 0, so that installment is written
                                    ' with an amount of 0.
                                    For Each rsched In dtSched.Rows
                                        v_Percent = rsched.Item("pcent")
                                    Next

                                    ' The due date is one month after the installment's base date,
                                    ' minus one day. For example, a base on day 10 of a month
                                    ' gives a due date on day 9 of the following month.
                                    Dim v_duedate As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, v_basedate))
                                    ' Each installment is a percentage of the total payment due.
                                    ' For example, a total of 1000 with rows of 30, 30 and 40
                                    ' gives amounts of 300, 300 and 400, each with a balance equal
                                    ' to the amount and 0 paid.
                                    Dim v_amountDue As Double = CDbl(txtTotalPaymentDue.Text) * (v_Percent / 100)

                                    ' The transDate column of each installment row holds that
                                    ' installment's base date rather than the header transaction
                                    ' date.
                                    strSQL = "Insert Into apinvoiceSchedule ( " &
                                               "invType, " &
                                               " brcode, " &
                                               " transNo, " &
                                               " transDate, " &
                                               " vendorCode, " &
                                               " sched, " &
                                               " duedate, " &
                                               " amountDue, " &
                                               " amountPaid, " &
                                               " amountBalance, " &
                                               " dtAdded, " &
                                               " addedByUser " &
                                               " ) Values ( " &
                                               " 'A/P Reserve Invoice', " &
                                               " @brcode, " &
                                               " @transNo, " &
                                               " '" & Format(v_basedate, "yyyy-MM-dd") & "', " &
                                               " @vendorCode, " &
                                               " '" & i & " of " & CInt(row("NoOfInstallments")) & "', " &
                                               " '" & Format(v_duedate, "yyyy-MM-dd") & "', " &
                                               " '" & v_amountDue & "', " &
                                                " '0', " &
                                                " '" & v_amountDue & "', " &
                                                " now(), " &
                                                " @usercd " &
                                                 " ) "
                                    ' The terms and months parameters from the percentage query
                                    ' are cleared, and only the four placeholders this insert uses
                                    ' are added.
                                    objcmd.Parameters.Clear()
                                    objcmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                                    objcmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                    objcmd.Parameters.AddWithValue("@vendorCode", Trim(txtCustomerCode.Text))
                                    objcmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                                    objcmd.CommandText = strSQL
                                    objcmd.CommandType = CommandType.Text
                                    objcmd.ExecuteNonQuery()


                                    ' Moves the base one month forward, so each installment starts
                                    ' where the previous one ended. Its due date then lands one
                                    ' month later, less a day.
                                    v_basedate = DateAdd(DateInterval.Month, 1, v_basedate)

                                Next


                            Else
                                ' Single-installment terms use the base date plus the start
                                ' offsets as the due date, without the one-month-minus-one-day
                                ' rule.
                                Dim v_dueDate As Date
                                Select Case Trim(row("DueDateBasedOn"))
                                    Case "Posting Date"
                                        v_dueDate = CDate(txtTransDate.Text)
                                    Case "System Date"
                                        v_dueDate = Date.Today
                                    Case Else
                                        v_dueDate = CDate(txtDocumentDate.Text)
                                End Select

                                If CInt(row("StartMonths")) > 0 Then 'add months
                                    v_dueDate = DateAdd(DateInterval.Month, row("StartMonths"), v_dueDate)
                                End If
                                If CInt(row("StartDays")) > 0 Then 'add days
                                    v_dueDate = DateAdd(DateInterval.Day, row("StartDays"), v_dueDate)
                                End If

                                ' The one row is labelled '1 of 1' and carries the full total
                                ' payment due as both the amount due and the balance, with the
                                ' header transaction date as its transDate.
                                strSQL = "Insert Into apinvoiceSchedule ( " &
                                               "invType, " &
                                               " brcode, " &
                                               " transNo, " &
                                               " transDate, " &
                                               " vendorCode, " &
                                               " sched, " &
                                               " duedate, " &
                                               " amountDue, " &
                                               " amountPaid, " &
                                               " amountBalance, " &
                                               " dtAdded, " &
                                               " addedByUser " &
                                               " ) Values ( " &
                                               " 'A/P Reserve Invoice', " &
                                              " @brcode, " &
                                              " @transNo, " &
                                              " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                              " @vendorCode, " &
                                              " '1 of 1', " &
                                             " '" & Format(v_dueDate, "yyyy-MM-dd") & "', " &
                                             " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                             " '0', " &
                                             " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                             " now(), " &
                                             " @usercd " &
                                              " ) "
                                objcmd.Parameters.Clear()
                                objcmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                                objcmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                objcmd.Parameters.AddWithValue("@vendorCode", Trim(txtCustomerCode.Text))
                                objcmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                                objcmd.CommandText = strSQL
                                objcmd.CommandType = CommandType.Text
                                objcmd.ExecuteNonQuery()

                            End If

                        Next

                        '***************************************************************************
                        '***************************************************************************
                        '***************************************************************************

                        strSQL = "Update apinvoicel set    transno=@transNo,    openqty=qty where transno=''        and brcode=@brcode" & "       and usercd=@usercd"
                        ' The update assigns to this invoice the lines staged with an empty
                        ' transno for this branch and user, and copies qty into openqty. Lines
                        ' must therefore be staged before posting, under the same session branch
                        ' and user.
                        objcmd.Parameters.Clear()
                        objcmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                        objcmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                        objcmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                        objcmd.CommandText = strSQL
                        objcmd.CommandType = CommandType.Text
                        objcmd.ExecuteNonQuery()

                        Dim dt_vw As DataTable
                        Dim dt_Name_vw As DataSet
                        dt_vw = New DataTable
                        dt_Name_vw = New DataSet

                        ' Rereads the lines now carrying the new number. ifnull turns missing
                        ' source fields into empty strings, so the basedFrom comparison below
                        ' never meets a null.
                        strSQL = " select qty, unitprice, wrhse, " &
                        "        t.serno, " &
                        "        ifnull(t.basedfrom,'') as basedfrom, " &
                        "        ifnull(t.basedtransno,'') as basedtransno, " &
                        "        t.itemcd  from apinvoicel t " &
                        " where transno=@transNo "
                        objcmd.CommandText = strSQL
                        objcmd.CommandTimeout = 360
                        objcmd.Parameters.Clear()
                        objcmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                        objDA = New MySql.Data.MySqlClient.MySqlDataAdapter(objcmd)
                        objDA.Fill(dt_Name_vw)
                        dt_vw = dt_Name_vw.Tables(0)

                        ' Only lines whose basedFrom is "PO" touch purchase orders. Other lines
                        ' are left as they are after the update above.
                        For Each row In dt_vw.Rows

                            '***************************************************************************
                            '***************************************************************************
                            '***************************************************************************

                            If row("basedFrom") = "PO" Then 'Purchase Order
                                ' Reduces the matching purchase order line's open quantity by this
                                ' line's qty. For example, openQty 10 less qty 4 leaves 6, and
                                ' openQty 10 less qty 12 leaves -2, which the next statement
                                ' corrects.
                                strSQL = "Update purchaseOrderl set    openQty = (openQty - " & CDbl(row("qty")) & ")  where itemcd=@itemcd" & "    and transNo =@basedTransNo"
                                objcmd.Parameters.Clear()
                                objcmd.Parameters.AddWithValue("@itemcd", Trim(row("itemcd")))
                                objcmd.Parameters.AddWithValue("@basedTransNo", Trim(row("basedTransNo")))
                                objcmd.CommandText = strSQL
                                objcmd.CommandType = CommandType.Text
                                objcmd.ExecuteNonQuery()

                                ' Parameters are not cleared here because this statement reuses
                                ' the same @itemcd and @basedTransNo. It resets any negative open
                                ' quantity on those lines to 0.
                                strSQL = "Update purchaseOrderl set    openQty = 0 " & " where itemcd=@itemcd" & "    and transNo =@basedTransNo" & "   and openQty < 0 "
                                objcmd.CommandText = strSQL
                                objcmd.CommandType = CommandType.Text
                                objcmd.ExecuteNonQuery()

                                '***************************************************************************
                                '***************************************************************************
                                '***************************************************************************

                                Dim v_StrQueryAP As String = ""
                                Dim dtUDF_AP As DataTable = New DataTable
                                dtUDF_AP = CustomFields(g_TableName)

                                ' Clearing drops the item and order parameters. @basedTransNo is
                                ' added again below, after the custom-field parameters.
                                objcmd.Parameters.Clear()

                                ' Builds a SET fragment of "U_alias = @U_alias," pairs using the
                                ' same field rules as the insert. It places the header's
                                ' custom-field values on the purchase order header, and the
                                ' trailing comma fits before closedByuser.
                                For Each row_udf In dtUDF.Rows
                                    If row_udf("dataType") = "A" Then
                                        Select Case (row_udf("validationType"))
                                            Case "N"
                                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row_udf("aliasID")), TextBox)
                                                If Trim(v_StrQueryAP) = "" Then
                                                    v_StrQueryAP = "U_" & row_udf("aliasID") & " = @U_" & row_udf("aliasID") & ","
                                                Else
                                                    v_StrQueryAP = v_StrQueryAP & "U_" & row_udf("aliasID") & " = @U_" & row_udf("aliasID") & ","
                                                End If
                                                objcmd.Parameters.AddWithValue("@U_" & row_udf("aliasID"), Trim(txtbox.Text))
                                            Case "V"
                                                Dim dd As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row_udf("aliasID")), DropDownList)
                                                If Trim(v_StrQueryAP) = "" Then
                                                    v_StrQueryAP = "U_" & row_udf("aliasID") & " = @U_" & row_udf("aliasID") & ","
                                                Else
                                                    v_StrQueryAP = v_StrQueryAP & "U_" & row_udf("aliasID") & " = @U_" & row_udf("aliasID") & ","
                                                End If
                                                objcmd.Parameters.AddWithValue("@U_" & row_udf("aliasID"), Trim(dd.SelectedValue))
                                        End Select
                                    ElseIf row_udf("dataType") = "N" Then
                                        Select Case (row_udf("validationType"))
                                            Case "N"
                                                Dim txtbox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row_udf("aliasID")), TextBox)
                                                If IsNumeric(txtbox.Text) Then
                                                    If Trim(v_StrQueryAP) = "" Then
                                                        v_StrQueryAP = "U_" & row_udf("aliasID") & " = @U_" & row_udf("aliasID") & ","
                                                    Else
                                                        v_StrQueryAP = v_StrQueryAP & "U_" & row_udf("aliasID") & " = @U_" & row_udf("aliasID") & ","
                                                    End If
                                                    objcmd.Parameters.AddWithValue("@U_" & row_udf("aliasID"), CDbl(txtbox.Text))
                                                Else
                                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row_udf("descr"), "'", ""), "Invalid entry")
                                                End If
                                            Case "V"
                                                Dim dd As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row_udf("aliasID")), DropDownList)
                                                If IsNumeric(dd.SelectedValue) Then
                                                    If Trim(v_StrQueryAP) = "" Then
                                                        v_StrQueryAP = "U_" & row_udf("aliasID") & " = @U_" & row_udf("aliasID") & ", "
                                                    Else
                                                        v_StrQueryAP = v_StrQueryAP & "U_" & row_udf("aliasID") & " = @U_" & row_udf("aliasID") & ", "
                                                    End If
                                                    objcmd.Parameters.AddWithValue("@U_" & row_udf("aliasID"), CDbl(dd.SelectedValue))
                                                Else
                                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row_udf("descr"), "'", ""), "Invalid entry")
                                                End If
                                        End Select
                                    End If
                                Next

                                '***************************************************************************


                                strSQL = "Update purchaseOrderh set    " &
                                         "`status` = (Case ifnull((Select sum(openQty) " &
                                                                  " From purchaseOrderl  " &
                                                                  " Where TransNo = @basedTransNo),0) " &
                                                      "When 0 then 'Closed' " &
                                                      "Else 'Open' " &
                                                   "End), " &
                                        "   dtClosed = now(), " &
                                        v_StrQueryAP &
                                         "   closedByuser = @usercd, " &
                                         "   closedFromModule = 'apinvoice' " &
                                         " where transNo =@basedTransNo " &
                                         "   and `status` <> 'Closed' "
                                ' The status becomes 'Closed' when the summed open quantity of all
                                ' lines on the source order is 0, or when it has no lines, because
                                ' ifnull returns 0. Otherwise it stays 'Open'. dtClosed, the
                                ' custom fields and closedByuser are written whenever the order is
                                ' not already Closed.
                                objcmd.Parameters.AddWithValue("@basedTransNo", Trim(row("basedTransNo")))
                                objcmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                                objcmd.CommandText = strSQL
                                objcmd.CommandType = CommandType.Text
                                objcmd.ExecuteNonQuery()

                            End If

                        Next


                        ' Commits only after every header, schedule, line and purchase order
                        ' change has succeeded. The objects are then disposed and the connection
                        ' closed.
                        transaction.Commit()
                        objDA.Dispose()
                        objcmd.Dispose()
                        conn.Close()

                        ' The posted number and the non-edit flag are stored in Session before the
                        ' reload calls below, which run after the commit.
                        Session("transNo") = txtTransNo.Text
                        Session("EnableEdit") = "False"
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        ' The status label is set to "Posted" here and may be replaced by the
                        ' reload. The print button test below reads whatever the label holds
                        ' afterwards.
                        lblStatus.Text = "Posted"
                        InitializeSession()
                        ViewData()
                        'update print layout button

                        GetPrintLayout()

                        ' After posting, the post and cancel buttons are hidden and close and
                        ' add-new are shown, so the same form cannot be posted twice.
                        btnPost.Visible = False
                        btnCancel.Visible = False
                        ' Printing is enabled only if the label reads Draft, Closed or Open at
                        ' this point, and disabled for any other text, including "Posted".
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnClose.Visible = True
                        btnAddNew.Visible = True
                        lnkSearchCustomer.Style("display") = "none"
                        ' The item list is refreshed and the success message shown only after a
                        ' successful commit. The list editing controls are then switched off.
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                    Catch myerror As Exception
                        ' Undoes every change made since BeginTransaction, including the header
                        ' insert, so no partial invoice remains. Apostrophes are removed from the
                        ' error message before it is shown.
                        transaction.Rollback()
                        objDA.Dispose()
                        objcmd.Dispose()
                        conn.Close()
                        ShowPopupMessage("Error:" & Replace(myerror.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop
            Finally
                ' Closing a connection with an open transaction rolls it back and releases its locks.
                conn.Close()
            End Try
        End If
    End Sub
End Class
