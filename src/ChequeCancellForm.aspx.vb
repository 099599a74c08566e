Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

''' <summary>
''' Drives a page that cancels a deposited cheque and reverses the payment it settled across
''' deposit, payment and invoice tables. On first load, LoadData either prepares a new entry from
''' cheque details held in session or shows an already posted record, and PopulateItems lists the
''' invoice schedules paid by the cheque's payment. btnPost_Click then writes a deposit header and
''' runs every reversal update inside one MySQL transaction, keyed on account number, cheque number
''' and the payment number found during load. Session keys such as transNo, paymentTransNo and
''' amount carry state between these steps, and Session("transNo") decides whether the page is in
''' new-entry or posted-view mode.
''' </summary>
Public Class ChequeCancellForm
    Inherits System.Web.UI.Page


    Private Sub ChequeCancellForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Runs at Init so the login check and master-page labels are set before Load and any
        ' postback handlers.
        InitiatePageDisplay("Cheque Cancellation Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the request here, so the label lookups below only run when a user
        ' code is in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblname As Label = New Label()
        ' FindControl returns a Control, so each lookup is assigned into the same Label variable;
        ' the master page must contain lblName, lblBranch and lblModule.
        lblname = Me.Page.Master.FindControl("lblName")
        lblname.Text = Session("usernm")


        lblname = Me.Page.Master.FindControl("lblBranch")
        lblname.Text = Session("brnme")


        lblname = Me.Page.Master.FindControl("lblModule")
        lblname.Text = mTitle

    End Sub
    Sub LoadData()
        ' An empty Session("transNo") means a new cancellation is being entered; any other value
        ' means a posted record is being viewed.
        If Session("transNo") = "" Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"

            GetSession()


            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False

            gvList.Enabled = True
            Session("transNo") = ""

            ' Copies the cheque details held in session into the form; Session("amount") is also
            ' read later when posting.
            txtDepositDate.Text = Session("dtDeposit")
            txtChequeDate.Text = Session("dtCheck")
            txtCustomer.Text = Session("customer")
            txtBank.Text = Session("bank")
            txtBranch.Text = Session("branch")
            txtAccountNo.Text = Session("accountNo")
            txtChequeNo.Text = Session("chequeNo")
            txtAmount.Text = Session("amount")
            ' Cleared first so that, if no matching payment line is found, the schedule list and
            ' reversal updates use an empty payment number.
            Session("paymentTransNo") = ""


            Dim dbClass As New BasePage
            Dim dtList As DataTable = New DataTable
            Dim sql As String = ""

            sql = ""
            sql = "select transNo From incomingpaymentl s " _
                & "where paytype ='Cheque'   " _
                & " and accountno = '" & MySqlHelper.EscapeString(txtAccountNo.Text) & "'   " _
                & " and chequeNo = '" & MySqlHelper.EscapeString(txtChequeNo.Text) & "' "


            dtList = dbClass.GetSQLQuery(sql, Session("dbName"))

            ' Any number of rows can match; the loop leaves the transNo of the last row, so only
            ' one payment is reversed.
            For Each row As Object In dtList.Rows
                Session("paymentTransNo") = row("transNo")
            Next
        Else
            ' Posted-view mode locks the fields and swaps Post/Cancel for Print/AddNew so the
            ' record cannot be posted twice.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False

            InitializeSession()

            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True

            gvList.Enabled = False
        End If

        ' Runs in both modes so the grid always reflects the payment currently in
        ' Session("paymentTransNo").
        PopulateItems()
    End Sub

    Sub PopulateItems()
        Dim dbClass As New BasePage
        Dim dtList As DataTable = New DataTable
        Dim sql As String = ""
        Dim filter As String = ""

        ' Both branches select the schedule rows of the payment held in Session("paymentTransNo"),
        ' ordered by invoice then schedule; amounts come back as text formatted to two decimals.
        If Session("transNo") = "" Then

            sql = "select s.invTransNo as invNo, " _
                            & "       date_format(s.invDate, '%m/%d/%Y')  as invDate, " _
                            & "       date_format(s.dueDate, '%m/%d/%Y') as dueDate, " _
                            & "       s.invType as invType, " _
                            & "       s.invSched as invSched, " _
                            & "       format(s.InvAmount,2) as InvAmount, " _
                            & "       format(s.amountBalance,2) as amountBalance, " _
                            & "        format(s.totalPayment,2) as totalPayment " _
                            & " From incomingpaymentschedule s " _
                            & "where s.transno='" & Session("paymentTransNo") & "' " _
                            & "Order by s.invTransNo, s.invSched "
        Else

            sql = "select s.invTransNo as invNo, " _
                            & "       date_format(s.invDate, '%m/%d/%Y')  as invDate, " _
                            & "       date_format(s.dueDate, '%m/%d/%Y') as dueDate, " _
                            & "       s.invType as invType, " _
                            & "       s.invSched as invSched, " _
                            & "       format(s.InvAmount,2) as InvAmount, " _
                            & "       format(s.amountBalance,2) as amountBalance, " _
                            & "        format(s.totalPayment,2) as totalPayment " _
                            & " From incomingpaymentschedule s " _
                            & "where s.transno='" & MySqlHelper.EscapeString(CStr(Session("paymentTransNo"))) & "' " _
                            & "Order by s.invTransNo, s.invSched "
        End If


        dtList = dbClass.GetSQLQuery(sql, Session("dbName"))
        gvList.DataSource = dtList
        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' Clears only the header and branch/account boxes; the cheque detail boxes keep their values.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""

        txtBranch.Text = ""
        txtAccountNo.Text = ""

    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        txtBranch.Enabled = mEnable
        txtAccountNo.Enabled = mEnable

    End Sub

    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim dbClass As New BasePage

        ' ValidateFields shows its own popup on failure, so nothing else is reported here.
        If ValidateFields() = True Then
            Dim sql As String = ""
            Dim dtList As DataTable = New DataTable
            Dim stop_while As Boolean = True

            ' Retries until the generated number is not already in deposith, replacing txtTransNo
            ' with a fresh number on each collision.
            Do While stop_while = True
                sql = "Select * From deposith where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                dtList = dbClass.GetSQLQuery(sql, Session("dbName"))
                If dtList.Rows.Count > 0 Then
                    stop_while = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    stop_while = False

                    Dim conn As New MySqlConnection
                    Dim comm As New MySqlCommand
                    Dim trans As MySqlTransaction
                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet

                    conn = dbClass.GetConnection(Session("dbName"))
                    conn.Open()
                    ' All statements below share this ReadCommitted transaction, so a failure in
                    ' any of them undoes the header insert and every update.
                    trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With comm
                        .Connection = conn
                        .Transaction = trans
                    End With
                    Try
                        ' Parameters accumulate on the single command, so each later statement can
                        ' refer to any parameter added before it.
                        comm.Parameters.AddWithValue("@accountNo", Trim(txtAccountNo.Text))
                        comm.Parameters.AddWithValue("@chequeNo", Trim(txtChequeNo.Text))
                        ' CDbl throws if the session amount is empty or not numeric; inside the
                        ' Try that rolls back and shows the error.
                        comm.Parameters.AddWithValue("@amount", CDbl(Session("amount")))
                        comm.Parameters.AddWithValue("@paymentTransNo", Trim(Session("paymentTransNo")))

                        ' A stat of 0 or NULL counts as an active deposit line; if none remain,
                        ' the cheque is treated as already cancelled and nothing is written.
                        comm.CommandText = "Select count(*) From depositl Where accountNo = @accountNo and chequeNo = @chequeNo and ifnull(stat,0) = 0"
                        comm.CommandType = CommandType.Text
                        If CInt(comm.ExecuteScalar()) = 0 Then
                            Throw New Exception("Cheque is already cancelled.")
                        End If

                        'Insert to Header
                        comm.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                        comm.Parameters.AddWithValue("@brcode", Session("brcode"))
                        comm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                        comm.Parameters.AddWithValue("@depositDate", Format(CDate(txtDepositDate.Text), "yyyy-MM-dd"))
                        comm.Parameters.AddWithValue("@branch", Trim(txtBranch.Text))
                        ' The header is written directly as 'Posted' with one cheque, using the
                        ' session amount and empty bank code and remarks.
                        comm.CommandText = "Insert Into deposith (transno, brcode, incomingStat, transdate, amount, noofcheque, bankCode, branch, accountNo, depositDate, remarks) " _
                            & "Values (@transNo, @brcode, 'Posted', @transDate, @amount, 1, '', @branch, @accountNo, @depositDate, '')"
                        comm.CommandType = CommandType.Text
                        comm.ExecuteNonQuery()

                        ' Setting stat to 1 is what makes the check above reject a second
                        ' cancellation of the same cheque.
                        sql = "Update depositl " _
                            & "SET    stat = 1 " _
                            & " Where accountNo = @accountNo " _
                            & "   and chequeNo = @chequeNo"
                        comm.CommandText = sql
                        comm.CommandType = CommandType.Text
                        comm.ExecuteNonQuery()

                        ' Removes the cheque amount from what the original payment recorded as
                        ' paid.
                        sql = "Update incomingpaymenth " _
                              & "SET    amntpaid = amntpaid - @amount " _
                              & " Where transNo = @paymentTransNo "
                        comm.CommandText = sql
                        comm.CommandType = CommandType.Text
                        comm.ExecuteNonQuery()

                        ' Marks the payment lines for this cheque with isDeposit 2.
                        sql = "Update incomingpaymentl " _
                            & "SET    isDeposit = 2 " _
                            & " Where accountNo = @accountNo " _
                            & "   and chequeNo = @chequeNo"
                        comm.CommandText = sql
                        comm.CommandType = CommandType.Text
                        comm.ExecuteNonQuery()


                        ' For each invoice the payment touched, reverses the smaller of that
                        ' invoice's paid total and the cheque amount, e.g. paid 3,000 with a 5,000
                        ' cheque reverses 3,000, and reopens the invoice.
                        sql = "Update invoiceh i Join (select invTransNo, sum(totalPayment) as paid From incomingpaymentschedule Where transNo = @paymentTransNo group by invTransNo) s on i.transNo = s.invTransNo " _
                              & "SET    i.amountpaid = i.amountpaid -  least(s.paid, @amount)," _
                              & "    i.amountBalance = i.amountBalance +  least(s.paid, @amount)," _
                              & "    `status` = 'Open' "
                        comm.CommandText = sql
                        comm.CommandType = CommandType.Text
                        comm.ExecuteNonQuery()


                        ' The WHERE on s.transNo keeps only schedules paid by this payment; each
                        ' reverses min(schedule payment, cheque amount), e.g. 1,200 paid against a
                        ' 5,000 cheque moves 1,200 back to the balance.
                        sql = "Update invoiceschedule i Left Join incomingpaymentschedule s on i.transNo = s.invTransNo and s.invSched = i.sched " _
                              & "SET    i.amountpaid = i.amountpaid -  least(s.totalPayment, @amount)," _
                              & "    i.amountBalance = i.amountBalance +  least(s.totalPayment, @amount) " _
                              & "Where s.transNo = @paymentTransNo "
                        comm.CommandText = sql
                        comm.CommandType = CommandType.Text
                        comm.ExecuteNonQuery()

                        trans.Commit()
                        da.Dispose()
                        comm.Dispose()
                        conn.Close()

                        ' Storing the number switches the page into posted-view mode, matching
                        ' what LoadData does on a later visit.
                        Session("transNo") = txtTransNo.Text
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Posted"

                        InitializeSession()

                        btnPost.Visible = False
                        btnCancel.Visible = False
                        btnPrint.Visible = True
                        btnAddNew.Visible = True

                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    Catch ex As Exception
                        trans.Rollback()
                        da.Dispose()
                        comm.Dispose()
                        conn.Close()

                        ShowPopupMessage(ex.Message, "An Error occurred!")
                    End Try
                End If
            Loop
        End If
    End Sub

    Function ValidateFields() As Boolean
        If Trim(txtBranch.Text) = "" Then
            ShowPopupMessage("Please enter a branch.", "No branch entered")
            Return False
        End If

        If Trim(txtAccountNo.Text) = "" Then
            ShowPopupMessage("Please enter a account no.", "No account no entered")
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Numbers are per branch: the highest numeric six-character suffix in deposith for the branch
    ''' plus one, or 1 when none exist.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dtList As DataTable = New DataTable
        Dim sql As String = ""
        Dim newRefNo As Long = 0

        Dim dbClass As New BasePage

        ' ifnull makes an empty table give 0, so the first number becomes 000001.
        sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM deposith where brcode='" & Session("brcode") & "' "

        dtList = dbClass.GetSQLQuery(sql, Session("dbName"))

        For Each row As Object In dtList.Rows
            newRefNo = row("MaxTrans")
            Exit For
        Next
        ' E.g. a branch code 01 with a stored maximum of 41 yields DE-01-000042.
        Return "DE-" & Session("brcode") & "-" & (newRefNo + 1).ToString.PadLeft(6, "0")

    End Function
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click

        Response.Redirect("ChequeCancellationForm.aspx")
    End Sub
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' JavaScriptStringEncode keeps quotes or line breaks in the message from breaking the
        ' client-side AlertMessage call.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" + HttpUtility.JavaScriptStringEncode(message) + "', '" + HttpUtility.JavaScriptStringEncode(messageHeading) + "');", True)
    End Sub
    ''' <summary>
    ''' Returns the page to new-entry state without reloading, generating a fresh transaction number
    ''' for the next post.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""

        InitializeSession()

        ClearFields()

        EnableFields(True)

        PopulateItems()

        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False

        gvList.Enabled = True

    End Sub
    ''' <summary>
    ''' Blanks the session keys used for entry, so a later GetSession fills the branch and account
    ''' boxes with empty text.
    ''' </summary>
    Sub InitializeSession()
        Session("DocumentDate") = ""
        Session("cboBank") = ""
        Session("branch") = ""
        Session("accountNo") = ""
        Session("Remarks") = ""
    End Sub
    ''' <summary>
    ''' Restores branch and account number from session; LoadData calls it only for a new entry.
    ''' </summary>
    Sub GetSession()

        txtBranch.Text = Session("branch")
        txtAccountNo.Text = Session("accountNo")

    End Sub

    ''' <summary>
    ''' Mirrors GetSession, storing the branch and account boxes back into the same session keys.
    ''' </summary>
    Sub SaveSession()

        Session("branch") = txtBranch.Text
        Session("accountNo") = txtAccountNo.Text

    End Sub

End Class
