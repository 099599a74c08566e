' Runs the outgoing payment page. A user picks a vendor, ticks open A/P invoice, down payment
' invoice and credit memo schedules, and types the amount paid on each. The user also records
' payment lines (cash, bank transfer, cheque, credit card and other tenders), then posts
' everything in one database transaction. Until posting, payment lines sit in outgoingpaymentl
' under the placeholder transno 'temp_' plus the user code. Session("transNo") decides the mode:
' empty or containing "temp" means new entry, anything else means viewing a saved document.
' Posting writes the header, re-keys the draft lines, stores one outgoingpaymentschedule row per
' ticked schedule and lowers that document's balance; cancelling reads those rows back and
' reverses each one.
Imports QCore
Imports QCore.QAccess.UserAccess
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Keeps little state of its own: apart from the access level, each handler reads what it needs
''' from controls and Session, so every postback rebuilds its data from the database.
''' </summary>
Public Class OutgoingPaymentForm
    Inherits System.Web.UI.Page

    Private mDtTable As DataTable
    ''' <summary>
    ''' Set by CheckUserAccess during Init on every request and read in Page_Load, so Init must run
    ''' before Load; a ReadOnly value disables editing on the first load.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' Instance used only by CheckUserAccess to look up the signed-in user's rights for this
    ''' module.
    ''' </summary>
    Private QUserAccess As New QAccess.UserAccess

    ''' <summary>
    ''' Formats a numeric string with the pattern held in Session("Q_FormatQty"); input that
    ''' IsNumeric rejects, such as "abc", returns an empty string instead of throwing in CDbl.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) = True Then
            sValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' The parameter is already a Double, so the output depends on the composite pattern stored in
    ''' Session("Q_FormatPrice").
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) = True Then
            sValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Same shape as DisplayPrice, using the pattern in Session("Q_FormatPercent").
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) = True Then
            sValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Runs before Load on every request, postbacks included. InitiatePageDisplay sends anonymous
    ''' users to the login page and CheckUserAccess sends forbidden users away, and
    ''' Response.Redirect ends the response, so no later handler runs for them.
    ''' </summary>
    Private Sub outgoingPaymentForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Outgoing Payment Details")
        CheckUserAccess(QAccess.UserAccess.QObjModules.OutgoingPaymentForm)
    End Sub

    Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        ' Looks up the access level for the user code, module and database held in Session.
        ' Forbidden redirects; any other level, ReadOnly included, builds buttons and lets the
        ' page continue.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.Forbidden Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If

    End Sub

    Sub CreateButtons()

    End Sub

    ''' <summary>
    ''' The lookup lists and the document are loaded only on the first GET, so postbacks keep what
    ''' the controls already hold. The dropdowns are filled before LoadData, which binds the
    ''' schedule grid and payment lines.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then
            PopulateGLAccount()
            PopulateBank()
            PopulateOtherTenders()
            PopulateCreditCards()
            LoadData()

            ' Comes after LoadData because LoadData sets btnPost and btnCancel visibility itself;
            ' in the other order LoadData could show them again for a read-only user.
            If mModuleAccess = QAccess.UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Read-only view: hides posting and cancelling, disables the print dropdown and locks the
    ''' three header fields EnableFields controls. The payment buttons and the grid stay as LoadData
    ''' left them.
    ''' </summary>
    Sub DisableButtons()
        EnableFields(False)
        btnPost.Visible = False
        btnCancel.Visible = False
        btnPrints.Disabled = True

    End Sub

    ''' <summary>
    ''' Fills the cheque bank dropdown. The literal row with ID 0 and empty code and name is unioned
    ''' in as a blank choice, and the result is ordered by BankID. Each item's value is the bank
    ''' code that cboPaymentChequeBank_SelectedIndexChanged uses to find branches.
    ''' </summary>
    Sub PopulateBank()
        Dim mRptBase As New BasePage
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        mSQLQuery = "(select 0 as bankID, '' as bankCode, '' as bankName) Union " & _
                    "(select BankID, bankcode, bankName from Banks where isActive=1) Order by BankID "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        cboPaymentChequeBank.Items.Clear()

        For Each rRow In mDt.Rows
            cboPaymentChequeBank.Items.Add(New ListItem(rRow("bankName"), rRow("bankcode")))
        Next
    End Sub

    ''' <summary>
    ''' Loads the accounts flagged Postable='Y', validFor='N' and Finanse='Y' once, then fills the
    ''' cash, bank transfer and cheque GL dropdowns from the same rows.
    ''' </summary>
    Sub PopulateGLAccount()
        Dim mRptBase As New BasePage
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        mSQLQuery = "SELECT acctCode AS accountNo, " & _
                    "       acctName AS accountName" & _
                    " FROM oact " & _
                    " WHERE Postable = 'Y' " & _
                    " AND validFor = 'N' " & _
                    " AND Finanse = 'Y' " & _
                    " Order by acctCode "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        cboGLAccountCash.Items.Clear()
        cboGLAccountBankTransfer.Items.Clear()
        cboGLAccountCheque.Items.Clear()

        ' Each list starts with a "Select GL Account" item whose value is "0"; the cash and bank
        ' transfer save handlers treat "0" as no account chosen.
        cboGLAccountCash.Items.Add(New ListItem("Select GL Account", "0"))
        cboGLAccountBankTransfer.Items.Add(New ListItem("Select GL Account", "0"))
        cboGLAccountCheque.Items.Add(New ListItem("Select GL Account", "0"))

        For Each rRow In mDt.Rows
            ' Item text joins code and name, for example "1010 - Cash on hand", while the value is
            ' the bare code that the save handlers store as glAccount.
            cboGLAccountCash.Items.Add(New ListItem(rRow("accountNo") & " - " & rRow("accountName"), rRow("accountNo")))
            cboGLAccountBankTransfer.Items.Add(New ListItem(rRow("accountNo") & " - " & rRow("accountName"), rRow("accountNo")))
            cboGLAccountCheque.Items.Add(New ListItem(rRow("accountNo") & " - " & rRow("accountName"), rRow("accountNo")))
        Next
    End Sub

    ''' <summary>
    ''' Reverses a posted payment inside one ReadCommitted transaction. Each schedule row applied by
    ''' btnPost_Click is undone against its source document, then the outgoingpaymenth row is marked
    ''' Cancelled. On success it commits, reloads the header and hides Cancel; any exception rolls
    ''' everything back and shows the message.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim mSQLQuery As String = ""
        Dim mDBConn As New MySqlConnection
        Dim mDBCmd As New MySqlCommand
        Dim mDBTrans As MySqlTransaction
        Dim mDBAdapter As New MySqlDataAdapter
        Dim mDBdSet As New DataSet
        Dim mRptBase As New BasePage
        Dim mDt As New DataTable

        mDBConn = mRptBase.GetConnection(Session("dbName"))
        mDBConn.Open()
        ' Every write below goes through mDBCmd on this transaction, so all the reversals and the
        ' header change commit or roll back together.
        mDBTrans = mDBConn.BeginTransaction(IsolationLevel.ReadCommitted)
        With mDBCmd
            .Connection = mDBConn
            .Transaction = mDBTrans
        End With

        Try

            ' Only users whose department code is ADMIN or ACCT may cancel. A user code with no
            ' users row makes Rows(0) throw, and the Catch turns that into a rollback and an error
            ' popup.
            mSQLQuery = "SELECT departmentCode FROM users WHERE usercd = '" & Session("usercd") & "'"

            ' This read and the schedule read below go through GetSQLQuery, which is not given
            ' mDBTrans; only the updates use the transaction.
            mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

            If mDt.Rows(0)("departmentCode").ToString = "ADMIN" Or mDt.Rows(0)("departmentCode").ToString = "ACCT" Then
                mSQLQuery = "SELECT transNo," & _
                       "       invTransNo," & _
                            "       invType," & _
                            "       invSched," & _
                        "       totalPayment" & _
                        " FROM outgoingpaymentschedule" & _
                        " WHERE transNo = '" & EscapeSQL(Trim(txtTransNo.Text)) & "' "

                mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))
                If mDt.Rows.Count > 0 Then

                    ' Each applied schedule is reversed by adding totalPayment back to the balance
                    ' and taking it off amountpaid. A credit memo's totalPayment is stored negated,
                    ' so its reversal subtracts it. The document is then reopened.
                    For Each mDtRow In mDt.Rows
                        ' The command object is reused for every row, so its parameters are
                        ' cleared first; adding @amount a second time to the same command would
                        ' fail.
                        mDBCmd.Parameters.Clear()
                        mDBCmd.Parameters.AddWithValue("@amount", CDbl(mDtRow("totalPayment")))
                        mDBCmd.Parameters.AddWithValue("@invTransNo", mDtRow("invTransNo").ToString)
                        mDBCmd.Parameters.AddWithValue("@invSched", mDtRow("invSched").ToString)
                        ' Credit memo and down payment invoice rows update their own tables; every
                        ' other type updates the A/P invoice tables.
                        If mDtRow("invType") = "A/P Downpayment Invoice" Then
                            ' Down payment example: a row with totalPayment 300 raises
                            ' amountBalance by 300 and lowers amountPaid and remainingDP by 300.
                            ' This mirrors the +300 that posting added to remainingDP and reopens
                            ' the header.
                            mSQLQuery = "UPDATE apdownpaymentinvoiceh SET amountBalance = (amountBalance + @amount), " & _
                                        "    remainingDP = (ifnull(remainingDP,0) - @amount)," & _
                                        "    amountPaid = (amountPaid - @amount)," & _
                                        "    `status` = 'Open'" & _
                                        " WHERE transNo = @invTransNo "
                            mDBCmd.CommandText = mSQLQuery
                            mDBCmd.CommandType = CommandType.Text
                            mDBCmd.CommandTimeout = 360
                            mDBCmd.ExecuteNonQuery()

                            ' Matching on both transNo and sched restores only the installment
                            ' that was paid, not the other schedules of the same document.
                            mSQLQuery = "UPDATE apdownpaymentinvoiceschedule SET amountBalance = (amountBalance + @amount), " & _
                                           "    amountPaid = (amountPaid - @amount)" & _
                                           " WHERE transNo = @invTransNo and sched = @invSched "
                            mDBCmd.CommandText = mSQLQuery
                            mDBCmd.CommandType = CommandType.Text
                            mDBCmd.CommandTimeout = 360
                            mDBCmd.ExecuteNonQuery()
                        ElseIf mDtRow("invType") <> "A/P Credit Memo" Then
                            ' Worked example: a header at amountBalance 0 and amountPaid 1000,
                            ' reversing a totalPayment of 400, ends at amountBalance 400 and
                            ' amountPaid 600.
                            mSQLQuery = "UPDATE apinvoiceh SET amountBalance = (amountBalance + " & CDbl(mDtRow("totalPayment")) & "), " & _
                                        "    amountPaid = (amountPaid - " & CDbl(mDtRow("totalPayment")) & ")" & _
                                        " WHERE transNo = '" & EscapeSQL(mDtRow("invTransNo")) & "' "
                            mDBCmd.CommandText = mSQLQuery
                            mDBCmd.CommandType = CommandType.Text
                            mDBCmd.CommandTimeout = 360
                            mDBCmd.ExecuteNonQuery()

                            mSQLQuery = "UPDATE apinvoiceschedule SET amountBalance = (amountBalance + " & CDbl(mDtRow("totalPayment")) & "), " & _
                                           "    amountPaid = (amountPaid - " & CDbl(mDtRow("totalPayment")) & ")" & _
                                           " WHERE transNo = '" & EscapeSQL(mDtRow("invTransNo")) & "' and sched = @invSched "
                            mDBCmd.CommandText = mSQLQuery
                            mDBCmd.CommandType = CommandType.Text
                            mDBCmd.CommandTimeout = 360
                            mDBCmd.ExecuteNonQuery()

                            ' Status is set to Open in its own statement, whatever the new balance
                            ' is.
                            mSQLQuery = "UPDATE apinvoiceh SET `status` = 'Open'" & _
                                        " WHERE transNo = '" & EscapeSQL(mDtRow("invTransNo")) & "' "
                            mDBCmd.CommandText = mSQLQuery
                            mDBCmd.CommandType = CommandType.Text
                            mDBCmd.CommandTimeout = 360
                            mDBCmd.ExecuteNonQuery()
                        ElseIf mDtRow("invType") = "A/P Credit Memo" Then
                            ' Example: a memo settled with -500 in the grid has totalPayment -500
                            ' stored. Subtracting it raises amountBalance by 500 and lowers
                            ' amountPaid by 500, undoing what posting did after flipping the sign.
                            mSQLQuery = "UPDATE apcreditmemoh SET amountBalance = (amountBalance - " & CDbl(mDtRow("totalPayment")) & "), " & _
                                        "    amountPaid = (amountPaid + " & CDbl(mDtRow("totalPayment")) & ")" & _
                                        " WHERE transNo = '" & EscapeSQL(mDtRow("invTransNo")) & "' "
                            mDBCmd.CommandText = mSQLQuery
                            mDBCmd.CommandType = CommandType.Text
                            mDBCmd.CommandTimeout = 360
                            mDBCmd.ExecuteNonQuery()

                            mSQLQuery = "UPDATE apcreditmemoschedule SET amountBalance = (amountBalance - " & CDbl(mDtRow("totalPayment")) & "), " & _
                                           "    amountPaid = (amountPaid + " & CDbl(mDtRow("totalPayment")) & ")" & _
                                           " WHERE transNo = '" & EscapeSQL(mDtRow("invTransNo")) & "' and sched = @invSched "
                            mDBCmd.CommandText = mSQLQuery
                            mDBCmd.CommandType = CommandType.Text
                            mDBCmd.CommandTimeout = 360
                            mDBCmd.ExecuteNonQuery()

                            mSQLQuery = "UPDATE apcreditmemoh SET `status` = 'Open'" & _
                                        " WHERE transNo = '" & EscapeSQL(mDtRow("invTransNo")) & "' "
                            mDBCmd.CommandText = mSQLQuery
                            mDBCmd.CommandType = CommandType.Text
                            mDBCmd.CommandTimeout = 360
                            mDBCmd.ExecuteNonQuery()
                        End If

                    Next

                End If

                ' The header is cancelled even when no schedule rows were found. Its
                ' outgoingpaymentl lines are left as they are. incomingstat is the column ViewData
                ' shows in lblStatus.
                mSQLQuery = "UPDATE outgoingpaymenth" & _
                            " SET incomingstat = 'Cancelled'," & _
                            "     `status` = 'Cancelled'" & _
                            " WHERE transNo = '" & EscapeSQL(Trim(txtTransNo.Text)) & "' "

                mDBCmd.CommandText = mSQLQuery
                mDBCmd.CommandType = CommandType.Text
                mDBCmd.CommandTimeout = 360
                mDBCmd.ExecuteNonQuery()

                ' Commit happens before the command is disposed and the connection closed; closing
                ' first would lose the uncommitted work.
                mDBTrans.Commit()

                mDBAdapter.Dispose()
                mDBCmd.Dispose()
                mDBConn.Close()

                ShowPopupMessage("Transaction " & Trim(txtTransNo.Text) & " Cancelled Successfully. ", "Cancelled")
                ' ViewData re-reads incomingStat, so lblStatus now shows Cancelled and the Cancel
                ' button is hidden by hand right after.
                ViewData()
                btnCancel.Visible = False
            Else
                ' Nothing has been written yet on this path; the rollback still ends the open
                ' transaction before the connection closes.
                mDBTrans.Rollback()
                mDBAdapter.Dispose()
                mDBCmd.Dispose()
                mDBConn.Close()
                ShowPopupMessage("You are not authorized to cancel this document.", "Authorization Error")
            End If
        Catch ex As Exception
            ' Any failure after the transaction opened lands here, the department lookup included,
            ' so no partial reversal is kept.
            mDBTrans.Rollback()
            mDBAdapter.Dispose()
            mDBCmd.Dispose()
            mDBConn.Close()

            ShowPopupMessage("Error Cancelling document. " & ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Puts the user name, branch name and the given title into labels on the master page. A
    ''' missing user code sends the browser to the login page before those labels are touched.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' In Visual Basic an absent key (Nothing) and an empty string compare equal here, so both
        ' count as not signed in.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Show User Name
        Dim lblMainTitle As New Label
        lblMainTitle = Page.Master.FindControl("lblName")
        lblMainTitle.Text = Session("usernm")

        'Show Branch Name
        lblMainTitle = Page.Master.FindControl("lblBranch")
        lblMainTitle.Text = Session("brnme")

        'Show Module Title
        lblMainTitle = Page.Master.FindControl("lblModule")
        lblMainTitle.Text = mTitle
    End Sub

    ''' <summary>
    ''' Chooses the mode from Session("transNo"). An empty value, or any value containing "temp",
    ''' starts a fresh document with today's dates and a new number. Otherwise the saved document is
    ''' loaded read-only together with its print layouts. Both paths end by binding the schedule
    ''' grid and the payment lines.
    ''' </summary>
    Sub LoadData()
        If Session("transNo") = "" Or Session("transNo").ToString.IndexOf("temp") > -1 Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            ' The number is only a proposal; btnPost_Click checks outgoingPaymenth again and makes
            ' a new one if another post has taken it in the meantime.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            ' This restores the header fields saved before a redirect, such as the one in
            ' btnSaveEdit_Click.
            GetSession()
            btnPost.Visible = True
            If lblStatus.Text = "Posted" Then
                btnCancel.Visible = True
            End If
            btnAddNew.Visible = False
            txtCustomerCode.Focus()
            btnSavePaymentBankTransfer.Enabled = True
            btnSavePaymentCash.Enabled = True
            btnSavePaymentCreditCard.Enabled = True
            btnSavePaymentCheque.Enabled = True
            btnSavePaymentOthers.Enabled = True
            gvList.Enabled = True
            btnApply.Enabled = True
            ' The vendor search link appears only in new-entry mode; the saved-document branch
            ' hides it.
            lnkSearch.Style("display") = "inline"
        Else
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            ' Clearing the header keys here keeps a later new document from inheriting this
            ' document's values through GetSession.
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            If lblStatus.Text = "Posted" Then
                btnCancel.Visible = True
            End If
            btnAddNew.Visible = True
            btnSavePaymentBankTransfer.Enabled = False
            btnSavePaymentCash.Enabled = False
            btnSavePaymentCreditCard.Enabled = False
            btnSavePaymentCheque.Enabled = False
            btnSavePaymentOthers.Enabled = False
            gvList.Enabled = False
            btnApply.Enabled = False
            lnkSearch.Style("display") = "none"
        End If

        ' These run last: PopulateItems reads txtCustomerCode, which GetSession or ViewData has
        ' just set, and PopulatePayments overwrites txtDownPayment with the total of the payment
        ' lines.
        PopulateItems()
        PopulatePayments()
    End Sub

    ''' <summary>
    ''' In new-entry mode, lists every open schedule (amountbalance &gt; 0) for the vendor in
    ''' txtCustomerCode across A/P invoices, down payment invoices and credit memos. For a saved
    ''' document it lists the rows stored in outgoingpaymentschedule. btnPost_Click reads grid cells
    ''' by position in this column order, with the payment box in cell 8.
    ''' </summary>
    Sub PopulateItems(Optional ByVal sSQLQueryWHERE As String = Nothing)
        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""
        If Session("transNo") = "" Then
            ' Amounts come back as MySQL format() text such as "1,250.00", and totalPayment starts
            ' at the full balance. Credit memo figures are negated, so a memo balance of 500 shows
            ' as -500.00. The optional date clause goes only into the invoice and down payment
            ' parts. UNION without ALL drops rows that are identical across parts.
            mSQLQuery = "(select s.transNo as invNo, " & _
                        "       date_format(h.transDate, '%m/%d/%Y')  as invDate," & _
                        "       date_format(s.dueDate, '%m/%d/%Y') as dueDate," & _
                        "       s.invType as invType," & _
                        "       s.sched as invSched," & _
                        "       format(h.totalPaymentDue,2) as InvAmount," & _
                        "       format(s.amountBalance,2) as amountBalance, " & _
                        "       format(s.amountBalance,2) as totalPayment " & _
                        " From apinvoiceschedule s Left Join apinvoiceh h on s.transNo = h.transNo" &
                        " where s.vendorcode = '" & EscapeSQL(Trim(txtCustomerCode.Text)) & "'" &
                        "       and s.amountbalance > 0 " & sSQLQueryWHERE &
                        "Order by s.dtAdded)" &
                        " UNION " &
                        "(select s.transNo as invNo, " & _
                        "       date_format(h.transDate, '%m/%d/%Y')  as invDate," & _
                        "       date_format(s.dueDate, '%m/%d/%Y') as dueDate," & _
                        "       s.invType as invType," & _
                        "       s.sched as invSched," & _
                        "       format(h.totalPaymentDue,2) as InvAmount," & _
                        "       format(s.amountBalance,2) as amountBalance, " & _
                        "       format(s.amountBalance,2) as totalPayment " & _
                        " From apdownpaymentinvoiceschedule s Left Join apdownpaymentinvoiceh h on s.transNo = h.transNo" &
                        " where s.vendorcode = '" & EscapeSQL(Trim(txtCustomerCode.Text)) & "'" &
                        "       and s.amountbalance > 0 " & sSQLQueryWHERE &
                        "Order by s.dtAdded)" &
                        " UNION " &
                        "(select s.transNo as invNo, " & _
                        "       date_format(h.transDate, '%m/%d/%Y')  as invDate," & _
                        "       date_format(s.dueDate, '%m/%d/%Y') as dueDate," & _
                        "       s.invType as invType," & _
                        "       s.sched as invSched," & _
                        "       format(h.totalPaymentDue * -1,2) as InvAmount," & _
                        "       format(s.amountBalance * -1,2) as amountBalance, " & _
                        "       format(s.amountBalance * -1,2) as totalPayment " & _
                        " From apCreditMemoschedule s Left Join apCreditMemoh h on s.transNo = h.transNo" &
                        " where s.vendorcode = '" & EscapeSQL(Trim(txtCustomerCode.Text)) & "'" &
                        "       and s.amountbalance > 0 " &
                        "Order by s.dtAdded) "
        Else
            ' A saved document shows the figures stored at posting, not the source documents'
            ' current balances.
            mSQLQuery = "select s.invTransNo as invNo, " &
                        "       date_format(s.invDate, '%m/%d/%Y')  as invDate," &
                        "       date_format(s.dueDate, '%m/%d/%Y') as dueDate," &
                        "       s.invType as invType," &
                        "       s.invSched as invSched," &
                        "       format(s.InvAmount,2) as InvAmount," &
                        "       format(s.amountBalance,2) as amountBalance, " &
                        "       format(s.totalPayment,2) as totalPayment " &
                        " From outgoingpaymentschedule s" &
                        " where s.transno='" & EscapeSQL(Session("transNo")) & "' " &
                        "Order by s.invTransNo, s.invSched "
        End If


        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        gvList.DataSource = mDt
        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' Rewrites both total boxes as two-decimal display text, for example "1250.5" becomes
    ''' "1,250.50" where commas group thousands. Anything IsNumeric rejects, an empty box included,
    ''' becomes "0.00", so later CDbl calls get a number.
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
    ''' Loads the header of the number in txtTransNo into the form, joining vendor for the display
    ''' name, which becomes '' when no vendor matches. Only the first row is used, and an unknown
    ''' number leaves the fields unchanged. lblStatus takes incomingStat ('Posted' or 'Cancelled' as
    ''' this page writes it), which decides whether Cancel is offered.
    ''' </summary>
    Sub ViewData()

        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""

        mSQLQuery = "select    transno," & _
                    "    brcode," & _
                    "    incomingStat," & _
                    "    transDate," & _
                    "    remarks," & _
                    "    documentDate," & _
                    "    vendorcode," & _
                    "    ifnull(v.vendorName,'') as supplier," & _
                    "    ifnull(referenceNo, '') as referenceNo," & _
                    "    amntDue," & _
                    "    amntpaid " & _
                    "From outgoingpaymenth p" & _
                    " Left Join vendor V on p.vendorcode = V.code" & _
                    " Where p.transno='" & EscapeSQL(Trim(txtTransNo.Text)) & "'"


        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        For Each mDtRow In mDt.Rows
            lblStatus.Text = mDtRow("incomingStat")
            txtTransDate.Text = Format(CDate(mDtRow("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = mDtRow("remarks")
            txtDocumentDate.Text = Format(CDate(mDtRow("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = mDtRow("vendorcode")
            txtCustomerName.Text = mDtRow("supplier")
            txtCustomerRefNo.Text = mDtRow("referenceNo")
            ' amntDue holds the applied total from btnApply_Click, and amntpaid holds the
            ' payment-line total at posting.
            txtTotalAmountDue.Text = FormatNumber(CDbl(mDtRow("amntDue")), 2)
            txtDownPayment.Text = FormatNumber(CDbl(mDtRow("amntpaid")), 2)
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' The totals reset to "0"; PopulatePayments later turns them into "0.00" through
    ''' ComputeTotalPaymentDue.
    ''' </summary>
    Sub ClearFields()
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
    End Sub

    ''' <summary>
    ''' Toggles only the document date, reference and remarks; callers set the number and
    ''' transaction date on their own, and the vendor comes from the search popup.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtDocumentDate.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtRemarks.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Posts a new payment. After ValidateFields passes, it secures an unused number and then, in
    ''' one transaction, writes the header and re-keys this user's draft payment lines. It also
    ''' stores each ticked schedule and lowers the balance of the matching source document. On
    ''' success the page switches to view mode; on failure everything rolls back and the drafts stay
    ''' as they were.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim mSQLQuery As String = ""
        Dim mRptBase As New BasePage
        If ValidateFields() = True Then
            Dim bNewTrans As Boolean = True
            Dim mDt As New DataTable
            ' Loops until txtTransNo names no existing header, making a new number on each clash.
            ' The insert branch clears the flag before it runs, so the loop ends after one attempt
            ' whether the insert succeeds or fails.
            While bNewTrans = True
                mSQLQuery = "Select * From outgoingPaymenth where transNo = '" & EscapeSQL(Trim(txtTransNo.Text)) & "'"

                mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

                If mDt.Rows.Count > 0 Then
                    bNewTrans = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    bNewTrans = False
                    Dim mDBConn As New MySqlConnection
                    Dim mDBCmd As New MySqlCommand
                    Dim mDBTrans As MySqlTransaction
                    Dim mDBAdapter As New MySqlDataAdapter
                    Dim mDBdSet As New DataSet

                    mDBConn = mRptBase.GetConnection(Session("dbName"))
                    mDBConn.Open()
                    mDBTrans = mDBConn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With mDBCmd
                        .Connection = mDBConn
                        .Transaction = mDBTrans
                    End With

                    Try
                        ' amntdue and amntrec take the applied total and amntpaid the payment-line
                        ' total. incomingStat 'Posted' feeds the page's status label while status
                        ' is written as 'Open'. Dates are turned from the text boxes into
                        ' yyyy-MM-dd.
                        mSQLQuery = "Insert Into outgoingpaymenth " & _
                                    "( transno, " & _
                                    " brcode, " & _
                                    " vendorCode, " & _
                                    " documentDate, " & _
                                    " referenceNo, " & _
                                    " remarks, " & _
                                    " incomingStat, " & _
                                    " transdate, " & _
                                    " apinvoiceTransNo, " & _
                                    " docdisc, " & _
                                    " amntdue, " & _
                                    " amntrec, " & _
                                    " amntchange, " & _
                                    " amntpaid, " & _
                                    " status " & _
                                    " ) Values ( " & _
                                    " '" & EscapeSQL(Trim(txtTransNo.Text)) & "', " & _
                                    " '" & Session("brcode") & "', " & _
                                    " '" & EscapeSQL(Trim(txtCustomerCode.Text)) & "', " & _
                                    " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                    " '" & EscapeSQL(Trim(txtCustomerRefNo.Text)) & "', " & _
                                    " '" & EscapeSQL(Trim(txtRemarks.Text)) & "', " & _
                                    " 'Posted', " & _
                                    " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                    " '', " & _
                                    " '0', " & _
                                    " '" & CDbl(txtTotalAmountDue.Text) & "', " & _
                                    " '" & CDbl(txtTotalAmountDue.Text) & "', " & _
                                    " '0', " & _
                                    " '" & CDbl(txtDownPayment.Text) & "', " & _
                                    " 'Open' " & _
                                    " ) "

                        mDBCmd.CommandText = mSQLQuery
                        mDBCmd.CommandType = CommandType.Text
                        mDBCmd.ExecuteNonQuery()

                        ' Moves this user's draft lines from 'temp_' plus the user code to the
                        ' real number; the branch and user filters leave other users' drafts
                        ' alone. Because this runs inside the transaction, a failed post leaves
                        ' the drafts in place for another try.
                        mSQLQuery = "Update outgoingpaymentl set   " & _
                                    " transno='" & EscapeSQL(Trim(txtTransNo.Text)) & "'" & _
                                    " where transno='temp_" & Session("usercd") & "' " & _
                                    "       and brcode='" & Session("brcode") & "'" &
                                    "       and addedByuser = '" & Session("usercd") & "'"

                        mDBCmd.CommandText = mSQLQuery
                        mDBCmd.CommandType = CommandType.Text
                        mDBCmd.ExecuteNonQuery()

                        ' Only ticked data rows are applied. Cells are read by position: 1 invoice
                        ' number, 2 and 3 dates, 4 type, 5 schedule, 6 amount, 7 balance, 8 the
                        ' txtPayment box. Any change to the grid's columns must keep this order.
                        For Each row As GridViewRow In gvList.Rows
                            If row.RowType = DataControlRowType.DataRow Then
                                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                                If chkRow.Checked Then
                                    Dim mInvoiceTransNo As String = EscapeSQL(row.Cells(1).Text)
                                    Dim mSchedNo As String = EscapeSQL(row.Cells(5).Text)
                                    ' The payment is taken as typed, so entering less than the
                                    ' balance leaves the rest open on the source schedule.
                                    Dim mAmountPaid As String = TryCast(row.Cells(8).FindControl("txtPayment"), TextBox).Text

                                    ' The typed amount is stored with its sign, so a credit memo
                                    ' row keeps its negative figure here; btnCancel_Click relies
                                    ' on that sign when reversing.
                                    mSQLQuery = "Insert Into outgoingPaymentSchedule " & _
                                                "( transno, " & _
                                                " invTransNo, " & _
                                                " invSched, " & _
                                                " invDate, " & _
                                                " dueDate, " & _
                                                " invType, " & _
                                                " InvAmount, " & _
                                                " amountBalance, " & _
                                                " totalPayment " & _
                                                " ) Values ( " & _
                                                " '" & EscapeSQL(Trim(txtTransNo.Text)) & "', " & _
                                                " '" & mInvoiceTransNo & "', " & _
                                                " '" & mSchedNo & "', " & _
                                                " '" & Format(CDate(row.Cells(2).Text), "yyyy-MM-dd") & "', " & _
                                                " '" & Format(CDate(row.Cells(3).Text), "yyyy-MM-dd") & "', " & _
                                                " '" & EscapeSQL(row.Cells(4).Text) & "', " & _
                                                " '" & CDbl(row.Cells(6).Text) & "', " & _
                                                " '" & CDbl(row.Cells(7).Text) & "', " & _
                                                " '" & CDbl(mAmountPaid) & "' " & _
                                                " ) "

                                    mDBCmd.CommandText = mSQLQuery
                                    mDBCmd.CommandType = CommandType.Text
                                    mDBCmd.ExecuteNonQuery()

                                    ' The type text picks which tables are updated. A type that
                                    ' matches no Case still gets its schedule row inserted above,
                                    ' but no balance changes.
                                    Select Case row.Cells(4).Text
                                        Case "A/P Invoice"
                                            mSQLQuery = "Update apinvoiceschedule SET" & _
                                            "    amountpaid = (amountpaid + " & CDbl(mAmountPaid) & ")," & _
                                            "    amountbalance = (amountbalance - " & CDbl(mAmountPaid) & ")" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' " & _
                                            "    and sched = '" & mSchedNo & "'"

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()

                                            ' MySQL applies single-table UPDATE assignments left
                                            ' to right, so the CASE sees the already reduced
                                            ' amountbalance. Paying 1000 on a 1000 balance leaves
                                            ' 0 and Closed; paying 400 leaves 600 and Open.
                                            mSQLQuery = "Update apinvoiceh SET" & _
                                            "    amountpaid = (amountpaid + " & CDbl(mAmountPaid) & ")," & _
                                            "    amountbalance = (amountbalance - " & CDbl(mAmountPaid) & ")," & _
                                            "    `status` = (case when amountbalance=0 then 'Closed' else 'Open' end)" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' "

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()
                                        Case "A/P Reserve Invoice"
                                            mSQLQuery = "Update apinvoiceschedule SET" & _
                                            "    amountpaid = (amountpaid + " & CDbl(mAmountPaid) & ")," & _
                                            "    amountbalance = (amountbalance - " & CDbl(mAmountPaid) & ")" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' " & _
                                            "    and sched = '" & mSchedNo & "'"

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()

                                            mSQLQuery = "Update apinvoiceh SET" & _
                                            "    amountpaid = (amountpaid + " & CDbl(mAmountPaid) & ")," & _
                                            "    amountbalance = (amountbalance - " & CDbl(mAmountPaid) & ")," & _
                                            "    `status` = (case when (amountbalance - " & CDbl(mAmountPaid) & ")=0 then 'Paid' else 'Open' end)" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' "

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()

                                            ' This statement sets status again from the stored
                                            ' amountbalance alone, so after it runs the header
                                            ' reads 'Paid' when the balance is zero and 'Open'
                                            ' otherwise; reserve invoices use 'Paid' where A/P
                                            ' invoices use 'Closed'.
                                            mSQLQuery = "Update apinvoiceh SET" & _
                                            "    `status` = (case when (amountbalance=0) then 'Paid' else 'Open' end)" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' "

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()
                                        Case "A/P Downpayment Invoice"
                                            mSQLQuery = "Update apdownpaymentinvoiceschedule SET" & _
                                            "    amountpaid = (amountpaid + " & CDbl(mAmountPaid) & ")," & _
                                            "    amountbalance = (amountbalance - " & CDbl(mAmountPaid) & ")" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' " & _
                                             "    and sched = '" & mSchedNo & "'"

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()

                                            ' remainingDP grows by each payment, with null counted
                                            ' as 0; btnCancel_Click takes the same amount off
                                            ' again.
                                            mSQLQuery = "Update apdownpaymentinvoiceh SET" & _
                                            "    amountpaid = (amountpaid + " & CDbl(mAmountPaid) & ")," & _
                                            "    remainingDP = (ifnull(remainingDP,0) + " & CDbl(mAmountPaid) & ")," & _
                                            "    amountbalance = (amountbalance - " & CDbl(mAmountPaid) & ")," & _
                                            "    `status` = (case when amountbalance=0 then 'Closed' else 'Open' end)" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' "

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()
                                        Case "A/P Credit Memo"
                                            ' Flips the grid's negative figure back to positive,
                                            ' for example -500 becomes 500, so the memo's
                                            ' amountpaid rises and its amountbalance falls by 500.
                                            ' The String variable holds the result as text, which
                                            ' CDbl reads again below.
                                            mAmountPaid = CDbl(mAmountPaid) * -1
                                            mSQLQuery = "Update apCreditmemoschedule SET" & _
                                            "    amountpaid = (amountpaid + " & CDbl(mAmountPaid) & ")," & _
                                            "    amountbalance = (amountbalance - " & CDbl(mAmountPaid) & ")" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' " & _
                                             "    and sched = '" & mSchedNo & "'"

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()

                                            mSQLQuery = "Update apcreditmemoh SET" & _
                                            "    amountpaid = (amountpaid + " & CDbl(mAmountPaid) & ")," & _
                                            "    amountbalance = (amountbalance - " & CDbl(mAmountPaid) & ")," & _
                                            "    `status` = (case when amountbalance=0 then 'Closed' else 'Open' end)" & _
                                            " Where transNo = '" & mInvoiceTransNo & "' "

                                            mDBCmd.CommandText = mSQLQuery
                                            mDBCmd.CommandType = CommandType.Text
                                            mDBCmd.ExecuteNonQuery()
                                    End Select
                                End If
                            End If
                        Next


                        ' Committing only after every ticked row keeps the header, the re-keyed
                        ' lines and all balance changes in one unit.
                        mDBTrans.Commit()

                        mDBAdapter.Dispose()
                        mDBCmd.Dispose()
                        mDBConn.Close()

                        ' Storing the number in Session switches the page to view mode, so
                        ' PopulateItems and PopulatePayments now read the saved rows instead of
                        ' drafts.
                        Session("transNo") = txtTransNo.Text

                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Posted"

                        ' Clears the header keys so the next new document starts blank rather than
                        ' with this one's values.
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()
                        btnPost.Visible = False
                        btnCancel.Visible = True
                        btnAddNew.Visible = True
                        ' Rebinding after the Session change shows the stored schedule rows and
                        ' the re-keyed payment lines; PopulatePayments also locks the grid when
                        ' lines exist.
                        PopulateItems()
                        PopulatePayments()
                        btnSavePaymentBankTransfer.Enabled = False
                        btnSavePaymentCash.Enabled = False
                        btnSavePaymentCreditCard.Enabled = False
                        btnSavePaymentCheque.Enabled = False
                        btnSavePaymentOthers.Enabled = False

                        ShowPopupMessage("Record Successfully Saved!", "Saved!")


                    Catch ex As Exception
                        mDBTrans.Rollback()
                        mDBAdapter.Dispose()
                        mDBCmd.Dispose()
                        mDBConn.Close()
                        ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "An Error occurred!")
                    End Try

                End If
            End While
        End If
    End Sub

    ''' <summary>
    ''' Stops at the first failed check and shows a single popup for it. The vendor needs both code
    ''' and name, which OnSelectedCustomerIndexChanged fills together.
    ''' </summary>
    Function ValidateFields() As Boolean
        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        ElseIf Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No vendor Selected")
            Return False
        ElseIf Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No vendor Selected")
            Return False
        ElseIf CDbl(txtDownPayment.Text) <= 0 Then
            ShowPopupMessage("Please enter an amount to be paid.", "No payment entered")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Looks up an item code in osri joined to item and shows its name with quantity 1. Only the
    ''' first match is used. An unknown code clears the description but still sets quantity 1.
    ''' </summary>
    Sub GetItem(ByVal mItemCode As String)
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        Dim mRptBase As New BasePage
        mSQLQuery = "SELECT  o.itemcode, " & _
                    "        i.itmnme, " & _
                    "        i.onhold, " & _
                    "        o.`status`, " & _
                    "        i.invntitem, " & _
                    "        i.itmsgrpcod, " & _
                    "        i.itmsgrpnam, " & _
                    "        i.firmname" & _
                    " FROM osri o" & _
                    " Left Join item i on i.itmcode=o.itemcode" & _
                    " where o.itemcode='" & EscapeSQL(Trim(mItemCode)) & "' "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        If mDt.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
        Else
            For Each mRow In mDt.Rows
                txtQty.Text = 1
                txtDescription.Text = mRow("itmnme")
                txtQty.Focus()
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same lookup and result as GetItem, keyed on o.itemcode with the given value, but the focus
    ''' is not moved to the quantity box.
    ''' </summary>
    Sub GetItemBySerial(ByVal serialNo As String)
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        Dim mRptBase As New BasePage
        mSQLQuery = "SELECT  o.itemcode, " & _
                    "        i.itmnme, " & _
                    "        i.onhold, " & _
                    "        o.`status`, " & _
                    "        i.invntitem, " & _
                    "        i.itmsgrpcod, " & _
                    "        i.itmsgrpnam, " & _
                    "        i.firmname" & _
                    " FROM osri o" & _
                    " Left Join item i on i.itmcode=o.itemcode" & _
                    " where o.itemcode='" & EscapeSQL(Trim(serialNo)) & "' "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        If mDt.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
        Else
            For Each mRow In mDt.Rows
                txtQty.Text = 1
                txtDescription.Text = mRow("itmnme")
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Takes the largest numeric value of the last six characters among this branch's
    ''' outgoingPaymenth numbers, adds one and pads to six digits. With branch B1 and a top number
    ''' ending 000041 the result is OutPay-B1-000042. A branch with no rows gets 000001 through
    ''' ifnull. Nothing is reserved by this read.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        Dim miLastNum As Long = 0
        Dim mRptBase As New BasePage
        mSQLQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
                    " FROM outgoingPaymenth" &
                    " where brcode='" & Session("brcode") & "' "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        For Each mRow In mDt.Rows
            miLastNum = mRow("MaxTrans")
            Exit For
        Next

        Return "OutPay-" & Session("brcode") & "-" & (miLastNum + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Same max-plus-one scheme over this branch's apinvoiceh rows of invType 'Downpayment', with
    ''' the DP- prefix.
    ''' </summary>
    Function GenerateDPTransNo() As String
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        Dim miLastNum As Long = 0
        Dim mRptBase As New BasePage
        mSQLQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" &
                    " FROM apinvoiceh" &
                    " where brcode='" & Session("brcode") & "' " &
                    "   and invType ='Downpayment' "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        For Each mRow In mDt.Rows
            miLastNum = mRow("MaxTrans")
            Exit For
        Next

        Return "DP-" & Session("brcode") & "-" & (miLastNum + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Reads the same outgoingpaymenth sequence as GenerateNewTransNo but builds the number with
    ''' the InPay- prefix.
    ''' </summary>
    Function GenerateoutgoingPaymentTransNo() As String
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        Dim miLastNum As Long = 0
        Dim mRptBase As New BasePage
        mSQLQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
                    " FROM outgoingpaymenth" &
                    " where brcode='" & Session("brcode") & "' "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        For Each mRow In mDt.Rows
            miLastNum = mRow("MaxTrans")
            Exit For
        Next

        Return "InPay-" & Session("brcode") & "-" & (miLastNum + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Adds the item in the edit boxes as a draft line in apinvoicel under 'temp_' plus the user
    ''' code. If this user already has a draft line for that item code, nothing is added and the
    ''' quantity is not merged. The header is then saved to Session and the page redirects to
    ''' itself, so the next GET runs LoadData and GetSession restores the header.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        Dim mSQLQuery As String = ""
        Dim mRptBase As New BasePage
        Dim mDt As New DataTable

        mSQLQuery = "Select * from apinvoicel" & _
                    " where transno='temp_" & Session("usercd") & "' " & _
                    "       and brcode='" & Session("brcode") & "' " & _
                    "       and usercd='" & Session("usercd") & "' " & _
                    "       and itemcd='" & EscapeSQL(Trim(txtItemCode.Text)) & "' "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        If mDt.Rows.Count = 0 Then
            mSQLQuery = "Insert Into apinvoicel " & _
                        "( transno, " & _
                        " brcode, " & _
                        " usercd, " & _
                        " serno, " & _
                        " itemcd, " & _
                        " itemnm, " & _
                        " qty, " & _
                        " dtAdded " & _
                        " ) Values ( " & _
                        " 'temp_" & Session("usercd") & "', " & _
                        " '" & Session("brcode") & "', " & _
                        " '" & Session("usercd") & "', " & _
                        " '" & EscapeSQL(Trim(txtItemCode.Text)) & "', " & _
                        " '" & EscapeSQL(Trim(txtItemCode.Text)) & "', " & _
                        " '" & EscapeSQL(Trim(txtDescription.Text)) & "', " & _
                        " '" & CDbl(txtQty.Text) & "', " & _
                        " now() " & _
                        " ) "

            ' serno and itemcd both receive the item code, which is the key DeleteRecord uses to
            ' remove the line.
            mRptBase.RunSQL(mSQLQuery, Session("dbName"))
        End If
        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Leaving the page discards this user's unposted payment lines for the branch and blanks the
    ''' header keys, so the next new document starts empty.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Dim mSQLQuery As String = ""
        Dim mRptBase As New BasePage

        mSQLQuery = "Delete from outgoingpaymentl" & _
                    " Where transNo='temp_" & Session("usercd") & "' " & _
                    "       and brCode = '" & Session("brcode") & "'" & _
                    "       and addedbyUser = '" & Session("usercd") & "'"
        mRptBase.RunSQL(mSQLQuery, Session("dbName"))

        InitializeSession()
        Response.Redirect("outgoingPaymentListForm.aspx")
    End Sub

    ''' <summary>
    ''' Wired to a LinkButton whose CommandArgument carries the serno. Deletes that apinvoicel line
    ''' for the current Session number and user, then saves the header and reloads the page by
    ''' redirect.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim mSQLQuery As String = ""
        Dim mRptBase As New BasePage

        Dim sRecID As String = (TryCast(sender, LinkButton)).CommandArgument
        mSQLQuery = "Delete From apinvoicel" & _
                    " Where serno='" & EscapeSQL(Trim(sRecID)) & "' " & _
                    "       and transno='" & EscapeSQL(Session("transNo")) & "'" & _
                    "      and usercd = '" & Session("usercd") & "' "
        mRptBase.RunSQL(mSQLQuery, Session("dbName"))

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Emits a call to the client AlertMessage function with both strings JavaScript-encoded, so
    ''' quotes and line breaks cannot end the script string. ASP.NET registers a given type and key
    ''' once per response, so with the fixed key "Alert" only the first message in a request
    ''' appears.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert",
                                                "AlertMessage('" & HttpUtility.JavaScriptStringEncode(message) & "', '" & HttpUtility.JavaScriptStringEncode(messageHeading) & "');", True)
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string. Other values go through ToString, so DBNull also yields an
    ''' empty string, and the result is escaped by MySqlHelper.EscapeString for use inside
    ''' single-quoted SQL literals.
    ''' </summary>
    Private Function EscapeSQL(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(value.ToString)
    End Function

    ''' <summary>
    ''' Switches to new-entry mode without a redirect. The empty Session number makes PopulateItems
    ''' list open schedules for the now empty vendor code. PopulatePayments shows this user's draft
    ''' lines, which this handler does not delete.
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
        lnkSearch.Style("display") = "inline"
    End Sub

    ''' <summary>
    ''' Blanks every key SaveSessionWeb writes, plus paymentTerms. Setting them to "" rather than
    ''' removing them leaves DeliveryDate present, so GetSession then fills the fields with blanks.
    ''' </summary>
    Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("vendorCode") = ""
        Session("vendorName") = ""
        Session("vendorContact") = ""
        Session("vendorRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("paymentTerms") = ""
    End Sub

    ''' <summary>
    ''' Copies the saved header values back into the form once the DeliveryDate key exists.
    ''' SaveSession does not write that key, so its values return only after InitializeSession or
    ''' SaveSessionWeb has created it in this session.
    ''' </summary>
    Sub GetSession()
        If Not IsNothing(Session("DeliveryDate")) Then
            txtDocumentDate.Text = Session("DocumentDate")
            txtCustomerCode.Text = Session("vendorCode")
            txtCustomerName.Text = Session("vendorName")
            txtCustomerRefNo.Text = Session("vendorRefNo")
            ' The payment total is kept under the "Freight" key, the same key SaveSession writes
            ' it to.
            txtDownPayment.Text = Session("Freight")
            txtRemarks.Text = Session("Remarks")
        End If
    End Sub

    ''' <summary>
    ''' Saves the trimmed header values that GetSession restores after btnSaveEdit_Click or
    ''' DeleteRecord redirect back to this page.
    ''' </summary>
    Sub SaveSession()
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("vendorCode") = Trim(txtCustomerCode.Text)
        Session("vendorName") = Trim(txtCustomerName.Text)
        Session("vendorRefNo") = Trim(txtCustomerRefNo.Text)
        Session("Freight") = Trim(txtDownPayment.Text)
        Session("Remarks") = Trim(txtRemarks.Text)
    End Sub

    ''' <summary>
    ''' Page method callable from client script with session access. Being Shared it cannot reach
    ''' the page's controls, so it stores the trimmed header values in Session for GetSession to
    ''' restore on the next load and returns "Saved" to the caller.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal DeliveryDate As String, _
                                          ByVal DocumentDate As String, _
                                          ByVal vendorCode As String, _
                                          ByVal vendorName As String, _
                                          ByVal vendorContact As String, _
                                          ByVal vendorRefNo As String, _
                                          ByVal Discount As String, _
                                          ByVal Freight As String, _
                                          ByVal Tax As String, _
                                          ByVal salesPerson As String, _
                                          ByVal Remarks As String) As String

        HttpContext.Current.Session("DeliveryDate") = Trim(DeliveryDate)
        HttpContext.Current.Session("DocumentDate") = Trim(DocumentDate)
        HttpContext.Current.Session("vendorCode") = Trim(vendorCode)
        HttpContext.Current.Session("vendorName") = Trim(vendorName)
        HttpContext.Current.Session("vendorContact") = Trim(vendorContact)
        HttpContext.Current.Session("vendorRefNo") = Trim(vendorRefNo)
        HttpContext.Current.Session("Discount") = Trim(Discount)
        HttpContext.Current.Session("Freight") = Trim(Freight)
        HttpContext.Current.Session("Tax") = Trim(Tax)
        HttpContext.Current.Session("salesPerson") = Trim(salesPerson)
        HttpContext.Current.Session("Remarks") = Trim(Remarks)

        Return "Saved"

    End Function

    ''' <summary>
    ''' Matches vendor names containing the search text anywhere, sorted by name. Backslashes are
    ''' doubled before EscapeString doubles them again, giving the four backslashes MySQL LIKE needs
    ''' to match one literal backslash. Percent and underscore typed by the user still act as
    ''' wildcards.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""
        mSQLQuery = "select vendorName as vendorName," & _
                    "       code" & _
                    " From vendor " & _
                    " where vendorName like '%" & EscapeSQL(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%'" & _
                    " Order by vendorName "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        gvCustomerList.DataSource = mDt
        gvCustomerList.DataBind()

        ' Registers client script that shows the search popup again with the new results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Cells 0 and 1 of the selected row are taken as code and name. After filling them, the open
    ''' schedules are reloaded for the chosen vendor and the search popup is closed.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim mCode As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim mName As String = gvCustomerList.SelectedRow.Cells(1).Text
        ' Grid cells hold HTML-encoded text, such as &amp;, so they are decoded before use as
        ' codes.
        txtCustomerCode.Text = HttpUtility.HtmlDecode(mCode)
        txtCustomerName.Text = HttpUtility.HtmlDecode(mName)

        PopulateItems()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        PopulateItemList(Trim(txtSearchItem.Text))

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Fills code and description from the picked row, then reads the item's SRP as the price, with
    ''' 0 when null, and sets quantity 1. This happens only for an active item; an inactive one
    ''' leaves price and quantity unchanged. Finally it swaps the search popup for the edit popup.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged
        Dim mCode As String = gvItemList.SelectedRow.Cells(0).Text
        Dim mDesc As String = gvItemList.SelectedRow.Cells(1).Text
        txtItemCode.Text = HttpUtility.HtmlDecode(mCode)
        txtDescription.Text = HttpUtility.HtmlDecode(mDesc)

        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""
        mSQLQuery = "SELECT  i.itmcode, " & _
                            "        i.itmnme, " & _
                            "        i.onhold, " & _
                            "        ifnull(i.SRP,0) as unitPrice, " & _
                            "        i.invntitem, " & _
                            "        i.itmsgrpcod, " & _
                            "        i.itmsgrpnam, " & _
                            "        i.firmname" & _
                            " FROM item i" & _
                            " Left Join prclst p on i.itmcode=p.itemcode and listname = 'Regular Purchase Price'" & _
                            " where i.isActive = 1" & _
                            "    /*and ( (i.salesItem = 1) )*/ " & _
                            "    and  i.itmcode='" & EscapeSQL(Trim(mCode)) & "' "


        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        For Each mDtRow In mDt.Rows
            txtPrice.Text = FormatNumber(CDbl(mDtRow("unitPrice")), 2)
            txtQty.Text = 1
            Exit For
        Next

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex

        PopulateItemList(Trim(txtSearchItem.Text))
    End Sub

    ''' <summary>
    ''' Lists items whose name contains the search text, using the same backslash doubling as the
    ''' vendor search, ordered by name.
    ''' </summary>
    Sub PopulateItemList(ByVal sSearch As String)
        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""
        mSQLQuery = "select itmnme," & _
                    "       itmcode" & _
                    " From Item i where itmnme like '%" & EscapeSQL(Trim(sSearch).Replace("\", "\\")) & "%'" & _
                    "    /*and ( (i.salesItem = 1) )*/" &
                    " Order by itmnme "


        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        gvItemList.DataSource = mDt
        gvItemList.DataBind()
    End Sub

    ''' <summary>
    ''' Binds the payment lines for the current mode and rebuilds the totals from them. It hides the
    ''' add button for any type that may appear only once and locks the invoice grid once payments
    ''' exist. It also copies the total into txtDownPayment, where ValidateFields checks it.
    ''' </summary>
    Sub PopulatePayments()
        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""
        If Session("transNo") = "" Or Session("transNo").ToString.IndexOf("temp") > -1 Then
            ' For 'Credit Card' rows that carry a tenderType, the shown name comes from
            ' othertenders. btnSavePaymentOthers writes such rows, while btnSavePaymentCreditCard
            ' writes no tenderType, so those rows show as 'Credit Card'.
            mSQLQuery = "select transno," & _
                        "       CASE WHEN paytype = 'Credit Card' AND tenderType IS NOT NULL THEN (SELECT tenderName" & _
                        "                                                                           FROM othertenders" & _
                        "                                                                           WHERE tenderID = tenderType)" & _
                        "             ELSE paytype END AS paytype," & _
                        "       format(payamnt,2) as payamnt," & _
                        "       transcode," & _
                        "       isbank," & _
                        "       ip1ID" & _
                        " From outgoingPaymentL" & _
                        " where transno='temp_" & Session("usercd") & "' " & _
                        "       and brcode='" & Session("brcode") & "'" & _
                        "       and addedByuser = '" & Session("usercd") & "'"
        Else
            ' A saved document shows lines with isDeposit 0 or 1; rows where it is null or any
            ' other value are left out.
            mSQLQuery = "select transno," & _
                        "       CASE WHEN paytype = 'Credit Card' AND tenderType IS NOT NULL THEN (SELECT tenderName" & _
                        "                                                                           FROM othertenders" & _
                        "                                                                           WHERE tenderID = tenderType)" & _
                        "             ELSE paytype END AS paytype," & _
                        "       format(payamnt,2) as payamnt," & _
                        "       transcode," & _
                        "       isbank," & _
                        "       ip1ID" & _
                        " From outgoingPaymentL" & _
                        " where transno='" & EscapeSQL(Session("transNo")) & "' " & _
                        "   and (isDeposit = 0 or isDeposit =1) "
        End If


        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        gridPaylist.DataSource = mDt
        gridPaylist.DataBind()

        ' Sums payamnt over the rows. payamnt arrives as format() text such as "1,250.00", which
        ' CDbl reads back, so cash 1,000.00 plus a cheque of 250.50 gives 1,250.50.
        txtAmountPaid.Text = 0
        btnCash.Style("display") = "table-row"
        btnBankTransfer.Style("display") = "table-row"
        If mDt.Rows.Count > 0 Then
            For Each mDtRow In mDt.Rows
                txtAmountPaid.Text = CDbl(txtAmountPaid.Text) + CDbl(mDtRow("payamnt"))
                ' A cash line or a bank transfer line hides its own add button, so this page
                ' offers no second one of those types; cheques, cards and other tenders can
                ' repeat.
                If UCase(mDtRow("paytype")) = "CASH" Then
                    btnCash.Style("display") = "none"
                End If
                If UCase(mDtRow("paytype")) = "BANK TRANSFER" Then
                    btnBankTransfer.Style("display") = "none"
                End If

            Next
            txtAmountPaid.Text = FormatNumber(CDbl(txtAmountPaid.Text), 2)
            ' Once any payment line exists the invoice grid is disabled, so the ticked schedules
            ' cannot change while payments are recorded.
            gvList.Enabled = False
        End If

        ' Copies the payment total into the box that btnPost_Click stores as amntpaid;
        ' ComputeTotalPaymentDue then formats both totals.
        txtDownPayment.Text = CDbl(txtAmountPaid.Text)
        ComputeTotalPaymentDue()

        ' Grid column index 3 is shown only while Session transNo is empty and hidden for a loaded
        ' document.
        If Session("transNo") = "" Then
            gridPaylist.Columns(3).Visible = True
        Else
            gridPaylist.Columns(3).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Deletes one payment line by ip1ID for this branch and user. The transno filter is 'temp_'
    ''' plus the user code only while Session transNo is empty; otherwise it is an empty string, so
    ''' lines stored under a document number are not matched.
    ''' </summary>
    Protected Sub DeletePayRecord(sender As Object, e As EventArgs)
        Dim mSQLQuery As String = ""
        Dim mRptBase As New BasePage

        Dim sRecID As String = (TryCast(sender, LinkButton)).CommandArgument
        mSQLQuery = "Delete From outgoingpaymentl" & _
                    " Where ip1ID='" & EscapeSQL(Trim(sRecID)) & "' " & _
                    "       and brcode='" & Session("brcode") & "' " & _
                    "      and transno='" & IIf(Session("transNo") = "", "temp_" & Session("usercd"), "") & "'" & _
                    "      and addedByuser='" & Session("usercd") & "'"
        mRptBase.RunSQL(mSQLQuery, Session("dbName"))

        PopulatePayments()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)
    End Sub

    ''' <summary>
    ''' Adds a draft cash line under 'temp_' plus the user code. The "0" GL placeholder is refused,
    ''' with the cash popup hidden before the alert. After saving, the list and totals are rebuilt
    ''' and the down payment modal opens again.
    ''' </summary>
    Protected Sub btnSavePaymentCash_Click(sender As Object, e As EventArgs) Handles btnSavePaymentCash.Click
        If cboGLAccountCash.SelectedValue = "0" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentCashPop(); AlertMessage('Please select GL Account.','No GL Account')", True)
        ElseIf IsNumeric(txtPaymentCashAmount.Text) = False Then
            ShowPopupMessage("Please enter a valid amount.", "Invalid Amount!")
        Else
            Dim mSQLQuery As String = ""
            Dim mRptBase As New BasePage
            mSQLQuery = "Insert Into outgoingPaymentL " & _
                        "( transno, " & _
                        " brcode, " & _
                        " addedbyuser, " & _
                        " paytype, " & _
                        " payamnt, " & _
                        " transcode, " & _
                        " isbank, " & _
                        " dtCheck, " & _
                        " bankCode, " & _
                        " glAccount " & _
                        " ) Values ( " & _
                        " 'temp_" & Session("usercd") & "', " & _
                        " '" & Session("brcode") & "', " & _
                        " '" & Session("usercd") & "', " & _
                        " 'Cash', " & _
                        " '" & CDbl(txtPaymentCashAmount.Text) & "', " & _
                        " '', " & _
                        " '', " & _
                        " null, " & _
                        " '', " & _
                        " '" & EscapeSQL(cboGLAccountCash.SelectedValue) & "' " & _
                        " ) "

            mRptBase.RunSQL(mSQLQuery, Session("dbName"))

            txtPaymentCashAmount.Text = ""

            PopulatePayments()

            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)
        End If
    End Sub

    ''' <summary>
    ''' Requires a GL account, a date that parses, a reference and a numeric amount, checked in that
    ''' order, with one message for the first failure.
    ''' </summary>
    Protected Sub btnSavePaymentBankTransfer_Click(sender As Object, e As EventArgs) Handles btnSavePaymentBankTransfer.Click
        If cboGLAccountBankTransfer.SelectedValue = "0" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentBankTransferPop(); AlertMessage('Please select GL Account.','No GL Account')", True)
        ElseIf IsDate(txtPaymentTransferDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transfer date.", "Invalid Date!")
        ElseIf Trim(txtPaymentBankTransferReference.Text) = "" Then
            ShowPopupMessage("Please enter a bank transfer reference.", "No Bank Transfer Reference")
        ElseIf IsNumeric(txtPaymentBankTransferAmount.Text) = False Then
            ShowPopupMessage("Please enter a valid bank transfer amount.", "Invalid Amount!")
        Else
            ' The date was already checked above, so it is stored as yyyy-MM-dd in dtBankTransfer.
            Dim mTransferDate As Date?
            If IsDate(txtPaymentTransferDate.Text) = False Then
                mTransferDate = Nothing
            Else
                mTransferDate = CDate(txtPaymentTransferDate.Text)
            End If

            Dim mSQLQuery As String = ""
            Dim mRptBase As New BasePage
            mSQLQuery = "Insert Into outgoingPaymentL " & _
                        "( transno, " & _
                        " brcode, " & _
                        " addedbyuser, " & _
                        " paytype, " & _
                        " payamnt, " & _
                        " transcode, " & _
                        " isbank, " & _
                        " dtBankTransfer, " & _
                        " bankTransferReference, " & _
                        " glAccount " & _
                        " ) Values ( " & _
                        " 'temp_" & Session("usercd") & "', " & _
                        " '" & Session("brcode") & "', " & _
                        " '" & Session("usercd") & "', " & _
                        " 'Bank Transfer', " & _
                        " '" & CDbl(txtPaymentBankTransferAmount.Text) & "', " & _
                        " '', " & _
                        " '', " & _
                        " " & IIf(IsDate(mTransferDate), "'" & Format(mTransferDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                        " '" & EscapeSQL(Trim(txtPaymentBankTransferReference.Text)) & "', " & _
                        " '" & EscapeSQL(cboGLAccountBankTransfer.SelectedValue) & "' " & _
                        " ) "

            mRptBase.RunSQL(mSQLQuery, Session("dbName"))

            txtPaymentCashAmount.Text = ""

            PopulatePayments()

            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)
        End If
    End Sub

    ''' <summary>
    ''' Totals the payment boxes of ticked rows into txtTotalAmountDue, which becomes amntdue on
    ''' posting. Credit memo rows carry negative figures, so an invoice at 1,000.00 and a memo at
    ''' -200.00 give 800.00. The grid then stays locked until btnEditInvoice_Click, even when
    ''' nothing was ticked.
    ''' </summary>
    Protected Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        Dim totalAmountPaid As Double = 0
        Dim hasCheckedRecord As Boolean = False
        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkRow.Checked Then
                    hasCheckedRecord = True
                    Dim mInvoiceTransNo As String = row.Cells(1).Text
                    Dim mSchedNo As String = row.Cells(5).Text
                    Dim mAmountPaid As String = TryCast(row.Cells(8).FindControl("txtPayment"), TextBox).Text
                    totalAmountPaid = totalAmountPaid + CDbl(mAmountPaid)
                End If
            End If
        Next
        ' The warning appears only when the grid has rows and none is ticked; the total is still
        ' written, as 0.00.
        If gvList.Rows.Count > 0 And hasCheckedRecord = False Then
            ShowPopupMessage("You have Not selected any record.", "No record selected.")
        End If
        txtTotalAmountDue.Text = FormatNumber(totalAmountPaid, 2)
        gvList.Enabled = False
        btnEditInvoice.Enabled = True
        btnApply.Enabled = False
    End Sub

    ''' <summary>
    ''' Unlocks the grid for changes and requires Apply again before the total is refreshed.
    ''' </summary>
    Protected Sub btnEditInvoice_Click(sender As Object, e As EventArgs) Handles btnEditInvoice.Click
        gvList.Enabled = True
        btnEditInvoice.Enabled = False
        btnApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Closes the cheque popup first, then checks due date, branch, account, cheque number and
    ''' amount in order. Both the bank code and the bank name come from the selected bank item.
    ''' </summary>
    Protected Sub btnSavePaymentCheque_Click(sender As Object, e As EventArgs) Handles btnSavePaymentCheque.Click
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentChequePop();", True)

        If IsDate(txtPaymentChequeDueDate.Text) = False Then
            ShowPopupMessage("Please enter a valid due date.", "Invalid Date!")
        ElseIf Trim(cboPaymentChequeBankBranch.SelectedValue) = "" Then
            ShowPopupMessage("Please select a branch.", "No branch")
        ElseIf Trim(cboPaymentChequeAccount.SelectedValue) = "" Then
            ShowPopupMessage("Please select an account no.", "No account no")
        ElseIf Trim(txtPaymentChequeNo.Text) = "" Then
            ShowPopupMessage("Please enter an cheque no.", "No cheque no")
        ElseIf IsNumeric(txtPaymentChequeAmount.Text) = False Then
            ShowPopupMessage("Please enter a valid cheque amount.", "Invalid Amount!")
        Else
            Dim mCheckDueDate As Date?
            If IsDate(txtPaymentChequeDueDate.Text) = False Then
                mCheckDueDate = Nothing
            Else
                mCheckDueDate = CDate(txtPaymentChequeDueDate.Text)
            End If

            Dim mSQLQuery As String = ""
            Dim mRptBase As New BasePage
            mSQLQuery = "Insert Into outgoingPaymentL " & _
                        "( transno, " & _
                        " brcode, " & _
                        " addedbyuser, " & _
                        " paytype, " & _
                        " payamnt, " & _
                        " dtCheck, " & _
                        " bankCode, " & _
                        " bankName, " & _
                        " bankBranch, " & _
                        " accountNo, " & _
                        " chequeNo, " & _
                        " glAccount " & _
                        " ) Values ( " & _
                        " 'temp_" & Session("usercd") & "', " & _
                        " '" & Session("brcode") & "', " & _
                        " '" & Session("usercd") & "', " & _
                        " 'Cheque', " & _
                        " '" & CDbl(txtPaymentChequeAmount.Text) & "', " & _
                        " " & IIf(IsDate(mCheckDueDate), "'" & Format(mCheckDueDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                        " '" & EscapeSQL(cboPaymentChequeBank.SelectedItem.Value) & "', " & _
                        " '" & EscapeSQL(cboPaymentChequeBank.SelectedItem.Text) & "', " & _
                        " '" & EscapeSQL(Trim(cboPaymentChequeBankBranch.SelectedValue)) & "', " & _
                        " '" & EscapeSQL(Trim(cboPaymentChequeAccount.SelectedValue)) & "', " & _
                        " '" & EscapeSQL(Trim(txtPaymentChequeNo.Text)) & "', " & _
                        " '" & EscapeSQL(cboGLAccountCheque.SelectedValue) & "') "

            mRptBase.RunSQL(mSQLQuery, Session("dbName"))

            txtPaymentCashAmount.Text = ""

            PopulatePayments()

            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)

        End If
    End Sub


    ''' <summary>
    ''' Reloads the branches for the chosen bank with a blank first entry. Accounts depend on the
    ''' branch, so the account list is cleared, then the cheque popup is shown again.
    ''' </summary>
    Protected Sub cboPaymentChequeBank_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentChequeBank.SelectedIndexChanged
        Dim mRptBase As New BasePage
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        mSQLQuery = "(select '' as bankCode, '' as branch) Union " & _
                    "(select bankcode, branch from BankHouse where isActive=1 and bankCode='" & EscapeSQL(cboPaymentChequeBank.SelectedValue) & "') Order by branch "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        cboPaymentChequeBankBranch.Items.Clear()
        cboPaymentChequeAccount.Items.Clear()

        For Each rRow In mDt.Rows
            cboPaymentChequeBankBranch.Items.Add(New ListItem(rRow("branch"), rRow("branch")))
        Next

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentChequePop();ShowPaymentChequePop();", True)

    End Sub

    ''' <summary>
    ''' Lists the active accounts for the chosen bank and branch. No blank entry is added, so the
    ''' first account is selected by default.
    ''' </summary>
    Protected Sub cboPaymentChequeBankBranch_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentChequeBankBranch.SelectedIndexChanged
        Dim mRptBase As New BasePage
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""
        mSQLQuery = "Select ifnull(account,'') as accountNo From BankHouse" & _
                    " where isActive=1" & _
                    "    and bankCode='" & EscapeSQL(cboPaymentChequeBank.SelectedValue) & "'" & _
                    "    and branch = '" & EscapeSQL(cboPaymentChequeBankBranch.SelectedValue) & "' "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        cboPaymentChequeAccount.Items.Clear()

        For Each rRow In mDt.Rows
            cboPaymentChequeAccount.Items.Add(New ListItem(rRow("accountNo"), rRow("accountNo")))
        Next

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentChequePop();ShowPaymentChequePop();", True)
    End Sub

    ''' <summary>
    ''' Rebuilds the print menu from active RPTLOUT layouts for this module with docType 'I'. Each
    ''' entry opens PrintReportForm in a new window with the module ID, layout ID and Session
    ''' transNo in the query string, so it runs only after Session holds the document number, as in
    ''' LoadData and btnPost_Click.
    ''' </summary>
    Sub GetPrintLayout()
        Dim mRptBase As New BasePage
        Dim mDt As New DataTable
        Dim mSQLQuery As String = ""

        Dim sPrintOutString As String = ""

        ulPrint.Controls.Clear()

        mSQLQuery = "SELECT layoutID, " & _
                    "        layoutName" & _
                    " FROM RPTLOUT" & _
                    " Where isActive=1 " & _
                    "     and moduleID = '" & QAccess.UserAccess.QObjModules.OutgoingPaymentForm & "' " & _
                    "     and docType = 'I' "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        For Each rRow In mDt.Rows

            sPrintOutString = "<li style='padding-6'>" & _
                              "        <a class='dropdown-item' href='#' " & _
                              "onclick='window.open(" & Chr(34) & "../Reports/PrintReportForm.aspx?m=" & QAccess.UserAccess.QObjModules.OutgoingPaymentForm & "&l=" & rRow("layoutID") & "&t=" & Session("transNo") & Chr(34) & "); return false;'>  " & _
                              "         <div class='dropdown-message small'>" & rRow("layoutName") & "</div> " & _
                              "       </a> " & _
                              "       <div class='dropdown-divider'></div>  " & _
                              " </li> "

            ulPrint.Controls.Add(New LiteralControl(sPrintOutString))
        Next
    End Sub

    ''' <summary>
    ''' Stores a 'Credit Card' draft line with the GL account that
    ''' cboCreditCardType_OnSelectedIndexChanged put in txtGLCreditCard; the card type itself is not
    ''' stored. Afterwards the amount, type and GL boxes are reset.
    ''' </summary>
    Protected Sub btnSavePaymentCreditCard_Click(sender As Object, e As EventArgs) Handles btnSavePaymentCreditCard.Click
        If IsNumeric(txtPaymentCreditCardAmountDue.Text) = False Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentCreditCardPop(); AlertMessage('Please enter a valid amount.','Invalid Amount!')", True)
        Else
            Dim mSQLQuery As String = ""
            Dim mRptBase As New BasePage
            mSQLQuery = "Insert Into outgoingpaymentl " & _
                        "( transno, " & _
                        " glAccount, " & _
                        " brcode, " & _
                        " addedbyuser, " & _
                        " paytype, " & _
                        " payamnt " & _
                        " ) Values ( " & _
                        " 'temp_" & Session("usercd") & "', " & _
                        " '" & EscapeSQL(txtGLCreditCard.Text) & "', " & _
                        " '" & Session("brcode") & "', " & _
                        " '" & Session("usercd") & "', " & _
                        " 'Credit Card', " & _
                        " '" & CDbl(txtPaymentCreditCardAmountDue.Text) & "') "

            mRptBase.RunSQL(mSQLQuery, Session("dbName"))

            txtPaymentCreditCardAmountDue.Text = ""
            cboCreditCardType.SelectedIndex = 0
            txtGLCreditCard.Text = ""


            PopulatePayments()

            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)
        End If
    End Sub

    ''' <summary>
    ''' Other tenders are also stored with paytype 'Credit Card' but carry tenderType, which
    ''' PopulatePayments uses to show the tender's own name.
    ''' </summary>
    Protected Sub btnSavePaymentOthers_Click(sender As Object, e As EventArgs) Handles btnSavePaymentOthers.Click
        If IsNumeric(txtPaymentOthersAmount.Text) = False Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "HidePaymentOthersPop(); AlertMessage('Please enter a valid amount.','Invalid Amount!')", True)
        Else
            Dim mSQLQuery As String = ""
            Dim mRptBase As New BasePage
            mSQLQuery = "Insert Into outgoingpaymentl " & _
                        "( transno, " & _
                        " glAccount, " & _
                        " brcode, " & _
                        " addedbyuser, " & _
                        " paytype, " & _
                        " payamnt, " & _
                        " tenderType " & _
                        " ) Values ( " & _
                        " 'temp_" & Session("usercd") & "', " & _
                        " '" & EscapeSQL(txtGLAccount.Text) & "', " & _
                        " '" & Session("brcode") & "', " & _
                        " '" & Session("usercd") & "', " & _
                        " 'Credit Card', " & _
                        " '" & CDbl(txtPaymentOthersAmount.Text) & "', " & _
                        " '" & EscapeSQL(cboTenderType.SelectedValue) & "') "

            mRptBase.RunSQL(mSQLQuery, Session("dbName"))

            txtPaymentOthersAmount.Text = ""
            cboTenderType.SelectedIndex = 0
            txtGLAccount.Text = ""

            PopulatePayments()

            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowDownPaymentModal();", True)
        End If
    End Sub

    ''' <summary>
    ''' Fills the tender dropdown with tenders whose isCreditCard is 0, after a "Select Tender" item
    ''' with value "0".
    ''' </summary>
    Sub PopulateOtherTenders()
        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""

        Dim mDt2 As New DataTable
        Dim mSQLQuery2 As String = ""

        mSQLQuery = "SELECT tenderID, " & _
                    "        tenderName" & _
                    " FROM othertenders" & _
                    " WHERE isCreditCard = 0 "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        cboTenderType.Items.Clear()
        cboTenderType.Items.Add(New ListItem("Select Tender", "0"))
        For Each rRow In mDt.Rows
            cboTenderType.Items.Add(New ListItem(rRow("tenderName"), rRow("tenderID")))
        Next
    End Sub

    ''' <summary>
    ''' Copies the chosen tender's GL account into txtGLAccount unless the placeholder is selected;
    ''' the lookup runs either way. Rows(0) needs the tender ID to exist in othertenders. The others
    ''' popup is then shown again.
    ''' </summary>
    Protected Sub cboTenderType_OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTenderType.SelectedIndexChanged
        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""

        Dim mDt2 As New DataTable
        Dim mSQLQuery2 As String = ""

        mSQLQuery = "SELECT glAccount FROM othertenders WHERE tenderID = '" & EscapeSQL(cboTenderType.SelectedValue) & "'"

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        If cboTenderType.SelectedIndex = 0 Then
        Else
            txtGLAccount.Text = mDt.Rows(0)("glAccount").ToString()
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowPaymentOthersPop();", True)

    End Sub

    ''' <summary>
    ''' Same as PopulateOtherTenders for tenders whose isCreditCard is 1, feeding the credit card
    ''' type dropdown.
    ''' </summary>
    Sub PopulateCreditCards()
        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""

        Dim mDt2 As New DataTable
        Dim mSQLQuery2 As String = ""

        mSQLQuery = "SELECT tenderID, " & _
                    "        tenderName" & _
                    " FROM othertenders" & _
                    " WHERE isCreditCard = 1 "

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        cboCreditCardType.Items.Clear()
        cboCreditCardType.Items.Add(New ListItem("Select Credit Card Type", "0"))
        For Each rRow In mDt.Rows
            cboCreditCardType.Items.Add(New ListItem(rRow("tenderName"), rRow("tenderID")))
        Next
    End Sub

    ''' <summary>
    ''' Puts the chosen card type's GL account into txtGLCreditCard, which btnSavePaymentCreditCard
    ''' stores; the placeholder leaves the box unchanged.
    ''' </summary>
    Protected Sub cboCreditCardType_OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCreditCardType.SelectedIndexChanged
        Dim mDt As New DataTable
        Dim mRptBase As New BasePage
        Dim mSQLQuery As String = ""

        Dim mDt2 As New DataTable
        Dim mSQLQuery2 As String = ""

        mSQLQuery = "SELECT glAccount FROM othertenders WHERE tenderID = '" & EscapeSQL(cboCreditCardType.SelectedValue) & "'"

        mDt = mRptBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        If cboCreditCardType.SelectedIndex = 0 Then
        Else
            txtGLCreditCard.Text = mDt.Rows(0)("glAccount").ToString()

        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop Payment", "ShowPaymentCreditCardPop();", True)

    End Sub

    ''' <summary>
    ''' Builds an extra AND clause only when both dates are filled, writing them as yyyy/MM/dd
    ''' literals; BETWEEN includes both ends. PopulateItems applies it to s.transDate of the invoice
    ''' and down payment schedules, not to credit memos, and only in new-entry mode.
    ''' </summary>
    Protected Sub btnFilterDone_Click(sender As Object, e As EventArgs) Handles btnFilterDone.Click
        Dim mSQLQuery As String = ""
        If Trim(txtFrom.Text) <> "" And Trim(txtTo.Text) <> "" Then
            mSQLQuery = "AND s.transDate BETWEEN '" & CDate(txtFrom.Text).ToString("yyyy/MM/dd") & "' " & _
                        "                AND '" & CDate(txtTo.Text).ToString("yyyy/MM/dd") & "' "
        End If
        PopulateItems(mSQLQuery)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideModalFilter();", True)

    End Sub

End Class
