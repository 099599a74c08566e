Imports System.Data
Imports System.Web.UI
Imports MySql.Data.MySqlClient
Imports System.Web.Services
Imports System.Web.UI.WebControls

''' <summary>
''' Runs a page for recording bank deposits of cheques that came in on posted receipts, have not yet
''' been deposited and belong to the user's branch; the same page also shows a saved deposit. The
''' session value transNo picks the mode. When it is empty the page shows a new numbered draft with
''' an editable header and a grid of undeposited cheques. When it holds a number the page shows that
''' deposit's header and saved lines read-only. The user ticks cheques and presses Apply, which sums
''' them into a total amount and cheque count. Post then validates the header and, in one database
''' transaction, writes the header and lines and flags the source cheques as deposited.
''' </summary>
Public Class DepositForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on Init, before Load, so the login check and the master-page labels are set before any
    ''' data is bound.
    ''' </summary>
    Private Sub DepositForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Deposit Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Only the first request loads the lists and data; postbacks keep control state and rely
        ' on the button handlers.
        If IsPostBack = False Then
            PopulateBank()
            PopulateCustomer()
            ' Both filter dates default to today, so the first candidate list holds only cheques
            ' dated today.
            txtFrom.Text = Format(Now, "MM/dd/yyyy")
            txtTo.Text = Format(Now, "MM/dd/yyyy")

            ' Trim turns a missing session value into an empty string, so a missing transNo counts
            ' as a new deposit and shows the cheque filter; viewing a saved deposit hides it.
            If Trim(Session("transNo")) = "" Then
                divFilter.Style("display") = "block"
            Else
                divFilter.Style("display") = "none"
            End If

            LoadData()
        End If

    End Sub

    Sub PopulateBank()

        Dim db As New BasePage
        Dim dtData = New DataTable
        Dim mySQL As String = ""

        ' The union adds a blank row with empty code and name, and ordering by bankName puts it
        ' first, so the list opens with no bank picked. Item values are bank codes, which match
        ' deposith.bankCode as read back in ViewData.
        mySQL = "(select 0 as bankID, '' as bankCode, '' as bankName) " _
              & "Union " _
              & "(select BankID, bankcode, bankName from Banks where isActive=1) Order by bankName "

        dtData = db.GetSQLQuery(mySQL, Session("dbName"))

        cboBank.Items.Clear()
        For Each dRow In dtData.Rows
            cboBank.Items.Add(New ListItem(dRow("bankName"), dRow("bankcode")))
        Next

    End Sub

    Sub PopulateCustomer()

        Dim db As New BasePage
        Dim dtData = New DataTable
        Dim mySQL As String = ""

        ' Same pattern as the bank list: a blank first entry with an empty code, which
        ' PopulateItems treats as no customer filter.
        mySQL = "(select '' as customerCode, '' as customerName) " _
              & "Union " _
              & "(select code as customerCode, customerName from Customer where isActive=1) Order by customerName "

        dtData = db.GetSQLQuery(mySQL, Session("dbName"))

        cboCustomer.Items.Clear()
        For Each dRow In dtData.Rows
            cboCustomer.Items.Add(New ListItem(dRow("customerName"), dRow("customerCode")))
        Next

    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect with one argument ends the request, so the label writes below run only
        ' when a user code is in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblLogin = New Label
        ' Writes the user name, the branch name and the given title into labels on the master
        ' page, reusing one variable for all three lookups.
        lblLogin = CType(Page.Master.FindControl("lblName"), Label)
        lblLogin.Text = Session("usernm")
        lblLogin = CType(Page.Master.FindControl("lblBranch"), Label)
        lblLogin.Text = Session("brnme")
        lblLogin = CType(Page.Master.FindControl("lblModule"), Label)
        lblLogin.Text = mTitle

    End Sub

    Sub LoadData()
        ' New mode builds a fresh draft: cleared and enabled fields, today's dates, the next
        ' number, and header values restored from session, which DeleteRecord saves before its
        ' redirect. View mode locks the fields, blanks the stored header values and fills the form
        ' from deposith.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)

            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()

            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
            cboBank.Focus()
            gvList.Enabled = True
            btnApply.Enabled = True

        Else
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()

            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
            gvList.Enabled = False
            btnApply.Enabled = False

        End If

        ' Runs in both modes; which rows it loads depends on the same transNo test.
        PopulateItems()
    End Sub

    Sub PopulateItems()
        Dim db As New BasePage
        Dim dtData = New DataTable
        Dim mySQL As String = ""
        Dim myFilter As String = ""

        ' New mode lists candidate cheques: only Cheque payments not yet deposited, from posted
        ' receipts of the session branch, optionally limited by cheque date range and customer.
        ' The column order of the select fixes the grid cell positions that btnApply_Click and
        ' btnPost_Click read.
        If Session("transNo") = "" Then
            If IsDate(txtFrom.Text) And IsDate(txtTo.Text) Then
                ' The upper bound gets 23:59:59 so cheques dated at any time on the To day are
                ' included; if either box is not a valid date, no date limit is applied at all.
                myFilter = myFilter & " and l.dtCheck between '" & Format(CType(txtFrom.Text, Date), "yyyy-MM-dd") & "' and '" & Format(CType(txtTo.Text, Date), "yyyy-MM-dd") & " 23:59:59' "
            End If

            If Trim(cboCustomer.SelectedItem.Value) <> "" Then
                myFilter = myFilter & " and h.customerCode = '" & MySqlHelper.EscapeString(Trim(cboCustomer.SelectedItem.Value)) & "'"
            End If

            ' MySQL format returns the amount as text with two decimals and thousands separators,
            ' e.g. 1250.5 becomes 1,250.50, which later code converts back to Double.
            mySQL = "select date_format(l.dtCheck,'%m/%d/%Y') as dtCheck , " _
                      & "       ifnull(c.customerName,'') as customer, " _
                      & "       ifnull(l.bankname,'') as bankname, " _
                      & "       ifnull(l.bankBranch,'') as branch, " _
                      & "       ifnull(l.accountNo,'') as accountNo, " _
                      & "       ifnull(l.chequeNo,'') as chequeNo, " _
                      & "       format(l.payamnt,2) as payamnt" _
                      & " From incomingpaymentl l" _
                      & " Left Join incomingpaymenth h on l.transNo = h.transNo" _
                      & " Left Join Customer c on c.code = h.customerCode" _
                      & " Where h.brcode='" & Session("brcode") & "'" _
                      & "      and l.payType = 'Cheque'   " _
                      & "      and l.isDeposit = '0'   " _
                      & "      and h.incomingStat = 'Posted'   " _
                      & myFilter _
                      & "Order by l.dtCheck, l.bankname, l.accountNo "

        Else
            ' View mode reads the lines saved for this deposit, aliasing depositl columns to the
            ' same names as the candidate query so one grid layout serves both modes.
            mySQL = "select date_format(l.duedate,'%m/%d/%Y') as dtCheck , " _
                      & "       ifnull(l.customer,'') as customer, " _
                      & "       ifnull(l.bank,'') as bankname, " _
                      & "       ifnull(l.branch,'') as branch, " _
                      & "       ifnull(l.accountNo,'') as accountNo, " _
                      & "       ifnull(l.chequeNo,'') as chequeNo, " _
                      & "       format(l.amount,2) as payamnt" _
                      & " From depositl l" _
                      & " Where l.transNo ='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "'" _
                      & "Order by l.duedate, l.customer, l.bank, l.accountNo, l.chequeNo "

        End If

        dtData = db.GetSQLQuery(mySQL, Session("dbName"))
        gvList.DataSource = dtData
        gvList.DataBind()

    End Sub

    Sub ViewData()

        Dim db As New BasePage
        Dim dtData = New DataTable
        Dim mySQL As String = ""

        ' Some nullable columns are wrapped in ifnull so the text boxes below receive empty
        ' strings, and cashAmount receives 0.
        mySQL = "select " _
              & "   transno, " _
              & "   brcode, " _
              & "   incomingStat, " _
              & "   transDate, " _
              & "   amount, " _
              & "   noofcheque, " _
              & "   bankCode, " _
              & "   branch, " _
              & "   accountNo, " _
              & "   depositDate, " _
              & "   remarks, " _
              & "   ifnull(glaccount,'') as glaccount, " _
              & "   ifnull(bankRef,'') as bankRef, " _
              & "   ifnull(payer,'') as payer, " _
              & "   ifnull(cashGlaccount,'') as cashGlaccount, " _
              & "   ifnull(cashAmount,0) as cashAmount " _
              & "From deposith p " _
              & "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

        dtData = db.GetSQLQuery(mySQL, Session("dbName"))

        ' Only the first matching row is used; if no deposith row has this number, the form keeps
        ' the values it already had.
        For Each dRow In dtData.Rows
            lblStatus.Text = dRow("incomingStat")
            txtTransDate.Text = Format(CType(dRow("transDate"), Date), "MM/dd/yyyy")
            txtRemarks.Text = dRow("remarks")
            txtDocumentDate.Text = Format(CType(dRow("depositDate"), Date), "MM/dd/yyyy")
            cboBank.SelectedValue = dRow("bankCode")
            txtBranch.Text = dRow("branch")
            txtAccountNo.Text = dRow("accountNo")
            txtTotalAmount.Text = FormatNumber(CType(dRow("amount"), Double), 2)
            ' The cheque count is shown with no decimals, e.g. 3 rather than 3.00.
            txtTotalNoCheque.Text = FormatNumber(CType(dRow("noofcheque"), Double), 0)
            txtGLAccount.Text = dRow("glaccount")
            txtBankReferrence.Text = dRow("bankRef")
            txtPayer.Text = dRow("payer")
            txtCashGLAccount.Text = dRow("cashGlaccount")
            txtCashAmount.Text = dRow("cashAmount")

            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the header to a blank draft; total and count start at 0.00 and 0, so ValidateFields
    ''' can convert them to numbers even before Apply runs.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtRemarks.Text = ""
        txtDocumentDate.Text = ""
        cboBank.SelectedIndex = -1
        txtBranch.Text = ""
        txtAccountNo.Text = ""
        txtTotalAmount.Text = "0.00"
        txtTotalNoCheque.Text = "0"
        txtGLAccount.Text = ""
        txtBankReferrence.Text = ""
        txtPayer.Text = ""
        txtCashGLAccount.Text = ""
        txtCashAmount.Text = ""

    End Sub

    ''' <summary>
    ''' Toggles the editable header inputs together; transaction number and date are not included
    ''' and are locked separately in view mode.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtDocumentDate.Enabled = mEnable
        cboBank.Enabled = mEnable
        txtBranch.Enabled = mEnable
        txtAccountNo.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtGLAccount.Enabled = mEnable
        txtBankReferrence.Enabled = mEnable
        txtPayer.Enabled = mEnable
        txtCashGLAccount.Enabled = mEnable
        txtCashAmount.Enabled = mEnable
    End Sub

    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim db As New BasePage
        Dim mySQL As String

        If ValidateFields() Then

            mySQL = ""
            Dim dtData = New DataTable

            ' Regenerates the number until no deposith row has it, because the number shown was
            ' computed when the page loaded and another deposit may have taken it since then.
            Dim bolFound As Boolean = True
            While bolFound
                mySQL = "Select * From deposith where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                dtData = db.GetSQLQuery(mySQL, Session("dbName"))
                If dtData.Rows.Count > 0 Then
                    bolFound = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    bolFound = False
                End If
            End While

            Dim dbConn As New MySqlConnection
            Dim dbCmd As New MySqlCommand
            Dim dbTrans As MySqlTransaction
            Dim dbDa = New MySqlDataAdapter
            Dim mDs = New DataSet

            ' The header insert, every line insert and every cheque update share this connection
            ' and transaction, so a failure anywhere in the Try rolls them all back together.
            dbConn = db.GetConnection(Session("dbName"))
            dbConn.Open()

            dbTrans = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)

            With dbCmd
                .Connection = dbConn
                .Transaction = dbTrans
            End With

            Try

                ' A blank or non-numeric cash amount is stored as 0, so the Double conversion in
                ' the insert cannot throw on it.
                If Not IsNumeric(txtCashAmount.Text) Then txtCashAmount.Text = "0"

                'Insert to Header
                mySQL = "Insert Into deposith (" _
                      & " transno, " _
                      & " brcode, " _
                      & " incomingStat, " _
                      & " transdate, " _
                      & " amount, " _
                      & " noofcheque, " _
                      & " bankCode, " _
                      & " branch, " _
                      & " accountNo, " _
                      & " depositDate, " _
                      & " remarks, " _
                      & " glaccount, " _
                      & " bankRef, " _
                      & " payer, " _
                      & " cashGLAccount, " _
                      & " cashAmount " _
                      & " ) Values ( " _
                      & " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " _
                      & " '" & Session("brcode") & "', " _
                      & " 'Posted', " _
                      & " '" & Format(CType(txtTransDate.Text, Date), "yyyy-MM-dd") & "', " _
                      & " '" & CType(txtTotalAmount.Text, Double) & "', " _
                      & " '" & CType(txtTotalNoCheque.Text, Double) & "', " _
                      & " '" & MySqlHelper.EscapeString(Trim(cboBank.SelectedItem.Value)) & "', " _
                      & " '" & MySqlHelper.EscapeString(Trim(txtBranch.Text)) & "', " _
                      & " '" & MySqlHelper.EscapeString(Trim(txtAccountNo.Text)) & "', " _
                      & " '" & Format(CType(txtDocumentDate.Text, Date), "yyyy-MM-dd") & "', " _
                      & " '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " _
                      & " '" & MySqlHelper.EscapeString(Trim(txtGLAccount.Text)) & "', " _
                      & " '" & MySqlHelper.EscapeString(Trim(txtBankReferrence.Text)) & "', " _
                      & " '" & MySqlHelper.EscapeString(Trim(txtPayer.Text)) & "', " _
                      & " '" & MySqlHelper.EscapeString(Trim(txtCashGLAccount.Text)) & "', " _
                      & " '" & CType(txtCashAmount.Text, Double) & "' " _
                      & " ) "

                dbCmd.CommandText = mySQL
                dbCmd.CommandType = CommandType.Text
                dbCmd.ExecuteNonQuery()

                ' Cell 0 holds the checkbox; cells 1 to 7 follow the column order of the select in
                ' PopulateItems, so changing that query's columns means changing these indexes.
                For Each grow As GridViewRow In gvList.Rows
                    If grow.RowType = DataControlRowType.DataRow Then
                        Dim cb As CheckBox = TryCast(grow.Cells(0).FindControl("chkRow"), CheckBox)

                        If cb.Checked Then
                            Dim dtCheck As String = grow.Cells(1).Text()
                            ' GridView cell text is HTML-encoded, so it is decoded before being
                            ' stored or matched; e.g. a bank shown as A &amp; B is written as A &
                            ' B.
                            Dim customer As String = System.Web.HttpUtility.HtmlDecode(grow.Cells(2).Text()).Trim()
                            Dim bankname As String = System.Web.HttpUtility.HtmlDecode(grow.Cells(3).Text()).Trim()
                            Dim branch As String = System.Web.HttpUtility.HtmlDecode(grow.Cells(4).Text()).Trim()
                            Dim accountNo As String = System.Web.HttpUtility.HtmlDecode(grow.Cells(5).Text()).Trim()
                            Dim chequeNo As String = System.Web.HttpUtility.HtmlDecode(grow.Cells(6).Text()).Trim()
                            Dim payamnt As String = grow.Cells(7).Text()

                            mySQL = "Insert Into depositl (" _
                                  & " transno, " _
                                  & " duedate, " _
                                  & " customer, " _
                                  & " bank, " _
                                  & " branch, " _
                                  & " accountNo, " _
                                  & " chequeNo, " _
                                  & " amount, " _
                                  & " brcode, " _
                                  & " addedByUser " _
                                  & " ) Values ( " _
                                  & " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " _
                                  & " '" & Format(CType(dtCheck, Date), "yyyy-MM-dd") & "', " _
                                  & " '" & MySqlHelper.EscapeString(Trim(customer)) & "', " _
                                  & " '" & MySqlHelper.EscapeString(Trim(bankname)) & "', " _
                                  & " '" & MySqlHelper.EscapeString(Trim(branch)) & "', " _
                                  & " '" & MySqlHelper.EscapeString(Trim(accountNo)) & "', " _
                                  & " '" & MySqlHelper.EscapeString(Trim(chequeNo)) & "', " _
                                  & " '" & CType(payamnt, Double) & "', " _
                                  & " '" & Session("brcode") & "', " _
                                  & " '" & Session("usercd") & "' " _
                                   & " ) "
                            dbCmd.CommandText = mySQL
                            dbCmd.CommandType = CommandType.Text
                            dbCmd.ExecuteNonQuery()

                            ' The source cheque is matched only by account number, cheque number
                            ' and bank name, and is flagged so it drops out of the candidate list.
                            mySQL = "Update incomingpaymentl SET " _
                                  & "   isDeposit = 1 " _
                                  & " Where accountNo = '" & MySqlHelper.EscapeString(Trim(accountNo)) & "' " _
                                  & "   and chequeNo = '" & MySqlHelper.EscapeString(Trim(chequeNo)) & "' " _
                                  & "  and bankname = '" & MySqlHelper.EscapeString(Trim(bankname)) & "'"
                            dbCmd.CommandText = mySQL
                            dbCmd.CommandType = CommandType.Text
                            dbCmd.ExecuteNonQuery()

                        End If
                    End If

                Next

                'Everything is OK - commit transaction
                dbTrans.Commit()

                dbDa.Dispose()
                dbCmd.Dispose()
                dbConn.Close()

                ' Storing the number in session switches later page loads to view mode for this
                ' deposit.
                Session("transNo") = txtTransNo.Text

                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                lblStatus.Text = "Posted"

                ' Blanks the stored header values and rereads the saved header and lines, so the
                ' form shows what was written.
                InitializeSession()
                ViewData()

                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = True
                btnAddNew.Visible = True

                PopulateItems()

                ShowPopupMessage("Record Successfully Saved!", "Saved!")

            Catch ex As Exception
                ' Undoes every insert and update made in this Try, then shows the exception text.
                dbTrans.Rollback()
                dbDa.Dispose()
                dbCmd.Dispose()
                dbConn.Close()

                ShowPopupMessage(ex.Message, "An Error occurred!")

            End Try

        End If

    End Sub

    ''' <summary>
    ''' The checks run in order and stop at the first failure, each showing its own popup.
    ''' </summary>
    Function ValidateFields() As Boolean

        If Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid deposit date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff is negative when the deposit date is after today; e.g. a deposit date one day
        ' ahead gives -1 and is rejected, while today gives 0 and passes.
        If DateDiff(DateInterval.DayOfYear, CType(txtDocumentDate.Text, Date).Date, Now.Date) < 0 Then
            ShowPopupMessage("Deposit date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        If (Trim(txtBranch.Text) = "") Then
            ShowPopupMessage("Please enter a branch.", "No branch entered")
            Return False
        End If

        If (Trim(txtAccountNo.Text) = "") Then
            ShowPopupMessage("Please enter a account no.", "No account no entered")
            Return False
        End If

        ' A zero total or zero count passes only when a cash G/L account is given, so a cash-only
        ' deposit can post without any cheques.
        If CType(txtTotalAmount.Text, Double) <= 0 And Trim(txtCashGLAccount.Text) = "" Then
            ShowPopupMessage("Please select a cheque to deposit.", "No deposit selected")
            Return False
        End If

        If CType(txtTotalNoCheque.Text, Double) <= 0 And Trim(txtCashGLAccount.Text) = "" Then
            ShowPopupMessage("Please enter a cheque to deposit.", "No deposit selected")
            Return False
        End If

        If (Trim(txtGLAccount.Text) = "") Then
            ShowPopupMessage("Please enter G/L Account.", "No G/L Account")
            Return False
        End If

        If (Trim(txtBankReferrence.Text) = "") Then
            ShowPopupMessage("Please enter Bank Referrence No.", "No Bank Referrence No")
            Return False
        End If

        If (Trim(txtPayer.Text) = "") Then
            ShowPopupMessage("Please enter Payer.", "No Payer")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Takes the highest six-digit suffix among this branch's deposit numbers and adds one. E.g.
    ''' with brcode 01 and a highest suffix of 000042, the result is DE-01-000043; a branch with no
    ''' deposits gets DE-01-000001.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dtData = New DataTable
        Dim mySQL As String = ""
        Dim IDNo As Int64 = 0
        Dim db As New BasePage

        mySQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " _
              & "FROM deposith where brcode='" & Session("brcode") & "' "

        dtData = db.GetSQLQuery(mySQL, Session("dbName"))
        For Each dRow In dtData.Rows
            IDNo = CType(dRow("MaxTrans"), Int64)
            Exit For
        Next

        Return "DE-" & Session("brcode") & "-" & (IDNo + 1).ToString.PadLeft(6, "0"c)

    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("DepositListForm.aspx")
    End Sub

    ''' <summary>
    ''' The serial number comes from the clicked link's CommandArgument, and the row is removed only
    ''' when it also matches the session transaction number and user code. Header inputs are saved
    ''' to session before the redirect, so a new-mode reload restores them through GetSession.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim mySQL As String = ""
        Dim db As New BasePage

        Dim mySernum = TryCast(sender, LinkButton).CommandArgument

        mySQL = "Delete From invoicel " _
                    & "Where serno='" & MySqlHelper.EscapeString(Trim(mySernum)) & "'" _
                    & "       and transno='" & Session("transNo") & "'" _
                    & "      and usercd = '" & Session("usercd") & "' "

        db.RunSQL(mySQL, Session("dbName"))
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub


    ''' <summary>
    ''' Registers a call to the client AlertMessage function, with both strings escaped for a
    ''' JavaScript literal; because the key Alert is fixed, a second message in the same request is
    ''' not added.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & System.Web.HttpUtility.JavaScriptStringEncode(message) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(messageHeading) & "');", True)
    End Sub

    ''' <summary>
    ''' Clearing transNo returns the page to new mode for later requests, and blanking the stored
    ''' header values means nothing stale is restored.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()
        ClearFields()
        EnableFields(True)
        PopulateItems()
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
        gvList.Enabled = True
        btnApply.Enabled = True
        txtFrom.Text = Format(Now, "MM/dd/yyyy")
        txtTo.Text = Format(Now, "MM/dd/yyyy")
        divFilter.Style("display") = "block"
    End Sub

    ''' <summary>
    ''' Blanks every header value that SaveSession stores, so a later GetSession yields empty
    ''' fields.
    ''' </summary>
    Sub InitializeSession()
        Session("DocumentDate") = ""
        Session("cboBank") = ""
        Session("branch") = ""
        Session("accountNo") = ""

        Session("Remarks") = ""
        Session("glaccount") = ""
        Session("bankRef") = ""
        Session("payer") = ""
        Session("cashGLAccount") = ""
        Session("cashAmount") = ""
    End Sub

    ''' <summary>
    ''' Mirrors SaveSession key by key; a key added to one must also be added to the other and to
    ''' InitializeSession.
    ''' </summary>
    Sub GetSession()
        txtDocumentDate.Text = Session("DocumentDate")
        cboBank.SelectedValue = Session("cboBank")
        txtBranch.Text = Session("branch")
        txtAccountNo.Text = Session("accountNo")

        txtRemarks.Text = Session("Remarks")
        txtGLAccount.Text = Session("glaccount")
        txtBankReferrence.Text = Session("bankRef")
        txtPayer.Text = Session("payer")
        txtCashGLAccount.Text = Session("cashGLAccount")
        txtCashAmount.Text = Session("cashAmount")
    End Sub

    Sub SaveSession()
        Session("DocumentDate") = txtDocumentDate.Text
        Session("cboBank") = cboBank.SelectedValue
        Session("branch") = txtBranch.Text
        Session("accountNo") = txtAccountNo.Text

        Session("Remarks") = txtRemarks.Text
        Session("glaccount") = txtGLAccount.Text
        Session("bankRef") = txtBankReferrence.Text
        Session("payer") = txtPayer.Text
        Session("cashGLAccount") = txtCashGLAccount.Text
        Session("cashAmount") = txtCashAmount.Text
    End Sub

    ''' <summary>
    ''' Sums the amounts of the ticked rows; e.g. ticking rows of 1,000.00 and 250.50 gives 1,250.50
    ''' and a count of 2. It then locks the grid so the selection cannot change after the totals are
    ''' computed, and opens the header fields and Post.
    ''' </summary>
    Protected Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        Dim mTotal As Double = 0
        Dim mCnt As Integer = 0

        For Each grow As GridViewRow In gvList.Rows
            If grow.RowType = DataControlRowType.DataRow Then
                Dim cb As CheckBox = TryCast(grow.Cells(0).FindControl("chkRow"), CheckBox)

                If cb.Checked Then
                    Dim dtCheck As String = grow.Cells(1).Text()
                    Dim customer As String = grow.Cells(2).Text()
                    Dim bankname As String = grow.Cells(3).Text()
                    Dim branch As String = grow.Cells(4).Text()
                    Dim accountNo As String = grow.Cells(5).Text()
                    Dim chequeNo As String = grow.Cells(6).Text()
                    Dim payamnt As String = grow.Cells(7).Text()

                    mTotal = mTotal + CType(payamnt, Double)
                    mCnt = mCnt + 1

                End If
            End If

        Next
        txtTotalAmount.Text = FormatNumber(mTotal, 2)
        txtTotalNoCheque.Text = FormatNumber(mCnt, 0)

        gvList.Enabled = False
        btnEditSelected.Enabled = True
        btnApply.Enabled = False
        btnPost.Visible = True

        EnableFields(True)

    End Sub

    ''' <summary>
    ''' Reopens the grid for selection changes and locks the header until Apply is pressed again to
    ''' recompute the totals.
    ''' </summary>
    Protected Sub btnEditSelected_Click(sender As Object, e As EventArgs) Handles btnEditSelected.Click
        gvList.Enabled = True
        btnEditSelected.Enabled = False
        btnApply.Enabled = True
        EnableFields(False)
    End Sub

    ''' <summary>
    ''' Reruns the candidate query with the current date range and customer and rebinds the grid.
    ''' </summary>
    Protected Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        PopulateItems()
    End Sub
End Class
