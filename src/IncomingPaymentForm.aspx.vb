Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Web.Services
''' <summary>
''' Page behind the incoming payment screen, which applies money received against open documents for
''' a customer, supplier or account. A new payment is built in two halves. Payment lines (cash,
''' cheque, card, other tender, bank transfer) go into incomingPaymentL straight away, keyed by the
''' user's code. The documents to pay are chosen in gvList and totalled by btnApply_Click.
''' btnPost_Click then writes the header and schedule rows and updates the source documents in one
''' transaction, and btnCancel_Click reverses a posted payment. Session("transNo") selects the mode:
''' empty means a new payment, anything else means an existing payment shown read-only.
''' </summary>
Public Class IncomingPaymentForm
    Inherits System.Web.UI.Page

    Private mDtTable As DataTable

    ''' <summary>
    ''' Access level for the incoming payment module. CheckUserAccess sets it during Init and
    ''' Page_Load reads it. Init runs before Load on every request, so Page_Load sees the level
    ''' resolved for the current request.
    ''' </summary>
    Private mModuleAccess As UserAccess.AccessType

    ''' <summary>
    ''' Helper whose GetUserAccess resolves the user's access level from the user code, module and
    ''' database name kept in session.
    ''' </summary>
    Dim QUserAccess As New UserAccess

    ''' <summary>
    ''' Formats a quantity string with the pattern stored in Session("Q_FormatQty"). Input that
    ''' IsNumeric rejects yields an empty string instead of an error. With a pattern such as
    ''' "{0:N2}", "3" would come back as "3.00".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String

        Dim res As String = ""

        If IsNumeric(iValue) Then
            res = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return res
    End Function

    ''' <summary>
    ''' Formats a price with the pattern in Session("Q_FormatPrice"). The argument is already a
    ''' Double, so the output depends only on that pattern.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String

        Dim res As String = ""

        If IsNumeric(iValue) Then
            res = String.Format(Session("Q_FormatPrice"), iValue)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Formats a percentage with the pattern in Session("Q_FormatPercent"), the same way
    ''' DisplayPrice uses its price pattern.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String

        Dim res As String = ""

        If IsNumeric(iValue) Then
            res = String.Format(Session("Q_FormatPercent"), iValue)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Runs before Load. It sets the master page header labels (redirecting to login when no user
    ''' is in session) and then resolves access, so a user with no access is redirected before
    ''' Page_Load queries any data.
    ''' </summary>
    Private Sub IncomingPaymentForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Incoming Payment Details")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.incomingPayment)

    End Sub
    ''' <summary>
    ''' Looks up the user's access to the given module and keeps it in mModuleAccess.
    ''' AccessType.None sends the browser to the access denied page; any other level continues to
    ''' CreateButtons. Page_Load later uses the stored level to lock the form for read-only users.
    ''' </summary>
    Sub CheckUserAccess(ByVal mModule As UserAccess.QObjModules)

        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))

        If mModuleAccess = UserAccess.AccessType.None Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If

    End Sub
    Sub CreateButtons()

    End Sub

    ''' <summary>
    ''' Builds the page only on the first GET. On postbacks the dropdowns and grids keep their
    ''' contents through view state, so refilling them here would discard the user's selections. The
    ''' dropdowns are filled before LoadData. The read-only check comes last so it overrides the
    ''' button visibility LoadData sets, since LoadData shows Post for a new document.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

            PopulateGLAccount()
            PopulateBank()
            PopulateOtherTenders()
            PopulateCreditCards()
            LoadData()

            If mModuleAccess = UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Read-only mode: locks the editable header fields, hides Post and Cancel and disables the
    ''' print menu, leaving the document viewable only.
    ''' </summary>
    Sub DisableButtons()

        EnableFields(False)

        btnPost.Visible = False
        btnCancel.Visible = False
        btnPrints.Disabled = True
    End Sub

    ''' <summary>
    ''' Fills the cheque bank dropdown from active banks. The UNION adds a blank row with bankID 0,
    ''' which ORDER BY places ahead of any bank with a positive ID, so the first choice is empty.
    ''' Each item shows bankName and carries bankcode as its value; btnSavePaymentCheque_Click
    ''' stores both.
    ''' </summary>
    Sub PopulateBank()
        Dim mBasePage As New BasePage
        Dim nDtTable As New DataTable
        Dim sSQL As String = ""

        sSQL = "(select 0 as bankID, '' as bankCode, '' as bankName) " &
                "Union " &
                "(select BankID, bankcode, bankName " &
                "from Banks where isActive=1) " &
                "Order by BankID "
        nDtTable = mBasePage.GetSQLQuery(sSQL, Session("dbName"))

        cboPaymentChequeBank.Items.Clear()

        For Each nRow In nDtTable.Rows
            cboPaymentChequeBank.Items.Add(New ListItem(nRow("bankName"), nRow("bankcode")))
        Next
    End Sub

    ''' <summary>
    ''' Fills the three GL account dropdowns used by the cash, bank transfer and cheque popups from
    ''' one query. It takes rows with Postable 'Y', validFor 'N' and Finanse 'Y', sorted by account
    ''' code.
    ''' </summary>
    Sub PopulateGLAccount()
        Dim lBasePage As New BasePage
        Dim lDtTable As New DataTable
        Dim lSQL As String = ""

        lSQL = "SELECT " &
                "acctCode AS accountNo, " &
                "       acctName AS accountName " &
                "FROM oact " &
                " WHERE Postable = 'Y' " &
                " AND validFor = 'N' " &
                " AND Finanse = 'Y' " &
                " Order by acctCode "

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        cboGLAccountCash.Items.Clear()
        cboGLAccountBankTransfer.Items.Clear()
        cboGLAccountCheque.Items.Clear()

        ' Each list starts with a placeholder whose value is "0". The cash, bank transfer and
        ' cheque save handlers test for that value to refuse a payment with no GL account.
        cboGLAccountCash.Items.Add(New ListItem("Select GL Account", "0"))
        cboGLAccountBankTransfer.Items.Add(New ListItem("Select GL Account", "0"))
        cboGLAccountCheque.Items.Add(New ListItem("Select GL Account", "0"))

        ' Every account is added to all three lists with the text "code - name" and the code as
        ' value. For example, an account 1010 named Cash in Bank shows as "1010 - Cash in Bank"
        ' and saves as "1010".
        For Each nRow In lDtTable.Rows
            cboGLAccountCash.Items.Add(New ListItem(nRow("accountNo") & " - " & nRow("accountName"), nRow("accountNo")))
            cboGLAccountBankTransfer.Items.Add(New ListItem(nRow("accountNo") & " - " & nRow("accountName"), nRow("accountNo")))
            cboGLAccountCheque.Items.Add(New ListItem(nRow("accountNo") & " - " & nRow("accountName"), nRow("accountNo")))
        Next
    End Sub
    ''' <summary>
    ''' Returns a default link account from oacp for the current calendar year: "GLCash" reads
    ''' LinkAct_3 and "GLCheque" reads LinkAct_2, with a null column returned as an empty string. If
    ''' no oacp row has the year as its PeriodCat, the result is an empty string. ClearFields uses
    ''' it to prefill txtGLCash and txtGLCheque.
    ''' </summary>
    Function GetGLAccount(ByVal act As Object) As String
        Dim lBasePage As New BasePage
        Dim lDtTable As New DataTable
        Dim lSQL As String = ""
        Dim lAccount As String = ""

        Select Case act
            Case "GLCash"
                lSQL = "SELECT ifnull(LinkAct_3,'') as glAccount FROM oacp Where PeriodCat = '" & Year(Now) & "' "
            Case "GLCheque"
                lSQL = "SELECT ifnull(LinkAct_2,'') as glAccount FROM oacp Where PeriodCat = '" & Year(Now) & "' "
        End Select

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        ' When more than one row matches, the loop leaves the last row's account in lAccount.
        For Each nRow In lDtTable.Rows
            lAccount = nRow("glaccount")
        Next

        Return lAccount
    End Function

    ''' <summary>
    ''' Cancels a posted incoming payment by undoing what btnPost_Click did to each applied
    ''' document, then marking the payment header Cancelled. Every write goes through one command
    ''' bound to one transaction. Either every document is restored and the header cancelled, or any
    ''' exception rolls everything back and shows the error text. Only users whose department code
    ''' is ADMIN or ACCT may cancel; others get an authorization message and nothing is written.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Dim lSQL As String = ""
        Dim cn As New MySqlConnection
        Dim incomestock As New MySqlCommand
        Dim trans As MySqlTransaction

        Dim MyDA As New MySqlDataAdapter
        Dim iDs As New DataSet

        Dim lBasePage As New BasePage
        Dim lDtTable As New DataTable

        cn = lBasePage.GetConnection(Session("dbName"))
        cn.Open()
        ' The transaction is opened before the department check, so each exit path below must roll
        ' it back or commit it and close the connection itself.
        trans = cn.BeginTransaction(IsolationLevel.ReadCommitted)

        With incomestock
            .Connection = cn
            .Transaction = trans
        End With

        Try

            ' The department lookup runs through BasePage.GetSQLQuery rather than on the
            ' transaction's command, so it is not part of the transaction.
            lSQL = "SELECT departmentCode FROM users WHERE usercd = '" & Session("usercd") & "'"
            lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

            ' Rows(0) expects the user to exist in users. With no row an exception is raised and
            ' handled by the Catch below, which rolls back and reports it.
            If lDtTable.Rows(0).Item("departmentCode").ToString = "ADMIN" Or lDtTable.Rows(0).Item("departmentCode").ToString = "ACCT" Then

                ' Reads the documents recorded for this payment at posting time. totalPayment is
                ' the amount that was applied to each document schedule, and invType decides which
                ' tables are reversed.
                lSQL = "SELECT transNo, " &
                        "       invTransNo, " &
                        "       invType, " &
                        "       invSched, " &
                        "       totalPayment " &
                        "FROM incomingpaymentschedule " &
                         "WHERE transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "

                lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

                ' A payment with no schedule rows skips straight to cancelling the header.
                If lDtTable.Rows.Count > 0 Then

                    For Each row In lDtTable.Rows
                        ' The escaped document number is concatenated into the invoice and A/R
                        ' credit memo statements. The downpayment and A/P credit memo statements
                        ' use the @invTransNo parameter instead.
                        Dim nInvTransNo As String = MySqlHelper.EscapeString(row("invTransNo").ToString)
                        ' The single command is reused for every statement, so its parameters are
                        ' cleared and re-added for each schedule row before they are referenced.
                        incomestock.Parameters.Clear()
                        incomestock.Parameters.AddWithValue("@amount", CDbl(row("totalPayment")))
                        incomestock.Parameters.AddWithValue("@invTransNo", row("invTransNo").ToString)
                        incomestock.Parameters.AddWithValue("@invSched", row("invSched").ToString)
                        ' Downpayment invoice: posting added the amount to amountPaid and
                        ' remainingDP and took it off amountBalance. Here the amount goes back
                        ' onto the balance, comes off amountPaid and remainingDP, and the header
                        ' reopens. For example, 500 applied to a downpayment that was left with a
                        ' balance of 200 restores a balance of 700.
                        If row("invType") = "A/R Downpayment Invoice" Then
                            lSQL = "UPDATE ardownpaymentinvoiceh " & _
                                                "SET amountBalance = (amountBalance + @amount), " & _
                                                "    remainingDP = (ifnull(remainingDP,0) - @amount), " & _
                                                "    amountPaid = (amountPaid - @amount), " & _
                                                "    `status` = 'Open' " & _
                                                "WHERE transNo = @invTransNo "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                            ' The matching schedule line is reversed by the same amount, matched
                            ' on both document number and schedule number.
                            lSQL = "UPDATE ardownpaymentinvoiceschedule " & _
                                               "SET amountBalance = (amountBalance + @amount), " & _
                                               "    amountPaid = (amountPaid - @amount) " & _
                                               "WHERE transNo = @invTransNo and sched = @invSched "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                        ElseIf row("invType") = "A/P Credit Memo" Then
                            ' A/P credit memo: posting lowered amountPaid and raised
                            ' amountBalance, the opposite of an invoice. Cancelling therefore
                            ' lowers the balance, raises amountPaid by the applied amount and
                            ' reopens the memo.
                            lSQL = "UPDATE apcreditmemoh " & _
                                                "SET amountBalance = (amountBalance - @amount), " & _
                                                "    amountPaid = (amountPaid + @amount), " & _
                                                "    `status` = 'Open' " & _
                                                "WHERE transNo = @invTransNo "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                            lSQL = "UPDATE apcreditmemoschedule " & _
                                               "SET amountBalance = (amountBalance - @amount), " & _
                                               "    amountPaid = (amountPaid + @amount) " & _
                                               "WHERE transNo = @invTransNo and sched = @invSched "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                        ElseIf row("invType") <> "A/R Credit Memo" Then
                            ' Any type other than downpayment invoice, A/P credit memo and A/R
                            ' credit memo lands here. That covers the A/R Invoice, A/R Reserve
                            ' Invoice and Lay Away rows that posting wrote to invoiceh. The
                            ' applied amount goes back onto the balance and comes off amountPaid,
                            ' on the header and on the schedule line.
                            lSQL = "UPDATE invoiceh " & _
                                                "SET amountBalance = (amountBalance + " & CDbl(row("totalPayment")) & "), " & _
                                                "    amountPaid = (amountPaid - " & CDbl(row("totalPayment")) & ") " & _
                                                "WHERE transNo = '" & nInvTransNo & "' "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                            lSQL = "UPDATE invoiceschedule " & _
                                               "SET amountBalance = (amountBalance + " & CDbl(row("totalPayment")) & "), " & _
                                               "    amountPaid = (amountPaid - " & CDbl(row("totalPayment")) & ") " & _
                                               "WHERE transNo = '" & nInvTransNo & "' and sched = @invSched "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                            ' Reopens the invoice header after its amounts are restored, whatever
                            ' balance results.
                            lSQL = "UPDATE invoiceh " & _
                                                "SET `status` = 'Open' " & _
                                                "WHERE transNo = '" & nInvTransNo & "' "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                        ElseIf row("invType") = "A/R Credit Memo" Then
                            ' A/R credit memo rows were applied as negative amounts, because
                            ' PopulateItems negates their balance. Subtracting totalPayment here
                            ' therefore raises the balance, and adding it lowers amountPaid. For a
                            ' memo whose 200 balance was applied as -200, the balance goes from 0
                            ' back to 200 and amountPaid falls by 200.
                            lSQL = "UPDATE arcreditmemoh " & _
                                                "SET amountBalance = (amountBalance - " & CDbl(row("totalPayment")) & "), " & _
                                                "    amountPaid = (amountPaid + " & CDbl(row("totalPayment")) & ") " & _
                                                "WHERE transNo = '" & nInvTransNo & "' "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                            lSQL = "UPDATE arcreditmemoschedule " & _
                                               "SET amountBalance = (amountBalance - " & CDbl(row("totalPayment")) & "), " & _
                                               "    amountPaid = (amountPaid + " & CDbl(row("totalPayment")) & ") " & _
                                               "WHERE transNo = '" & nInvTransNo & "' and sched = @invSched "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                            ' Reopens the credit memo header after its amounts are restored.
                            lSQL = "UPDATE arcreditmemoh " & _
                                                "SET `status` = 'Open' " & _
                                                "WHERE transNo = '" & nInvTransNo & "' "
                            incomestock.CommandText = lSQL
                            incomestock.CommandType = CommandType.Text
                            incomestock.CommandTimeout = 360
                            incomestock.ExecuteNonQuery()
                        End If

                    Next
                End If

                ' The payment header is marked Cancelled in both incomingstat, the status ViewData
                ' shows on screen, and status.
                lSQL = "UPDATE incomingpaymenth " & _
                            "SET incomingstat = 'Cancelled', " & _
                            "    `status` = 'Cancelled' " & _
                            "WHERE transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
                incomestock.CommandText = lSQL
                incomestock.CommandType = CommandType.Text
                incomestock.CommandTimeout = 360
                incomestock.ExecuteNonQuery()

                ' The commit happens before any screen update, so the popup reports success only
                ' once every statement has been written.
                trans.Commit()
                MyDA.Dispose()
                incomestock.Dispose()
                cn.Close()

                ShowPopupMessage("Transaction " & Trim(txtTransNo.Text) & " Cancelled Successfully. ", "Cancelled")
                ' ViewData re-reads the header so lblStatus shows the cancelled status; the Cancel
                ' button is then hidden for this view.
                ViewData()

                btnCancel.Visible = False
            Else
                ' Nothing was written on this path, but the open transaction is still rolled back
                ' before the connection is closed.
                trans.Rollback()
                MyDA.Dispose()
                incomestock.Dispose()
                cn.Close()
                ShowPopupMessage("You are not authorized to cancel this document.", "Authorization Error")
            End If

        Catch ex As Exception
            ' Any failing statement or conversion rolls back every reversal already made in this
            ' cancel, leaving the documents as they were after posting.
            trans.Rollback()

            MyDA.Dispose()
            incomestock.Dispose()
            cn.Close()

            ShowPopupMessage("Error Cancelling document. " & ex.Message, "Error")
        End Try


    End Sub
    ''' <summary>
    ''' Sends users without a user code in session to the login page. It then writes the user name,
    ''' branch name and the given title into the master page's lblName, lblBranch and lblModule
    ''' labels. The master page must contain those three labels, because each FindControl result is
    ''' used without a check.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Under VB's comparison rules, both a missing session entry and an empty string count as
        ' equal to Nothing here.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim oLabel As New Label

        'User Name
        oLabel = CType(Page.Master.FindControl("lblName"), Label)

        oLabel.Text = Session("usernm")

        'Branch Name
        oLabel = CType(Page.Master.FindControl("lblBranch"), Label)

        oLabel.Text = Session("brnme")

        'Module Title
        oLabel = CType(Page.Master.FindControl("lblModule"), Label)

        oLabel.Text = mTitle

    End Sub

    ''' <summary>
    ''' Sets the form up in one of two modes chosen from Session("transNo"). A new payment (no
    ''' transNo, or one containing "temp") gets cleared editable fields, today's dates, a proposed
    ''' number and any header values cached in session. An existing payment is loaded read-only from
    ''' the database with its print layouts; only Add New is offered, plus Cancel when it is posted.
    ''' Both modes finish by binding the document grid and the payment lines.
    ''' </summary>
    Sub LoadData()
        ' For example, a transNo such as "temp01" is handled as a new payment, just like an empty
        ' one.
        If (Session("transNo") = "" Or (Session("transNo").ToString.IndexOf("temp") > -1)) Then

            ClearFields()
            EnableFields(True)

            ' Both dates default to today, in the MM/dd/yyyy form used for dates throughout the
            ' page.
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")

            ' The proposed number is not reserved. btnPost_Click checks it again at posting and
            ' takes the next free one if another payment has used it.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"

            ' Runs after ClearFields so header values cached by SaveSession or SaveSessionWeb
            ' replace the cleared defaults.
            GetSession()

            btnPost.Visible = True

            ' lblStatus was just set to "New", so this leaves Cancel hidden for a new payment.
            If lblStatus.Text = "Posted" Then
                btnCancel.Visible = True
            Else
                btnCancel.Visible = False
            End If

            btnAddNew.Visible = False

            txtCustomerCode.Focus()

            ' A new payment can take payment lines and document selections, so all save buttons,
            ' the grid and Apply are enabled.
            btnSavePaymentBankTransfer.Enabled = True
            btnSavePaymentCash.Enabled = True
            btnSavePaymentCreditCard.Enabled = True
            btnSavePaymentCheque.Enabled = True
            btnSavePaymentOthers.Enabled = True

            gvList.Enabled = True
            btnApply.Enabled = True

        Else

            ' Existing payments are shown locked. The number is disabled separately because
            ' EnableFields does not touch txtTransNo.
            EnableFields(False)

            txtTransNo.Text = Session("transNo")

            txtTransNo.Enabled = False
            txtTransDate.Enabled = False

            ' Clears the cached header values so a later new payment does not inherit them from an
            ' earlier one.
            InitializeSession()

            ' ViewData fills the header from incomingpaymenth and sets lblStatus. The Cancel check
            ' just below depends on that status, so the order matters.
            ViewData()

            ' Builds the print links for this transaction number.
            GetPrintLayout()

            btnPost.Visible = False

            ' Only a payment whose status reads "Posted" offers Cancel.
            If lblStatus.Text = "Posted" Then
                btnCancel.Visible = True
            Else
                btnCancel.Visible = False
            End If

            btnAddNew.Visible = True

            ' Viewing a saved payment disables payment entry, document selection and Apply.
            btnSavePaymentBankTransfer.Enabled = False
            btnSavePaymentCash.Enabled = False
            btnSavePaymentCreditCard.Enabled = False
            btnSavePaymentCheque.Enabled = False
            btnSavePaymentOthers.Enabled = False

            gvList.Enabled = False
            btnApply.Enabled = False
            btnEditInvoice.Enabled = False

            ' A posted payment also hides the customer search link, so the party cannot be changed
            ' on screen.
            If lblStatus.Text = "Posted" Then
                lnkSearchCustomer.Visible = False
            End If

        End If

        ' Both methods test Session("transNo") for emptiness themselves rather than using the mode
        ' chosen above. Empty loads the open documents and the user's unposted payment lines;
        ' anything else loads the rows saved under that number.
        PopulateItems()
        PopulatePayments()
    End Sub

    ''' <summary>
    ''' Binds gvList with the documents a payment can be applied to or, for a saved payment, the
    ''' documents it was applied to. The optional sSQLQueryWHERE text from btnFilterDone_Click is
    ''' spliced into the query unchanged; a Nothing value adds nothing. btnPost_Click and
    ''' btnApply_Click read the rows back by cell position: checkbox in cell 0, document number in
    ''' 1, dates in 2 and 3, type in 4, schedule in 5, amounts in 6 and 7, and the editable
    ''' txtPayment box in 8.
    ''' </summary>
    Sub PopulateItems(Optional ByVal sSQLQueryWHERE As String = Nothing)
        Dim lDtTable As New DataTable
        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        If Session("transNo") = "" Then

            ' Customer mode combines open sales invoices, downpayment invoices and A/R credit
            ' memos with a positive header balance. It includes the chosen customer and any
            ' customer whose non-empty fathercard equals that code. Credit memo amounts are
            ' multiplied by -1 so that, when checked, they reduce the total in btnApply_Click: an
            ' invoice with 1,000 due plus a memo with 200 left add up to 800. The filter text is
            ' added to the invoice and credit memo parts but not to the downpayment part.
            If cboDocType.SelectedValue = "Customer" Then
                lSQL = "(select s.transNo as invNo, " & _
                "       date_format(h.transDate, '%m/%d/%Y')  as invDate, " & _
                "       date_format(s.dueDate, '%m/%d/%Y') as dueDate, " & _
                "       s.invType as invType, " & _
                "       s.sched as invSched, " & _
                "       format(round(h.totalPaymentDue, 2),2) as InvAmount, " & _
                "       format(round(s.amountBalance, 2),2) as amountBalance,  " & _
                "       format(round(s.amountBalance, 2),2) as totalPayment " & _
                " From invoiceschedule s " & _
                "Left Join Customer c on c.code= s.customercode " & _
                "Left Join invoiceh h on s.transNo = h.transNo " & _
                "where (s.customercode = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' or (c.fathercard='" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' and c.fathercard <> '')) " & _
                "       and h.amountbalance > 0 and h.status='Open' " & sSQLQueryWHERE & "Order by s.dtAdded)" & _
                " UNION " & _
                "(select s.transNo as invNo, " & _
                "       date_format(h.transDate, '%m/%d/%Y')  as invDate, " & _
                "       date_format(s.dueDate, '%m/%d/%Y') as dueDate, " & _
                "       s.invType as invType, " & _
                "       s.sched as invSched, " & _
                "       format(round(s.amountbalance, 2),2) as InvAmount, " & _
                "       format(round(s.amountbalance, 2),2) as amountBalance,  " & _
                "       format(round(s.amountbalance, 2),2) as totalPayment " & _
                " From ardownpaymentinvoiceschedule s " & _
                "Left Join Customer c on c.code= s.customercode " & _
                "Left Join ardownpaymentinvoiceh h on s.transNo = h.transNo " & _
                "where (s.customercode = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' or (c.fathercard='" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' and c.fathercard <> '')) " & _
                "       and h.amountbalance > 0 and h.status='Open' /*and (h.downpayment <> h.dpm)*/ Order by s.dtAdded)" & _
                " UNION " & _
                "(select s.transNo as invNo, " & _
                "       date_format(h.transDate, '%m/%d/%Y')  as invDate, " & _
                "       date_format(s.dueDate, '%m/%d/%Y') as dueDate, " & _
                "       s.invType as invType, " & _
                "       s.sched as invSched, " & _
                "       format((round(h.totalPaymentDue, 2) * -1),2) as InvAmount, " & _
                "       format((round(h.amountBalance, 2) * -1),2) as amountBalance,  " & _
                "       format((round(h.amountBalance, 2) * -1),2) as totalPayment " & _
                " From arCreditMemoschedule s " & _
                "Left Join Customer c on c.code= s.customercode " & _
                "Left Join arCreditMemoh h on s.transNo = h.transNo " & _
                "where (s.customercode = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' or (c.fathercard='" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' and c.fathercard <> '')) " & _
                "       and h.amountbalance > 0 and h.status='Open' " & sSQLQueryWHERE & "Order by s.dtAdded) "

            ElseIf cboDocType.SelectedValue = "Supplier" Then
                ' Supplier mode lists open A/P credit memos for the vendor or its child cards.
                ' Amounts stay positive, and the document date column shows today's date rather
                ' than the memo's.
                lSQL = "select s.transNo as invNo, " & _
                "       date_format(now(), '%m/%d/%Y')  as invDate, " & _
                "       date_format(s.dueDate, '%m/%d/%Y') as dueDate, " & _
                "       s.invType as invType, " & _
                "       s.sched as invSched, " & _
                "       format(round(h.totalPaymentDue, 2) ,2) as InvAmount, " & _
                "       format(round(h.amountBalance, 2),2) as amountBalance, " & _
                "        format(round(h.amountBalance, 2),2) as totalPayment " & _
                " From apCreditMemoschedule s " & _
                "Left Join Vendor c on c.code= s.vendorcode " & _
                "Left Join apCreditMemoh h on s.transNo = h.transNo " & _
                "where (s.vendorcode = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' or (c.fathercard='" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "' and c.fathercard <> '')) " & _
                "       and h.amountbalance > 0 and h.status='Open' " & sSQLQueryWHERE & "Order by s.dtAdded "

            ElseIf cboDocType.SelectedValue = "Account" Then
                ' Account mode binds the same columns as a saved payment, read from
                ' incomingpaymentschedule under the literal number 'xxxxxx'.
                lSQL = "select s.invTransNo as invNo, " & _
                "       date_format(s.invDate, '%m/%d/%Y')  as invDate, " & _
                "       date_format(s.dueDate, '%m/%d/%Y') as dueDate, " & _
                "       s.invType as invType, " & _
                "       s.invSched as invSched, " & _
                "       format(round(s.InvAmount, 2),2) as InvAmount, " & _
                "       format(round(s.amountBalance, 2),2) as amountBalance, " & _
                "        format(round(s.totalPayment, 2),2) as totalPayment " & _
                " From incomingpaymentschedule s " & _
                "where s.transno='xxxxxx' " & sSQLQueryWHERE & "Order by s.invTransNo, s.invSched "

            End If


        Else
            ' A saved payment shows the amounts recorded in incomingpaymentschedule at posting,
            ' not the documents' current balances.
            lSQL = "select s.invTransNo as invNo, " & _
            "       date_format(s.invDate, '%m/%d/%Y')  as invDate, " & _
            "       date_format(s.dueDate, '%m/%d/%Y') as dueDate, " & _
            "       s.invType as invType, " & _
            "       s.invSched as invSched, " & _
            "       format(round(s.InvAmount, 2),2) as InvAmount, " & _
            "       format(round(s.amountBalance, 2),2) as amountBalance, " & _
            "        format(round(s.totalPayment, 2),2) as totalPayment " & _
            " From incomingpaymentschedule s " & _
            "where s.transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' " & _
            "Order by s.invTransNo, s.invSched "

        End If

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        gvList.DataSource = lDtTable
        gvList.DataBind()

    End Sub

    ''' <summary>
    ''' Rewrites the total due and total paid boxes as two-decimal numbers, turning any non-numeric
    ''' text into "0.00" so later CDbl calls have a number to parse. Under comma grouping, 1234.5
    ''' becomes "1,234.50".
    ''' </summary>
    Sub ComputeTotalPaymentDue()

        If IsNumeric(txtTotalAmountDue.Text) Then
            txtTotalAmountDue.Text = FormatNumber(CDbl(txtTotalAmountDue.Text), 2)
        Else
            txtTotalAmountDue.Text = "0.00"
        End If

        If IsNumeric(txtDownPayment.Text) Then
            txtDownPayment.Text = FormatNumber(CDbl(txtDownPayment.Text), 2)
        Else
            txtDownPayment.Text = "0.00"
        End If
    End Sub
    ''' <summary>
    ''' Reloads the header of the payment whose number is in txtTransNo and copies its columns into
    ''' the controls. Only the first row is used; when no row matches, the controls keep their
    ''' current values. The party name is joined from the customer table only, so supplier and
    ''' account payments get an empty name. Null GL codes and reference become empty strings, and a
    ''' null docType falls back to "Customer".
    ''' </summary>
    Sub ViewData()

        Dim lBasePage As New BasePage
        Dim lDtTable As New DataTable
        Dim lSQL As String = ""

        lSQL = "select " &
                "   transno, " &
                "   brcode, " &
                "   incomingStat, " &
                "   transDate, " &
                "   remarks, " &
                "   documentDate, " &
                "   customercode, " &
                "   ifnull(v.customerName,'') as supplier, " &
                "   ifnull(GLCheque, '') as GLCheque, " &
                "   ifnull(docType, 'Customer') as docType, " &
                "   ifnull(GLBankTransfer, '') as GLBankTransfer, " &
                "   ifnull(GLCash, '') as GLCash, " &
                "   ifnull(referenceNo, '') as referenceNo, " &
                "   amntDue, " &
                "   amntpaid " &
                "From incomingpaymenth p " &
                "Left Join customer V on p.customercode = V.code " &
                "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))
        For Each nRow In lDtTable.Rows

            ' lblStatus takes incomingStat, which LoadData tests against "Posted" to decide
            ' whether Cancel is shown.
            lblStatus.Text = nRow("incomingStat")
            txtTransDate.Text = Format(CDate(nRow("transDate")), "MM/dd/yyyy")

            txtRemarks.Text = nRow("remarks")
            txtDocumentDate.Text = Format(CDate(nRow("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = nRow("customercode")
            txtCustomerName.Text = nRow("supplier")
            txtCustomerRefNo.Text = nRow("referenceNo")
            txtTotalAmountDue.Text = FormatNumber(CDbl(nRow("amntDue")), 2)
            txtDownPayment.Text = FormatNumber(CDbl(nRow("amntpaid")), 2)
            txtGLCash.Text = nRow("GLCash")
            txtGLCheque.Text = nRow("GLCheque")
            txtGLBankTransfer.Text = nRow("GLBankTransfer")

            ' The stored docType must match one of the combo's item values; setting SelectedValue
            ' to a value with no matching item throws.
            cboDocType.SelectedValue = nRow("docType")
            Exit For

        Next


    End Sub

    ''' <summary>
    ''' Resets every header field for a new payment. The cash and cheque GL boxes are prefilled with
    ''' this year's default link accounts from GetGLAccount, and the bank transfer GL starts empty.
    ''' The document type returns to the combo's first item. The amount boxes start at "0" and are
    ''' reformatted later by PopulatePayments.
    ''' </summary>
    Sub ClearFields()

        'Clear out header fields
        lblStatus.Text = ""

        txtTransNo.Text = ""

        txtTransDate.Text = ""
        txtDocumentDate.Text = ""
        txtItemCode.Text = ""
        txtDescription.Text = ""
        txtQty.Text = ""

        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        txtCustomerRefNo.Text = ""
        txtTotalAmountDue.Text = "0"
        txtDownPayment.Text = "0"

        txtRemarks.Text = ""

        txtGLCash.Text = GetGLAccount("GLCash")
        txtGLCheque.Text = GetGLAccount("GLCheque")
        txtGLBankTransfer.Text = ""

        cboDocType.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Switches the editable header fields on or off together; txtTransNo, the customer code and
    ''' the grids are handled by the callers.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)

        txtDocumentDate.Enabled = mEnable
        txtTransDate.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboDocType.Enabled = mEnable

    End Sub

    ''' <summary>
    ''' Posts a new payment after ValidateFields passes. The loop makes sure the number in
    ''' txtTransNo is not already in incomingpaymenth, regenerating it until it is free. Then, in a
    ''' single transaction, it inserts the header and moves the user's payment lines onto the new
    ''' number. For every checked document row it inserts a schedule line and updates the document's
    ''' paid amount, balance and status. Alerts for documents that became fully paid are collected
    ''' during the transaction and written only after the commit, and the page then switches to the
    ''' read-only view.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim lBasePage As New BasePage

        If ValidateFields() Then
            Dim lSQL As String = ""
            Dim lDtTable As New DataTable
            Dim bNoRecord As Boolean = True

            ' Each pass either replaces a taken number and checks again, or posts with the free
            ' number. For example, if InPay-01-000042 was posted elsewhere since the page opened,
            ' GenerateNewTransNo proposes the number after the branch's highest, and the next pass
            ' checks that one.
            While bNoRecord = True

                lSQL = "Select * From incomingPaymenth where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

                If lDtTable.Rows.Count > 0 Then
                    bNoRecord = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    ' Cleared before posting begins, so the loop ends after this attempt whether
                    ' the post commits or is rolled back in the Catch.
                    bNoRecord = False

                    Dim cn As New MySqlConnection
                    Dim incomestock As New MySqlCommand
                    Dim trans As MySqlTransaction

                    Dim MyDA As New MySqlDataAdapter
                    Dim iDs As New DataSet
                    Dim iDt As New DataTable
                    Dim pendingAlerts As New List(Of String())

                    cn = lBasePage.GetConnection(Session("dbName"))
                    cn.Open()

                    trans = cn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With incomestock
                        .Connection = cn
                        .Transaction = trans
                    End With

                    Try

                        ' In the header row, status starts as 'Open' and incomingStat is 'Posted'.
                        ' amntdue and amntrec both take the total due of the checked documents,
                        ' amntchange is 0, and amntpaid takes the sum of the payment lines;
                        ' ValidateFields has already required those two totals to be equal. Dates
                        ' are parsed from the text boxes and written as yyyy-MM-dd.
                        lSQL = "Insert Into incomingpaymenth " & _
                                "( " & _
                                " transno, " & _
                                " `status`, " & _
                                " brcode, " & _
                                " docType, " & _
                                " customerCode, " & _
                                " documentDate, " & _
                                " referenceNo, " & _
                                " remarks, " & _
                                " incomingStat, " & _
                                " transdate, " & _
                                " invoiceTransNo, " & _
                                " docdisc, " & _
                                " amntdue, " & _
                                " amntrec, " & _
                                " amntchange, " & _
                                " amntpaid, " & _
                                " GLCheque, " & _
                                " GLBankTransfer, " & _
                                " GLCash " & _
                                " ) " & _
                                "Values " & _
                                "( " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " & _
                                " 'Open', " & _
                                " '" & Session("brcode") & "', " & _
                                " '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "', " & _
                                " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtCustomerRefNo.Text)) & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                                " 'Posted', " & _
                                " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                " '', " & _
                                " '0', " & _
                                " '" & CDbl(txtTotalAmountDue.Text) & "', " & _
                                " '" & CDbl(txtTotalAmountDue.Text) & "', " & _
                                " '0', " & _
                                " '" & CDbl(txtDownPayment.Text) & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtGLCheque.Text)) & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtGLBankTransfer.Text)) & "', " & _
                                " '" & MySqlHelper.EscapeString(Trim(txtGLCash.Text)) & "' " & _
                                " ) "

                        incomestock.CommandText = lSQL
                        incomestock.CommandType = CommandType.Text
                        incomestock.ExecuteNonQuery()

                        ' Unposted payment lines carry the user's code as transno (see the
                        ' btnSavePayment handlers and PopulatePayments). This moves the user's
                        ' lines in this branch onto the new payment number. Because it runs inside
                        ' the transaction, a rollback leaves them unposted, ready to post again.
                        lSQL = "Update incomingpaymentl set " & _
                               "   transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' " & _
                               "where transno='" & Session("usercd") & "' " & _
                               "       and brcode='" & Session("brcode") & "'" & _
                               "       and addedByuser = '" & Session("usercd") & "'"
                        incomestock.CommandText = lSQL
                        incomestock.CommandType = CommandType.Text
                        incomestock.ExecuteNonQuery()


                        ' Header and footer rows are skipped by the RowType test, and rows whose
                        ' checkbox is clear are ignored.
                        If gvList.Rows.Count > 0 Then
                            For Each row As GridViewRow In gvList.Rows

                                If row.RowType = DataControlRowType.DataRow Then

                                    Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)

                                    If chkRow.Checked Then

                                        Dim nInvTransNo As String = MySqlHelper.EscapeString(row.Cells(1).Text)
                                        Dim nInvSched As String = MySqlHelper.EscapeString(row.Cells(5).Text)
                                        ' The amount applied is whatever the user left in the
                                        ' row's txtPayment box, not the balance column, so an
                                        ' edited-down figure gives a partial payment.
                                        Dim NPayamnt As String = CType(row.Cells(8).FindControl("txtPayment"), TextBox).Text

                                        Dim bAdvance As Boolean = False

                                        ' With bAdvance set to False just above, every checked row
                                        ' runs this update. A payment applied to at least one
                                        ' document therefore ends with status 'Closed'; one with
                                        ' no checked rows keeps 'Open'.
                                        If bAdvance = False Then
                                            lSQL = "update incomingpaymenth set status='Closed' where transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

                                            incomestock.CommandText = lSQL
                                            incomestock.CommandType = CommandType.Text
                                            incomestock.ExecuteNonQuery()
                                        End If

                                        ' One schedule line per applied document records the
                                        ' number, schedule, dates, type, amounts and applied
                                        ' amount. btnCancel_Click later reads invType and
                                        ' totalPayment from these lines to reverse the posting,
                                        ' and PopulateItems shows them for a saved payment.
                                        lSQL = "Insert Into incomingPaymentSchedule " & _
                                                    "( " & _
                                                    " transno, " & _
                                                    " invTransNo, " & _
                                                    " invSched, " & _
                                                    " invDate, " & _
                                                    " dueDate, " & _
                                                    " invType, " & _
                                                    " InvAmount, " & _
                                                    " amountBalance, " & _
                                                    " totalPayment " & _
                                                    " ) " & _
                                                    "Values " & _
                                                    "( " & _
                                                    " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " & _
                                                    " '" & nInvTransNo & "', " & _
                                                    " '" & nInvSched & "', " & _
                                                    " '" & Format(CDate(row.Cells(2).Text), "yyyy-MM-dd") & "', " & _
                                                    " '" & Format(CDate(row.Cells(3).Text), "yyyy-MM-dd") & "', " & _
                                                    " '" & MySqlHelper.EscapeString(row.Cells(4).Text) & "', " & _
                                                    " '" & CDbl(row.Cells(6).Text) & "', " & _
                                                    " '" & CDbl(row.Cells(7).Text) & "', " & _
                                                    " '" & CDbl(NPayamnt) & "'  " & _
                                                    " ) "

                                        incomestock.CommandText = lSQL
                                        incomestock.CommandType = CommandType.Text
                                        incomestock.ExecuteNonQuery()

                                        ' The document type from cell 4 picks the tables to
                                        ' update. A type that matches none of the cases gets only
                                        ' the schedule line above.
                                        Select Case row.Cells(4).Text
                                            Case "A/R Invoice"

                                                ' Sales invoice: the applied amount is added to
                                                ' amountpaid and taken off amountbalance on both the
                                                ' schedule line and the header.
                                                lSQL = "Update invoiceschedule SET " & _
                                                        "   amountpaid = (amountpaid + " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance - " & CDbl(NPayamnt) & ") " & _
                                                        "Where transNo = '" & nInvTransNo & "' " & _
                                                        "   and sched = '" & nInvSched & "'"
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                lSQL = "Update invoiceh SET " & _
                                                        "   amountpaid = (amountpaid + " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance - " & CDbl(NPayamnt) & ") " & _
                                                        "Where transNo = '" & nInvTransNo & "' "
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                ' Status is set in a separate statement so it tests
                                                ' the balance after the subtraction. A balance of
                                                ' 1,000 paid with 1,000 reaches 0 and closes; paid
                                                ' with 400 it stays Open at 600.
                                                lSQL = "Update invoiceh SET " & _
                                                        "   `status`= (Case when amountbalance<=0 then 'Closed' else 'Open' end) " & _
                                                        "Where transNo = '" & nInvTransNo & "' "
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                ' Reads the new status on the transaction's own
                                                ' command, so it sees the uncommitted update; a
                                                ' 'Closed' invoice is queued for an "AR" alert.
                                                lSQL = "SELECT IFNULL(`status`, '') AS invStat 
                                                         FROM invoiceh 
                                                         WHERE transNo = '" & nInvTransNo & "' 
                                                         LIMIT 1"

                                                incomestock.CommandText = lSQL
                                                incomestock.CommandTimeout = 360

                                                ' A new adapter built on the same command runs this
                                                ' SELECT inside the transaction.
                                                MyDA = New MySqlDataAdapter(incomestock)
                                                iDs = New DataSet
                                                MyDA.Fill(iDs)
                                                iDt = iDs.Tables(0)

                                                If iDt.Rows.Count > 0 Then
                                                    If iDt.Rows(0).Item("invStat").ToString = "Closed" Then
                                                        ' Each queued alert holds the document number from
                                                        ' cell 1 and the type code that InsertAlertNotif
                                                        ' turns into a subject, message and module ID.
                                                        pendingAlerts.Add(New String() {row.Cells(1).Text, "AR"})
                                                    End If
                                                End If


                                            ' Reserve and lay-away invoices follow the sales
                                            ' invoice steps, but a fully paid one is marked 'Paid'
                                            ' rather than 'Closed' and queued as an "ARR" alert.
                                            Case "A/R Reserve Invoice", "Lay Away"

                                                lSQL = "Update invoiceschedule SET " & _
                                                        "   amountpaid = (amountpaid + " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance - " & CDbl(NPayamnt) & ") " & _
                                                        "Where transNo = '" & nInvTransNo & "' " & _
                                                        "   and sched = '" & nInvSched & "'"
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                lSQL = "Update invoiceh SET " & _
                                                        "   amountpaid = (amountpaid + " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance - " & CDbl(NPayamnt) & ") " & _
                                                        "Where transNo = '" & nInvTransNo & "' "
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                lSQL = "Update invoiceh SET " & _
                                                        "   `status`= (Case when amountbalance<=0 then 'Paid' else 'Open' end) " & _
                                                        "Where transNo = '" & nInvTransNo & "' "
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                lSQL = "SELECT IFNULL(`status`, '') AS invStat 
                                                         FROM invoiceh 
                                                         WHERE transNo = '" & nInvTransNo & "' 
                                                         LIMIT 1"

                                                incomestock.CommandText = lSQL
                                                incomestock.CommandTimeout = 360

                                                MyDA = New MySqlDataAdapter(incomestock)
                                                iDs = New DataSet
                                                MyDA.Fill(iDs)
                                                iDt = iDs.Tables(0)

                                                If iDt.Rows.Count > 0 Then
                                                    If iDt.Rows(0).Item("invStat").ToString = "Paid" Then
                                                        pendingAlerts.Add(New String() {row.Cells(1).Text, "ARR"})
                                                    End If
                                                End If

                                            ' Downpayment invoice: besides paid and balance, the
                                            ' applied amount is added to remainingDP on the
                                            ' header, which btnCancel_Click subtracts again. Its
                                            ' status is recomputed as for a sales invoice, but no
                                            ' alert is queued.
                                            Case "A/R Downpayment Invoice"
                                                lSQL = "Update ardownpaymentinvoiceschedule SET " & _
                                                        "   amountpaid = (amountpaid + " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance - " & CDbl(NPayamnt) & ") " & _
                                                        "Where transNo = '" & nInvTransNo & "' " & _
                                                        "   and sched = '" & nInvSched & "'"
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                lSQL = "Update ardownpaymentinvoiceh SET " & _
                                                         "   amountpaid = (amountpaid + " & CDbl(NPayamnt) & "), " & _
                                                        "   remainingDP = (ifnull(remainingDP,0) + " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance - " & CDbl(NPayamnt) & ") " & _
                                                        "Where transNo = '" & nInvTransNo & "' "
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                lSQL = "Update ardownpaymentinvoiceh SET " & _
                                                        "   `status`= (Case when amountbalance<=0 then 'Closed' else 'Open' end) " & _
                                                        "Where transNo = '" & nInvTransNo & "' "
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()
                                            ' A/R credit memo rows carry negative amounts from
                                            ' PopulateItems, so subtracting the amount raises
                                            ' amountpaid and adding it lowers amountbalance.
                                            ' Applying -200 to a memo with 200 left gives
                                            ' amountpaid - (-200), up 200, and amountbalance +
                                            ' (-200), down to 0.
                                            Case "A/R Credit Memo"
                                                lSQL = "Update arCreditmemoschedule SET " & _
                                                        "   amountpaid = (amountpaid - " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance + " & CDbl(NPayamnt) & ") " & _
                                                        "Where transNo = '" & nInvTransNo & "' " & _
                                                        "   and sched = '" & nInvSched & "'"
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                lSQL = "Update arcreditmemoh SET " & _
                                                         "   amountpaid = (amountpaid - " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance + " & CDbl(NPayamnt) & "), " & _
                                                        "   `status` = (case when amountbalance=amountbalance + " & CDbl(NPayamnt) & " then 'Closed' else 'Open' end) " & _
                                                        "Where transNo = '" & nInvTransNo & "' "
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()
                                            ' A/P credit memo rows keep positive amounts. Applying
                                            ' 300 lowers amountpaid by 300 and raises
                                            ' amountbalance by 300, the reverse of a sales
                                            ' invoice; btnCancel_Click undoes it with the opposite
                                            ' signs.
                                            Case "A/P Credit Memo"
                                                lSQL = "Update apCreditmemoschedule SET " & _
                                                        "   amountpaid = (amountpaid - " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance + " & CDbl(NPayamnt) & ") " & _
                                                        "Where transNo = '" & nInvTransNo & "' " & _
                                                        "   and sched = '" & nInvSched & "'"
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                                lSQL = "Update apcreditmemoh SET " & _
                                                         "   amountpaid = (amountpaid - " & CDbl(NPayamnt) & "), " & _
                                                        "   amountbalance = (amountbalance + " & CDbl(NPayamnt) & "), " & _
                                                        "   `status` = (case when amountbalance<=amountbalance + " & CDbl(NPayamnt) & " then 'Closed' else 'Open' end) " & _
                                                        "Where transNo = '" & nInvTransNo & "' "
                                                incomestock.CommandText = lSQL
                                                incomestock.CommandType = CommandType.Text
                                                incomestock.ExecuteNonQuery()

                                        End Select

                                    End If
                                End If
                            Next
                        End If


                        ' Commits, then releases the command and connection before any further
                        ' work.
                        trans.Commit()
                        MyDA.Dispose()
                        incomestock.Dispose()
                        cn.Close()

                        ' Alerts are written only after the commit and outside the transaction, so
                        ' a rolled-back post produces none.
                        For Each nAlert As String() In pendingAlerts
                            InsertAlertNotif(nAlert(0), nAlert(1))
                        Next

                        ' From here the page treats the payment as saved: PopulateItems,
                        ' PopulatePayments and GetPrintLayout all key on Session("transNo").
                        Session("transNo") = txtTransNo.Text

                        EnableFields(False)

                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False

                        lblStatus.Text = "Posted"

                        ' Clears the cached header values before ViewData reloads the saved
                        ' header.
                        InitializeSession()
                        ViewData()

                        GetPrintLayout()
                        btnPost.Visible = False
                        ' Cancel stays hidden straight after posting. It appears when the payment
                        ' is opened again through LoadData, which shows it for a Posted status.
                        btnCancel.Visible = False
                        btnAddNew.Visible = True

                        PopulateItems()
                        PopulatePayments()

                        btnSavePaymentBankTransfer.Enabled = False
                        btnSavePaymentCash.Enabled = False
                        btnSavePaymentCreditCard.Enabled = False
                        btnSavePaymentCheque.Enabled = False
                        btnSavePaymentOthers.Enabled = False

                        ShowPopupMessage("Record Successfully Saved!", "Saved!")

                    Catch ex As Exception
                        ' Rolls back the header, the moved payment lines, the schedule lines and
                        ' every document update. The queued alerts in pendingAlerts are never
                        ' written.
                        trans.Rollback()
                        MyDA.Dispose()
                        incomestock.Dispose()
                        cn.Close()

                        ' Apostrophes are stripped from the exception text before it goes to
                        ' ShowPopupMessage, which also JavaScript-encodes it.
                        ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "An Error occurred!")
                    End Try

                End If
            End While

        End If
    End Sub

    ''' <summary>
    ''' Checks the header before posting and stops at the first failure, showing one popup and
    ''' returning False. The order is: a valid document date not after today, a chosen party (both
    ''' code and name), a total paid above zero, and a total paid equal to the total due. For
    ''' example, a due of 1,500.00 with 1,000.00 paid fails the last test.
    ''' </summary>
    Function ValidateFields() As Boolean

        ValidateFields = True

        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            ValidateFields = False
            Exit Function
        Else
            ' DateDiff counts days from the document date to today. A document dated tomorrow
            ' gives -1 and is rejected; today gives 0 and passes.
            If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
                ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
                ValidateFields = False
                Exit Function
            End If
        End If

        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            ValidateFields = False
            Exit Function
        End If

        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            ValidateFields = False
            Exit Function
        End If

        ' The total paid comes from the payment lines, copied into txtDownPayment by
        ' PopulatePayments, so a payment with no lines shows 0 and fails here.
        If CDbl(txtDownPayment.Text) <= 0 Then
            ShowPopupMessage("Please enter an amount to be paid.", "No payment entered")
            ValidateFields = False
            Exit Function
        End If

        If CDbl(txtTotalAmountDue.Text) <> CDbl(txtDownPayment.Text) Then
            ShowPopupMessage("Total amount due and Total payment is not equal.", "No equal")
            ValidateFields = False
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Looks up an item by code in osri joined to item and fills its description, defaults the
    ''' quantity to 1 and moves focus to the quantity box. An unknown code leaves the description
    ''' empty with quantity 1, and only the first matching row is used.
    ''' </summary>
    Sub GetItem(ByVal mItemCode As String)

        Dim mDtTable As New DataTable
        Dim mSQL As String = ""
        Dim lBasePage As New BasePage

        mSQL = "SELECT " & _
                        " o.itemcode, " & _
                        "        i.itmnme, " & _
                        "        i.onhold, " & _
                        "        o.`status`, " & _
                        "        i.invntitem, " & _
                        "        i.itmsgrpcod, " & _
                        "        i.itmsgrpnam, " & _
                        "        i.firmname " & _
                        "FROM osri o " & _
                        "Left Join item i on i.itmcode=o.itemcode " & _
                        "where o.itemcode='" & MySqlHelper.EscapeString(Trim(mItemCode)) & "' "

        mDtTable = lBasePage.GetSQLQuery(mSQL, Session("dbName"))

        If mDtTable.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""

        Else
            For Each nRow In mDtTable.Rows
                txtQty.Text = 1
                txtDescription.Text = nRow("itmnme")

                txtQty.Focus()
                Exit For
            Next

        End If

    End Sub

    ''' <summary>
    ''' Same lookup as GetItem, matching the given value against osri.itemcode, except that focus is
    ''' not moved.
    ''' </summary>
    Sub GetItemBySerial(ByVal serialNo As String)

        Dim mDtTable As New DataTable
        Dim mSQL As String = ""
        Dim lBasePage As New BasePage

        mSQL = "SELECT " & _
                        " o.itemcode, " & _
                        "        i.itmnme, " & _
                        "        i.onhold, " & _
                        "        o.`status`, " & _
                        "        i.invntitem, " & _
                        "        i.itmsgrpcod, " & _
                        "        i.itmsgrpnam, " & _
                        "        i.firmname " & _
                        "FROM osri o " & _
                        "Left Join item i on i.itmcode=o.itemcode " & _
                        "where o.itemcode='" & MySqlHelper.EscapeString(Trim(serialNo)) & "' "

        mDtTable = lBasePage.GetSQLQuery(mSQL, Session("dbName"))

        If mDtTable.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""

        Else
            For Each nRow In mDtTable.Rows
                txtQty.Text = 1
                txtDescription.Text = nRow("itmnme")

                Exit For
            Next

        End If

    End Sub

    ''' <summary>
    ''' Proposes the next payment number for the session's branch: the largest numeric value of the
    ''' last six characters among the branch's numbers, plus one, zero-padded to six digits. With
    ''' InPay-01-000041 as the highest the result is InPay-01-000042. With no payments in the
    ''' branch, ifnull gives 0 and the number ends in 000001. The number is not reserved, which is
    ''' why btnPost_Click rechecks it.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim mDtTable As New DataTable
        Dim mSQL As String = ""
        Dim mMaxNo As Long = 0

        Dim mBasePage As New BasePage

        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM incomingPaymenth where brcode='" & Session("brcode") & "' "
        mDtTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        For Each nRow In mDtTable.Rows
            mMaxNo = nRow("MaxTrans")
            Exit For
        Next

        Return "InPay-" & Session("brcode") & "-" & (mMaxNo + 1).ToString().PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Same numbering scheme over invoiceh rows of invType 'Downpayment' in the branch, with the
    ''' prefix DP-.
    ''' </summary>
    Function GenerateDPTransNo() As String

        Dim mDtTable As New DataTable
        Dim mSQL As String = ""
        Dim mMaxNo As Long = 0

        Dim mBasePage As New BasePage

        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                "FROM invoiceh where brcode='" & Session("brcode") & "' " & _
                "   and invType ='Downpayment' "
        mDtTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        For Each nRow In mDtTable.Rows
            mMaxNo = nRow("MaxTrans")
            Exit For
        Next

        Return "DP-" & Session("brcode") & "-" & (mMaxNo + 1).ToString().PadLeft(6, "0")

    End Function


    ''' <summary>
    ''' Same query and format as GenerateNewTransNo, so it yields the same InPay- number.
    ''' </summary>
    Function GenerateIncomingPaymentTransNo() As String
        Dim mDtTable As New DataTable
        Dim mSQL As String = ""
        Dim mMaxNo As Long = 0

        Dim mBasePage As New BasePage

        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM incomingpaymenth where brcode='" & Session("brcode") & "' "
        mDtTable = mBasePage.GetSQLQuery(mSQL, Session("dbName"))

        For Each nRow In mDtTable.Rows
            mMaxNo = nRow("MaxTrans")
            Exit For
        Next

        Return "InPay-" & Session("brcode") & "-" & (mMaxNo + 1).ToString().PadLeft(6, "0")
    End Function


    ''' <summary>
    ''' Adds the item in the edit popup to invoicel, keyed by an empty transno plus the branch and
    ''' user, unless that item is already there. A second add of the same item leaves the existing
    ''' quantity unchanged. The item fields are then cleared, the header is cached with SaveSession,
    ''' and the page redirects to itself. The first-load path runs again and restores the header
    ''' from session.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        Dim lSQL As String = ""
        Dim lBasePage As New BasePage
        Dim lDtTable As New DataTable

        lSQL = "Select * from invoicel " &
               "where transno='' " &
               "       and brcode='" & Session("brcode") & "' " &
               "       and usercd='" & Session("usercd") & "' " &
               "       and itemcd='" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "' "

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        If lDtTable.Rows.Count = 0 Then
            lSQL = "Insert Into invoicel " & _
                    "( " & _
                    " transno, " & _
                    " brcode, " & _
                    " usercd, " & _
                    " serno, " & _
                    " itemcd, " & _
                    " itemnm, " & _
                    " qty, " & _
                    " dtAdded " & _
                    " ) " & _
                    "Values " & _
                    "( " & _
                    " '', " & _
                    " '" & Session("brcode") & "', " & _
                    " '" & Session("usercd") & "', " & _
                    " '" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "', " & _
                    " '" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "', " & _
                    " '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "', " & _
                    " '" & CDbl(txtQty.Text) & "', " & _
                    " now() " & _
                    " ) "
            lBasePage.RunSQL(lSQL, Session("dbName"))
        End If

        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""

        SaveSession()

        ' Response.Redirect with only a URL ends the current response, so nothing after it runs.
        ' The reload is a GET, which takes Page_Load's first-load branch.
        Response.Redirect(Request.Url.AbsoluteUri)


    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("IncomingPaymentListForm.aspx")
    End Sub

    ''' <summary>
    ''' Deletes an invoicel line whose serno is the clicked LinkButton's CommandArgument, limited to
    ''' the current transNo and user. It then caches the header and reloads the page, as
    ''' btnSaveEdit_Click does. Lines added by btnSaveEdit_Click have an empty transno and the item
    ''' code as serno, so they match while Session("transNo") is empty.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim lSQL As String = ""
        Dim lBasePage As New BasePage

        Dim transId As String = TryCast(sender, LinkButton).CommandArgument

        lSQL = "Delete From invoicel Where serno='" & MySqlHelper.EscapeString(Trim(transId)) & "' " & _
                "      and transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "'" & _
                "      and usercd = '" & Session("usercd") & "' "

        lBasePage.RunSQL(lSQL, Session("dbName"))

        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub
    ''' <summary>
    ''' Queues a client call to AlertMessage with both strings JavaScript-encoded, so quotes and
    ''' line breaks in the text cannot break the script. Every call shares the key "Alert", and
    ''' ScriptManager registers a given type and key once per response, so only the first message
    ''' raised in a request is shown.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & System.Web.HttpUtility.JavaScriptStringEncode(message) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(messageHeading) & "');", True)
    End Sub
    ''' <summary>
    ''' Starts a new payment without reloading the page. Session("transNo") is cleared first because
    ''' PopulateItems and PopulatePayments key on it. The cached header is then wiped, the fields
    ''' reset and enabled, and a number proposed; the grid, Apply, the payment buttons and the
    ''' customer search become available again.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()
        ClearFields()
        EnableFields(True)
        PopulateItems()
        PopulatePayments()

        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")

        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = False
        btnAddNew.Visible = False

        gvList.Enabled = True
        btnApply.Enabled = True

        btnSavePaymentBankTransfer.Enabled = True
        btnSavePaymentCash.Enabled = True
        btnSavePaymentCreditCard.Enabled = True
        btnSavePaymentCheque.Enabled = True
        btnSavePaymentOthers.Enabled = True

        lnkSearchCustomer.Visible = True

    End Sub
    ''' <summary>
    ''' Blanks every header value cached in session, including DeliveryDate, which GetSession needs
    ''' as a date before it restores anything.
    ''' </summary>
    Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("CustomerCode") = ""
        Session("CustomerName") = ""
        Session("CustomerContact") = ""
        Session("CustomerRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("paymentTerms") = ""

        Session("GLCash") = ""
        Session("GLCheque") = ""
        Session("GLBankTransfer") = ""

        Session("docType") = ""

    End Sub
    ''' <summary>
    ''' Restores the cached header into the controls, but only when Session("DeliveryDate") holds a
    ''' date; SaveSessionWeb can set that key, SaveSession does not. The total paid is restored from
    ''' the "Freight" key, where SaveSession keeps it.
    ''' </summary>
    Sub GetSession()


        If IsDate(Session("DeliveryDate")) Then

            txtDocumentDate.Text = Session("DocumentDate")
            txtCustomerCode.Text = Session("CustomerCode")
            txtCustomerName.Text = Session("CustomerName")
            txtCustomerRefNo.Text = Session("CustomerRefNo")
            txtDownPayment.Text = Session("Freight")
            txtRemarks.Text = Session("Remarks")
            txtGLCash.Text = Session("GLCash")
            txtGLCheque.Text = Session("GLCheque")
            txtGLBankTransfer.Text = Session("GLBankTransfer")

            cboDocType.SelectedValue = Session("docType")

        End If
    End Sub
    ''' <summary>
    ''' Caches the editable header in session so it survives the self-redirects in btnSaveEdit_Click
    ''' and DeleteRecord. txtDownPayment is stored under "Freight", the key GetSession reads it back
    ''' from.
    ''' </summary>
    Sub SaveSession()
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("CustomerCode") = Trim(txtCustomerCode.Text)
        Session("CustomerName") = Trim(txtCustomerName.Text)
        Session("CustomerRefNo") = Trim(txtCustomerRefNo.Text)
        Session("Freight") = Trim(txtDownPayment.Text)
        Session("Remarks") = Trim(txtRemarks.Text)

        Session("GLCash") = txtGLCash.Text
        Session("GLCheque") = txtGLCheque.Text
        Session("GLBankTransfer") = txtGLBankTransfer.Text

        Session("docType") = cboDocType.SelectedValue

    End Sub
    ''' <summary>
    ''' Page method that lets client script store header values in session without a postback. It
    ''' uses the current HttpContext because a Shared method has no page instance. It is the only
    ''' code here that can put a date into DeliveryDate, which GetSession requires before restoring.
    ''' Values are trimmed and stored as given, and the reply is always "Saved".
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal DeliveryDate As String,
                                      ByVal DocumentDate As String,
                                      ByVal CustomerCode As String,
                                      ByVal CustomerName As String,
                                      ByVal CustomerContact As String,
                                      ByVal CustomerRefNo As String,
                                      ByVal Discount As String,
                                      ByVal Freight As String,
                                      ByVal Tax As String,
                                      ByVal salesPerson As String,
                                      ByVal Remarks As String) As String

        HttpContext.Current.Session("DeliveryDate") = Trim(DeliveryDate)
        HttpContext.Current.Session("DocumentDate") = Trim(DocumentDate)
        HttpContext.Current.Session("CustomerCode") = Trim(CustomerCode)
        HttpContext.Current.Session("CustomerName") = Trim(CustomerName)
        HttpContext.Current.Session("CustomerContact") = Trim(CustomerContact)
        HttpContext.Current.Session("CustomerRefNo") = Trim(CustomerRefNo)
        HttpContext.Current.Session("Discount") = Trim(Discount)
        HttpContext.Current.Session("Freight") = Trim(Freight)
        HttpContext.Current.Session("Tax") = Trim(Tax)
        HttpContext.Current.Session("salesPerson") = Trim(salesPerson)
        HttpContext.Current.Session("Remarks") = Trim(Remarks)

        Return "Saved"
    End Function

    ''' <summary>
    ''' Searches the parties that match the document type: customers, vendors, or postable accounts
    ''' with validFor 'N'. Each comes back as code and customerName, so one grid serves all three,
    ''' and the search popup is opened. Backslashes are doubled before escaping so LIKE treats a
    ''' typed backslash as a literal character. % and _ are left as typed and act as wildcards, and
    ''' a term of "ab" matches any name or code containing "ab".
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim lDtTable As New DataTable
        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        If cboDocType.SelectedValue = "Customer" Then
            lSQL = "select customerName as customerName, " & _
            "       code From customer  where customerName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
            "   or code  like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
            "Order by customerName "

        ElseIf cboDocType.SelectedValue = "Supplier" Then
            lSQL = "select vendorName as customerName, " & _
            "       code From vendor  where vendorName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
            "   or code  like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
            "Order by vendorName "

        ElseIf cboDocType.SelectedValue = "Account" Then
            lSQL = "select acctCode as code, " & _
            "       acctName as customerName From oact  where " & _
            "Postable = 'Y' " & _
            "    and validFor = 'N' " & _
            "    and (acctCode like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
            "        or acctName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%')" & _
            " Order by acctCode "

        End If

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))
        gvCustomerList.DataSource = lDtTable
        gvCustomerList.DataBind()

        ' After the postback, script reopens the search popup to show the results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)

    End Sub

    ''' <summary>
    ''' Copies the chosen party's code and name from grid cells 0 and 1 into the header, decoding
    ''' HTML entities so text such as &amp;amp; becomes &amp;. A non-blank code locks the document
    ''' type, so the type cannot be switched away from the party just chosen. The document grid is
    ''' then reloaded for that party.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim selectedRow As GridViewRow = gvCustomerList.SelectedRow
        Dim customercode As String = selectedRow.Cells(0).Text
        Dim customerName As String = selectedRow.Cells(1).Text

        txtCustomerCode.Text = System.Web.HttpUtility.HtmlDecode(customercode)
        txtCustomerName.Text = System.Web.HttpUtility.HtmlDecode(customerName)

        If Trim(customercode) <> "" Then
            cboDocType.Enabled = False
        Else
            cboDocType.Enabled = True
        End If

        PopulateItems()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)

    End Sub

    ''' <summary>
    ''' Runs the item search with the trimmed search text and opens the item search popup.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click

        PopulateItemList(Trim(txtSearchItem.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)

    End Sub

    ''' <summary>
    ''' Copies the chosen item's code and description into the edit popup. It then looks up the
    ''' active item to set txtPrice from its SRP (0 when null) and the quantity to 1. Finally it
    ''' swaps the search popup for the edit popup.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvItemList.SelectedIndexChanged
        Dim selectedRow As GridViewRow = gvItemList.SelectedRow
        Dim itemcode As String = selectedRow.Cells(0).Text
        Dim itemDesc As String = selectedRow.Cells(1).Text

        txtItemCode.Text = itemcode
        txtDescription.Text = itemDesc

        Dim lDtTable As New DataTable
        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        lSQL = "SELECT " & _
                " i.itmcode, " & _
                "        i.itmnme, " & _
                "        i.onhold, " & _
                "        ifnull(i.SRP,0) as unitPrice, " & _
                "        i.invntitem, " & _
                "        i.itmsgrpcod, " & _
                "        i.itmsgrpnam, " & _
                "        i.firmname " & _
                "FROM item i " & _
                "Left Join prclst p on i.itmcode=p.itemcode and listname = 'Regular Purchase Price' where i.isActive = 1 " & _
                "   /*and ( (i.salesItem = 1) )*/ " & _
                "   and  i.itmcode='" & MySqlHelper.EscapeString(Trim(itemcode)) & "' "

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        For Each nRow In lDtTable.Rows
            txtPrice.Text = FormatNumber(CDbl(nRow("unitPrice")), 2)
            txtQty.Text = 1

            Exit For

        Next

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)

    End Sub

    ''' <summary>
    ''' Moves gvList to the requested page and reruns the item search with the current search text.
    ''' </summary>
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateItemList(Trim(txtSearchItem.Text))

    End Sub

    ''' <summary>
    ''' Binds the item search grid with items whose name contains the search text, sorted by name.
    ''' Backslashes are doubled as in btnSearchCustomer_Click.
    ''' </summary>
    Sub PopulateItemList(ByVal sSearch As String)
        Dim lDtTable As New DataTable
        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        lSQL = "select itmnme, " & _
        "       itmcode From Item i where itmnme like '%" & MySqlHelper.EscapeString(Trim(sSearch).Replace("\", "\\")) & "%' " & _
        "   /*and ( (i.salesItem = 1) )*/" & _
        " Order by itmnme "

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))
        gvItemList.DataSource = lDtTable
        gvItemList.DataBind()

    End Sub

    ''' <summary>
    ''' Binds gridPaylist with the payment lines and derives the total paid from them. With no
    ''' Session("transNo"), it shows lines keyed by the user's code in the session's branch and
    ''' added by that user. Otherwise it shows lines saved under the payment number with isDeposit 0
    ''' or 1. Credit card lines with a tenderType show the tender's name instead of the pay type.
    ''' Cash and bank transfer allow one line each: a type's add button is hidden once a line of
    ''' that type exists.
    ''' </summary>
    Sub PopulatePayments()

        Dim lDtTable As New DataTable
        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        If Session("transNo") = "" Then
            lSQL = "select transno, " & _
                   "       CASE WHEN paytype = 'Credit Card' AND tenderType IS NOT NULL THEN (SELECT tenderName " & _
                   "                                                                          FROM othertenders " & _
                   "                                                                          WHERE tenderID = tenderType) " & _
                   "            ELSE paytype END AS paytype, " & _
                   "       format(payamnt,2) as payamnt, " & _
                   "       transcode, " & _
                   "       isbank, " & _
                   "       ip1ID From incomingPaymentL where transno='" & Session("usercd") & "' " & _
                   "       and brcode='" & Session("brcode") & "'" & _
                   "       and addedByuser = '" & Session("usercd") & "'"

        Else
            lSQL = "select transno, " & _
                   "       CASE WHEN paytype = 'Credit Card' AND tenderType IS NOT NULL THEN (SELECT tenderName " & _
                   "                                                                          FROM othertenders " & _
                   "                                                                          WHERE tenderID = tenderType) " & _
                   "            ELSE paytype END AS paytype, " & _
                   "       format(payamnt,2) as payamnt, " & _
                   "       transcode, " & _
                   "       isbank, " & _
                   "       ip1ID From incomingPaymentL where transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' " & _
                   "   and (isDeposit = 0 or isDeposit =1) "

        End If


        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        gridPaylist.DataSource = lDtTable
        gridPaylist.DataBind()

        ' Sums the lines; lines of 500.00 and 1,250.00 give 1,750.00. payamnt comes back already
        ' formatted with grouping and is parsed by CDbl under the current culture.
        txtAmountPaid.Text = 0
        ' Both add buttons are shown again before the loop, so deleting the cash or bank transfer
        ' line makes its button reappear.
        btnCash.Style("display") = "table-row"
        btnBankTransfer.Style("display") = "table-row"

        If lDtTable.Rows.Count > 0 Then

            For Each nRow In lDtTable.Rows
                txtAmountPaid.Text = CDbl(txtAmountPaid.Text) + CDbl(nRow("payamnt"))
                If UCase(nRow("paytype")) = "CASH" Then
                    btnCash.Style("display") = "none"
                End If
                If UCase(nRow("paytype")) = "BANK TRANSFER" Then
                    btnBankTransfer.Style("display") = "none"
                End If
            Next

            txtAmountPaid.Text = FormatNumber(CDbl(txtAmountPaid.Text), 2)

            ' Once any payment line exists, the document grid is locked so the selected documents
            ' stay fixed while payments are entered.
            gvList.Enabled = False

        End If

        ' txtDownPayment carries the total paid that ValidateFields compares with the total due
        ' and btnPost_Click stores as amntpaid.
        txtDownPayment.Text = txtAmountPaid.Text

        ComputeTotalPaymentDue()

        ' Column 3 of the payment grid is shown only while Session("transNo") is empty.
        If Session("transNo") = "" Then
            gridPaylist.Columns(3).Visible = True
        Else
            gridPaylist.Columns(3).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Deletes one payment line by its ip1ID for the session's branch and user, then refreshes the
    ''' list and reopens the payment modal. The transno filter is the user's code when
    ''' Session("transNo") is empty, matching how unposted lines are keyed, and an empty string
    ''' otherwise.
    ''' </summary>
    Protected Sub DeletePayRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim lSQL As String = ""
        Dim lBasePage As New BasePage

        Dim transId As String = TryCast(sender, LinkButton).CommandArgument

        lSQL = "Delete From incomingPaymentL Where ip1ID = '" & MySqlHelper.EscapeString(Trim(transId)) & "' " & _
               "      and brcode='" & Session("brcode") & "' " & _
               "      and transno='" & IIf(Session("transNo") = "", "" & Session("usercd"), "") & "'" & _
               "      and addedByuser='" & Session("usercd") & "' "

        lBasePage.RunSQL(lSQL, Session("dbName"))

        PopulatePayments()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)

    End Sub

    ''' <summary>
    ''' Adds a cash line after checking for a numeric amount and a chosen GL account; each failure
    ''' hides the cash popup and shows an alert instead. The line is keyed by the user's code rather
    ''' than a payment number until btnPost_Click moves it onto the posted number.
    ''' </summary>
    Protected Sub btnSavePaymentCash_Click(sender As Object, e As EventArgs) Handles btnSavePaymentCash.Click

        If Not IsNumeric(txtPaymentCashAmount.Text) Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentCashPop(); AlertMessage('Please enter a valid amount.','Invalid Amount!')", True)
            Exit Sub
        End If
        ' The placeholder item has the value "0", so this rejects a cash payment with no GL
        ' account chosen.
        If CDbl(cboGLAccountCash.SelectedValue) = 0 Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentCashPop(); AlertMessage('Please select GL Account.','No GL Account!')", True)
            Exit Sub
        End If

        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        lSQL = "Insert Into incomingPaymentL " & _
                "( " & _
                " transno, " & _
                " glAccount, " & _
                " brcode, " & _
                " addedbyuser, " & _
                " paytype, " & _
                " payamnt, " & _
                " transcode, " & _
                " isbank, " & _
                " dtCheck, " & _
                " bankCode " & _
                " ) " & _
                "Values " & _
                "( " & _
                " '" & Session("usercd") & "', " & _
                " '" & MySqlHelper.EscapeString(cboGLAccountCash.SelectedValue) & "', " & _
                " '" & Session("brcode") & "', " & _
                " '" & Session("usercd") & "', " & _
                " 'Cash', " & _
                " '" & CDbl(txtPaymentCashAmount.Text) & "', " & _
                " '', " & _
                " '', " & _
                " null, " & _
                " '' " & _
                " ) "

        lBasePage.RunSQL(lSQL, Session("dbName"))

        ' Clears the amount and rebinds the payment list so the total and the hidden cash button
        ' reflect the new line, then reopens the payment modal.
        txtPaymentCashAmount.Text = ""

        PopulatePayments()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)

    End Sub

    ''' <summary>
    ''' Adds a credit card line. The GL account comes from txtGLCreditCard, which is filled when a
    ''' card type is chosen, and cardname stores the selected card type's tenderID.
    ''' </summary>
    Protected Sub btnSavePaymentCreditCard_Click(sender As Object, e As EventArgs) Handles btnSavePaymentCreditCard.Click

        If Not IsNumeric(txtPaymentCreditCardAmountDue.Text) Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentCreditCardPop(); AlertMessage('Please enter a valid amount.','Invalid Amount!')", True)
            Exit Sub
        End If

        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        lSQL = "Insert Into incomingPaymentL " & _
                "( " & _
                " transno, " & _
                " glAccount, " & _
                " brcode, " & _
                " addedbyuser, " & _
                " paytype, " & _
                " payamnt, " & _
                " cardname " & _
                " ) " & _
                "Values " & _
                "( " & _
                " '" & Session("usercd") & "', " & _
                " '" & MySqlHelper.EscapeString(txtGLCreditCard.Text) & "', " & _
                " '" & Session("brcode") & "', " & _
                " '" & Session("usercd") & "', " & _
                " 'Credit Card', " & _
                " '" & CDbl(txtPaymentCreditCardAmountDue.Text) & "', " & _
                " '" & MySqlHelper.EscapeString(cboCreditCardType.SelectedValue) & "') "

        lBasePage.RunSQL(lSQL, Session("dbName"))

        txtPaymentCreditCardAmountDue.Text = ""
        cboCreditCardType.SelectedIndex = 0
        txtGLCreditCard.Text = ""

        PopulatePayments()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)

    End Sub

    ''' <summary>
    ''' Adds an other-tender line. It is stored with paytype 'Credit Card' and the tender's ID in
    ''' tenderType, which makes PopulatePayments display the tender's name. The GL account comes
    ''' from txtGLAccount, set when a tender is chosen.
    ''' </summary>
    Protected Sub btnSavePaymentOthers_Click(sender As Object, e As EventArgs) Handles btnSavePaymentOthers.Click

        If Not IsNumeric(txtPaymentOthersAmount.Text) Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentOthersPop(); AlertMessage('Please enter a valid amount.','Invalid Amount!')", True)
            Exit Sub
        End If

        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        lSQL = "Insert Into incomingPaymentL " & _
        "( " & _
        " transno, " & _
        " glAccount, " & _
        " brcode, " & _
        " addedbyuser, " & _
        " paytype, " & _
        " payamnt, " & _
        " tenderType, " & _
        " cardname " & _
        " ) " & _
        "Values " & _
        "( " & _
        " '" & Session("usercd") & "', " & _
        " '" & MySqlHelper.EscapeString(txtGLAccount.Text) & "', " & _
        " '" & Session("brcode") & "', " & _
        " '" & Session("usercd") & "', " & _
        " 'Credit Card', " & _
        " '" & CDbl(txtPaymentOthersAmount.Text) & "', " & _
        " '" & MySqlHelper.EscapeString(cboTenderType.SelectedValue) & "', " & _
        " '" & MySqlHelper.EscapeString(cboTenderType.SelectedValue) & "') "

        lBasePage.RunSQL(lSQL, Session("dbName"))

        txtPaymentOthersAmount.Text = ""
        cboTenderType.SelectedIndex = 0
        txtGLAccount.Text = ""

        PopulatePayments()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)

    End Sub

    ''' <summary>
    ''' Adds a bank transfer line after checking, in order, the GL account, transfer date, reference
    ''' and amount. Each failure hides the popup and shows its own alert.
    ''' </summary>
    Protected Sub btnSavePaymentBankTransfer_Click(sender As Object, e As EventArgs) Handles btnSavePaymentBankTransfer.Click

        If CStr(cboGLAccountBankTransfer.SelectedValue) = "0" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentBankTransferPop(); AlertMessage('Please select GL Account.','No GL Account')", True)
            Exit Sub
        End If

        If IsDate(txtPaymentTransferDate.Text) = False Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentBankTransferPop(); AlertMessage('Please enter a valid transfer date.','Invalid Date!')", True)
            Exit Sub
        End If

        If Trim(txtPaymentBankTransferReference.Text) = "" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentBankTransferPop(); AlertMessage('Please enter a bank transfer reference.','No Bank Transfer Reference')", True)
            Exit Sub
        End If

        If Not IsNumeric(txtPaymentBankTransferAmount.Text) Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentBankTransferPop(); AlertMessage('Please enter a valid bank transfer amount.','Invalid Amount!')", True)
            Exit Sub
        End If
        ' The date was validated above, so ExpDate holds the transfer date, which is written as
        ' yyyy-MM-dd into dtBankTransfer.
        Dim ExpDate As Date? = If(IsDate(txtPaymentTransferDate.Text), CDate(txtPaymentTransferDate.Text), CType(Nothing, Date?))

        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        lSQL = "Insert Into incomingPaymentL " & _
                "( " & _
                " transno, " & _
                " glAccount, " & _
                " brcode, " & _
                " addedbyuser, " & _
                " paytype, " & _
                " payamnt, " & _
                " transcode, " & _
                " isbank, " & _
                " dtBankTransfer, " & _
                " bankTransferReference " & _
                " ) " & _
                "Values " & _
                "( " & _
                " '" & Session("usercd") & "', " & _
                " '" & MySqlHelper.EscapeString(cboGLAccountBankTransfer.SelectedValue) & "', " & _
                " '" & Session("brcode") & "', " & _
                " '" & Session("usercd") & "', " & _
                " 'Bank Transfer', " & _
                " '" & CDbl(txtPaymentBankTransferAmount.Text) & "', " & _
                " '', " & _
                " '', " & _
                " " & IIf(IsDate(ExpDate), "'" & Format(ExpDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                " '" & MySqlHelper.EscapeString(Trim(txtPaymentBankTransferReference.Text)) & "' " & _
                " ) "

        lBasePage.RunSQL(lSQL, Session("dbName"))

        txtPaymentBankTransferAmount.Text = ""

        PopulatePayments()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)

    End Sub

    ''' <summary>
    ''' Totals the txtPayment amounts of the checked rows into txtTotalAmountDue, locks the grid and
    ''' enables Edit to unlock it. Credit memo rows are negative, so checking an invoice at 1,000.00
    ''' and a memo at -200.00 gives 800.00. With no row checked, a message is shown, the total
    ''' becomes 0.00 and the grid is still locked.
    ''' </summary>
    Protected Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        Dim TotAmnt As Double = 0

        Dim RowChecked As Boolean = False

        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkRow.Checked Then
                    RowChecked = True
                    Dim TransNo As String = row.Cells(1).Text
                    Dim nSched As String = row.Cells(5).Text
                    Dim TransAmnt As String = CType(row.Cells(8).FindControl("txtPayment"), TextBox).Text

                    TotAmnt = TotAmnt + CDbl(TransAmnt)
                End If
            End If
        Next
        If gvList.Rows.Count > 0 And RowChecked = False Then
            ShowPopupMessage("You have not selected any record.", "No record selected.")
        End If

        txtTotalAmountDue.Text = FormatNumber(CDbl(TotAmnt), 2)

        gvList.Enabled = False
        btnEditInvoice.Enabled = True
        btnApply.Enabled = False
    End Sub

    ''' <summary>
    ''' Unlocks the document grid for changes; Apply must be pressed again to recompute the total.
    ''' </summary>
    Protected Sub btnEditInvoice_Click(sender As Object, e As EventArgs) Handles btnEditInvoice.Click
        gvList.Enabled = True
        btnEditInvoice.Enabled = False
        btnApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Adds a cheque line after checking the due date, GL account, cheque number and amount, in
    ''' that order. The bank's code and name come from the selected item of the bank list, whose
    ''' blank first item is accepted.
    ''' </summary>
    Protected Sub btnSavePaymentCheque_Click(sender As Object, e As EventArgs) Handles btnSavePaymentCheque.Click

        If IsDate(txtPaymentChequeDueDate.Text) = False Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentChequePop(); AlertMessage('Please enter a valid due date.','Invalid Date!')", True)
            Exit Sub
        End If

        If cboGLAccountCheque.SelectedValue = "0" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentChequePop(); AlertMessage('Please select GL Account.','No GL Account')", True)
            Exit Sub
        End If

        If Trim(txtPaymentChequeNo.Text) = "" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentChequePop(); AlertMessage('Please enter an cheque no.','No cheque no')", True)
            Exit Sub
        End If

        If Not IsNumeric(txtPaymentChequeAmount.Text) Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentChequePop(); AlertMessage('Please enter a valid cheque amount.','Invalid Amount!')", True)
            Exit Sub
        End If
        Dim ExpDate As Date? = If(IsDate(txtPaymentChequeDueDate.Text), CDate(txtPaymentChequeDueDate.Text), CType(Nothing, Date?))

        Dim lBasePage As New BasePage
        Dim lSQL As String = ""

        lSQL = "Insert Into incomingPaymentL " & _
                "( " & _
                " transno, " & _
                " glAccount, " & _
                " brcode, " & _
                " addedbyuser, " & _
                " paytype, " & _
                " payamnt, " & _
                " dtCheck, " & _
                " bankCode, " & _
                " bankName, " & _
                " bankBranch, " & _
                " accountNo, " & _
                " chequeNo " & _
                " ) " & _
                "Values " & _
                "( " & _
                " '" & Session("usercd") & "', " & _
                " '" & MySqlHelper.EscapeString(cboGLAccountCheque.SelectedValue) & "', " & _
                " '" & Session("brcode") & "', " & _
                " '" & Session("usercd") & "', " & _
                " 'Cheque', " & _
                " '" & CDbl(txtPaymentChequeAmount.Text) & "', " & _
                " " & IIf(IsDate(ExpDate), "'" & Format(ExpDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                " '" & MySqlHelper.EscapeString(cboPaymentChequeBank.SelectedItem.Value) & "', " & _
                " '" & MySqlHelper.EscapeString(cboPaymentChequeBank.SelectedItem.Text) & "', " & _
                " '" & MySqlHelper.EscapeString(Trim(txtPaymentChequeBankBranch.Text)) & "', " & _
                " '" & MySqlHelper.EscapeString(Trim(txtPaymentChequeAccountNo.Text)) & "', " & _
                " '" & MySqlHelper.EscapeString(Trim(txtPaymentChequeNo.Text)) & "' " & _
                " ) "

        lBasePage.RunSQL(lSQL, Session("dbName"))

        txtPaymentChequeAmount.Text = ""

        PopulatePayments()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)
    End Sub

    ''' <summary>
    ''' Fills the print dropdown with one link per active report layout for this module and document
    ''' type 'I'. Each link opens the report form in a new window with the module ID, layout ID and
    ''' URL-escaped transaction number as query values. The transaction number is also copied to
    ''' Session("searchDockey").
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim mBasePage As New BasePage
        Dim mDtTable As New DataTable
        Dim sSQL As String = ""
        Dim lstr As String = ""

        ulPrint.Controls.Clear()
        Session("searchDockey") = Session("transNo")

        sSQL = "SELECT layoutID, " & _
                "        layoutName FROM RPTLOUT Where isActive=1 " & _
                "     and moduleID = '" & QCore.QAccess.UserAccess.QObjModules.incomingPayment & "' " & _
                "     and docType = 'I' "
        mDtTable = mBasePage.GetSQLQuery(sSQL, Session("dbName"))

        For Each mrow In mDtTable.Rows
            lstr = "<li style='padding-6'>" & _
                   "        <a class='dropdown-item' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & QCore.QAccess.UserAccess.QObjModules.incomingPayment & "&l=" & mrow("layoutID") & "&t=" & Uri.EscapeDataString(CStr(Session("transNo"))) & """); return false;'>  " & _
                   "         <div class='dropdown-message small'>" & mrow("layoutName") & "</div> " & _
                   "       </a> " & _
                   "       <div class='dropdown-divider'></div>  " & _
                   " </li> "

            ulPrint.Controls.Add(New LiteralControl(lstr))
        Next

    End Sub

    ''' <summary>
    ''' Fills the other-tender list with tenders not flagged as credit cards, after a placeholder
    ''' with the value "0".
    ''' </summary>
    Sub PopulateOtherTenders()
        Dim lBasePage As New BasePage
        Dim lDtTable As New DataTable
        Dim lSQL As String = ""
        Dim mDtTable As New DataTable
        Dim mSQL As String = ""

        lSQL = "SELECT tenderID, " & _
                "       tenderName FROM othertenders WHERE isCreditCard = 0 "

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        cboTenderType.Items.Clear()

        cboTenderType.Items.Add(New ListItem("Select Tender", "0"))

        For Each nRow In lDtTable.Rows
            cboTenderType.Items.Add(New ListItem(nRow("tenderName"), nRow("tenderID")))
        Next
    End Sub

    ''' <summary>
    ''' Fills the credit card type list with tenders flagged as credit cards, after a placeholder
    ''' with the value "0".
    ''' </summary>
    Sub PopulateCreditCards()
        Dim lBasePage As New BasePage
        Dim lDtTable As New DataTable
        Dim lSQL As String = ""
        Dim mDtTable As New DataTable
        Dim mSQL As String = ""

        lSQL = "SELECT tenderID, " & _
                "       tenderName FROM othertenders WHERE isCreditCard = 1 "

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        cboCreditCardType.Items.Clear()

        cboCreditCardType.Items.Add(New ListItem("Select Credit Card Type", "0"))

        For Each nRow In lDtTable.Rows
            cboCreditCardType.Items.Add(New ListItem(nRow("tenderName"), nRow("tenderID")))
        Next
    End Sub

    ''' <summary>
    ''' Copies the chosen tender's GL account into txtGLAccount; choosing the placeholder leaves the
    ''' box as it was. Script reopens the tender popup after the postback the change caused.
    ''' </summary>
    Protected Sub cboTenderType_OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTenderType.SelectedIndexChanged
        Dim lDtTable As New DataTable
        Dim lBasePage As New BasePage
        Dim lSQL As String = ""
        Dim mDtTable As New DataTable
        Dim mSQL As String = ""

        lSQL = "SELECT glAccount FROM othertenders WHERE tenderID = '" & MySqlHelper.EscapeString(cboTenderType.SelectedValue) & "'"

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        If cboTenderType.SelectedIndex = 0 Then

        Else
            txtGLAccount.Text = lDtTable.Rows(0).Item("glAccount").ToString
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowPaymentOthersPop();", True)
    End Sub

    ''' <summary>
    ''' Same as the tender handler, but for card types: fills txtGLCreditCard and reopens the credit
    ''' card popup.
    ''' </summary>
    Protected Sub cboCreditCardType_OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCreditCardType.SelectedIndexChanged
        Dim lDtTable As New DataTable
        Dim lBasePage As New BasePage
        Dim lSQL As String = ""
        Dim mDtTable As New DataTable
        Dim mSQL As String = ""

        lSQL = "SELECT glAccount FROM othertenders WHERE tenderID = '" & MySqlHelper.EscapeString(cboCreditCardType.SelectedValue) & "'"

        lDtTable = lBasePage.GetSQLQuery(lSQL, Session("dbName"))

        If cboCreditCardType.SelectedIndex = 0 Then

        Else
            txtGLCreditCard.Text = lDtTable.Rows(0).Item("glAccount").ToString
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowPaymentCreditCardPop();", True)
    End Sub

    ''' <summary>
    ''' When both dates are given, limits the document grid to that range with a BETWEEN on
    ''' s.transDate, using yyyy/MM/dd strings. With either box empty, the grid reloads unfiltered.
    ''' The filter popup is then hidden.
    ''' </summary>
    Protected Sub btnFilterDone_Click(sender As Object, e As EventArgs) Handles btnFilterDone.Click
        Dim sSQLQueryWhere As String = ""

        If Trim(txtFrom.Text) <> "" And Trim(txtTo.Text) <> "" Then
            sSQLQueryWhere = "AND s.transDate BETWEEN '" & CDate(txtFrom.Text).ToString("yyyy/MM/dd") & "' " & _
                "                AND '" & CDate(txtTo.Text).ToString("yyyy/MM/dd") & "' "
        End If

        PopulateItems(sSQLQueryWhere)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideModalFilter();", True)
    End Sub

    ''' <summary>
    ''' Sends an in-app alert that a document was fully paid. invType "AR" or "ARR" picks the
    ''' subject, message text and module ID. The query then finds every user linked in apptemp1 with
    ''' WtmCode 101. One alertnotification row is inserted per user, marked unopened and active and
    ''' sent from the current user. It runs through RunSQL outside any transaction, after
    ''' btnPost_Click has committed.
    ''' </summary>
    Sub InsertAlertNotif(ByVal transno As String, ByVal invType As String)
        Dim lDtTable As New DataTable
        Dim dt As New DataTable
        Dim lBasePage As New BasePage
        Dim lSql As String = ""
        Dim Priority As String = ""
        Dim sDTitle As String = ""
        Dim moduleID As String = ""

        If invType = "AR" Then
            sDTitle = "AR Invoice"
            Priority = transno & " - AR Invoice fully Paid."
            moduleID = "39"
        ElseIf invType = "ARR" Then
            sDTitle = "AR Reserve Invoice"
            Priority = transno & " - AR Reserve Invoice fully Paid."
            moduleID = "58"
        End If

        lSql = "select b.usercd from apptemp1 a
                         JOIN users b ON a.UserID = b.userid AND a.WtmCode = 101"

        dt = lBasePage.GetSQLQuery(lSql, Session("dbname"))
        For Each nrow In dt.Rows
            lSql = "Insert Into alertnotification(AlertType,
                                                       Priority,
                                                       Subject,
                                                       UserText,
                                                       fromUsercd,
                                                       dtAdded,
                                                       isOpened,
                                                       toUserCd,
                                                       IsActive,
                                                       fromModuleID,
                                                       transNo,
                                                       wddCode)VALUES('M',
                                                                      'M',
                                                                      '" & sDTitle & "',
                                                                      '" & MySqlHelper.EscapeString(Priority) & "',
                                                                      '" & Session("usercd") & "',
                                                                      now(),
                                                                      0,
                                                                      '" & nrow("usercd") & "',
                                                                      1,
                                                                      '" & moduleID & "',
                                                                      '" & MySqlHelper.EscapeString(transno) & "',
                                                                      0)"
            lBasePage.RunSQL(lSql, Session("dbname"))

        Next
    End Sub

End Class
