' Posts an A/R Reserve Invoice from the page's form inside one serializable MySQL transaction.
' PostDocument first picks a transaction number that no invoiceh row uses yet. It then either
' rewrites the saved draft header or inserts a new header, and moves the invoice lines and
' down-payment links onto that number. In the same transaction it reduces the remaining amount on
' applied down-payment invoices, writes the payment schedule from the chosen terms, and lowers
' open quantities on the sales orders or deliveries the lines came from. Only after the commit
' does it refresh the page into its posted state; a validation stop or any exception rolls
' everything back instead.
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web


Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes a candidate number in transNo and hands back, through ByRef, the number the invoice
    ''' was posted under. Session must hold dbName, brcode, usercd, stat, transNo, shipToAddress and
    ''' billToAddress. The form's date and amount boxes must also parse, because a failed CDate or
    ''' CDbl ends in the Catch below and nothing is saved.
    ''' </summary>
    Sub PostDocument(ByRef transNo As String)
        Dim oBasePage As New BasePage
        Dim g_Fetch As String = ""
        Dim dt As New DataTable
        ' Drives the loop below. It stays True while the candidate number is already taken, and
        ' turns False once a free number has been found and posting has been tried.
        Dim bNewTransaction As Boolean = True

        ' One connection, command, transaction and adapter serve every statement below. Parameters
        ' are cleared only at chosen points, so some statements reuse the parameters of the
        ' statement before them.
        Dim mySQLConnection As New MySqlConnection
        Dim mySQLCommand As New MySqlCommand
        Dim mySQLTransaction As MySqlTransaction
        Dim mySQLDataAdapter As New MySqlDataAdapter
        Dim dsTerms As New DataSet
        ' Highest numeric suffix among the branch's invoice numbers; the next number is this value
        ' plus one.
        Dim maxTrans As Long = 0

        ' The connection comes from BasePage for the database named in the session, and every
        ' statement below runs on it under one transaction.
        mySQLConnection = oBasePage.GetConnection(Session("dbName"))

        mySQLConnection.Open()
        ' Under InnoDB's Serializable level, plain SELECTs take shared locks, so the max and
        ' existence reads below hold their rows until commit or rollback.
        mySQLTransaction = mySQLConnection.BeginTransaction(IsolationLevel.Serializable)
        Try

        ' Every statement below, including the adapter fills built from this command, reuses this
        ' one command object, so they all run inside the transaction.
        With mySQLCommand
            .Connection = mySQLConnection
            .Transaction = mySQLTransaction
        End With

        ' A draft always gets a fresh number from the branch's highest suffix. Other statuses keep
        ' the number passed in, which the loop below still checks for a clash.
        If Session("stat") = "Draft" Then

            '--------- GET A VALID TrasnNo (NON-EXISTING) ----------
            Dim dSet As New DataSet
            ' right(transNo,6) cast to unsigned reads the six-digit suffix as a number, and ifnull
            ' turns a branch with no invoices into 0. Example: a highest number ending in 000041
            ' gives 41.
            g_Fetch = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " &
                        "FROM invoiceh where brcode=@brcode"
            mySQLCommand.CommandText = g_Fetch
            ' Timeout of 360 seconds. It is set again before each read because the same command
            ' object carries every statement.
            mySQLCommand.CommandTimeout = 360
            mySQLCommand.Parameters.Clear()
            mySQLCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
            ' A new adapter is built around the shared command for each read, so it runs with the
            ' command's connection, transaction and current parameters.
            mySQLDataAdapter = New MySqlDataAdapter(mySQLCommand)
            mySQLDataAdapter.Fill(dSet)
            dt = dSet.Tables(0)

            ' The aggregate query returns a single row, so only the first row is read.
            For Each dr As Object In dt.Rows
                maxTrans = dr("MaxTrans")
                Exit For
            Next

            ' PadLeft pads the suffix to six digits: with brcode 01 and maxTrans 41 the number is
            ' AR-01-000042. Past 999999 the suffix grows to seven digits, while the max query
            ' still reads only the last six.
            transNo = "AR-" & Session("brcode") & "-" & (maxTrans + 1).ToString.PadLeft(6, "0")
        End If

        ' Each pass checks the candidate against invoiceh. A taken number produces a new
        ' max-plus-one candidate and another pass. A free number leads to posting, after which the
        ' flag is False and the loop ends, whether posting committed or failed.
        Do While bNewTransaction = True
            Dim da As New DataSet
            g_Fetch = "Select * From invoiceh where transNo = @transNo"
            mySQLCommand.CommandText = g_Fetch
            mySQLCommand.CommandTimeout = 360
            mySQLCommand.Parameters.Clear()
            ' Trim keeps stray spaces around the number from hiding a clash.
            mySQLCommand.Parameters.AddWithValue("@transNo", Trim(transNo))
            mySQLDataAdapter = New MySqlDataAdapter(mySQLCommand)
            mySQLDataAdapter.Fill(da)
            dt = da.Tables(0)

            ' A clash replaces the candidate with the branch's highest suffix plus one, the same
            ' rule used for drafts, and the loop checks the new value again.
            If dt.Rows.Count > 0 Then
                'Generate another Trans No.
                bNewTransaction = True
                '--------- GET A VALID NEXT TrasnNo (NON-EXISTING) ----------
                Dim dSet As New DataSet
                g_Fetch = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " &
                            "FROM invoiceh where brcode=@brcode"
                mySQLCommand.CommandText = g_Fetch
                mySQLCommand.CommandTimeout = 360
                mySQLCommand.Parameters.Clear()
                mySQLCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                mySQLDataAdapter = New MySqlDataAdapter(mySQLCommand)
                mySQLDataAdapter.Fill(dSet)
                dt = dSet.Tables(0)

                For Each dr As Object In dt.Rows
                    maxTrans = dr("MaxTrans")
                    Exit For
                Next

                transNo = "AR-" & Session("brcode") & "-" & (maxTrans + 1).ToString.PadLeft(6, "0")
            Else
                ' Set before posting starts, so the loop ends after this pass even when the Catch
                ' below runs or a validation stop exits the method.
                bNewTransaction = False
                ' Any failure from here on is handled by the Catch below, which rolls back and
                ' reports. The outer Finally only closes the connection.
                Try

                    ' A draft saved earlier has its invoiceh row updated in place, found by
                    ' draftNo equal to the session number. A new document, or any other status,
                    ' takes the insert branch instead. VB's And evaluates both sides of the test.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then

                        ''---------- GET UDF Values
                        Dim updUDF As String = ""
                        Dim dtUDF As New DataTable
                        ' Cleared once here. The UDF parameters added in the loop stay in the
                        ' collection for the update further down, which adds the header parameters
                        ' after them.
                        mySQLCommand.Parameters.Clear()
                        ' Each row describes one user-defined column. For dataType A the text is
                        ' bound as a parameter; for dataType N a checked number is written into
                        ' the SQL. validationType N reads a TextBox named txtU_ plus aliasID, and
                        ' V reads a DropDownList named cboU_ plus aliasID. Rows with other codes
                        ' add nothing.
                        dtUDF = CustomFields(g_TableName)
                        For Each dr As DataRow In dtUDF.Rows
                            If dr("dataType") = "A" Then
                                Dim tmpAttribute = dr("validationType")
                                Select Case tmpAttribute
                                    Case "N"
                                        ' TryCast gives Nothing when the control is missing or of
                                        ' another type. Reading Text then throws, which lands in
                                        ' the Catch and rolls back.
                                        Dim txtBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                        If Trim(updUDF) = "" Then
                                            ' Each entry ends with a comma, so the whole list can
                                            ' sit between tax and wtaxamount in the SET clause
                                            ' without further joining.
                                            updUDF = "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                        Else
                                            updUDF = updUDF & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                        End If
                                        ' Text values are bound as parameters named @U_ plus
                                        ' aliasID, matching the placeholders written into updUDF.
                                        mySQLCommand.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtBox.Text))
                                    Case "V"
                                        Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                        If Trim(updUDF) = "" Then
                                            updUDF = "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                        Else
                                            updUDF = updUDF & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                                        End If
                                        mySQLCommand.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(cbo.SelectedValue))
                                End Select
                            ElseIf dr("dataType") = "N" Then
                                Dim tmpAttribute = dr("validationType")
                                Select Case tmpAttribute
                                    Case "N"
                                        Dim txtBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                        ' IsNumeric screens the value first so the CDbl below
                                        ' cannot fail. A rejected value stops posting, with a
                                        ' message naming the field from descr.
                                        If IsNumeric(txtBox.Text) Then
                                            If Trim(updUDF) = "" Then
                                                ' The converted number goes into the SET clause as a
                                                ' quoted literal rather than as a parameter.
                                                updUDF = "U_" & dr("aliasID") & " = '" & CDbl(txtBox.Text) & "',"
                                            Else
                                                updUDF = updUDF & "U_" & dr("aliasID") & " = '" & CDbl(txtBox.Text) & "',"
                                            End If
                                        Else
                                            ' Single quotes are stripped from the field
                                            ' description before it reaches ShowPopupMessage.
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", "") & " ", "Invalid entry")
                                            ' Nothing has been written yet, so the rollback only
                                            ' releases the locks taken by the earlier reads. The
                                            ' Finally block then closes the already closed
                                            ' connection again.
                                            mySQLTransaction.Rollback()
                                            mySQLConnection.Close()
                                            Exit Sub
                                        End If
                                    Case "V"
                                        Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                        ' For a dropdown the selected value is checked, and an
                                        ' empty selection is not numeric, so it stops posting as
                                        ' well.
                                        If IsNumeric(cbo.SelectedValue) Then
                                            If Trim(updUDF) = "" Then
                                                updUDF = "U_" & dr("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                            Else
                                                updUDF = updUDF & "U_" & dr("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", "") & " ", "Invalid entry")
                                            mySQLTransaction.Rollback()
                                            mySQLConnection.Close()
                                            Exit Sub
                                        End If
                                End Select
                            End If

                        Next

                        ' The header keeps its row, and its number, status Open and every form
                        ' value are replaced. Dates pass through CDate and are written as
                        ' yyyy-MM-dd literals; amounts pass through CDbl. amountPaid starts at 0
                        ' and amountBalance equals totalPaymentDue, so the whole amount is
                        ' outstanding.
                        g_Fetch = "Update invoiceh set " & _
                                    "   transNo = @transNo, " & _
                                    "   brcode = @brcode, " & _
                                    "   status = 'Open', " & _
                                    "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                    "   invType = '" & "A/R Reserve Invoice" & "', " & _
                                    "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                    "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                    "   customercode = @customercode, " & _
                                    "   customerRefNo = @customerRefNo, " & _
                                    "   remarks = @remarks, " & _
                                    "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                    "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                    "   downpayment = '" & CDbl(txtDownPayment.Text) & "', " & _
                                    "   tax = '" & CDbl(txtTax.Text) & "', " & _
                                    updUDF & _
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
                                    "   lastmodifiedByUser = @usercd, " & _
                                    "   shipToAddress = @shipToAddress, " & _
                                    "   billToAddress = @billToAddress, " & _
                                    "   freight = '" & CDbl(txtFreight.Text) & "', " & _
                                    "   childBP = @childBP " & _
                                    "Where draftNo = @draftNo "

                        mySQLCommand.CommandText = g_Fetch
                        mySQLCommand.CommandType = CommandType.Text
                        ' Header parameters are added after the UDF parameters already in the
                        ' collection, so the statement binds both sets.
                        mySQLCommand.Parameters.AddWithValue("@transNo", transNo)
                        mySQLCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                        mySQLCommand.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                        mySQLCommand.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                        mySQLCommand.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        mySQLCommand.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        mySQLCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        mySQLCommand.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        mySQLCommand.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        mySQLCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                        ' Ship-to and bill-to addresses come from the session, not from form
                        ' controls.
                        mySQLCommand.Parameters.AddWithValue("@shipToAddress", Session("shipToAddress"))
                        mySQLCommand.Parameters.AddWithValue("@billToAddress", Session("billToAddress"))
                        mySQLCommand.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                        ' The draft's current number in the session selects the row, and @transNo
                        ' writes the new number into it.
                        mySQLCommand.Parameters.AddWithValue("@draftNo", Session("transNo"))
                        mySQLCommand.ExecuteNonQuery()

                        'update other tables with the new transNo.
                        g_Fetch = "Update invoicel set " & _
                                  "   transno=@transNo, " & _
                                  "   openqty=qty" & _
                                  " Where transNo = @draftNo "
                        ' Lines still carrying the draft number move to the posted number, and
                        ' openqty is reset to the full qty, so each line starts with its whole
                        ' quantity open.
                        mySQLCommand.CommandText = g_Fetch
                        mySQLCommand.CommandType = CommandType.Text
                        mySQLCommand.Parameters.Clear()
                        mySQLCommand.Parameters.AddWithValue("@transNo", Trim(transNo))
                        mySQLCommand.Parameters.AddWithValue("@draftNo", Session("transNo"))
                        mySQLCommand.ExecuteNonQuery()

                        'DownPayment Detail Table
                        g_Fetch = "Update invoiceDP set " & _
                                  "   invtransno=@transNo" & _
                                  " Where invtransno = @draftNo "
                        ' Parameters are not cleared, so this update reuses @transNo and @draftNo
                        ' from the line update just above.
                        mySQLCommand.CommandText = g_Fetch
                        mySQLCommand.CommandType = CommandType.Text
                        mySQLCommand.ExecuteNonQuery()

                    Else

                        ''---------- GET UDF Values
                        Dim updUDF As String = ""
                        ' Collects the values or placeholders for the UDF columns listed in
                        ' updUDF, in the same order.
                        Dim updUDFValues As String = ""
                        Dim dtUDF As New DataTable
                        ' Cleared once; the UDF parameters stay in the collection for the insert
                        ' below.
                        mySQLCommand.Parameters.Clear()
                        dtUDF = CustomFields(g_TableName)
                        ' Only rows of the A or N dataTypes with an N or V validationType add a
                        ' column name to updUDF and a value to updUDFValues; other rows are
                        ' skipped. Both lists are spliced into matching positions of the
                        ' insert, so each row must add exactly one entry to each. Otherwise the
                        ' column and value counts differ and the insert fails into the Catch.
                        For Each dr As DataRow In dtUDF.Rows
                            If (dr("dataType") = "A" OrElse dr("dataType") = "N") AndAlso (dr("validationType") = "N" OrElse dr("validationType") = "V") Then
                                If Trim(updUDF) = "" Then
                                    updUDF = "U_" & dr("aliasID") & ","
                                Else
                                    updUDF = updUDF & "U_" & dr("aliasID") & ","
                                End If
                            End If

                            ' Values are added in the same row order as the column names above, so
                            ' entry k in updUDFValues matches entry k in updUDF.
                            If dr("dataType") = "A" Then
                                Dim tmpAttribute = dr("validationType")
                                Select Case tmpAttribute
                                    Case "N"
                                        Dim txtBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                        If Trim(updUDFValues) = "" Then
                                            updUDFValues = "@U_" & dr("aliasID") & ","
                                        Else
                                            updUDFValues = updUDFValues & "@U_" & dr("aliasID") & ","
                                        End If
                                        ' Bound as @U_ plus aliasID, the same name placed in
                                        ' updUDFValues.
                                        mySQLCommand.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtBox.Text))
                                    Case "V"
                                        Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                        If Trim(updUDFValues) = "" Then
                                            updUDFValues = "@U_" & dr("aliasID") & ","
                                        Else
                                            updUDFValues = updUDFValues & "@U_" & dr("aliasID") & ","
                                        End If
                                        mySQLCommand.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(cbo.SelectedValue))
                                End Select
                            ElseIf dr("dataType") = "N" Then
                                Dim tmpAttribute = dr("validationType")
                                Select Case tmpAttribute
                                    Case "N"
                                        Dim txtBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                        If IsNumeric(txtBox.Text) Then
                                            If Trim(updUDFValues) = "" Then
                                                ' Numeric UDF values become quoted literals in the
                                                ' VALUES list, not parameters.
                                                updUDFValues = "'" & CDbl(txtBox.Text) & "',"
                                            Else
                                                updUDFValues = updUDFValues & "'" & CDbl(txtBox.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", "") & " ", "Invalid entry")
                                            ' As in the draft branch, nothing has been written
                                            ' yet; the rollback releases the read locks and the
                                            ' method stops.
                                            mySQLTransaction.Rollback()
                                            mySQLConnection.Close()
                                            Exit Sub
                                        End If
                                    Case "V"
                                        Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                        If IsNumeric(cbo.SelectedValue) Then
                                            If Trim(updUDFValues) = "" Then
                                                updUDFValues = "'" & CDbl(cbo.SelectedValue) & "', "
                                            Else
                                                updUDFValues = updUDFValues & "'" & CDbl(cbo.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", "") & " ", "Invalid entry")
                                            mySQLTransaction.Rollback()
                                            mySQLConnection.Close()
                                            Exit Sub
                                        End If
                                End Select
                            End If
                        Next

                        'Insert Statement for invoiceh from header info
                        g_Fetch = "Insert Into invoiceh ( " &
                                            "transno,  " &
                                            "brcode,  " &
                                            "status,  " &
                                            "transDate,  " &
                                            "invType,  " &
                                            "deliveryDate,  " &
                                            "documentDate,  " &
                                            "customercode,  " &
                                            "customerRefNo,  " &
                                            "remarks,  " &
                                            "totalBeforeDiscount,  " &
                                            "discount,  " &
                                            "downpayment,  " &
                                            "tax, " &
                                            updUDF &
                                            " wtaxamount,  " &
                                            "totalPaymentDue,  " &
                                            "salesPerson,  " &
                                            "paymentTerms,  " &
                                            "amountPaid,  " &
                                            "amountBalance,  " &
                                            "docType,  " &
                                            "currencyCode,  " &
                                            "exchangeRate,  " &
                                            "dtAdded,  " &
                                            "addedByuser,  " &
                                            "shipToAddress,  " &
                                            "billToAddress,  " &
                                            "freight,  " &
                                            "childBP  " &
                                ") Values (  " &
                                            "@transNo,  " &
                                            "@brcode, " & _
                                            " 'Open', " & _
                                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                            " '" & "A/R Reserve Invoice" & "', " & _
                                            " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                            " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                            " @customercode, " & _
                                            " @customerRefNo, " & _
                                            " @remarks, " & _
                                            " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                            " '" & CDbl(txtDiscount.Text) & "', " & _
                                            " '" & CDbl(txtDownPayment.Text) & "', " & _
                                            " '" & CDbl(txtTax.Text) & "', " & _
                                            updUDFValues & _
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
                                            " @usercd, " & _
                                            " @shipToAddress, " & _
                                            " @billToAddress, " & _
                                            " '" & CDbl(txtFreight.Text) & "', " & _
                                            " @childBP " & _
                                            " ) "
                        ' The header is inserted as Open, with amountPaid 0 and amountBalance
                        ' equal to totalPaymentDue. updUDF and updUDFValues sit between tax and
                        ' wtaxamount in their two lists, with each entry ending in a comma.
                        mySQLCommand.CommandText = g_Fetch
                        mySQLCommand.CommandType = CommandType.Text
                        ' Header parameters are added after the UDF parameters, with no Clear in
                        ' between.
                        mySQLCommand.Parameters.AddWithValue("@transNo", Trim(transNo))
                        mySQLCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                        mySQLCommand.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                        mySQLCommand.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                        mySQLCommand.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        mySQLCommand.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        mySQLCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        mySQLCommand.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        mySQLCommand.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        mySQLCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                        mySQLCommand.Parameters.AddWithValue("@shipToAddress", Session("shipToAddress"))
                        mySQLCommand.Parameters.AddWithValue("@billToAddress", Session("billToAddress"))
                        mySQLCommand.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                        mySQLCommand.ExecuteNonQuery()

                        'update other tables with the new transNo.
                        'InvoiceDetail Table
                        g_Fetch = "Update invoicel set " & _
                                  "   transno=@transNo, " & _
                                  "   openqty=qty" & _
                                  " where transno=''" & _
                                  "       and brcode=@brcode" & _
                                  "       and usercd=@usercd"
                        ' Lines staged before posting carry an empty transno. Those of this branch
                        ' and user are claimed for the new number, and their openqty is reset to
                        ' qty.
                        mySQLCommand.CommandText = g_Fetch
                        mySQLCommand.CommandType = CommandType.Text
                        mySQLCommand.Parameters.Clear()
                        mySQLCommand.Parameters.AddWithValue("@transNo", Trim(transNo))
                        mySQLCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                        mySQLCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                        mySQLCommand.ExecuteNonQuery()

                        'DownPayment Detail Table
                        g_Fetch = "Update invoiceDP set " & _
                                  "   invtransno=@transNo " & _
                                  " where invtransno=''" & _
                                  "       and addedByUser =@usercd"
                        ' Reuses @transNo and @usercd from the line update. Unlinked down-payment
                        ' rows added by this user are tied to the invoice.
                        mySQLCommand.CommandText = g_Fetch
                        mySQLCommand.CommandType = CommandType.Text
                        mySQLCommand.ExecuteNonQuery()
                    End If

                    '--------- AR Down Payment Invoice h Table--------
                    Dim dtDP As New DataTable
                    Dim dsDP As New DataSet

                    ' Both branches have now linked the down-payment rows to transNo, so this read
                    ' finds every down payment applied to the invoice.
                    g_Fetch = "SELECT dpTransNo, " & _
                                "        appliedDP from invoiceDP " & _
                                "Where invTransNo = @transNo"
                    mySQLCommand.CommandText = g_Fetch
                    mySQLCommand.CommandTimeout = 360
                    mySQLCommand.Parameters.Clear()
                    mySQLCommand.Parameters.AddWithValue("@transNo", transNo)
                    mySQLDataAdapter = New MySqlDataAdapter(mySQLCommand)
                    mySQLDataAdapter.Fill(dsDP)
                    dtDP = dsDP.Tables(0)

                    ' One update per applied down payment. Several rows against the same
                    ' down-payment invoice each subtract their own amount.
                    For Each dr As DataRow In dtDP.Rows
                        ' MySQL evaluates single-table UPDATE assignments left to right, so the
                        ' status CASE sees remainingDP after the subtraction. Example: remainingDP
                        ' 500, appliedDP 500 and amountBalance 0 give remainingDP 0 and status
                        ' Closed; appliedDP 200 leaves 300 and Open. A null remainingDP counts as
                        ' 0.
                        g_Fetch = "Update ardownpaymentinvoiceh set " & _
                                  "    remainingDP = (ifnull(remainingDP,0) - " & CDbl(dr("appliedDP")) & "), " & _
                                  "    `status` = (Case when remainingDP=0 and amountBalance=0 then 'Closed' else 'Open' end)" & _
                                  " Where transNo = @dpTransNo"
                        mySQLCommand.CommandText = g_Fetch
                        mySQLCommand.CommandType = CommandType.Text
                        mySQLCommand.Parameters.Clear()
                        ' The down-payment number is bound as a parameter, while the applied
                        ' amount is written into the SQL as a number.
                        mySQLCommand.Parameters.AddWithValue("@dpTransNo", dr("dpTransNo"))
                        mySQLCommand.ExecuteNonQuery()

                    Next

                    Dim dtPaymentTerms As New DataTable
                    Dim dsPaymentTerms As New DataSet

                    g_Fetch = " Select DueDateBasedOn, " & _
                                "        StartMonths, " & _
                                "        StartDays, " & _
                                "        NoOfInstallments " & _
                                " From paymentterms  " & _
                                " where paymentTypeCode =@paymentTerms "
                    mySQLCommand.CommandText = g_Fetch
                    mySQLCommand.CommandTimeout = 360
                    mySQLCommand.Parameters.Clear()
                    ' The terms code is read from the dropdown again; it is the same control whose
                    ' value was written to the header above.
                    mySQLCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    mySQLDataAdapter = New MySqlDataAdapter(mySQLCommand)
                    ' Fills dsTerms, declared at the top of the method. A terms code with no row
                    ' in paymentterms writes no schedule at all.
                    mySQLDataAdapter.Fill(dsTerms)
                    dtPaymentTerms = dsTerms.Tables(0)

                    For Each dr As Object In dtPaymentTerms.Rows
                        ' More than one installment gives one schedule row per installment. One,
                        ' zero or a negative count falls to the Else branch and writes a single 1
                        ' of 1 row.
                        If dr("NoOfInstallments") > 1 Then

                            Dim _nextDueDate As Date

                            ' Posting Date starts from the transaction date on the form, System Date
                            ' from today. Any other value starts from the document date.
                            Select Case Trim(dr("DueDateBasedOn"))
                                Case "Posting Date"
                                    _nextDueDate = CDate(txtTransDate.Text)
                                Case "System Date"
                                    _nextDueDate = Date.Today
                                Case Else   'DocumentDate
                                    _nextDueDate = CDate(txtDocumentDate.Text)
                            End Select

                            ' Months are added before days. Example: a base on the 15th with
                            ' StartMonths 1 and StartDays 10 gives the 25th of the following
                            ' month. Zero or negative offsets leave the base unchanged.
                            If CInt(dr("StartMonths")) > 0 Then _nextDueDate = DateAdd(DateInterval.Month, CDbl(dr("StartMonths")), _nextDueDate)
                            If CInt(dr("StartDays")) > 0 Then _nextDueDate = DateAdd(DateInterval.Day, CDbl(dr("StartDays")), _nextDueDate)


                            Dim counter As Integer
                            ' For N installments this writes rows 1 of N through N of N, each with
                            ' its own percentage lookup and start date.
                            For counter = 1 To CInt(dr("NoOfInstallments"))

                                Dim dtSched As New DataTable
                                Dim dsSched As New DataSet
                                Dim _percent As Double = 0

                                ' The percentage for installment number counter comes from the row
                                ' whose months equals counter. No row leaves _percent at 0, so
                                ' that installment's amount is 0; with several rows, the last one
                                ' read wins.
                                g_Fetch = " Select ifnull(percentage,0) as pcent " & _
                                            " From paymenttermsschedule  " & _
                                            " where paymentTermsCode =@paymentTerms " & _
                                            "       and months = '" & counter & "'"
                                mySQLCommand.CommandText = g_Fetch
                                mySQLCommand.CommandTimeout = 360
                                mySQLCommand.Parameters.Clear()
                                mySQLCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                mySQLDataAdapter = New MySqlDataAdapter(mySQLCommand)
                                mySQLDataAdapter.Fill(dsSched)
                                dtSched = dsSched.Tables(0)
                                For Each dr1 As Object In dtSched.Rows
                                    _percent = dr1("pcent")
                                Next

                                ' Each installment is due one day before the same day of the next
                                ' month. Example: a start on the 25th gives a due date on the 24th
                                ' of the following month.
                                Dim _DueDate As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, _nextDueDate))
                                ' Example: totalPaymentDue 1200 at 25 percent gives 300. The
                                ' installments add up to the total only when the schedule
                                ' percentages add up to 100.
                                Dim _Amount As Double = CDbl(txtTotalPaymentDue.Text) * (_percent / 100)

                                ' Each installment row stores its start date in transDate, "k of
                                ' N" in sched, and the amount as both due and balance, with 0
                                ' paid.
                                g_Fetch = "Insert Into invoiceSchedule ( " &
                                            "invType,  " &
                                            "brcode,  " &
                                            "transNo,  " &
                                            "transDate,  " &
                                            "customercode,  " &
                                            "sched,  " &
                                            "duedate,  " &
                                            "amountDue,  " &
                                            "amountPaid,  " &
                                            "amountBalance,  " &
                                            "dtAdded,  " &
                                            "addedByUser  " &
                                "            ) Values (  " &
                                        " '" & "A/R Reserve Invoice" & "', " &
                                        " @brcode, " &
                                        " @transNo, " &
                                        " '" & Format(_nextDueDate, "yyyy-MM-dd") & "', " &
                                        " @customercode, " &
                                        " '" & counter & " of " & CInt(dr("NoOfInstallments")) & "', " &
                                        " '" & Format(_DueDate, "yyyy-MM-dd") & "', " &
                                        " '" & _Amount & "', " &
                                        " '0', " &
                                        " '" & _Amount & "', " &
                                        " now(), " &
                                        " @usercd " &
                                " ) "
                                mySQLCommand.CommandText = g_Fetch
                                mySQLCommand.CommandType = CommandType.Text
                                mySQLCommand.Parameters.Clear()
                                mySQLCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                                mySQLCommand.Parameters.AddWithValue("@transNo", Trim(transNo))
                                mySQLCommand.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                                mySQLCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                                mySQLCommand.ExecuteNonQuery()

                                ' Each installment starts a month after the one before. DateAdd
                                ' clamps to the month's last day, so a start on the 31st moves to
                                ' the 30th in a 30-day month, and later installments then keep the
                                ' 30th.
                                _nextDueDate = DateAdd(DateInterval.Month, 1, _nextDueDate)

                            Next

                        Else
                            ' Start date follows the same base and offset rules as in the
                            ' installment branch.
                            Dim _nextDueDate As Date

                            Select Case Trim(dr("DueDateBasedOn"))
                                Case "Posting Date"
                                    _nextDueDate = CDate(txtTransDate.Text)
                                Case "System Date"
                                    _nextDueDate = Date.Today
                                Case Else   'DocumentDate
                                    _nextDueDate = CDate(txtDocumentDate.Text)
                            End Select

                            If CInt(dr("StartMonths")) > 0 Then _nextDueDate = DateAdd(DateInterval.Month, CDbl(dr("StartMonths")), _nextDueDate)
                            If CInt(dr("StartDays")) > 0 Then _nextDueDate = DateAdd(DateInterval.Day, CDbl(dr("StartDays")), _nextDueDate)


                            ' The single row keeps the form's transaction date in transDate and
                            ' uses the start date itself as the due date, without the
                            ' month-minus-one-day step. It carries the whole totalPaymentDue as
                            ' both due and balance.
                            g_Fetch = "Insert Into invoiceSchedule ( " &
                                            "invType,  " &
                                            "brcode,  " &
                                            "transNo,  " &
                                            "transDate,  " &
                                            "customercode,  " &
                                            "sched,  " &
                                            "duedate,  " &
                                            "amountDue,  " &
                                            "amountPaid,  " &
                                            "amountBalance,  " &
                                            "dtAdded,  " &
                                            "addedByUser  " &
                            "            ) Values (  " &
                                    " '" & "A/R Reserve Invoice" & "', " &
                                    " @brcode, " &
                                    " @transNo, " &
                                    " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                    " @customercode, " &
                                    " '1 of 1', " &
                                    " '" & Format(_nextDueDate, "yyyy-MM-dd") & "', " &
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                    " '0', " &
                                    " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                    " now(), " &
                                    " @usercd " &
                            " ) "
                            mySQLCommand.CommandText = g_Fetch
                            mySQLCommand.CommandType = CommandType.Text
                            mySQLCommand.Parameters.Clear()
                            mySQLCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                            mySQLCommand.Parameters.AddWithValue("@transNo", Trim(transNo))
                            mySQLCommand.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            mySQLCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                            mySQLCommand.ExecuteNonQuery()

                        End If
                    Next

                    Dim dtBased As New DataTable
                    Dim dsBased As New DataSet

                    Dim dtLines As New DataTable

                    ' Reads the invoice's own lines, now under the posted number. Null base
                    ' references become '0' or '', so lines without a base document match neither
                    ' SO nor DEL below.
                    g_Fetch = " select qty, unitprice, wrhse, " & _
                                            "        t.serno, " & _
                                            "        ifnull(t.basedLineID,'0') as basedLineID, " & _
                                            "        ifnull(t.basedfrom,'') as basedfrom, " & _
                                            "        ifnull(t.basedtransno,'') as basedtransno, " & _
                                            "        t.itemcd " & _
                                            " from invoicel t " & _
                                            " where transno=@transNo "
                    mySQLCommand.CommandText = g_Fetch
                    mySQLCommand.CommandTimeout = 360
                    mySQLCommand.Parameters.Clear()
                    mySQLCommand.Parameters.AddWithValue("@transNo", Trim(transNo))
                    mySQLDataAdapter = New MySqlDataAdapter(mySQLCommand)
                    mySQLDataAdapter.Fill(dsBased)
                    dtBased = dsBased.Tables(0)

                    For Each dr0 As DataRow In dtBased.Rows
                        ' Parameters are bound once per line and reused by the three statements of
                        ' whichever branch runs.
                        mySQLCommand.Parameters.Clear()
                        mySQLCommand.Parameters.AddWithValue("@basedLineID", Trim(dr0("basedLineID")))
                        mySQLCommand.Parameters.AddWithValue("@basedTransNo", Trim(dr0("basedTransNo")))
                        mySQLCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                        mySQLCommand.Parameters.AddWithValue("@pageFrom", lblPageFrom.Text)
                        ' Only lines copied from a sales order (SO) or a delivery (DEL) touch
                        ' another document; all other lines pass through unchanged.
                        If dr0("basedFrom") = "SO" Then
                            'based Open Qty update based on transaction not yet closed 
                            g_Fetch = "Update salesOrderl set " & _
                                        "   openQty = (openQty - " & CDbl(dr0("qty")) & ") " & _
                                        " where solID=@basedLineID" & _
                                        "    and transNo =@basedTransNo"

                            ' The line's qty is subtracted from the open quantity of the matching
                            ' sales-order line, found by solID and document number.
                            mySQLCommand.CommandText = g_Fetch
                            mySQLCommand.CommandType = CommandType.Text
                            mySQLCommand.ExecuteNonQuery()

                            g_Fetch = "Update salesOrderl set " & _
                                        "   openQty = 0 " & _
                                        " where solID=@basedLineID" & _
                                        "    and transNo =@basedTransNo " & _
                                        "   and openQty < 0 "

                            ' A quantity larger than what was open leaves openQty negative, and
                            ' this clamps it to 0. Example: openQty 5 minus qty 8 gives -3, which
                            ' is reset to 0.
                            mySQLCommand.CommandText = g_Fetch
                            mySQLCommand.CommandType = CommandType.Text
                            mySQLCommand.ExecuteNonQuery()


                            ' The header becomes Closed when the open quantities of its lines with
                            ' qty >= 0 sum to zero, or when there are no such lines (ifnull gives
                            ' 0). Otherwise it stays Open. Headers already Closed are skipped, so
                            ' their closing stamp is kept. dtClosed, closedByuser and
                            ' closedFromModule are written only when the header becomes Closed.
                            g_Fetch = "Update salesOrderh set " & _
                                      "   `status` = (Case ifnull((Select sum(openQty) " & _
                                      "                           From salesOrderl " & _
                                      "                            Where  qty >= 0 and TransNo = @basedTransNo),0)" & _
                                      "                   When 0 then 'Closed'" & _
                                      "                   Else 'Open'" & _
                                      "              End)," & _
                                      "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                      "   closedByuser = if(`status` = 'Closed', @usercd, closedByuser), " & _
                                      "  closedFromModule = if(`status` = 'Closed', @pageFrom, closedFromModule) " & _
                                      "where transNo =@basedTransNo " & _
                                      "   and `status` <> 'Closed' "

                            ' Runs after the line has been reduced and clamped, so the sum in the
                            ' status test sees the final open quantities.
                            mySQLCommand.CommandText = g_Fetch
                            mySQLCommand.CommandType = CommandType.Text
                            mySQLCommand.ExecuteNonQuery()
                        ElseIf dr0("basedFrom") = "DEL" Then
                            'based Open Qty update based on transaction not yet closed 
                            g_Fetch = "Update deliveryl set " & _
                                        "   openQty = (openQty - " & CDbl(dr0("qty")) & ") " & _
                                        " where dellID=@basedLineID" & _
                                        "    and transNo =@basedTransNo"

                            ' Same three steps as for a sales order, on the delivery line matched
                            ' by dellID and its document number.
                            mySQLCommand.CommandText = g_Fetch
                            mySQLCommand.CommandType = CommandType.Text
                            mySQLCommand.ExecuteNonQuery()

                            g_Fetch = "Update deliveryl set " & _
                                        "   openQty = 0 " & _
                                        " where dellID=@basedLineID" & _
                                        "    and transNo =@basedTransNo " & _
                                        "   and openQty < 0 "

                            mySQLCommand.CommandText = g_Fetch
                            mySQLCommand.CommandType = CommandType.Text
                            mySQLCommand.ExecuteNonQuery()


                            ' Same status rule as salesOrderh: the delivery header closes once its
                            ' lines with qty >= 0 have no open quantity left, and the closing
                            ' stamp is written only then.
                            g_Fetch = "Update deliveryh set " & _
                                      "   `status` = (Case ifnull((Select sum(openQty) " & _
                                      "                           From deliveryl " & _
                                      "                            Where  qty >= 0 and TransNo = @basedTransNo),0)" & _
                                      "                   When 0 then 'Closed'" & _
                                      "                   Else 'Open'" & _
                                      "              End)," & _
                                      "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " & _
                                      "   closedByuser = if(`status` = 'Closed', @usercd, closedByuser), " & _
                                      "  closedFromModule = if(`status` = 'Closed', @pageFrom, closedFromModule) " & _
                                      "where transNo =@basedTransNo " & _
                                      "   and `status` <> 'Closed' "

                            mySQLCommand.CommandText = g_Fetch
                            mySQLCommand.CommandType = CommandType.Text
                            mySQLCommand.ExecuteNonQuery()
                        End If
                    Next

                    '------------- COMMIT TRANSACTION -----------

                    mySQLTransaction.Commit() 'Commit the transaction

                    'dispose command and connection objects
                    mySQLDataAdapter.Dispose()
                    ' Everything written above is final once the commit returns; what follows only
                    ' refreshes the page.
                    mySQLCommand.Dispose()
                    ' Closing here means a later failure finds the connection closed, and the
                    ' Catch then skips its rollback.
                    mySQLConnection.Close()

                    ' The session now holds the posted number in place of the draft number, before
                    ' the page is reloaded below.
                    Session("transNo") = transNo

                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    'Check the type of print layout available
                    InitializeSession()
                    ' These calls run after Session("transNo") holds the posted number.
                    ViewData()
                    GetPrintLayout()
                    ' Post and Cancel are hidden once the document is posted.
                    btnPost.Visible = False
                    btnCancel.Visible = False
                    btnClose.Visible = True


                    ' The test reads lblStatus after the calls above have run, so it sees whatever
                    ' status they leave, not only the Open set just before them.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If

                    btnEdit.Enabled = False
                    btnSaveAsDraft.Visible = False
                    ' This later assignment wins over the True set above, so the Close button ends
                    ' up hidden.
                    btnClose.Visible = False
                    lnkSearchCustomer.Style("display") = "none"

                    ' PopulateItems, PopulateSchedule and PopulateDP run after the commit, on rows
                    ' this method has just written.
                    PopulateItems(Nothing)
                    PopulateSchedule()
                    PopulateDP()

                    ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    EnableDisableGvList(False)
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False

                Catch ex As Exception
                    ' Before the commit the connection is open, and the rollback undoes every
                    ' write of this pass. After the commit the connection is already closed, so a
                    ' failure during the page refresh skips the rollback and is only reported.
                    If mySQLConnection.State = ConnectionState.Open Then mySQLTransaction.Rollback()
                    'dispose command and connection objects
                    mySQLDataAdapter.Dispose()
                    mySQLCommand.Dispose()
                    mySQLConnection.Close()
                    ' Single quotes are stripped from the exception text before it is shown.
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    ' The loop still ends after this, because bNewTransaction was set to False
                    ' before the inner Try.
                    TransactionError = True
                End Try


            End If
        Loop
        Finally
            ' Closing a connection with an open transaction rolls it back and releases its locks.
            mySQLConnection.Close()
        End Try

    End Sub
End Class
