' Saves an A/R reserve invoice as a draft inside one MySQL transaction. It either inserts a new
' invoiceh header or updates the draft whose number is held in Session("transNo"). For a new draft
' it generates a number and regenerates it until no invoiceh row carries it. It then inserts the
' header and stamps the user's unassigned invoicel and invoiceDP rows with that number.
' User-defined header fields are read from controls in pnlUDF and spliced into the SQL as extra
' columns and named parameters on the same MySqlCommand as the fixed fields. After a commit the
' page is set to its saved state and Session("transNo") keeps the number for the next call; an
' exception instead rolls back and shows an error popup.
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The path depends on Session("transNo"): empty means a new draft is inserted, otherwise the
    ''' existing draft with that number is updated. Each path runs all of its statements on one
    ''' connection and one transaction, and commits only after the last statement has succeeded.
    ''' </summary>
    Public Sub SaveDraftDocument()
        ' ogdb supplies both the lookup query and the connection, each opened against the database
        ' named in Session("dbName").
        Dim ogdb As New BasePage
        Dim ostring As String = ""
        Dim otransNo As New DataTable

        ' Starts True so the loop body runs at least once. It turns False as soon as a generated
        ' number is found unused, and that also ends the loop after the single save attempt,
        ' whether the save succeeded or failed.
        Dim isExist As Boolean = True

        ' With late-bound comparison, a session value that was never set compares equal to the
        ' empty string, so an unset number also takes the insert path.
        If (Session("transNo") = "") Then
            ' The candidate number is written into txtTransNo, and every later statement reads the
            ' draft number from that textbox.
            txtTransNo.Text = GenerateNewDraftNo()
            Do While isExist = True
                ' Uniqueness is checked against invoiceh. Single quotes are
                ' doubled so the number can sit inside the quoted literal.
                ostring = "Select * From invoiceh where draftNo = '" & Replace(Trim(txtTransNo.Text), "'", "''") & "'"
                ' Only the row count of the result is used.
                otransNo = ogdb.GetSQLQuery(ostring, Session("dbName"))
                ' Any matching row means the number is taken; a fresh one is generated and the
                ' loop queries again.
                If (otransNo.Rows.Count > 0) Then
                    isExist = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    isExist = False
                    ' Reached only with an unused number. The connection, command and transaction
                    ' belong to this pass, and the one command object is reused for every
                    ' statement that follows.
                    Dim mysqlConn = New MySqlConnection
                    Dim mysqlCmd = New MySqlCommand
                    Dim mySqltrans As MySqlTransaction
                    Dim mysqlAdapter = New MySqlDataAdapter
                    Dim mySqlDs = New DataSet

                    mysqlConn = ogdb.GetConnection(Session("dbName"))
                    mysqlConn.Open()
                    ' ReadCommitted: each statement sees rows that other sessions committed before
                    ' it ran, and nothing written here is visible to them until Commit.
                    mySqltrans = mysqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With mysqlCmd
                        .Connection = mysqlConn
                        .Transaction = mySqltrans
                    End With

                    Try
                        ' A non-numeric exchange rate is overwritten with 1 in the textbox itself.
                        ' The CDbl of it further down therefore always gets a number, and the page
                        ' shows the rate that was stored.
                        If IsNumeric(txtExchangeRate.Text) = False Then
                            txtExchangeRate.Text = "1"
                        End If

                        ' Picks between inserting a new header and moving an existing draft to a
                        ' new number. The test uses the trimmed session value.
                        If Trim(Session("transNo")) = "" Then
                            ' Save the header
                            ' Add the custom fields
                            Dim strCustom1, strCustom2 As String
                            ' strCustom1 collects the user-defined column names for the insert and
                            ' strCustom2 the matching placeholders. Every entry ends in a comma so
                            ' the fixed column written after them can follow directly.
                            strCustom1 = ""
                            strCustom2 = ""
                            Dim oCustomHeaderTable As New DataTable
                            ' Each row describes one user-defined field. dataType A values are
                            ' bound as trimmed strings, while dataType N values are checked with
                            ' IsNumeric and bound as Double. validationType N reads textbox
                            ' txtU_<aliasID> and V reads dropdown cboU_<aliasID>. A row with any
                            ' other code adds nothing.
                            oCustomHeaderTable = CustomFields(g_TableName)
                            For Each oHeaderRow In oCustomHeaderTable.Rows
                                ' Snapshot taken so the code after the Select can tell whether
                                ' this row appended a placeholder.
                                Dim strPrevCustom2 As String = strCustom2
                                If oHeaderRow("dataType") = "A" Then
                                    Select Case oHeaderRow("validationType")
                                        Case "N"
                                            ' If pnlUDF has no control with this ID, TryCast
                                            ' yields Nothing and reading .Text throws. The Catch
                                            ' below then rolls the transaction back and shows the
                                            ' error.
                                            Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oHeaderRow("aliasID")), TextBox)
                                            If Trim(strCustom2) = "" Then
                                                strCustom2 = "@U_" & oHeaderRow("aliasID") & ","
                                            Else
                                                strCustom2 = strCustom2 & "@U_" & oHeaderRow("aliasID") & ","
                                            End If
                                            ' Custom parameters go onto the command before its
                                            ' CommandText is set. They stay in the collection next
                                            ' to the fixed parameters that the insert adds later.
                                            mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), Trim(oTextBox.Text))
                                        Case "V"
                                            Dim oCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oHeaderRow("aliasID")), DropDownList)
                                            If Trim(strCustom2) = "" Then
                                                strCustom2 = "@U_" & oHeaderRow("aliasID") & ","
                                            Else
                                                strCustom2 = strCustom2 & "@U_" & oHeaderRow("aliasID") & ","
                                            End If
                                            mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), Trim(oCombo.SelectedValue))
                                    End Select
                                ElseIf oHeaderRow("dataType") = "N" Then
                                    Select Case oHeaderRow("validationType")
                                        Case "N"
                                            Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oHeaderRow("aliasID")), TextBox)
                                            ' A non-numeric entry shows a popup and stops the save.
                                            If IsNumeric(oTextBox.Text) = True Then
                                                If Trim(strCustom2) = "" Then
                                                    strCustom2 = "@U_" & oHeaderRow("aliasID") & ","
                                                Else
                                                    strCustom2 = strCustom2 & "@U_" & oHeaderRow("aliasID") & ","
                                                End If
                                                ' Bound as a Double, so the column receives a number
                                                ' and not the typed text.
                                                mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), CDbl(oTextBox.Text))
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(oHeaderRow("descr"), "'", ""), "Invalid entry")
                                                ' Exit Sub skips the cleanup after the Try, so the
                                                ' transaction, command and connection are released
                                                ' here. Returning also leaves the Do loop, and
                                                ' nothing has been written yet.
                                                mySqltrans.Rollback()
                                                mysqlCmd.Dispose()
                                                mysqlConn.Close()
                                                Exit Sub
                                            End If
                                        Case "V"
                                            Dim oCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oHeaderRow("aliasID")), DropDownList)
                                            ' A numeric dropdown value is bound as a Double. A
                                            ' non-numeric selection only shows the popup: no
                                            ' placeholder or parameter is added, and the save goes
                                            ' on without that column.
                                            If IsNumeric(oCombo.SelectedValue) = True Then
                                                If Trim(strCustom2) = "" Then
                                                    strCustom2 = "@U_" & oHeaderRow("aliasID") & ", "
                                                Else
                                                    strCustom2 = strCustom2 & "@U_" & oHeaderRow("aliasID") & ", "
                                                End If
                                                mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), CDbl(oCombo.SelectedValue))
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(oHeaderRow("descr"), "'", ""), "Invalid entry")
                                            End If
                                    End Select
                                End If
                                ' A column name is added only when this row added a placeholder,
                                ' which keeps both lists the same length and in the same order.
                                ' Example: with Color (A,V) selected as Red and Weight (N,V) set
                                ' to 2.5, strCustom1 becomes "U_Color,U_Weight," and strCustom2
                                ' becomes "@U_Color,@U_Weight, ". If the Weight dropdown held a
                                ' non-number, both lists would hold only the Color entry.
                                If strCustom2 <> strPrevCustom2 Then
                                    If Trim(strCustom1) = "" Then
                                        strCustom1 = "U_" & oHeaderRow("aliasID") & ","
                                    Else
                                        strCustom1 = strCustom1 & "U_" & oHeaderRow("aliasID") & ","
                                    End If
                                End If
                            Next

                            ' Both custom lists are spliced in right after tax, so their columns
                            ' and values line up. transno is written as an empty string, status as
                            ' Draft, invType as A/R Reserve Invoice, amountPaid as 0 and dtAdded
                            ' from the server clock. The generated number goes into draftNo.
                            ostring = "Insert Into invoiceh ( " _
                                    & "transno, " _
                                    & " draftNo, " _
                                    & " brcode, " _
                                    & " status, " _
                                    & " transDate, " _
                                    & " invType, " _
                                    & " deliveryDate, " _
                                    & " documentDate, " _
                                    & " customercode, " _
                                    & " customerRefNo, " _
                                    & " remarks, " _
                                    & " totalBeforeDiscount, " _
                                    & " discount, " _
                                    & " downpayment, " _
                                    & " tax, " _
                                    & strCustom1 _
                                    & " wtaxamount, " _
                                    & " totalPaymentDue, " _
                                    & " salesPerson, " _
                                    & " paymentTerms, " _
                                    & " amountPaid, " _
                                    & " amountBalance, " _
                                    & " docType, " _
                                    & " currencyCode, " _
                                    & " exchangeRate, " _
                                    & " dtAdded, " _
                                    & " addedByuser, " _
                                    & " shipToAddress, " _
                                    & " billToAddress, " _
                                    & " freight, " _
                                    & " childBP " _
                                    & " ) " _
                                    & "Values ( " _
                                    & " '', " _
                                    & " @draftNo, " _
                                    & " @brcode, " _
                                    & " 'Draft', " _
                                    & " @transDate, " _
                                    & " 'A/R Reserve Invoice', " _
                                    & " @deliveryDate, " _
                                    & " @documentDate, " _
                                    & " @customercode, " _
                                    & " @customerRefNo, " _
                                    & " @remarks, " _
                                    & " @totalBeforeDiscount, " _
                                    & " @discount, " _
                                    & " @downpayment, " _
                                    & " @tax, " _
                                    & strCustom2 _
                                    & " @wtaxamount, " _
                                    & " @totalPaymentDue, " _
                                    & " @salesPerson, " _
                                    & " @paymentTerms, " _
                                    & " '0', " _
                                    & " @amountBalance, " _
                                    & " @docType, " _
                                    & " @currencyCode, " _
                                    & " @exchangeRate, " _
                                    & " now(), " _
                                    & " @addedByuser, " _
                                    & " @shipToAddress, " _
                                    & " @billToAddress, " _
                                    & " @freight, " _
                                    & " @childBP " _
                                    & " ) "
                            With mysqlCmd
                                .CommandText = ostring
                                .CommandType = CommandType.Text
                                ' Parameters are matched by name, so the order in which they are
                                ' added does not matter.
                                .Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                                ' Concatenating with an empty string turns a missing session value
                                ' into an empty string instead of Nothing.
                                .Parameters.AddWithValue("@brcode", Session("brcode") & "")
                                ' CDate parses the text using the current culture and throws on a
                                ' date it cannot read; that exception reaches the Catch and
                                ' nothing is saved. A parsed date is sent as yyyy-MM-dd text.
                                .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                                .Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                                .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                                ' CDbl throws on an empty or non-numeric amount box, which
                                ' likewise ends in the Catch with the transaction rolled back.
                                .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .Parameters.AddWithValue("@downpayment", CDbl(txtDownPayment.Text))
                                .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                                .Parameters.AddWithValue("@wtaxamount", CDbl(txtWtaxAmount.Text))
                                .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                                .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                ' The balance takes the value of totalPaymentDue, to match an
                                ' amountPaid of 0. For example, a due of 1500 stores a balance of
                                ' 1500.
                                .Parameters.AddWithValue("@amountBalance", CDbl(txtTotalPaymentDue.Text))
                                .Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                                .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                                ' The session user is recorded as addedByuser. The same user code
                                ' is the filter for the invoicel and invoiceDP rows claimed next.
                                .Parameters.AddWithValue("@addedByuser", Session("usercd") & "")
                                ' Ship-to and bill-to addresses come from the session, not from
                                ' controls on this page.
                                .Parameters.AddWithValue("@shipToAddress", Session("shipToAddress") & "")
                                .Parameters.AddWithValue("@billToAddress", Session("billToAddress") & "")
                                .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                                .Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                                .ExecuteNonQuery()
                            End With

                            ' Claims detail rows that still have an empty transno and lnstatus for
                            ' this branch and user. Each is stamped with the draft number, openqty
                            ' is reset to qty and lnstatus becomes POSTED. After that, this same
                            ' filter no longer matches them.
                            ostring = "Update invoicel set " _
                                & "   transno=@transNo, " _
                                & "   openqty=qty, " _
                                & "   lnstatus='POSTED' where transno='' " _
                                & "       and lnstatus='' " _
                                & "       and brcode=@brcode" _
                                & "       and usercd=@usercd"
                            With mysqlCmd
                                .CommandText = ostring
                                .CommandType = CommandType.Text
                                ' Clear is needed because the command is reused: the insert's
                                ' parameters, including the @U_ ones and the earlier @brcode,
                                ' would otherwise still be attached. @brcode is added again after
                                ' the clear.
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@brcode", Session("brcode") & "")
                                .Parameters.AddWithValue("@usercd", Session("usercd") & "")
                                .ExecuteNonQuery()
                            End With
                            ' update invoiceDP table
                            ostring = "Update invoiceDP set " _
                                    & "   invtransno=@transNo where invtransno='' " _
                                & "       and addedByUser=@usercd"
                            With mysqlCmd
                                .CommandText = ostring
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@usercd", Session("usercd") & "")
                                .ExecuteNonQuery()
                            End With

                        Else
                            ' Moves an existing draft to a new number. The header, its invoicel
                            ' rows and its invoiceDP rows go from the number in Session("transNo")
                            ' to the number now in txtTransNo. Here custom fields become "U_x =
                            ' @U_x," assignments instead of separate column and value lists.
                            Dim strCustom As String
                            strCustom = ""

                            Dim oCustomHeaderTable As New DataTable
                            ' Same field scan as the insert branch. Its parameters again go onto
                            ' the shared command before the command's text is set.
                            oCustomHeaderTable = CustomFields(g_TableName)
                            For Each oHeaderRow In oCustomHeaderTable.Rows
                                If oHeaderRow("dataType") = "A" Then
                                    Select Case oHeaderRow("validationType")
                                        Case "N"
                                            Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oHeaderRow("aliasID")), TextBox)
                                            If Trim(strCustom) = "" Then
                                                strCustom = "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                            Else
                                                strCustom = strCustom & "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                            End If
                                            mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), Trim(oTextBox.Text))
                                        Case "V"
                                            Dim oCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oHeaderRow("aliasID")), DropDownList)
                                            If Trim(strCustom) = "" Then
                                                strCustom = "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                            Else
                                                strCustom = strCustom & "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                            End If
                                            mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), Trim(oCombo.SelectedValue))
                                    End Select
                                ElseIf oHeaderRow("dataType") = "N" Then
                                    Select Case oHeaderRow("validationType")
                                        Case "N"
                                            Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oHeaderRow("aliasID")), TextBox)
                                            If IsNumeric(oTextBox.Text) = True Then
                                                If Trim(strCustom) = "" Then
                                                    strCustom = "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                                Else
                                                    strCustom = strCustom & "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                                End If
                                                mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), CDbl(oTextBox.Text))
                                            Else
                                                ' Same early exit as the insert branch: roll back,
                                                ' release the command and connection, then leave
                                                ' before any statement has run.
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(oHeaderRow("descr"), "'", ""), "Invalid entry")
                                                mySqltrans.Rollback()
                                                mysqlCmd.Dispose()
                                                mysqlConn.Close()
                                                Exit Sub
                                            End If
                                        Case "V"
                                            Dim oCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oHeaderRow("aliasID")), DropDownList)
                                            If IsNumeric(oCombo.SelectedValue) = True Then
                                                If Trim(strCustom) = "" Then
                                                    strCustom = "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ", "
                                                Else
                                                    strCustom = strCustom & "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ", "
                                                End If
                                                mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), CDbl(oCombo.SelectedValue))
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(oHeaderRow("descr"), "'", ""), "Invalid entry")
                                            End If
                                    End Select
                                End If
                            Next

                            ' The WHERE uses @oldDraftNo, the session number, while draftNo is set
                            ' to the new number. strCustom sits after tax, and its trailing comma
                            ' lets wtaxamount follow.
                            ostring = "Update invoiceh set " _
                                & "   draftNo = @draftNo, " _
                                & "   brcode = @brcode, " _
                                & "   status = 'Draft', " _
                                & "   transDate = @transDate, " _
                                & "   invType = 'A/R Reserve Invoice', " _
                                & "   deliveryDate = @deliveryDate, " _
                                & "   documentDate = @documentDate, " _
                                & "   customercode = @customercode, " _
                                & "   customerRefNo = @customerRefNo, " _
                                & "   remarks = @remarks, " _
                                & "   totalBeforeDiscount = @totalBeforeDiscount, " _
                                & "   discount = @discount, " _
                                & "   downpayment = @downpayment, " _
                                & "   tax = @tax, " _
                                & strCustom _
                                & "   wtaxamount  = @wtaxamount, " _
                                & "   totalPaymentDue = @totalPaymentDue, " _
                                & "   salesPerson = @salesPerson, " _
                                & "   paymentTerms = @paymentTerms, " _
                                & "   amountPaid = '0', " _
                                & "   amountBalance = @amountBalance, " _
                                & "   docType = @docType, " _
                                & "   currencyCode = @currencyCode, " _
                                & "   exchangeRate = @exchangeRate, " _
                                & "   dtlastModified = now(), " _
                                & "   lastmodifiedByUser = @lastmodifiedByUser, " _
                                & "   shipToAddress = @shipToAddress, " _
                                & "   billToAddress = @billToAddress, " _
                                & "   freight = @freight, " _
                                & "   childBP = @childBP " _
                                & "Where draftNo = @oldDraftNo "
                            With mysqlCmd
                                .CommandText = ostring
                                .CommandType = CommandType.Text
                                .Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@brcode", Session("brcode") & "")
                                .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                                .Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                                .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .Parameters.AddWithValue("@downpayment", CDbl(txtDownPayment.Text))
                                .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                                .Parameters.AddWithValue("@wtaxamount", CDbl(txtWtaxAmount.Text))
                                .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                                .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .Parameters.AddWithValue("@amountBalance", CDbl(txtTotalPaymentDue.Text))
                                .Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                                .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                                ' lastmodifiedByUser and dtlastModified are written, while dtAdded
                                ' and addedByuser from the original insert keep their stored
                                ' values.
                                .Parameters.AddWithValue("@lastmodifiedByUser", Session("usercd") & "")
                                .Parameters.AddWithValue("@shipToAddress", Session("shipToAddress") & "")
                                .Parameters.AddWithValue("@billToAddress", Session("billToAddress") & "")
                                .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                                .Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                                ' If no row carries the old number, the update changes nothing and
                                ' raises no error.
                                .Parameters.AddWithValue("@oldDraftNo", Session("transNo") & "")
                                .ExecuteNonQuery()
                            End With
                            ' invoicel is matched on transNo, the column the insert path stamps
                            ' with the draft number, so the lines follow the header to its new
                            ' number.
                            ostring = "Update invoicel set " _
                                & "   transno=@transNo " _
                                    & "Where transNo = @oldTransNo "
                            With mysqlCmd
                                .CommandText = ostring
                                .CommandType = CommandType.Text
                                ' Cleared because the header update's parameters are still on the
                                ' reused command.
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@oldTransNo", Session("transNo") & "")
                                .ExecuteNonQuery()
                            End With
                            ' Down-payment rows are moved from the old number to the new one in
                            ' the same transaction, so a failure leaves header, lines and payments
                            ' on the old number together.
                            ostring = "Update invoiceDP set " _
                                    & "   invtransno=@transNo " _
                                        & "Where invtransno = @oldTransNo "
                            With mysqlCmd
                                .CommandText = ostring
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@oldTransNo", Session("transNo") & "")
                                .ExecuteNonQuery()
                            End With
                        End If
                        ' Commit happens only after every statement above has run; any exception
                        ' before this point skips it, and the Catch rolls back.
                        mySqltrans.Commit()
                        mysqlAdapter.Dispose()
                        mysqlCmd.Dispose()
                        mysqlConn.Close()

                        ' Storing the number makes the next call take the update path in the outer
                        ' Else.
                        Session("transNo") = txtTransNo.Text

                        EnableFields(False)
                        ' The number and transaction date boxes are disabled once the draft
                        ' exists.
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Draft"

                        Session("stat") = "Draft"
                        ' Session("stat") is set before InitializeSession on this path.
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()

                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        ' The label was set to Draft just above, so printing is enabled unless one
                        ' of the calls in between has changed the label text.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        ' After a save the action buttons are reduced: post, save-as-draft, cancel
                        ' and close are hidden, and copy-from is disabled.
                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False

                        Dim btn As Button
                        ' FindControl returns Nothing when ActionPanel has no such control, and
                        ' TryCast returns Nothing for a control of another type. In both cases the
                        ' button is left alone.
                        btn = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If IsNothing(btn) = False Then
                            btn.Visible = True
                        End If
                        ' Edit is offered only when the approval label is empty or reads For Edit.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        ' Hidden through the CSS display style, so the link stays in the page
                        ' markup but is not shown.
                        lnkSearchCustomer.Style("display") = "none"

                        ' These run after the commit and after Session("transNo") holds the saved
                        ' number, in this order.
                        PopulateItems(Nothing)
                        PopulateSchedule()
                        PopulateDP()

                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        ' Grid editing and its apply and edit-list buttons are switched off
                        ' together, so the saved lines cannot be changed from this view.
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                    Catch ex As Exception
                        ' The rollback is attempted only while the connection is still open.
                        ' Single quotes are stripped from the message before it is shown, as with
                        ' the field descriptions. Because isExist is already False, the loop ends
                        ' here without trying another number.
                        If mysqlConn.State = ConnectionState.Open Then mySqltrans.Rollback()
                        mysqlAdapter.Dispose()
                        mysqlCmd.Dispose()
                        mysqlConn.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If

            Loop
        Else
            ' Updates the draft whose number is in Session("transNo"); the number itself is not
            ' changed. It uses the same connection, transaction and cleanup pattern as the insert
            ' path.
            Dim mysqlConn = New MySqlConnection
            Dim mysqlCmd = New MySqlCommand
            Dim mySqltrans As MySqlTransaction
            Dim mysqlAdapter = New MySqlDataAdapter
            Dim mySqlDs = New DataSet

            mysqlConn = ogdb.GetConnection(Session("dbName"))
            mysqlConn.Open()
            ' The update runs in its own ReadCommitted transaction, so a failure in the
            ' custom-field scan or the statement leaves the stored draft unchanged.
            mySqltrans = mysqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
            With mysqlCmd
                .Connection = mysqlConn
                .Transaction = mySqltrans
            End With

            Try
                ' Get custom fields 
                Dim strCustom As String
                strCustom = ""

                Dim oCustomHeaderTable As New DataTable
                oCustomHeaderTable = CustomFields(g_TableName)
                ' Builds the same U_<aliasID> = @U_<aliasID> assignments as the rename path. A
                ' numeric textbox holding a non-number aborts with a rollback before the update
                ' runs, and a non-numeric numeric dropdown is left out of the statement.
                For Each oHeaderRow In oCustomHeaderTable.Rows
                    If oHeaderRow("dataType") = "A" Then
                        Select Case oHeaderRow("validationType")
                            Case "N"
                                Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oHeaderRow("aliasID")), TextBox)
                                If Trim(strCustom) = "" Then
                                    strCustom = "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                Else
                                    strCustom = strCustom & "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                End If
                                mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), Trim(oTextBox.Text))
                            Case "V"
                                Dim oCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oHeaderRow("aliasID")), DropDownList)
                                If Trim(strCustom) = "" Then
                                    strCustom = "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                Else
                                    strCustom = strCustom & "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                End If
                                mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), Trim(oCombo.SelectedValue))
                        End Select
                    ElseIf oHeaderRow("dataType") = "N" Then
                        Select Case oHeaderRow("validationType")
                            Case "N"
                                Dim oTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oHeaderRow("aliasID")), TextBox)
                                If IsNumeric(oTextBox.Text) = True Then
                                    If Trim(strCustom) = "" Then
                                        strCustom = "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                    Else
                                        strCustom = strCustom & "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ","
                                    End If
                                    mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), CDbl(oTextBox.Text))
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(oHeaderRow("descr"), "'", ""), "Invalid entry")
                                    mySqltrans.Rollback()
                                    mysqlCmd.Dispose()
                                    mysqlConn.Close()
                                    Exit Sub
                                End If
                            Case "V"
                                Dim oCombo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oHeaderRow("aliasID")), DropDownList)
                                If IsNumeric(oCombo.SelectedValue) = True Then
                                    If Trim(strCustom) = "" Then
                                        strCustom = "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ", "
                                    Else
                                        strCustom = strCustom & "U_" & oHeaderRow("aliasID") & " = @U_" & oHeaderRow("aliasID") & ", "
                                    End If
                                    mysqlCmd.Parameters.AddWithValue("@U_" & oHeaderRow("aliasID"), CDbl(oCombo.SelectedValue))
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(oHeaderRow("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next

                ' Only these columns are rewritten. invType, downpayment, amountPaid,
                ' amountBalance, shipToAddress, billToAddress and childBP keep their stored
                ' values, and invoicel and invoiceDP are not touched on this path.
                ostring = "Update invoiceh Set " _
                    & "   brcode = @brcode, " _
                    & "   status = 'Draft', " _
                    & "   transDate = @transDate, " _
                    & "   deliveryDate = @deliveryDate, " _
                    & "   documentDate = @documentDate, " _
                    & "   customercode = @customercode, " _
                    & "   doctype = @doctype, " _
                    & "   customerRefNo = @customerRefNo, " _
                    & "   remarks = @remarks, " _
                    & "   totalBeforeDiscount = @totalBeforeDiscount, " _
                    & "   discount = @discount, " _
                    & "   freight = @freight, " _
                    & "   tax = @tax, " _
                    & strCustom _
                    & "   wtaxamount  = @wtaxamount, " _
                    & "   totalPaymentDue = @totalPaymentDue, " _
                    & "   salesPerson = @salesPerson, " _
                    & "   paymentTerms = @paymentTerms, " _
                    & "   currencyCode = @currencyCode, " _
                    & "   exchangerate = @exchangerate, " _
                    & "   dtLastModified  = now(), " _
                    & "   lastModifiedByUser = @lastModifiedByUser " _
                    & " where draftNo = @draftNo "
                With mysqlCmd
                    .CommandText = ostring
                    .CommandType = CommandType.Text
                    .Parameters.AddWithValue("@brcode", Session("brcode") & "")
                    .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                    .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                    .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                    .Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                    .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                    .Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                    .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                    .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                    .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                    .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                    .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                    .Parameters.AddWithValue("@wtaxamount", CDbl(txtWtaxAmount.Text))
                    .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                    .Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                    .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                    .Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                    .Parameters.AddWithValue("@lastModifiedByUser", Session("usercd") & "")
                    ' The key is the trimmed session number, not txtTransNo, so the text in the
                    ' number box has no effect on which row is updated.
                    .Parameters.AddWithValue("@draftNo", Trim(Session("transNo")))
                    .ExecuteNonQuery()
                End With

                mySqltrans.Commit()
                mysqlAdapter.Dispose()
                mysqlCmd.Dispose()
                ' The connection is closed as soon as the commit succeeds; the work that follows
                ' only changes page controls and session values.
                mysqlConn.Close()

                ' Unlike the insert path, this path does not set lblStatus, so the print check
                ' below tests whatever text the label already holds.
                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False

                ' Here InitializeSession runs before Session("stat") is set, the reverse of the
                ' order used on the insert path.
                InitializeSession()
                Session("stat") = "Draft"

                ViewData()
                GetPrintLayout()
                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                ' The same button state as after an insert: close hidden, copy-from disabled and
                ' add-new shown when it exists.
                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                Dim btn As Button
                btn = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If IsNothing(btn) = False Then
                    btn.Visible = True
                End If
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If
                lnkSearchCustomer.Style("display") = "none"

                ' Lists are refreshed after the commit, in the same order as on the insert path.
                PopulateItems(Nothing)
                PopulateSchedule()
                PopulateDP()

                ' This success message differs from the insert path's, so the user can tell an
                ' update from a first save.
                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False

                ' Only this path resets EditMode, and only after the popup and the control updates
                ' have run.
                Session("EditMode") = "False"
            Catch ex As Exception
                ' Same rollback and cleanup as the insert path's Catch; the popup carries the
                ' exception text with single quotes removed.
                If mysqlConn.State = ConnectionState.Open Then mySqltrans.Rollback()
                mysqlAdapter.Dispose()
                mysqlCmd.Dispose()
                mysqlConn.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
    End Sub

End Class
