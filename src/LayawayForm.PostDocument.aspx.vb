' Posts a lay-away invoice inside one serializable MySQL transaction. It settles the document
' number, then writes the header, either by updating a saved draft or by inserting a new row. It
' attaches pending lines and down-payment applications, reduces the linked down-payment balances,
' builds the installment schedule from the chosen payment terms and draws down open quantities on
' source sales orders or deliveries. One command object carries the connection, transaction and
' parameters from step to step, and several statements rely on parameters still bound from the
' statement before them. Only after commit does it lock the form and refresh its grids; an
' exception before commit rolls the work back and shows the message.
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' transNo is ByRef, so the caller gets back the number that was actually written, which may
    ''' differ from the one passed in after draft numbering or a collision retry. Page controls and
    ''' Session values brcode, usercd, stat and transNo supply every value written.
    ''' </summary>
    Sub PostDocument(ByRef transNo As String)
        Dim clsCore As New BasePage
        Dim g_SQL = ""
        Dim dt As New DataTable
        Dim isReady As Boolean = True
        Dim g_Conn As New MySqlConnection
        Dim g_Cmd As New MySqlCommand
        Dim g_TRANS As MySqlTransaction
        Dim g_DA As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim maxCount As Int64 = 00
        ' The connection comes from BasePage.GetConnection for the session's database. It is
        ' closed on the commit path, the invalid-numeric-entry path and the error path below.
        g_Conn = clsCore.GetConnection(Session("dbName"))
        g_Conn.Open()
        ' Every statement from here on shares this one serializable transaction. The header,
        ' lines, down-payment, schedule and source-document changes are therefore committed
        ' together or rolled back together.
        g_TRANS = g_Conn.BeginTransaction(IsolationLevel.Serializable)
        With g_Cmd
            .Connection = g_Conn
            .Transaction = g_TRANS
        End With
        ' A draft has no final number yet, so a new one is generated here. Other statuses keep the
        ' number passed in by the caller, and the loop below still checks that number for a
        ' collision.
        If Session("stat") = "Draft" Then
            Dim dsa As New DataSet
            ' Takes the last six characters of every transNo in the branch, casts them to unsigned
            ' and keeps the maximum. ifnull turns an empty branch into 0, so the first number ends
            ' in 000001. The filter is on brcode only, so every invoiceh row in the branch counts
            ' toward the maximum.
            g_SQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM invoiceh where brcode='" & Session("brcode") & "'"
            g_Cmd.CommandText = g_SQL
            g_Cmd.CommandTimeout = 360
            g_DA = New MySqlDataAdapter(g_Cmd)
            g_DA.Fill(dsa)
            dt = dsa.Tables(0)
            ' The aggregate returns a single row; Exit For makes the one-row read explicit.
            For Each dr As DataRow In dt.Rows
                maxCount = dr.Item("MaxTrans")
                Exit For
            Next
            ' Example: branch BR1 with a highest suffix of 41 gives "LA-BR1-000042". PadLeft only
            ' pads and never truncates, so a count above 999999 keeps all of its digits.
            transNo = "LA-" & Session("brcode") & "-" & CStr(maxCount + 1).PadLeft(6, "0")
        End If
        ' The loop repeats only while the candidate number already exists in invoiceh. Once a free
        ' number is found, the Else branch clears isReady and makes the single posting attempt, so
        ' the loop body posts at most once.
        Do While isReady = True
            Dim ds1 As New DataSet
            g_SQL = "Select * From invoiceh where transNo = @transNo"
            g_Cmd.CommandText = g_SQL
            g_Cmd.CommandTimeout = 360
            g_Cmd.Parameters.Clear()
            ' The lookup trims the number, matching the trimmed value that the later inserts and
            ' updates write.
            g_Cmd.Parameters.AddWithValue("@transNo", Trim(transNo))
            g_DA = New MySqlDataAdapter(g_Cmd)
            g_DA.Fill(ds1)
            dt = ds1.Tables(0)
            ' The number is taken, so a new one is built from the branch maximum plus one and the
            ' loop checks it again. This also replaces a non-draft number supplied by the caller.
            If dt.Rows.Count > 0 Then
                isReady = True
                Dim dsa As New DataSet
                g_SQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM invoiceh where brcode='" & Session("brcode") & "'"
                g_Cmd.CommandText = g_SQL
                g_Cmd.CommandTimeout = 360
                g_DA = New MySqlDataAdapter(g_Cmd)
                g_DA.Fill(dsa)
                dt = dsa.Tables(0)
                For Each dr As DataRow In dt.Rows
                    maxCount = dr.Item("MaxTrans")
                    Exit For
                Next
                transNo = "LA-" & Session("brcode") & "-" & CStr(maxCount + 1).PadLeft(6, "0")
            Else
                isReady = False
                Try
                    ' A draft that has already been saved (Session transNo set) has a header row
                    ' keyed by draftNo, so it is renumbered in place. Otherwise a new header is
                    ' inserted and the pending lines and down payments are claimed.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then
                        Dim udfValue_N As String = ""
                        Dim dtLines_N As New DataTable
                        Dim udfParams As New List(Of MySqlParameter)
                        ' Each row returned by CustomFields supplies dataType, validationType,
                        ' aliasID and descr. The controls are found in pnlUDF by the names txtU_
                        ' or cboU_ followed by aliasID.
                        dtLines_N = CustomFields(g_TableName)
                        For Each dr_N As DataRow In dtLines_N.Rows
                            ' Text custom fields ("A") are bound as parameters. Numeric ones ("N")
                            ' are checked with IsNumeric and written inline. A non-numeric entry
                            ' in a numeric text field stops the post with a popup.
                            If dr_N.Item("dataType") = "A" Then
                                ' validationType picks the control: "N" reads a textbox and "V"
                                ' reads a dropdown's selected value.
                                Select Case dr_N.Item("validationType")
                                    Case "N"
                                        Dim txtCtrl As TextBox = pnlUDF.FindControl("txtU_" & dr_N.Item("aliasID"))
                                        If Trim(udfValue_N) = "" Then
                                            ' Builds a list of "U_alias = @U_alias," assignments.
                                            ' The trailing comma is harmless because the fragment
                                            ' is spliced into the SET clause just before
                                            ' wtaxamount.
                                            udfValue_N = "U_" & dr_N.Item("aliasID") & " = @U_" & dr_N.Item("aliasID") & ","
                                        Else
                                            udfValue_N &= "U_" & dr_N.Item("aliasID") & " = @U_" & dr_N.Item("aliasID") & ","
                                        End If
                                        ' The parameter name matches the placeholder written into
                                        ' the fragment, so the two must stay in step if either
                                        ' naming changes.
                                        udfParams.Add(New MySqlParameter("@U_" & CStr(dr_N.Item("aliasID")), Trim(txtCtrl.Text)))

                                    Case "V"
                                        Dim drpCtrl As DropDownList = pnlUDF.FindControl("cboU_" & dr_N.Item("aliasID"))
                                        If Trim(udfValue_N) = "" Then
                                            udfValue_N = "U_" & dr_N.Item("aliasID") & " = @U_" & dr_N.Item("aliasID") & ","
                                        Else
                                            udfValue_N &= "U_" & dr_N.Item("aliasID") & " = @U_" & dr_N.Item("aliasID") & ","
                                        End If
                                        udfParams.Add(New MySqlParameter("@U_" & CStr(dr_N.Item("aliasID")), Trim(drpCtrl.SelectedValue)))
                                End Select
                            ElseIf dr_N.Item("dataType") = "N" Then
                                Select Case dr_N.Item("validationType")
                                    Case "N"
                                        Dim txtCtrl As TextBox = pnlUDF.FindControl("txtU_" & dr_N.Item("aliasID"))
                                        ' A valid number is converted with CDbl and written as a
                                        ' quoted literal, not as a parameter.
                                        If IsNumeric(txtCtrl.Text) = True Then
                                            If Trim(udfValue_N) = "" Then
                                                udfValue_N = "U_" & dr_N.Item("aliasID") & " = '" & CDbl(txtCtrl.Text) & "',"
                                            Else
                                                udfValue_N &= "U_" & dr_N.Item("aliasID") & " = '" & CDbl(txtCtrl.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr_N.Item("descr"), "'", ""), "Invalid entry")
                                            ' Rolling back and closing before Exit Sub means
                                            ' nothing from this attempt is kept and the connection
                                            ' is not left open.
                                            g_TRANS.Rollback()
                                            g_Cmd.Dispose()
                                            g_Conn.Close()
                                            Exit Sub
                                        End If
                                    Case "V"
                                        Dim drpCtrl As DropDownList = pnlUDF.FindControl("cboU_" & dr_N.Item("aliasID"))
                                        ' For a numeric dropdown, a fragment is added only when
                                        ' the selected value passes IsNumeric.
                                        If IsNumeric(drpCtrl.SelectedValue) = True Then
                                            If Trim(udfValue_N) = "" Then
                                                udfValue_N = "U_" & dr_N.Item("aliasID") & " = '" & CDbl(drpCtrl.SelectedValue) & "', "
                                            Else
                                                udfValue_N &= "U_" & dr_N.Item("aliasID") & " = '" & CDbl(drpCtrl.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr_N.Item("descr"), "'", ""), "Invalid entry")
                                        End If
                                End Select
                            End If
                        Next

                        ' Overwrites the draft header with the posted values: status Open, type
                        ' Lay Away, amountPaid 0, and both totalBeforeDiscount and amountBalance
                        ' taken from the total payment due. Dates are reformatted as yyyy-MM-dd. A
                        ' date or amount box that CDate or CDbl cannot convert throws, which lands
                        ' in the Catch and rolls back.
                        g_SQL = "Update invoiceh set    transNo = @invoiceTransNo,    brcode = '" & Session("brcode") & "', " & _
                        "   status = 'Open', " & _
                        "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                        "   invType = 'Lay Away', " & _
                        "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                        "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                        "   customercode = @customerCode, " & _
                        "   customerRefNo = @customerRefNo, " & _
                        "   remarks = @remarks, " & _
                        "   totalBeforeDiscount = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                        "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                        "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                        "   tax = '" & CDbl(txtTax.Text) & "', " & _
                        udfValue_N & _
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
                        g_Cmd.CommandText = g_SQL
                        g_Cmd.CommandType = CommandType.Text
                        ' The parameters are cleared here and then rebuilt. They are not cleared
                        ' again before the invoicel and invoiceDP updates, which reuse @transNo
                        ' and @draftNo from this set.
                        g_Cmd.Parameters.Clear()
                        g_Cmd.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                        g_Cmd.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                        g_Cmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        g_Cmd.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        g_Cmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        g_Cmd.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        g_Cmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        ' The custom-field parameters collected above are appended so that each
                        ' @U_ placeholder in the SET clause has a value.
                        For Each udfParam As MySqlParameter In udfParams
                            g_Cmd.Parameters.Add(udfParam)
                        Next
                        ' @invoiceTransNo is the new number for the header itself. @transNo is
                        ' bound here even though this statement does not use it, because the next
                        ' two statements read it.
                        g_Cmd.Parameters.AddWithValue("@invoiceTransNo", transNo)
                        g_Cmd.Parameters.AddWithValue("@transNo", Trim(transNo))
                        ' The header, lines and down payments are found through the draft number
                        ' saved in Session, and all of them are moved to the new number.
                        g_Cmd.Parameters.AddWithValue("@draftNo", CStr(Session("transNo")))
                        g_Cmd.ExecuteNonQuery()

                        ' Moves the draft's lines to the posted number and resets each line's open
                        ' quantity to its full quantity, ready for later draw-down.
                        g_SQL = "Update invoicel set    transno=@transNo,    openqty=qty Where transNo = @draftNo "
                        g_Cmd.CommandText = g_SQL
                        g_Cmd.CommandType = CommandType.Text
                        g_Cmd.ExecuteNonQuery()

                        ' Re-points the down-payment applications from the draft number to the
                        ' posted number, so the balance step below finds them under transNo.
                        g_SQL = "Update invoiceDP set    invtransno=@transNo Where invtransno = @draftNo "
                        g_Cmd.CommandText = g_SQL
                        g_Cmd.CommandType = CommandType.Text
                        g_Cmd.ExecuteNonQuery()
                    Else
                        ' New document: column names and values are built as two separate lists
                        ' that must line up one to one in the INSERT.
                        Dim udfName_N As String = ""
                        Dim udfValue_N As String = ""
                        Dim dtLines_N As New DataTable
                        Dim udfParams As New List(Of MySqlParameter)
                        dtLines_N = CustomFields(g_TableName)
                        For Each dr_N As DataRow In dtLines_N.Rows
                            ' The length snapshot shows whether this field added a value, which
                            ' decides whether its column name is added below.
                            Dim valueLen_N As Integer = Len(udfValue_N)
                            If dr_N.Item("dataType") = "A" Then
                                Select Case dr_N.Item("validationType")
                                    Case "N"
                                        Dim txtCtrl As TextBox = pnlUDF.FindControl("txtU_" & dr_N.Item("aliasID"))
                                        If Trim(udfValue_N) = "" Then
                                            ' Only the placeholder goes into the values list; the
                                            ' column name is added after the Select.
                                            udfValue_N = "@U_" & dr_N.Item("aliasID") & ","
                                        Else
                                            udfValue_N &= "@U_" & dr_N.Item("aliasID") & ","
                                        End If
                                        udfParams.Add(New MySqlParameter("@U_" & CStr(dr_N.Item("aliasID")), Trim(txtCtrl.Text)))

                                    Case "V"
                                        Dim drpCtrl As DropDownList = pnlUDF.FindControl("cboU_" & dr_N.Item("aliasID"))
                                        If Trim(udfValue_N) = "" Then
                                            udfValue_N = "@U_" & dr_N.Item("aliasID") & ","
                                        Else
                                            udfValue_N &= "@U_" & dr_N.Item("aliasID") & ","
                                        End If
                                        udfParams.Add(New MySqlParameter("@U_" & CStr(dr_N.Item("aliasID")), Trim(drpCtrl.SelectedValue)))
                                End Select
                            ElseIf dr_N.Item("dataType") = "N" Then
                                Select Case dr_N.Item("validationType")
                                    Case "N"
                                        Dim txtCtrl As TextBox = pnlUDF.FindControl("txtU_" & dr_N.Item("aliasID"))
                                        If IsNumeric(txtCtrl.Text) = True Then
                                            If Trim(udfValue_N) = "" Then
                                                ' Numeric custom fields go inline as quoted CDbl
                                                ' literals, not as parameters.
                                                udfValue_N = "'" & CDbl(txtCtrl.Text) & "',"
                                            Else
                                                udfValue_N &= "'" & CDbl(txtCtrl.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr_N.Item("descr"), "'", ""), "Invalid entry")
                                            g_TRANS.Rollback()
                                            g_Cmd.Dispose()
                                            g_Conn.Close()
                                            Exit Sub
                                        End If
                                    Case "V"
                                        Dim drpCtrl As DropDownList = pnlUDF.FindControl("cboU_" & dr_N.Item("aliasID"))
                                        If IsNumeric(drpCtrl.SelectedValue) = True Then
                                            If Trim(udfValue_N) = "" Then
                                                udfValue_N = "'" & CDbl(drpCtrl.SelectedValue) & "', "
                                            Else
                                                udfValue_N &= "'" & CDbl(drpCtrl.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr_N.Item("descr"), "'", ""), "Invalid entry")
                                        End If
                                End Select
                            End If
                            ' A column name is added only when the value list grew. Example: a
                            ' numeric dropdown whose value fails IsNumeric adds no value, so it
                            ' adds no name, and the column and value counts stay equal.
                            If Len(udfValue_N) > valueLen_N Then
                                If Trim(udfName_N) = "" Then
                                    udfName_N = "U_" & dr_N.Item("aliasID") & ","
                                Else
                                    udfName_N &= "U_" & dr_N.Item("aliasID") & ","
                                End If
                            End If
                        Next
                        ' udfName_N sits between tax and wtaxamount in the column list, and
                        ' udfValue_N sits at the same place in the values list. Each list ends
                        ' with a comma, so it joins cleanly to the next item.
                        g_SQL = "Insert Into invoiceh ( transno, " & _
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
                        udfName_N & _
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
                        "  @transNo, " & _
                        "  '" & Session("brcode") & "', " & _
                        " 'Open', " & _
                        " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                        " 'Lay Away', " & _
                        " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                        " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                        " @customerCode, " & _
                        " @customerRefNo, " & _
                        " @remarks, " & _
                        " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                        " '" & CDbl(txtDiscount.Text) & "', " & _
                        " '" & CDbl(txtDownPayment.Text) & "', " & _
                        " '" & CDbl(txtTax.Text) & "', " & _
                        udfValue_N & _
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
                        g_Cmd.CommandText = g_SQL
                        g_Cmd.CommandType = CommandType.Text
                        g_Cmd.Parameters.Clear()
                        g_Cmd.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                        g_Cmd.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                        g_Cmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        g_Cmd.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        g_Cmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        g_Cmd.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        g_Cmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        For Each udfParam As MySqlParameter In udfParams
                            g_Cmd.Parameters.Add(udfParam)
                        Next
                        ' @transNo is the trimmed number. It stays bound for the invoicel and
                        ' invoiceDP updates that follow, which do not clear the parameters.
                        g_Cmd.Parameters.AddWithValue("@transNo", Trim(transNo))
                        g_Cmd.ExecuteNonQuery()

                        ' Claims every line that has no document number yet and belongs to this
                        ' branch and user, and resets each line's open quantity to its quantity.
                        g_SQL = "Update invoicel set    transno=@transNo,    openqty=qty " & _
                        "where transno=''        and brcode='" & Session("brcode") & "'" & _
                        "       and usercd='" & Session("usercd") & "'"
                        g_Cmd.CommandText = g_SQL
                        g_Cmd.CommandType = CommandType.Text
                        g_Cmd.ExecuteNonQuery()

                        ' Claims this user's unassigned down-payment applications. This filter has
                        ' no branch condition.
                        g_SQL = "Update invoiceDP set    invtransno=@transNo where invtransno=''        and addedByUser ='" & Session("usercd") & "'"
                        g_Cmd.CommandText = g_SQL
                        g_Cmd.CommandType = CommandType.Text
                        g_Cmd.ExecuteNonQuery()
                    End If

                    Dim dtDP As New DataTable
                    Dim dsDP As New DataSet
                    ' Reads each down-payment document applied to this invoice with the amount
                    ' applied from it.
                    g_SQL = "SELECT dpTransNo,        appliedDP from invoiceDP Where invTransNo = @invoiceTransNo"
                    g_Cmd.CommandText = g_SQL
                    g_Cmd.CommandTimeout = 360
                    g_Cmd.Parameters.Clear()
                    g_Cmd.Parameters.AddWithValue("@invoiceTransNo", transNo)
                    g_DA = New MySqlDataAdapter(g_Cmd)
                    g_DA.Fill(dsDP)
                    dtDP = dsDP.Tables(0)
                    For Each drdp In dtDP.Rows
                        ' MySQL applies single-table SET assignments left to right, so the status
                        ' CASE sees the already reduced remainingDP. Example: remainingDP 500
                        ' minus appliedDP 500 gives 0, and with amountBalance 0 the row becomes
                        ' Closed; otherwise it is set to Open. ifnull treats a null balance as 0
                        ' before subtracting.
                        g_SQL = "Update ardownpaymentinvoiceh set    remainingDP = (ifnull(remainingDP,0) - " & CDbl(drdp("appliedDP")) & "),    `status` = (Case when remainingDP=0 and amountBalance=0 then 'Closed' else 'Open' end) Where transNo = @dpTransNo"
                        g_Cmd.CommandText = g_SQL
                        g_Cmd.CommandType = CommandType.Text
                        g_Cmd.Parameters.Clear()
                        g_Cmd.Parameters.AddWithValue("@dpTransNo", drdp("dpTransNo"))
                        g_Cmd.ExecuteNonQuery()
                    Next

                    ' The schedule depends on the selected payment term's start basis, offsets and
                    ' installment count. If no term row matches, no schedule rows are written.
                    Dim dtPTerm As New DataTable
                    g_SQL = " Select DueDateBasedOn, " & _
                    "        StartMonths, " & _
                    "        StartDays, " & _
                    "        NoOfInstallments " & _
                    " From paymentterms  " & _
                    " where paymentTypeCode = @paymentTerms "
                    g_Cmd.CommandText = g_SQL
                    g_Cmd.CommandTimeout = 360
                    g_Cmd.Parameters.Clear()
                    g_Cmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    g_DA = New MySqlDataAdapter(g_Cmd)
                    ' This is the first use of the DataSet declared at the top of the method.
                    g_DA.Fill(ds)
                    dtPTerm = ds.Tables(0)
                    ' Each matching term row produces its own schedule rows.
                    For Each dr1 As DataRow In dtPTerm.Rows
                        ' Terms with more than one installment get one schedule row per
                        ' installment. Anything else, including 0, gets a single row. "Posting
                        ' Date" starts from the transaction date, "System Date" from today; every
                        ' other basis starts from the document date. StartMonths and then
                        ' StartDays are added only when positive.
                        If dr1.Item("NoOfInstallments") > 1 Then
                            Dim dateSched As Date
                            ' Trim lets a padded basis value still match the two named cases.
                            Dim dueDateBasedOn As String = Trim(dr1.Item("DueDateBasedOn"))
                            Select Case dueDateBasedOn
                                Case "Posting Date"
                                    dateSched = CDate(txtTransDate.Text)
                                Case "System Date"
                                    dateSched = Date.Today
                                Case Else
                                    dateSched = CDate(txtDocumentDate.Text)
                            End Select
                            If CInt(dr1.Item("StartMonths")) > 0 Then
                                dateSched = DateAdd(DateInterval.Month, dr1.Item("StartMonths"), dateSched)
                            End If
                            If CInt(dr1.Item("StartDays")) > 0 Then
                                dateSched = DateAdd(DateInterval.Day, dr1.Item("StartDays"), dateSched)
                            End If
                            ' One invoiceSchedule row is written per installment, from 1 to
                            ' NoOfInstallments inclusive.
                            For installmentNo As Integer = 1 To dr1.Item("NoOfInstallments")
                                Dim dtPTermSched As New DataTable
                                Dim dsPTermSched As New DataSet
                                Dim perCent As Double = 0.0
                                ' The percentage comes from the schedule row whose months value
                                ' equals the installment number. With no such row perCent stays 0,
                                ' and an installment with several rows takes the last one read.
                                g_SQL = " Select ifnull(percentage,0) as pcent " & _
                                " From paymenttermsschedule  " & _
                                " where paymentTermsCode = @paymentTerms" &
                                "        and months = '" & installmentNo & "'"
                                g_Cmd.CommandText = g_SQL
                                g_Cmd.CommandTimeout = 360
                                g_Cmd.Parameters.Clear()
                                g_Cmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                g_DA = New MySqlDataAdapter(g_Cmd)
                                g_DA.Fill(dsPTermSched)
                                dtPTermSched = dsPTermSched.Tables(0)
                                For Each dr2 As DataRow In dtPTermSched.Rows
                                    perCent = dr2.Item("pcent")
                                Next

                                ' The due date is one month after the schedule date, less one day.
                                ' Example: a schedule date on the 15th gives a due date on the
                                ' 14th of the following month.
                                Dim dueDate As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, dateSched))
                                ' Example: a total due of 1200 with a 25 percent installment gives
                                ' an amountDue of 300. That amount is also written as the opening
                                ' balance, since nothing is paid yet.
                                Dim amountDue As Double = CDbl(txtTotalPaymentDue.Text) * (perCent / 100)

                                ' In this branch the transDate column holds the installment's own
                                ' schedule date, and sched is written as text such as "2 of 4".
                                g_SQL = "Insert Into invoiceSchedule ( invType, " & _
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
                                " addedByUser " & _
                                " ) Values ( " & _
                                " 'Lay Away', " & _
                                " '" & Session("brcode") & "', " & _
                                " @transNo, " & _
                                " '" & Format(CDate(dateSched), "yyyy-MM-dd") & "', " & _
                                " @customerCode, " & _
                                " '" & installmentNo & " of " & CInt(dr1.Item("NoOfInstallments")) & "', " & _
                                " '" & Format(CDate(dueDate), "yyyy-MM-dd") & "', " & _
                                " '" & amountDue & "', " & _
                                " '0', " & _
                                " '" & amountDue & "', " & _
                                " now(), " & _
                                " '" & Session("usercd") & "' " & _
                                " ) "
                                g_Cmd.CommandText = g_SQL
                                g_Cmd.CommandType = CommandType.Text
                                g_Cmd.Parameters.Clear()
                                g_Cmd.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                                g_Cmd.Parameters.AddWithValue("@transNo", Trim(transNo))
                                g_Cmd.ExecuteNonQuery()

                                ' Each later installment starts one month after the previous one.
                                ' DateAdd clamps to the last valid day, so starting on the 31st
                                ' and passing through a 30-day month leaves every later
                                ' installment on the 30th.
                                dateSched = DateAdd(DateInterval.Month, 1, dateSched)

                            Next
                        Else
                            ' Zero or one installment: a single row covering the whole amount due.
                            Dim dueDateBasedOn As String = Trim(dr1.Item("DueDateBasedOn"))
                            Dim dateSched As Date

                            Select Case dueDateBasedOn
                                Case "Posting Date"
                                    dateSched = CDate(txtTransDate.Text)
                                Case "System Date"
                                    dateSched = Date.Today
                                Case Else
                                    dateSched = CDate(txtDocumentDate.Text)
                            End Select
                            If CInt(dr1.Item("StartMonths")) > 0 Then
                                dateSched = DateAdd(DateInterval.Month, dr1.Item("StartMonths"), dateSched)
                            End If
                            If CInt(dr1.Item("StartDays")) > 0 Then
                                dateSched = DateAdd(DateInterval.Day, dr1.Item("StartDays"), dateSched)
                            End If
                            ' Unlike the multi-installment rows, transDate here is the document's
                            ' transaction date, and the due date is the schedule date itself with
                            ' no month-minus-one-day step. The row is "1 of 1" for the full total
                            ' payment due.
                            g_SQL = "Insert Into invoiceSchedule ( invType, " & _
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
                            " addedByUser " & _
                            " ) Values ( " & _
                            " 'Lay Away', " & _
                            " '" & Session("brcode") & "', " & _
                            " @transNo, " & _
                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                            " @customerCode, " & _
                            " '1 of 1', " & _
                            " '" & Format(CDate(dateSched), "yyyy-MM-dd") & "', " & _
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                            " '0', " & _
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                            " now(), " & _
                            " '" & Session("usercd") & "' " & _
                            " ) "
                            g_Cmd.CommandText = g_SQL
                            g_Cmd.CommandType = CommandType.Text
                            g_Cmd.Parameters.Clear()
                            g_Cmd.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                            g_Cmd.Parameters.AddWithValue("@transNo", Trim(transNo))
                            g_Cmd.ExecuteNonQuery()
                        End If
                    Next

                    Dim dt2 As New DataTable
                    Dim ds2 As New DataSet
                    Dim dtSub As New DataTable
                    ' Reads the posted lines with their source references. ifnull gives lines
                    ' without a source a basedLineID of '0' and a blank basedfrom, and a blank
                    ' basedfrom matches neither branch below.
                    g_SQL = " select qty, unitprice, wrhse, " & _
                    "        t.serno, " & _
                    "        ifnull(t.basedLineID,'0') as basedLineID, " & _
                    "        ifnull(t.basedfrom,'') as basedfrom, " & _
                    "        ifnull(t.basedtransno,'') as basedtransno, " & _
                    "        t.itemcd " & _
                    " from invoicel t  " & _
                    " where transno=@transNo "
                    g_Cmd.CommandText = g_SQL
                    g_Cmd.CommandTimeout = 360
                    g_Cmd.Parameters.Clear()
                    g_Cmd.Parameters.AddWithValue("@transNo", Trim(transNo))
                    g_DA = New MySqlDataAdapter(g_Cmd)
                    g_DA.Fill(ds2)
                    dt2 = ds2.Tables(0)
                    For Each dr As DataRow In dt2.Rows
                        ' The source line and document parameters are bound once per line and
                        ' reused by all three statements in whichever branch runs.
                        g_Cmd.Parameters.Clear()
                        g_Cmd.Parameters.AddWithValue("@basedLineID", Trim(dr.Item("basedLineID")))
                        g_Cmd.Parameters.AddWithValue("@basedTransNo", Trim(dr.Item("basedTransNo")))
                        If dr.Item("basedFrom") = "SO" Then
                            ' Reduces the source line's open quantity by the invoiced quantity.
                            ' Example: openQty 5 with qty 8 gives -3, which the next statement
                            ' clamps back to 0.
                            g_SQL = "Update salesOrderl set    openQty = (openQty - " & CDbl(dr.Item("qty")) & ")  " & _
                            "where solID=@basedLineID    " & _
                            "and transNo =@basedTransNo"
                            g_Cmd.CommandText = g_SQL
                            g_Cmd.CommandType = CommandType.Text
                            g_Cmd.ExecuteNonQuery()

                            g_SQL = "Update salesOrderl set    openQty = 0  " & _
                            "where solID=@basedLineID    " & _
                            "and transNo =@basedTransNo" & _
                            "   and openQty < 0 "
                            g_Cmd.CommandText = g_SQL
                            g_Cmd.CommandType = CommandType.Text
                            g_Cmd.ExecuteNonQuery()


                            ' The header is Closed when its lines with qty >= 0 have no open
                            ' quantity left; ifnull makes a header with no such lines Closed as
                            ' well. Because assignments run left to right, dtClosed, closedByuser
                            ' and closedFromModule change only when this statement has just set
                            ' Closed. The WHERE clause skips headers that are already closed.
                            g_SQL = "Update salesOrderh set    `status` = (Case ifnull((Select sum(openQty)  " & _
                            "                          From salesOrderl  " & _
                            "                           Where  qty >= 0 and TransNo = @basedTransNo),0) " & _
                            "                   When 0 then 'Closed' " & _
                            "                   Else 'Open'" & _
                            "              End),    dtClosed = if(`status` = 'Closed', now(), dtClosed),    closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                            "   closedFromModule = if(`status` = 'Closed', 'AR RESERVE INVOICE', closedFromModule) " & _
                            " where transNo =@basedTransNo " & _
                            "   and `status` <> 'Closed' "
                            g_Cmd.CommandText = g_SQL
                            g_Cmd.CommandType = CommandType.Text
                            g_Cmd.ExecuteNonQuery()
                        ElseIf dr.Item("basedFrom") = "DEL" Then
                            ' Same draw-down, clamp and close sequence as for sales orders,
                            ' applied to delivery lines matched by dellID.
                            g_SQL = "Update deliveryl set    openQty = (openQty - " & CDbl(dr.Item("qty")) & ")  " & _
                            "where dellID=@basedLineID    " & _
                            "and transNo =@basedTransNo"
                            g_Cmd.CommandText = g_SQL
                            g_Cmd.CommandType = CommandType.Text
                            g_Cmd.ExecuteNonQuery()

                            g_SQL = "Update deliveryl set    openQty = 0  " & _
                            "where dellID=@basedLineID    " & _
                            "and transNo =@basedTransNo" & _
                            "   and openQty < 0 "
                            g_Cmd.CommandText = g_SQL
                            g_Cmd.CommandType = CommandType.Text
                            g_Cmd.ExecuteNonQuery()

                            ' Recomputes the delivery header status in the same way as the
                            ' sales-order header above, tagging the closing module with its own
                            ' label.
                            g_SQL = "Update deliveryh set    `status` = (Case ifnull((Select sum(openQty)  " & _
                            "                          From deliveryl  " & _
                            "                           Where  qty >= 0 and TransNo = @basedTransNo),0) " & _
                            "                   When 0 then 'Closed' " & _
                            "                   Else 'Open'" & _
                            "              End),    dtClosed = if(`status` = 'Closed', now(), dtClosed),    closedByuser = if(`status` = 'Closed', '" & Session("usercd") & "', closedByuser), " & _
                            "   closedFromModule = if(`status` = 'Closed', 'AR Reserve invoice', closedFromModule) " & _
                            " where transNo =@basedTransNo " & _
                            "   and `status` <> 'Closed' "
                            g_Cmd.CommandText = g_SQL
                            g_Cmd.CommandType = CommandType.Text
                            g_Cmd.ExecuteNonQuery()
                        End If
                    Next


                    ' Commit happens only after every step above has succeeded. The adapter,
                    ' command and connection are then released before the form is refreshed.
                    g_TRANS.Commit()
                    g_DA.Dispose()
                    g_Cmd.Dispose()
                    g_Conn.Close()
                    ' Session transNo now holds the posted number, which replaces the draft number
                    ' used earlier in this method.
                    Session("transNo") = transNo
                    ' The posted document becomes read-only. Editing, saving, posting, cancelling
                    ' and customer search are hidden or disabled, and printing is enabled.
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    InitializeSession()
                    ViewData()
                    GetPrintLayout()

                    btnPost.Visible = False
                    btnCancel.Visible = False
                    btnPrints.Disabled = False
                    btnEdit.Enabled = False
                    btnSaveAsDraft.Visible = False
                    btnClose.Visible = False
                    lnkSearchCustomer.Style("display") = "none"

                    ' The items, schedule and down-payment grids are reloaded after commit, so
                    ' they show the posted rows.
                    PopulateItems(Nothing)
                    PopulateSchedule()
                    PopulateDP()
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                    EnableDisableGvList(False)

                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                Catch ex As Exception
                    ' Rollback is attempted only while the connection is still open. An exception
                    ' thrown after the commit above reaches this point with the connection already
                    ' closed, so no rollback is tried.
                    If g_Conn.State = ConnectionState.Open Then g_TRANS.Rollback()
                    g_DA.Dispose()
                    g_Cmd.Dispose()
                    g_Conn.Close()
                    ' Single quotes are stripped from the error text before it is passed to the
                    ' popup.
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If
        Loop

    End Sub

End Class
