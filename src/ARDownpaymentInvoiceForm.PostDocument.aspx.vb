' Posts an A/R downpayment invoice inside one serializable MySQL transaction: it assigns a
' branch-scoped transaction number, writes the header with any user-defined fields, attaches the
' line rows, and builds the payment schedule from the chosen payment terms. A draft already saved
' under a draft number is updated in place and renumbered, while a new document is inserted and
' claims the line rows staged for the current branch and user. All statements share one command
' object, so each step resets its text and parameters before running. After the commit the page is
' switched to a read-only "Open" view. Any exception rolls everything back and shows the error in
' a popup.
Imports System.Data
Imports Microsoft.VisualBasic
Imports QCore
Imports QCore.BasePage

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Net.Mail

Imports MySql.Data
Imports MySql.Data.Types
Imports MySql.Data.MySqlClient

Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class ARDownpaymentInvoiceForm   'VB.NET
    Inherits System.Web.UI.Page

#Region "MAIN CODE"


#Region "Post Transaction"
    ''' <summary>
    ''' Decides the final number for the document and hands it back to the caller through the ByRef
    ''' transNo, then saves everything under that number. On the Draft path the incoming value is
    ''' ignored and a new number is generated. Otherwise the number passed in is checked first and
    ''' is only replaced if a header with that number already exists.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)
        Dim [myBase] As New BasePage
        Dim strSQLString As String = ""
        Dim dt As New DataTable
        Dim x As Boolean = True
        Dim cn As New MySqlConnection
        Dim cm As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim tr As MySqlTransaction
        ' Highest six-digit suffix found among this branch's headers. Each new number uses this
        ' value plus one.
        Dim maxtrans As Long = 0

        ' The database name held in the session selects which database the connection points at.
        ' Every later statement runs on this one connection and transaction.
        cn = [myBase].GetConnection(Session("dbName"))
        cn.Open()
        ' Serializable isolation makes the number lookup, the header write, the line updates and
        ' the schedule inserts one all-or-nothing unit. The catch block rolls all of it back
        ' together.
        tr = cn.BeginTransaction(IsolationLevel.Serializable)

        With cm
            .Connection = cn
            .Transaction = tr
        End With

        ' A draft still carries a draft number, so it always gets a freshly generated posted
        ' number before the existence check below.
        If Session("stat") = "Draft" Then
            Dim capDs As New DataSet
            ' Takes the last six characters of each transNo in the branch, reads them as unsigned
            ' numbers and keeps the largest. ifnull turns an empty branch into 0. For example,
            ' with brcode "B01" and a highest existing suffix of 41, the generated number is
            ' ARDP-B01-000042.
            strSQLString = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM ardownpaymentinvoiceh where brcode=@brcode"
            cm.CommandText = strSQLString
            cm.CommandTimeout = 360
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@brcode", Session("brcode"))
            da = New MySqlDataAdapter(cm)
            da.Fill(capDs)
            dt = capDs.Tables(0)

            ' Only the first row is read. The aggregate query returns exactly one row.
            For Each dr As DataRow In dt.Rows
                maxtrans = dr.Item("MaxTrans")
                Exit For
            Next

            'auto generate transNo

            transNo = "ARDP-" & Session("brcode") & "-" & (maxtrans + 1).ToString().PadLeft(6, "0")

        End If

        ' Repeats until a number that no header uses has been found. The else branch sets x to
        ' False before it saves, so a save that succeeds and one that fails both end the loop
        ' after a single attempt.
        While x = True
            Dim ds1 As New DataSet
            ' The existence check matches transNo across all branches. The max lookup further down
            ' is limited to the current branch.
            strSQLString = "Select * From ardownpaymentinvoiceh where transNo = @transNo"
            cm.CommandText = strSQLString
            cm.CommandTimeout = 360
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@transNo", Trim(transNo))
            da = New MySqlDataAdapter(cm)
            da.Fill(ds1)
            dt = ds1.Tables(0)
            ' The candidate number is taken. The number is rebuilt from the branch maximum plus
            ' one and the loop tests it again.
            If dt.Rows.Count > 0 Then
                x = True
                'Get Max trans
                Dim capDs As New DataSet
                strSQLString = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM ardownpaymentinvoiceh where brcode=@brcode"
                cm.CommandText = strSQLString
                cm.CommandTimeout = 360
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("@brcode", Session("brcode"))
                da = New MySqlDataAdapter(cm)
                da.Fill(capDs)
                dt = capDs.Tables(0)

                For Each dr As DataRow In dt.Rows
                    maxtrans = dr.Item("MaxTrans")
                    Exit For
                Next

                'auto generate transNo

                transNo = "ARDP-" & Session("brcode") & "-" & (maxtrans + 1).ToString().PadLeft(6, "0")
            Else
                ' x is cleared before the Try block, so even a failed save leaves the loop instead
                ' of retrying.
                x = False

                Try

                    ' This branch updates the existing draft header, found by its draftNo, and
                    ' renumbers that draft's line rows. The else branch inserts a new header and
                    ' claims the unsaved line rows.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then
                        Dim flds As String = ""
                        Dim dtCF As New DataTable

                        ' Parameters are cleared once here and not again before the UPDATE runs.
                        ' The custom-field parameters added in the loop and the header parameters
                        ' added after the loop must all end up in the same collection.
                        cm.Parameters.Clear()
                        ' Each row describes one user-defined column. The row gives its aliasID
                        ' (the column is U_ followed by it), a dataType of A for text or N for
                        ' numeric, a validationType of N for a text box or V for a dropdown, and
                        ' descr for messages. The controls are looked up in pnlUDF as txtU_ or
                        ' cboU_ followed by the alias.
                        dtCF = CustomFields(g_TableName)
                        For Each drCF As DataRow In dtCF.Rows
                            ' Text fields are stored trimmed exactly as entered. Numeric fields
                            ' are converted with CDbl only after IsNumeric accepts them.
                            Select Case drCF.Item("dataType")
                                Case "A"
                                    Select Case drCF.Item("validationType")
                                        Case "N"
                                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & drCF.Item("aliasID"))
                                            ' Each fragment ends in a comma because it is spliced
                                            ' into the SET list ahead of totalPaymentDue. An empty
                                            ' flds therefore leaves the statement valid.
                                            If Trim(flds) = "" Then
                                                flds = "U_" & drCF.Item("aliasID") & " = @U_" & drCF.Item("aliasID") & ","
                                            Else
                                                flds = flds & "U_" & drCF.Item("aliasID") & " = @U_" & drCF.Item("aliasID") & ","
                                            End If
                                            cm.Parameters.AddWithValue("@U_" & drCF.Item("aliasID"), Trim(txt.Text))
                                        Case "V"
                                            Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & drCF.Item("aliasID"))
                                            If Trim(flds) = "" Then
                                                flds = "U_" & drCF.Item("aliasID") & " = @U_" & drCF.Item("aliasID") & ","
                                            Else
                                                flds = flds & "U_" & drCF.Item("aliasID") & " = @U_" & drCF.Item("aliasID") & ","
                                            End If
                                            cm.Parameters.AddWithValue("@U_" & drCF.Item("aliasID"), Trim(cbo.SelectedValue))
                                    End Select
                                Case "N"
                                    Select Case drCF.Item("validationType")
                                        Case "N"
                                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & drCF.Item("aliasID"))
                                            If IsNumeric(txt.Text) Then
                                                If Trim(flds) = "" Then
                                                    flds = "U_" & drCF.Item("aliasID") & " = @U_" & drCF.Item("aliasID") & ","
                                                Else
                                                    flds = flds & "U_" & drCF.Item("aliasID") & " = @U_" & drCF.Item("aliasID") & ","
                                                End If
                                                cm.Parameters.AddWithValue("@U_" & drCF.Item("aliasID"), CDbl(txt.Text))
                                            Else
                                                ' A non-numeric entry is only reported. Its column
                                                ' is left out of the SET list, so the draft keeps
                                                ' its previous value for that field while the rest
                                                ' of the update still runs.
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drCF.Item("descr"), "'", ""), "Invalid entry")
                                            End If
                                        Case "V"
                                            Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & drCF.Item("aliasID"))
                                            If IsNumeric(cbo.SelectedValue) Then
                                                If Trim(flds) = "" Then
                                                    flds = "U_" & drCF.Item("aliasID") & " = @U_" & drCF.Item("aliasID") & ", "
                                                Else
                                                    flds = flds & "U_" & drCF.Item("aliasID") & " = @U_" & drCF.Item("aliasID") & ", "
                                                End If
                                                cm.Parameters.AddWithValue("@U_" & drCF.Item("aliasID"), CDbl(cbo.SelectedValue))
                                            Else
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drCF.Item("descr"), "'", ""), "Invalid entry")
                                            End If
                                    End Select
                            End Select
                        Next
                        ' On posting, the header's status becomes Open. totalBeforeDiscount and
                        ' amountBalance are both set from the total payment due, and amountPaid is
                        ' reset to 0. The draftNo column keeps pointing at the original draft
                        ' number.
                        strSQLString = "Update ardownpaymentinvoiceh set " & _
                                          "   transno = @transNo, " & _
                                          "   brcode = @brcode, " & _
                                          "   status = 'Open', " & _
                                          "   transDate = @transDate, " & _
                                          "   invType = 'A/R Downpayment Invoice', " & _
                                          "   deliveryDate = @deliveryDate, " & _
                                          "   documentDate = @documentDate, " & _
                                          "   customercode = @customercode, " & _
                                          "   customerRefNo = @customerRefNo, " & _
                                          "   remarks = @remarks, " & _
                                          "   totalBeforeDiscount = @totalPaymentDue, " & _
                                          "   discount = @discount, " & _
                                          "   downpayment = @downpayment, " & _
                                          "   tax = @tax, " & _
                                          flds & _
                                          "   totalPaymentDue = @totalPaymentDue, " & _
                                          "   salesPerson = @salesPerson, " & _
                                          "   paymentTerms = @paymentTerms, " & _
                                          "   amountPaid = '0', " & _
                                          "   amountBalance = @totalPaymentDue, " & _
                                          "   docType = @docType, " & _
                                          "   currencyCode = @currencyCode, " & _
                                          "   exchangeRate = @exchangeRate, " & _
                                          "   dpm = @dpm, " & _
                                          "   wtaxamount  = @wtaxamount, " & _
                                          "   dtLastModified = now(), " & _
                                          "   LastModifiedByUser = @usercd, " & _
                                          "   shipToAddress = @shipToAddress, " & _
                                          "   billToAddress = @billToAddress " & _
                                          " Where draftNo = @draftNo"

                        cm.Parameters.AddWithValue("@transNo", Trim(transNo))
                        cm.Parameters.AddWithValue("@brcode", Session("brcode"))
                        ' CDate parses the text using the current culture and throws on text it
                        ' cannot read. That exception reaches the catch block and rolls back the
                        ' transaction. The value is then re-formatted as yyyy-MM-dd to match
                        ' MySQL's date format.
                        cm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                        cm.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                        cm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        ' CDbl throws on blank or non-numeric text, which aborts the whole post in
                        ' the same way.
                        cm.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                        cm.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                        cm.Parameters.AddWithValue("@downpayment", CDbl(txtDownPayment.Text))
                        cm.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                        cm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        cm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        cm.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        cm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        cm.Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                        cm.Parameters.AddWithValue("@dpm", CDbl(txtDownPaymentPercent.Text))
                        cm.Parameters.AddWithValue("@wtaxamount", CDbl(txtWtaxAmount.Text))
                        cm.Parameters.AddWithValue("@usercd", Session("usercd"))
                        cm.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                        cm.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                        ' The draft is found by the number currently held in the session, not by
                        ' the newly generated transNo.
                        cm.Parameters.AddWithValue("@draftNo", Session("transno"))

                        cm.CommandText = strSQLString
                        cm.CommandType = CommandType.Text
                        cm.ExecuteNonQuery()

                        ' The draft's line rows move to the posted number, and each row's open
                        ' quantity is reset to its full quantity.
                        strSQLString = "Update ardownpaymentinvoicel set " & _
                                        "   transno=@transNo, " & _
                                        "   openqty=qty where transno=@oldTransNo "
                        cm.CommandText = strSQLString      'for new transection
                        cm.CommandType = CommandType.Text
                        cm.Parameters.Clear()
                        cm.Parameters.AddWithValue("@transNo", Trim(transNo))
                        cm.Parameters.AddWithValue("@oldTransNo", Session("transNo"))
                        cm.ExecuteNonQuery()

                    Else
                        ' flds collects the column names and fldsS collects the matching parameter
                        ' placeholders. The two lists must stay the same length and in the same
                        ' order, or the INSERT's column and value counts will not match.
                        Dim flds As String = ""
                        Dim fldsS As String = ""
                        Dim dtCF As New DataTable
                        cm.Parameters.Clear()
                        dtCF = CustomFields(g_TableName)
                        For Each drCF As DataRow In dtCF.Rows
                            ' The column name is added before its value has been validated. When a
                            ' numeric check fails, that name is cut off again further down.
                            If Trim(flds) = "" Then
                                flds = "U_" & drCF.Item("aliasID") & ","
                            Else
                                flds = flds & "U_" & drCF.Item("aliasID") & ","
                            End If
                            Select Case drCF.Item("dataType")
                                Case "A"
                                    Select Case drCF.Item("validationType")
                                        Case "N"
                                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & drCF.Item("aliasID"))
                                            If Trim(fldsS) = "" Then
                                                fldsS = "@U_" & drCF.Item("aliasID") & ","
                                            Else
                                                fldsS = fldsS & "@U_" & drCF.Item("aliasID") & ","
                                            End If
                                            cm.Parameters.AddWithValue("@U_" & drCF.Item("aliasID"), Trim(txt.Text))
                                        Case "V"
                                            Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & drCF.Item("aliasID"))
                                            If Trim(fldsS) = "" Then
                                                fldsS = "@U_" & drCF.Item("aliasID") & ","
                                            Else
                                                fldsS = fldsS & "@U_" & drCF.Item("aliasID") & ","
                                            End If
                                            cm.Parameters.AddWithValue("@U_" & drCF.Item("aliasID"), Trim(cbo.SelectedValue))
                                    End Select
                                Case "N"
                                    Select Case drCF.Item("validationType")
                                        Case "N"
                                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & drCF.Item("aliasID"))
                                            If IsNumeric(txt.Text) Then
                                                If Trim(fldsS) = "" Then
                                                    fldsS = "@U_" & drCF.Item("aliasID") & ","
                                                Else
                                                    fldsS = fldsS & "@U_" & drCF.Item("aliasID") & ","
                                                End If
                                                cm.Parameters.AddWithValue("@U_" & drCF.Item("aliasID"), CDbl(txt.Text))
                                            Else
                                                ' Removes the column name just added by trimming its
                                                ' own length, U_ plus the alias plus the comma, from
                                                ' the end of flds. For alias "X" that is 4
                                                ' characters, so the column list stays aligned with
                                                ' fldsS.
                                                flds = Left(flds, Len(flds) - Len("U_" & drCF.Item("aliasID") & ","))
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drCF.Item("descr"), "'", ""), "Invalid entry")
                                            End If
                                        Case "V"
                                            Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & drCF.Item("aliasID"))
                                            If IsNumeric(cbo.SelectedValue) Then
                                                If Trim(fldsS) = "" Then
                                                    fldsS = "@U_" & drCF.Item("aliasID") & ", "
                                                Else
                                                    fldsS = fldsS & "@U_" & drCF.Item("aliasID") & ", "
                                                End If
                                                cm.Parameters.AddWithValue("@U_" & drCF.Item("aliasID"), CDbl(cbo.SelectedValue))
                                            Else
                                                flds = Left(flds, Len(flds) - Len("U_" & drCF.Item("aliasID") & ","))
                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(drCF.Item("descr"), "'", ""), "Invalid entry")
                                            End If
                                    End Select
                            End Select

                        Next


                        ' A new header is created with status Open. It starts with nothing paid
                        ' and the full total due as its balance, and it records the adding user
                        ' and time.
                        strSQLString = "Insert Into ardownpaymentinvoiceh ( " & _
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
                                        flds & _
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
                                        " addedByuser, " & _
                                        " shipToAddress, " & _
                                        " billToAddress " & _
                                        " ) Values ( " & _
                                        " @transNo, " & _
                                        " @brcode, " & _
                                        " 'Open', " & _
                                        " @transDate, " & _
                                        " 'A/R Downpayment Invoice', " & _
                                        " @deliveryDate, " & _
                                        " @documentDate, " & _
                                        " @customercode, " & _
                                        " @customerRefNo, " & _
                                        " @remarks, " & _
                                        " @totalPaymentDue, " & _
                                        " @discount, " & _
                                        " @downpayment, " & _
                                        " @tax, " & _
                                        fldsS & _
                                        " @totalPaymentDue, " & _
                                        " @salesPerson, " & _
                                        " @paymentTerms, " & _
                                        " '0', " & _
                                        " @totalPaymentDue, " & _
                                        " @docType, " & _
                                        " @currencyCode, " & _
                                        " @exchangeRate, " & _
                                        " @dpm, " & _
                                        " @wtaxamount, " & _
                                        " now(), " & _
                                        " @usercd, " & _
                                        " @shipToAddress, " & _
                                        " @billToAddress " & _
                                        " ) "

                        ' Custom-field parameters were added first in the loop above. Parameter
                        ' order does not matter here, because MySQL parameters bind by name.
                        cm.Parameters.AddWithValue("@transNo", Trim(transNo))
                        cm.Parameters.AddWithValue("@brcode", Session("brcode"))
                        cm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                        cm.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                        cm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        cm.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                        cm.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                        cm.Parameters.AddWithValue("@downpayment", CDbl(txtDownPayment.Text))
                        cm.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                        cm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        cm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        cm.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        cm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        cm.Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                        cm.Parameters.AddWithValue("@dpm", CDbl(txtDownPaymentPercent.Text))
                        cm.Parameters.AddWithValue("@wtaxamount", CDbl(txtWtaxAmount.Text))
                        cm.Parameters.AddWithValue("@usercd", Session("usercd"))
                        cm.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                        cm.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)

                        cm.CommandText = strSQLString
                        cm.CommandType = CommandType.Text
                        cm.ExecuteNonQuery()

                        ' Line rows saved before posting have an empty transno. Only those
                        ' belonging to this branch and this user are claimed, so another user's
                        ' staged lines in the same branch are left untouched.
                        strSQLString = "Update ardownpaymentinvoicel set " & _
                                       "   transno=@transNo, " & _
                                       "   openqty=qty where transno='' " & _
                                        "       and brcode=@brcode" & _
                                        "       and usercd=@usercd"
                        cm.CommandText = strSQLString      'for new transection
                        cm.CommandType = CommandType.Text
                        cm.Parameters.Clear()
                        cm.Parameters.AddWithValue("@transNo", Trim(transNo))
                        cm.Parameters.AddWithValue("@brcode", Session("brcode"))
                        cm.Parameters.AddWithValue("@usercd", Session("usercd"))
                        cm.ExecuteNonQuery()

                    End If

                    'add schedules
                    Dim dtSched As New DataTable
                    ' Reads the schedule rules for the selected payment terms. If no row matches,
                    ' the loop below does nothing and no schedule rows are written. If several
                    ' rows match, each one adds its own set of schedule rows.
                    strSQLString = " Select DueDateBasedOn, " & _
                                   "        StartMonths, " & _
                                   "        StartDays, " & _
                                   "        NoOfInstallments " & _
                                   " From paymentterms   " & _
                                   "where paymentTypeCode =@paymentTerms "
                    cm.CommandText = strSQLString
                    cm.CommandTimeout = 360
                    cm.Parameters.Clear()
                    cm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    da = New MySqlDataAdapter(cm)
                    ' ds is empty until this point, because only the local datasets were filled
                    ' earlier. Tables(0) is therefore this result.
                    da.Fill(ds)
                    dtSched = ds.Tables(0)
                    For Each dr1 As DataRow In dtSched.Rows
                        ' Terms with more than one installment are split into monthly percentage
                        ' parts. Anything else becomes a single entry for the full amount.
                        If dr1.Item("NoOfInstallments") > 1 Then
                            Dim x2 As Date
                            ' "Posting Date" starts from the transaction date, "System Date" from
                            ' today; any other basis starts from the document date.
                            Select Case Trim(dr1.Item("DueDateBasedOn"))
                                Case "Posting Date"
                                    x2 = CDate(txtTransDate.Text)
                                Case "System Date"
                                    x2 = Date.Today
                                Case Else
                                    x2 = CDate(txtDocumentDate.Text)
                            End Select
                            ' The start offsets only move the date forward. Zero or negative
                            ' values leave the base date unchanged.
                            If CInt(dr1.Item("StartMonths")) > 0 Then
                                x2 = DateAdd(DateInterval.Month, dr1.Item("StartMonths"), x2)
                            End If
                            If CInt(dr1.Item("StartDays")) > 0 Then
                                x2 = DateAdd(DateInterval.Day, dr1.Item("StartDays"), x2)
                            End If

                            ' x1 counts the installments from 1 and is passed as the months key
                            ' when looking up that installment's percentage.
                            For x1 As Integer = 1 To dr1.Item("NoOfInstallments")
                                Dim dt1 As New DataTable
                                Dim ds2 As New DataSet
                                Dim myPercent As Double = 0

                                ' A missing schedule row leaves myPercent at 0, so that
                                ' installment is written with an amount of zero. If several rows
                                ' match, the last one read wins.
                                strSQLString = " Select ifnull(percentage,0) as pcent " & _
                                               " From paymenttermsschedule  " & _
                                               " where paymentTermsCode =@paymentTerms " & _
                                               "       and months = @months"
                                cm.CommandText = strSQLString
                                cm.CommandTimeout = 360
                                cm.Parameters.Clear()
                                cm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                cm.Parameters.AddWithValue("@months", CStr(x1))
                                da = New MySqlDataAdapter(cm)
                                da.Fill(ds2)
                                dt1 = ds2.Tables(0)
                                For Each dr1_25monthly As DataRow In dt1.Rows
                                    myPercent = dr1_25monthly.Item("pcent")
                                Next
                                ' The due date is one month after the installment's start, less a
                                ' day. A start on the 15th gives a due date on the 14th of the
                                ' following month.
                                Dim documentdateddate As Date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, x2))
                                ' Worked example: a total payment due of 12000 with a 25 percent
                                ' installment gives 12000 × 25 / 100 = 3000 due, and the same 3000
                                ' is stored as the opening balance.
                                Dim myAmountDue As Double = CDbl(txtTotalPaymentDue.Text) * (myPercent / 100)
                                strSQLString = "Insert Into ardownpaymentinvoiceSchedule ( " & _
                                                "invType, " &
                                                " brcode, " & _
                                                " transNo, " &
                                                " transDate, " &
                                                " customercode, " &
                                                " sched, " &
                                                " duedate, " &
                                                " amountDue, " &
                                                " amountPaid, " &
                                                " amountBalance, " &
                                                " dtAdded, " &
                                                " addedByUser " & _
                                               " ) Values ( " & _
                                                " 'A/R Downpayment Invoice', " &
                                                " @brcode, " & _
                                                " @transNo, " & _
                                                " @transDate, " & _
                                                " @customercode, " & _
                                                " @sched, " & _
                                                " @duedate, " & _
                                                " @amountDue, " & _
                                                " '0', " & _
                                                " @amountDue, " & _
                                                " now(), " & _
                                                " @usercd " & _
                                               " ) "

                                cm.Parameters.Clear()
                                cm.Parameters.AddWithValue("@brcode", Session("brcode"))
                                cm.Parameters.AddWithValue("@transNo", Trim(transNo))
                                ' For installments, transDate stores the installment's own start
                                ' date, not the document's transaction date.
                                cm.Parameters.AddWithValue("@transDate", Format(x2, "yyyy-MM-dd"))
                                cm.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                                ' The label gives the position and the total count, for example "2
                                ' of 4".
                                cm.Parameters.AddWithValue("@sched", x1 & " of " & CInt(dr1.Item("NoOfInstallments")))
                                cm.Parameters.AddWithValue("@duedate", Format(documentdateddate, "yyyy-MM-dd"))
                                cm.Parameters.AddWithValue("@amountDue", CDbl(myAmountDue))
                                cm.Parameters.AddWithValue("@usercd", Session("usercd"))

                                cm.CommandText = strSQLString
                                cm.CommandType = CommandType.Text
                                cm.ExecuteNonQuery()

                                ' Each following installment starts exactly one month after the
                                ' previous one.
                                x2 = DateAdd(DateInterval.Month, 1, x2)

                            Next
                        Else
                            ' For a single installment the start date worked out from the same
                            ' base and offsets is used directly as the due date, with no month-end
                            ' adjustment.
                            Dim x2 As Date
                            Select Case Trim(dr1.Item("DueDateBasedOn"))
                                Case "Posting Date"
                                    x2 = CDate(txtTransDate.Text)
                                Case "System Date"
                                    x2 = Date.Today
                                Case Else
                                    x2 = CDate(txtDocumentDate.Text)
                            End Select
                            If CInt(dr1.Item("StartMonths")) > 0 Then
                                x2 = DateAdd(DateInterval.Month, dr1.Item("StartMonths"), x2)
                            End If
                            If CInt(dr1.Item("StartDays")) > 0 Then
                                x2 = DateAdd(DateInterval.Day, dr1.Item("StartDays"), x2)
                            End If

                            strSQLString = "Insert Into ardownpaymentinvoiceSchedule ( " & _
                                            "invType, " & _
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
                                            " 'A/R Downpayment Invoice', " & _
                                            " @brcode, " & _
                                            " @transNo, " & _
                                            " @transDate, " & _
                                            " @customercode, " & _
                                            " '1 of 1', " & _
                                            " @duedate, " & _
                                            " @amountDue, " & _
                                            " '0', " & _
                                            " @amountDue, " & _
                                            " now(), " & _
                                            " @usercd " & _
                                            " ) "

                            cm.Parameters.Clear()
                            cm.Parameters.AddWithValue("@brcode", Session("brcode"))
                            cm.Parameters.AddWithValue("@transNo", Trim(transNo))
                            ' Unlike the installment branch, transDate here is the document's own
                            ' transaction date.
                            cm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            cm.Parameters.AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            cm.Parameters.AddWithValue("@duedate", Format(x2, "yyyy-MM-dd"))
                            ' The single entry carries the full total payment due as both the
                            ' amount due and the opening balance.
                            cm.Parameters.AddWithValue("@amountDue", CDbl(txtTotalPaymentDue.Text))
                            cm.Parameters.AddWithValue("@usercd", Session("usercd"))

                            cm.CommandText = strSQLString
                            cm.CommandType = CommandType.Text
                            cm.ExecuteNonQuery()
                        End If

                    Next


                    ' The commit covers the header, the lines and every schedule row written
                    ' above. Nothing is visible to other sessions before this point.
                    tr.Commit()

                    da.Dispose()
                    cm.Dispose()
                    cn.Close()




                    ' Keeps the posted number in the session so the page reloads the saved
                    ' document. The caller also receives it through transNo.
                    Session("transNo") = transNo
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    ' The page is reset and reloaded from the database, so the screen shows what
                    ' was actually stored rather than the values that were typed in.
                    InitializeSession()

                    ViewData()
                    GetPrintLayout()
                    btnPost.Visible = False
                    btnCancel.Visible = False
                    ' Printing is enabled for Draft, Closed or Open documents and disabled for any
                    ' other status.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If
                    btnEdit.Enabled = False
                    btnSaveAsDraft.Visible = False
                    btnClose.Visible = True
                    lnkSearchCustomer.Style("display") = "none"
                    ' Posting, editing and the list-edit controls are all locked after this point,
                    ' because a posted document is shown read-only.
                    PopulateItems()
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                    EnableDisableGvList(False)
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                Catch ex As Exception
                    ' The rollback is only attempted while the connection is still open. Once the
                    ' connection has been closed after the commit, there is nothing to undo.
                    If cn.State = ConnectionState.Open Then tr.Rollback()
                    da.Dispose()
                    cm.Dispose()
                    cn.Close()

                    ' Single quotes are removed from the message before it is shown, matching how
                    ' the field descriptions are cleaned for the popups above.
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try


            End If


        End While
    End Sub


#End Region

#End Region

End Class
