Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic

Public Class ExchangeForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for text that IsNumeric rejects. Otherwise it converts the text to
    ''' Double and formats it with the composite format pattern stored in Session("Q_FormatQty"). If
    ''' that session entry is missing, String.Format has no usable pattern to work with.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim strResult As String = ""

        If IsNumeric(iValue) Then
            strResult = String.Format(Session("Q_FormatQty"), CType(iValue, Double))
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Formats a price with the composite pattern in Session("Q_FormatPrice"). The value arrives as
    ''' a Double, so the result depends on that session pattern and the current culture.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim strResult As String = ""

        If IsNumeric(iValue) Then
            strResult = String.Format(Session("Q_FormatPrice"), CType(iValue, Double))
        End If
        Return strResult
    End Function
    ''' <summary>
    ''' Formats a percentage with the composite pattern in Session("Q_FormatPercent"). It works the
    ''' same way as DisplayPrice, with its own session key.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim strResult As String = ""

        If IsNumeric(iValue) Then
            strResult = String.Format(Session("Q_FormatPercent"), CType(iValue, Double))
        End If
        Return strResult
    End Function
    ''' <summary>
    ''' Init runs before Load, so the login check and the master header fill happen before Page_Load
    ''' starts reading session data to query the database.
    ''' </summary>
    Private Sub ExchangeForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Exchange Details")
    End Sub
    ''' <summary>
    ''' Sends users with no Session("usercd") to the login page. Response.Redirect with its default
    ''' arguments ends the response, so nothing below runs for them. It then copies the user name,
    ''' branch, department and title into labels on the master page, so the master page must contain
    ''' every control ID used here. An empty title shows the change-password and logout links and
    ''' hides the main-menu link. Any other title, such as the one passed from Init, does the
    ''' reverse.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblcontrol As New Label
        lblcontrol = Me.Page.Master.FindControl("lblName")
        lblcontrol.Text = Session("usernm")

        lblcontrol = Me.Page.Master.FindControl("lblBranch")
        lblcontrol.Text = Session("brnme")

        lblcontrol = Me.Page.Master.FindControl("lblDepartment")
        lblcontrol.Text = Session("departmentName")

        lblcontrol = Me.Page.Master.FindControl("lblModule")
        lblcontrol.Text = mTitle

        Dim linkcontrol As New LinkButton
        If mTitle = "" Then
            linkcontrol = Me.Page.Master.FindControl("MainMenuLink")
            linkcontrol.Visible = False

            linkcontrol = Me.Page.Master.FindControl("ChangePasswordLink")
            linkcontrol.Visible = True

            linkcontrol = Me.Page.Master.FindControl("LogoutLink")
            linkcontrol.Visible = True
        Else
            linkcontrol = Me.Page.Master.FindControl("MainMenuLink")
            linkcontrol.Visible = True

            linkcontrol = Me.Page.Master.FindControl("ChangePasswordLink")
            linkcontrol.Visible = False

            linkcontrol = Me.Page.Master.FindControl("LogoutLink")
            linkcontrol.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Redirects issued by this page arrive as fresh GET requests, not postbacks. That means the
    ''' add and delete handlers below end up back here, and the page is rebuilt from the database
    ''' and session. On real postbacks the controls keep their values through view state instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Both payment-type lists must be filled before LoadData runs. LoadData, ViewData and
            ' GetSession set lblPaymentType.SelectedValue, which is matched against the loaded
            ' items.
            PopulatePayType()
            LoadData()

        End If
    End Sub
    ''' <summary>
    ''' Fills the original-sale payment-type list and the payment dialog's list from paytype rows
    ''' whose hold flag is '0', ordered by name. Each item shows paynm and carries paycd as its
    ''' value. Both lists are cleared first, so calling this again does not duplicate entries.
    ''' </summary>
    Public Sub PopulatePayType()
        Dim dt As New DataTable
        Dim dbc As New BasePage
        Dim strsql As String = ""
        strsql = "select paycd, paynm from paytype where hold='0' Order by paynm "
        dt = dbc.GetSQLQuery(strsql, Session("dbName"))

        lblPaymentType.Items.Clear()
        cboDivPaymentType.Items.Clear()
        For Each rec As Object In dt.Rows
            lblPaymentType.Items.Add(New ListItem(rec("paynm"), rec("paycd")))
            cboDivPaymentType.Items.Add(New ListItem(rec("paynm"), rec("paycd")))
        Next
    End Sub
    ''' <summary>
    ''' Chooses between two modes. With no current transaction number the page edits a draft and
    ''' restores its state from session. With a number it shows a posted exchange read-only. Both
    ''' modes end by reloading the item and payment grids.
    ''' </summary>
    Public Sub LoadData()
        ' VB's string equality treats Nothing as "". A missing Session("transNo") therefore also
        ' opens draft mode, the same as an explicitly cleared one.
        If Session("transNo") = "" Then

            ClearFields()
            EnableFields(True)
            ' The date is written as MM/dd/yyyy. btnPost_Click later parses it back with CDate and
            ' rewrites it as yyyy-MM-dd for the insert.
            txtTransDate.Text = VB.Format(Now, "MM/dd/yyyy")
            ' This number is only a preview. btnPost_Click checks it again and regenerates it if
            ' exchl already holds lines under it.
            txtTransNo.Text = GenerateNewTransNo()

            txtRtnSerialNo.Enabled = True
            lblStatus.Text = "New"
            ' The add and delete handlers store the return serial in Session("rtnSerialNo") just
            ' before redirecting, so it survives the round trip back to this load.
            txtRtnSerialNo.Text = Session("rtnSerialNo")

            GetSession()

            Dim mEnabled As Boolean = False
            ' Session("isEnableRtnFields") is "" after InitializeSession, False after most lookups
            ' and True after the stock-only fallback in GetRtnItemBySerial. Skipping the blank
            ' case avoids converting "" to Boolean, which throws an InvalidCastException.
            If Trim(Session("isEnableRtnFields")) <> "" Then
                mEnabled = Session("isEnableRtnFields")
            End If
            EnableDisableReturnFields(mEnabled)
            ' Once a return serial is present the box is locked, so the draft's replacement lines
            ' stay tied to one returned item across redirects.
            If Trim(txtRtnSerialNo.Text) <> "" Then
                txtRtnSerialNo.Enabled = False
            Else
                txtRtnSerialNo.Enabled = True
            End If

            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False

        Else
            ' Viewing a posted exchange clears the drafted return state. A later New action
            ' therefore does not inherit another transaction's returned item.
            Session("rtnSerialNo") = ""
            InitializeSession()

            EnableFields(False)
            EnableDisableReturnFields(False)
            ' ViewData looks up the header by txtTransNo.Text, so this box has to be filled before
            ' the call below.
            txtTransNo.Text = Session("transNo")

            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            txtRtnSerialNo.Enabled = False

            lblStatus.Text = "Posted"
            ViewData()

            AddItemLink.Visible = False
            AddPaymentLink.Visible = False

            txtAmountdue.Enabled = False
            txtAmountReceived.Enabled = False
            txtChange.Enabled = False

            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
        End If

        ' PopulateItems must run before PopulatePayments. It sets txtAmountdue, which
        ' PopulatePayments subtracts from the amount received to get the change.
        PopulateItems()
        PopulatePayments()
    End Sub
    ''' <summary>
    ''' Discards the current draft. It deletes only rows with an empty transno for this branch and
    ''' user, so lines that already belong to posted transactions are untouched. It then clears the
    ''' return-item session state and goes back to the list page.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim strsql As String = ""
        Dim dbc As New BasePage
        strsql = "Delete from exchl" _
                & " Where transNo='' " _
                & "   and brCode = '" & Session("brcode") & "'" _
                & "   and usercd = '" & Session("usercd") & "'"
        dbc.RunSQL(strsql, Session("dbName"))

        strsql = "Delete from einpay1" _
               & " Where transNo='' " _
               & "   and brCode = '" & Session("brcode") & "'" _
               & "   and usercd = '" & Session("usercd") & "'"
        dbc.RunSQL(strsql, Session("dbName"))

        Session("rtnSerialNo") = ""
        InitializeSession()

        Response.Redirect("ExchangeListForm.aspx")
    End Sub
    ''' <summary>
    ''' Binds the replacement-item grid and derives the totals from it. Draft lines are selected by
    ''' an empty transno plus branch and user. Posted lines are selected by transno alone. MySQL
    ''' FORMAT returns text with grouping separators, so 1234.5 arrives as "1,234.50" and is
    ''' converted back to Double when summed.
    ''' </summary>
    Public Sub PopulateItems()
        Dim dt As New DataTable
        Dim dbc As New BasePage
        Dim strsql As String = ""

        If Session("transNo") = "" Then
            strsql = "select transno, " _
               & "       brcode, " _
               & "       serno, " _
               & "       itemcd, " _
               & "       itemnm, " _
               & "       qty, " _
               & "       format(price,2) as price, " _
               & "       format(discount,2) as discount, " _
               & "       format(linettl,2) as linettl From exchl where transno='' " _
               & "       and brcode='" & Session("brcode") & "'" _
               & "       and usercd = '" & Session("usercd") & "'"
        Else
            strsql = "select transno, " _
               & "       brcode, " _
               & "       serno, " _
               & "       itemcd, " _
               & "       itemnm, " _
               & "       qty, " _
               & "       format(price,2) as price, " _
               & "       format(discount,2) as discount, " _
               & "       format(linettl,2) as linettl From exchl where transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' "
        End If
        dt = dbc.GetSQLQuery(strsql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

        ' The totals are reset to zero on every call, so repeated calls within one request never
        ' accumulate.
        lblVatable.Text = 0
        lblVat.Text = 0
        lblTotalDue.Text = 0
        If dt.Rows.Count > 0 Then
            ' After the first replacement line exists, the original payment-type list is locked.
            ' With no lines it is reopened only when the item price box is enabled.
            lblPaymentType.Enabled = False
            For Each rec As Object In dt.Rows
                lblTotalDue.Text = CType(lblTotalDue.Text, Double) + CType(rec("linettl"), Double)
            Next
        Else
            If txtPrice.Enabled = True Then
                lblPaymentType.Enabled = True
            End If

        End If

        ' The returned item's value offsets the new items. For example, lines totalling 1,500.00
        ' with a return total of 1,000.00 leave 500.00 due. A return worth more than the lines
        ' gives a negative amount due.
        If IsNumeric(txtRtnTotal.Text) Then
            lblTotalDue.Text = CType(lblTotalDue.Text, Double) - CType(txtRtnTotal.Text, Double)
        End If


        ' The total is split by dividing by 1.12. A total due of 560.00 gives 500.00 as the
        ' vatable amount and 60.00 as the difference shown in lblVat.
        lblVatable.Text = FormatNumber(CType(lblTotalDue.Text, Double) / 1.12, 2)
        lblVat.Text = FormatNumber(CType(lblTotalDue.Text, Double) - CType(lblVatable.Text, Double), 2)
        lblTotalDue.Text = FormatNumber(lblTotalDue.Text, 2)

        txtAmountdue.Text = FormatNumber(lblTotalDue.Text, 2)

        ' Grid columns 7 and 8 and the add-item link appear only while drafting. The add-payment
        ' link also stays hidden when nothing is owed, for example when the amount due is 0.00 or
        ' negative.
        If Session("transNo") = "" Then
            gvList.Columns(7).Visible = True
            gvList.Columns(8).Visible = True

            AddItemLink.Visible = True

            If CType(txtAmountdue.Text, Double) <= 0 Then
                AddPaymentLink.Visible = False
            Else
                AddPaymentLink.Visible = True
            End If

        Else
            gvList.Columns(7).Visible = False
            gvList.Columns(8).Visible = False

            AddItemLink.Visible = False
            AddPaymentLink.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Binds the payment grid and adds every payment amount into both the paid and received boxes.
    ''' It reads txtAmountdue as a number, so PopulateItems has to have set it first. Draft payments
    ''' are filtered by branch and user, and posted payments by transno.
    ''' </summary>
    Public Sub PopulatePayments()
        Dim dt As New DataTable
        Dim dbc As New BasePage
        Dim strsql As String = ""
        If Session("transNo") = "" Then
            strsql = "select transno, " _
                & "       payno, " _
                & "       paytype, " _
                & "       format(payamnt,2) as payamnt, " _
                & "       transcode, " _
                & "       isbank From einpay1 where transno='' " _
                & "       and brcode='" & Session("brcode") & "'" _
                & "       and usercd = '" & Session("usercd") & "'"
        Else
            strsql = "select transno, " _
                & "       payno, " _
                & "       paytype, " _
                & "       format(payamnt,2) as payamnt, " _
                & "       transcode, " _
                & "       isbank From einpay1 where transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' "
        End If
        dt = dbc.GetSQLQuery(strsql, Session("dbName"))

        gridPaylist.DataSource = dt
        gridPaylist.DataBind()

        txtAmountPaid.Text = 0
        txtAmountReceived.Text = 0

        If dt.Rows.Count > 0 Then
            For Each rec As Object In dt.Rows
                txtAmountPaid.Text = CType(txtAmountPaid.Text, Double) + CType(rec("payamnt"), Double)
                txtAmountReceived.Text = CType(txtAmountReceived.Text, Double) + CType(rec("payamnt"), Double)
            Next
        End If

        ' Change is received minus due. With 500.00 due and payments of 300.00 and 300.00,
        ' received is 600.00 and change is 100.00. Underpayment produces a negative change.
        txtChange.Text = FormatNumber(CType(txtAmountReceived.Text, Double) - CType(txtAmountdue.Text, Double), 2)
        txtAmountdue.Text = FormatNumber(CType(txtAmountdue.Text, Double), 2)
        txtAmountReceived.Text = FormatNumber(CType(txtAmountReceived.Text, Double), 2)
        ' Payment grid column 5 is shown only while drafting. Posted payments therefore cannot be
        ' acted on from the grid.
        If Session("transNo") = "" Then
            gridPaylist.Columns(5).Visible = True
        Else
            gridPaylist.Columns(5).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Reloads a posted exchange from its exch header and einpay2 summary, keyed by
    ''' txtTransNo.Text. Only the first row of each query is used. When no row matches, the boxes
    ''' keep whatever they held. The columns read here are converted directly, so null values in
    ''' them would make the conversions throw.
    ''' </summary>
    Public Sub ViewData()
        Dim dbc As New BasePage
        Dim dt_exch As New DataTable
        Dim dt_einpay2 As New DataTable
        Dim strsql As String = ""

        strsql = "select " _
                & " transno, " _
                & " brcode, " _
                & " brcust, " _
                & " status, " _
                & " transDate, " _
                & " hserno, " _
                & " hitemcd, " _
                & " hitemnm, " _
                & " hqty, " _
                & " hprice, " _
                & " hdiscount, " _
                & " hlinettl, " _
                & " rtransno, " _
                & " rinvno, " _
                & " rorno, " _
                & " rtransDate, " _
                & " rpaytype, " _
                & " rcustno, " _
                & " rcustname, " _
                & " rplan, " _
                & " rsimcard, " _
                & " remarks, " _
                & " docttl, " _
                & " reason " _
                & "From exch Where transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        dt_exch = dbc.GetSQLQuery(strsql, Session("dbName"))

        For Each rec As Object In dt_exch.Rows
            ' The h-prefixed columns fill the returned-item boxes and the r-prefixed columns fill
            ' the original-sale labels, mirroring the column mapping written by btnPost_Click.
            txtTransDate.Text = VB.Format(CDate(rec("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = rec("remarks")
            txtReason.Text = rec("reason")

            txtRtnSerialNo.Text = rec("hserno")
            txtRtnCode.Text = rec("hitemcd")
            txtRtnDescription.Text = rec("hitemnm")
            txtRtnPrice.Text = FormatNumber(CType(rec("hprice"), Double), 2)
            txtRtnDiscount.Text = FormatNumber(CType(rec("hdiscount"), Double), 2)
            txtRtnTotal.Text = FormatNumber(CType(rec("hlinettl"), Double), 2)

            lblTransDate.Text = VB.Format(CDate(rec("rtransdate")), "MM/dd/yyyy")
            lblTransNo.Text = Trim(rec("rtransNo"))
            lblInvNo.Text = Trim(rec("rinvNo"))
            lblOrNo.Text = Trim(rec("rorNo"))
            ' Setting SelectedValue relies on PopulatePayType having loaded that payment code into
            ' the list.
            lblPaymentType.SelectedValue = Trim(rec("rpaytype"))
            lblCustCode.Text = Trim(rec("rcustNo"))
            lblCustName.Text = Trim(rec("rcustname"))
            lblPlan.Text = Trim(rec("rplan"))
            lblSimCard.Text = Trim(rec("rsimcard"))
            Exit For
        Next

        strsql = "select docdisc, " _
                & "       amntdue, " _
                & "       amntrec, " _
                & "       amntchange, " _
                & "        amntpaid " _
                & "From einpay2 Where transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        ' The amount due is not read from einpay2. PopulateItems recomputes it from the lines.
        ' LoadData and btnPost_Click call PopulatePayments after this, which recomputes received
        ' and change from the einpay1 rows.
        dt_einpay2 = dbc.GetSQLQuery(strsql, Session("dbName"))

        For Each rec As Object In dt_einpay2.Rows
            txtAmountReceived.Text = FormatNumber(CType(rec("amntrec"), Double), 2)
            txtChange.Text = FormatNumber(CType(rec("amntchange"), Double), 2)
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Blanks the header, the item popup and the return-item boxes and labels. It leaves the grids,
    ''' the session keys and the enabled states alone; callers handle those separately.
    ''' </summary>
    Public Sub ClearFields()
        'header
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtSerialNo.Text = ""
        txtCode.Text = ""
        txtDescription.Text = ""
        txtRemarks.Text = ""
        lblStatus.Text = ""

        txtRtnSerialNo.Text = ""
        txtRtnCode.Text = ""
        txtRtnDescription.Text = ""
        txtRtnPrice.Text = ""
        txtRtnDiscount.Text = ""
        txtRtnTotal.Text = ""

        lblTransDate.Text = ""
        lblTransNo.Text = ""
        lblInvNo.Text = ""
        lblOrNo.Text = ""
        ' SelectedIndex -1 clears the selection without needing a blank list item.
        lblPaymentType.SelectedIndex = -1
        lblCustCode.Text = ""
        lblCustName.Text = ""
        lblPlan.Text = ""
        lblSimCard.Text = ""
        txtReason.Text = ""

    End Sub
    ''' <summary>
    ''' Only the remarks and reason boxes follow this flag. The transaction number, date and return
    ''' serial are enabled or disabled directly by the callers.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtRemarks.Enabled = mEnable
        txtReason.Enabled = mEnable
    End Sub
    ''' <summary>
    ''' Toggles the returned item's price, discount and total together with every original-sale
    ''' field. GetRtnItemBySerial passes True only when the serial exists in stock but has no
    ''' invoice line, so those details have to be typed by hand.
    ''' </summary>
    Public Sub EnableDisableReturnFields(ByVal mEnable As Boolean)

        txtRtnPrice.Enabled = mEnable
        txtRtnDiscount.Enabled = mEnable
        txtRtnTotal.Enabled = mEnable

        lblTransDate.Enabled = mEnable
        lblTransNo.Enabled = mEnable
        lblInvNo.Enabled = mEnable
        lblOrNo.Enabled = mEnable
        lblPaymentType.Enabled = mEnable
        lblCustCode.Enabled = mEnable
        lblCustName.Enabled = mEnable
        lblPlan.Enabled = mEnable
        lblSimCard.Enabled = mEnable

    End Sub

    ''' <summary>
    ''' Posts the draft as one database transaction. It writes the exch header and the einpay2
    ''' summary. It writes a stockcard row and marks osri status 1 for each draft line. It then
    ''' stamps the draft exchl and einpay1 rows with the final number and sets the returned serial's
    ''' osri status to 0. On success the page switches to view mode. On any failure everything rolls
    ''' back and the draft stays as it was.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPost.Click
        If ValidateFields() Then
            Dim strSql As String = ""
            Dim dt As New DataTable
            Dim dbc As New BasePage
            Dim flag As Boolean = True

            'Generate New TransNo
            While flag
                ' The loop keeps regenerating the number while exchl already has lines filed under
                ' it, and leaves only after one post attempt has finished.
                strSql = "Select * From exchl where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                dt = dbc.GetSQLQuery(strSql, Session("dbName"))
                If dt.Rows.Count > 0 Then
                    flag = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    flag = False

                    Dim con As New MySqlConnection
                    Dim cmd As New MySqlCommand
                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet

                    con = dbc.GetConnection(Session("dbName"))
                    con.Open()
                    Dim mytrans As MySqlTransaction
                    ' Every command below shares this ReadCommitted transaction on one connection.
                    ' The header, summary, stock and stamping writes therefore commit or roll back
                    ' together.
                    mytrans = con.BeginTransaction(IsolationLevel.ReadCommitted)

                    With cmd
                        .Connection = con
                        .Transaction = mytrans
                    End With

                    Try
                        ' The amounts are parsed from the formatted display text with CType, and
                        ' the dates are parsed with CDate from MM/dd/yyyy text. Any box that fails
                        ' conversion throws inside this Try and lands in the rollback below. The
                        ' quantity is fixed at 1, and the header's status is written as 'Posted'.
                        strSql = "Insert Into exch (" _
                        & " transno, " _
                        & " brcode, " _
                        & " brcust, " _
                        & " status, " _
                        & " transDate, " _
                        & " hserno, " _
                        & " hitemcd, " _
                        & " hitemnm, " _
                        & " hqty, " _
                        & " hprice, " _
                        & " hdiscount, " _
                        & " hlinettl, " _
                        & " rtransno, " _
                        & " rinvno, " _
                        & " rorno, " _
                        & " rtransDate, " _
                        & " rpaytype, " _
                        & " rcustno, " _
                        & " rcustname, " _
                        & " rplan, " _
                        & " rsimcard, " _
                        & " remarks, " _
                        & " reason, " _
                        & " docttl " _
                        & " ) Values ( " _
                        & " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " _
                        & " '" & Session("brcode") & "', " _
                        & " '" & Session("brcode") & "', " _
                        & " 'Posted', " _
                        & " '" & VB.Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(txtRtnSerialNo.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(txtRtnSerialNo.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(txtRtnDescription.Text)) & "', " _
                        & " '1', " _
                        & " '" & CType(txtRtnPrice.Text, Double) & "', " _
                        & " '" & CType(txtRtnDiscount.Text, Double) & "', " _
                        & " '" & CType(txtRtnTotal.Text, Double) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(lblTransNo.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(lblInvNo.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(lblOrNo.Text)) & "', " _
                        & " '" & VB.Format(CDate(lblTransDate.Text), "yyyy-MM-dd") & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(lblPaymentType.SelectedValue)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(lblCustCode.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(lblCustName.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(lblPlan.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(lblSimCard.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " _
                        & " '" & MySqlHelper.EscapeString(Trim(txtReason.Text)) & "', " _
                        & " '" & CType(lblTotalDue.Text, Double) & "' " _
                        & " ) "
                        cmd.CommandText = strSql
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' The einpay2 summary stores the due, received, change and paid figures as
                        ' they stand on the page at posting time. The document discount is fixed
                        ' at 0.
                        strSql = "Insert Into einpay2 (" _
                        & " transno, " _
                        & " docdisc, " _
                        & " amntdue, " _
                        & " amntrec, " _
                        & " amntchange, " _
                        & " amntpaid " _
                        & " ) Values ( " _
                        & " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " _
                        & " '0', " _
                        & " '" & CType(txtAmountdue.Text, Double) & "', " _
                        & " '" & CType(txtAmountReceived.Text, Double) & "', " _
                        & " '" & CType(txtChange.Text, Double) & "', " _
                        & " '" & CType(txtAmountPaid.Text, Double) & "' " _
                        & " ) "
                        cmd.CommandText = strSql
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        Dim dt_item As New DataTable
                        ' This reads the draft lines while their transno is still empty, so it
                        ' must run before the exchl update further down stamps them. Run after
                        ' that update, it would find nothing. The LEFT JOIN with IFNULL(...,0)
                        ' treats lines whose serial has no osri row as status 0.
                        strSql = " Select ifnull(o.status,0) as stat," _
                        & "         o.serialNo," _
                        & "         o.itemcode " _
                        & " From exchl t " _
                        & " Left Join osri o on t.itemcd=o.itemcode " _
                        & " where t.transno='' " _
                        & "       and t.brcode='" & Session("brcode") & "'" _
                        & "       and t.usercd='" & Session("usercd") & "'"

                        cmd.CommandText = strSql
                        ' CommandTimeout is in seconds and stays set on this shared command for
                        ' the statements that follow.
                        cmd.CommandTimeout = 360
                        ' The adapter wraps the same command object, so this read runs inside the
                        ' open transaction and sees its uncommitted header rows.
                        da = New MySqlDataAdapter(cmd)
                        da.Fill(ds)
                        dt_item = ds.Tables(0)

                        For Each rec As Object In dt_item.Rows
                            ' An osri status of 1 files the stockcard row as 'ECX'. Every other
                            ' status, including the 0 supplied for a missing osri row, files it as
                            ' 'EC'.
                            If rec("stat") = 1 Then
                                strSql = "Insert into stockcard (" _
                                    & " transno, " _
                                    & " brcode, " _
                                    & " stat, " _
                                    & " serialNo, " _
                                    & " itemCode, " _
                                    & " usercd, " _
                                    & " dateAdded " _
                                    & " ) Values ( " _
                                    & " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " _
                                    & " '" & Session("brcode") & "', " _
                                    & " 'ECX', " _
                                    & " '" & rec("serialNo") & "', " _
                                    & " '" & rec("serialNo") & "', " _
                                    & " '" & Session("usercd") & "', " _
                                    & " now() " _
                                    & " ) "
                                cmd.CommandText = strSql
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                            Else
                                strSql = "Insert into stockcard (" _
                                    & " transno, " _
                                    & " brcode, " _
                                    & " stat, " _
                                    & " serialNo, " _
                                    & " itemCode, " _
                                    & " usercd, " _
                                    & " dateAdded " _
                                    & " ) Values ( " _
                                    & " '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " _
                                    & " '" & Session("brcode") & "', " _
                                    & " 'EC', " _
                                    & " '" & rec("serialNo") & "', " _
                                    & " '" & rec("serialNo") & "', " _
                                    & " '" & Session("usercd") & "', " _
                                    & " now() " _
                                    & " ) "
                                cmd.CommandText = strSql
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                            End If

                            ' After its stockcard row is written, each replacement serial gets
                            ' osri status 1. This happens inside the loop, so every draft line is
                            ' covered.
                            strSql = "Update osri set " _
                                    & "   status='1' where itemcode = '" & rec("serialNo") & "'"
                            cmd.CommandText = strSql
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        Next

                        ' Stamping the draft lines with the number is what moves them out of the
                        ' user's draft. From then on they are read by transno alone.
                        strSql = "Update exchl set " _
                            & "   transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' where transno='' " _
                            & "       and brcode='" & Session("brcode") & "'" _
                            & "       and usercd='" & Session("usercd") & "'"

                        cmd.CommandText = strSql
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' The draft payments are stamped the same way, so PopulatePayments finds
                        ' them under the posted number.
                        strSql = "Update einpay1 set " _
                            & "   transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' where transno='' " _
                            & "       and brcode='" & Session("brcode") & "'" _
                            & "       and usercd='" & Session("usercd") & "'"

                        cmd.CommandText = strSql
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' The returned serial is set back to osri status 0. This is the opposite
                        ' of what the loop does for the replacement serials.
                        strSql = "Update osri set " _
                           & "   status='0' where itemcode = '" & MySqlHelper.EscapeString(Trim(txtRtnSerialNo.Text)) & "'"
                        cmd.CommandText = strSql
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' The commit happens before the command and connection are released.
                        ' Closing the connection first would leave nothing committed.
                        mytrans.Commit()
                        da.Dispose()
                        cmd.Dispose()
                        con.Close()

                    Catch ex As Exception
                        ' Rolls back every insert and update above and reports the failure. Return
                        ' leaves both the loop and the handler, so the view-mode switch below is
                        ' skipped and the draft rows remain for another attempt.
                        mytrans.Rollback()

                        da.Dispose()
                        cmd.Dispose()
                        con.Close()

                        ShowPopupMessage("Record was not saved. Please check the details and try again.", "Not Saved!", PopupMessageType.Error)
                        Return
                    End Try
                End If
            End While
            ' The return-item session state is cleared and Session("transNo") takes the posted
            ' number. Later postbacks therefore load this record in read-only mode instead of a
            ' draft.
            InitializeSession()
            Session("transNo") = txtTransNo.Text

            EnableFields(False)
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False

            lblStatus.Text = "Posted"
            ' ViewData re-reads the header just committed, so the page shows the stored values
            ' rather than what was typed.
            ViewData()

            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True

            PopulateItems()
            PopulatePayments()

            ShowPopupMessage("Record Successfully Saved!", "Saved!", PopupMessageType.Message)
        End If
    End Sub

    ''' <summary>
    ''' Adds one draft payment row for this branch and user. Check and gift-check types, matched
    ''' case-insensitively by their display text, require a valid date. The payment dialog is
    ''' reopened on each validation failure, because the postback has closed it.
    ''' </summary>
    Protected Sub btnAddPayment_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddPayment.Click

        If Not IsNumeric(txtPayAmount.Text) Then
            ShowPopupMessage("Please enter a valid amount.", "Invalid Amount!", PopupMessageType.ValidatePopUp)
            ModalPopupExtender2.Show()
            Return
        End If
        If UCase(cboDivPaymentType.SelectedItem.Text) = "CHECK" Or UCase(cboDivPaymentType.SelectedItem.Text) = "GIFT CHECK" Then
            If Not IsDate(txtDtCheck.Text) Then
                ShowPopupMessage("Please enter a valid date for Check Date / GC Valid Until.", "Invalid Date!", PopupMessageType.ValidatePopUp)
                ModalPopupExtender2.Show()
                Return
            End If
        End If

        ' When the box holds no date, dtcheck stays Nothing and IsDate reports False, so the
        ' insert writes SQL null into dtCheck instead of a quoted date.
        Dim dtcheck As Nullable(Of DateTime)

        If Not IsDate(txtDtCheck.Text) Then
            dtcheck = Nothing
        Else
            dtcheck = CDate(txtDtCheck.Text)
        End If

        Dim strsql As String = ""
        Dim dbc As New BasePage
        ' The empty transno puts the row into the current draft. It keeps that value until
        ' btnPost_Click stamps it.
        strsql = "Insert Into einpay1 (" _
            & " transno, " _
            & " brcode, " _
            & " usercd, " _
            & " paytype, " _
            & " payamnt, " _
            & " transcode, " _
            & " isbank, " _
            & " dtCheck, " _
            & " checkBranch " _
            & " ) Values ( " _
            & " '', " _
            & " '" & Session("brcode") & "', " _
            & " '" & Session("usercd") & "', " _
            & " '" & MySqlHelper.EscapeString(cboDivPaymentType.SelectedValue) & "', " _
            & " '" & CType(txtPayAmount.Text, Double) & "', " _
            & " '" & MySqlHelper.EscapeString(Trim(txtApprovalCode.Text)) & "', " _
            & " '" & MySqlHelper.EscapeString(Trim(txtIssuingBank.Text)) & "', " _
            & " " & IIf(IsDate(dtcheck), "'" & VB.Format(dtcheck, "yyyy-MM-dd") & "'", "null") & ", " _
            & " '" & MySqlHelper.EscapeString(Trim(txtCheckBranch.Text)) & "' " _
            & " ) "

        dbc.RunSQL(strsql, Session("dbName"))

        cboDivPaymentType.SelectedIndex = -1
        txtPayAmount.Text = ""
        txtApprovalCode.Text = ""
        txtIssuingBank.Text = ""

        ' The return item is stored in session before redirecting to the same URL. The load that
        ' follows rebuilds both grids and the totals from the database. Refreshing the browser
        ' afterwards repeats the GET, not this insert.
        Session("rtnSerialNo") = Trim(txtRtnSerialNo.Text)
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri())

    End Sub

    ''' <summary>
    ''' Recomputes change as received minus due when both boxes are numeric. When only one box is
    ''' numeric, that box is reformatted to two decimals and change is set to 0.00. When neither is
    ''' numeric, nothing changes.
    ''' </summary>
    Protected Sub txtAmountReceived_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAmountReceived.TextChanged
        If IsNumeric(txtAmountdue.Text) And IsNumeric(txtAmountReceived.Text) Then

            txtChange.Text = FormatNumber(CType(txtAmountReceived.Text, Double) - CType(txtAmountdue.Text, Double), 2)
            txtAmountdue.Text = FormatNumber(CType(txtAmountdue.Text, Double), 2)
            txtAmountReceived.Text = FormatNumber(CType(txtAmountReceived.Text, Double), 2)
        ElseIf IsNumeric(txtAmountdue.Text) Then
            txtAmountdue.Text = FormatNumber(CType(txtAmountdue.Text, Double), 2)
            txtChange.Text = "0.00"
        ElseIf IsNumeric(txtAmountReceived.Text) Then

            txtAmountReceived.Text = FormatNumber(CType(txtAmountReceived.Text, Double), 2)
            txtChange.Text = "0.00"
        End If
    End Sub

    ''' <summary>
    ''' A ValidatePopUp message is closed with btnOk2 and every other message type with btnOk.
    ''' Swapping OkControlID together with the visible button keeps the extender bound to the button
    ''' the user can see.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        If messageType = PopupMessageType.ValidatePopUp Then
            mpeMessagePopup.OkControlID = "btnOk2"
            btnOk.Visible = False
            btnOk2.Visible = True
        Else
            mpeMessagePopup.OkControlID = "btnOk"
            btnOk.Visible = True
            btnOk2.Visible = False
        End If

        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message

        mpeMessagePopup.Show()
    End Sub

    ''' <summary>
    ''' Clearing Session("transNo") first makes PopulateItems and PopulatePayments load this user's
    ''' draft rows, including any left over from an earlier unfinished draft. The fields are then
    ''' reset for a new exchange with a fresh preview number.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        PopulatePayments()

        ClearFields()

        EnableFields(True)

        txtTransDate.Text = VB.Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()

        txtRtnSerialNo.Enabled = True

        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
    End Sub

    ''' <summary>
    ''' Blocks posting when there is no return serial or no replacement line. It also blocks posting
    ''' when money is owed but no payment row exists. If the amount due is 0.00 or negative, for
    ''' example because the return covers the new items, no payment is required. Each failure shows
    ''' its own message and returns False.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtRtnSerialNo.Text) = "" Then
            ShowPopupMessage("Please enter a valid serial number to be change.", "No Item!", PopupMessageType.Message)
            Return False
        End If

        Dim dt As New DataTable
        Dim dbc As New BasePage
        Dim dt_item As New DataTable

        Dim strsql As String = ""
        ' The draft-versus-posted choice follows the same transNo rule as PopulateItems. The count
        ' checked here therefore matches what the grid shows.
        If Session("transNo") = "" Then
            strsql = "select * From exchl where transno='' " _
                     & "       and brcode='" & Session("brcode") & "'" _
                     & "       and usercd = '" & Session("usercd") & "'"

        Else
            strsql = "select * From exchl where transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' "
        End If

        dt = dbc.GetSQLQuery(strsql, Session("dbName"))

        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item to replace first before posting.", "No Item found!", PopupMessageType.Message)
            Return False
        End If


        dt = dbc.GetSQLQuery(strsql, Session("dbName"))

        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item", PopupMessageType.Message)
            Return False
        End If


        ' CType reads the formatted amount due that PopulateItems left, for example "1,250.00".
        If CType(txtAmountdue.Text, Double) > 0 Then

            If Session("transNo") = "" Then
                strsql = "select * From einpay1 where transno='' " _
                     & "       and brcode='" & Session("brcode") & "'" _
                     & "       and usercd = '" & Session("usercd") & "'"
            Else
                strsql = "select * From einpay1 where transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' "
            End If

            dt_item = dbc.GetSQLQuery(strsql, Session("dbName"))

            If dt_item.Rows.Count = 0 Then
                ShowPopupMessage("Please add payment first before posting.", "No payment", PopupMessageType.Message)
                Return False
            End If
        End If


        Return True
    End Function

    ''' <summary>
    ''' Loads the typed serial into the item popup and reopens it, because the autopostback has
    ''' closed the dialog.
    ''' </summary>
    Protected Sub txtSerialNo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSerialNo.TextChanged
        GetItem(txtSerialNo.Text)
        ModalPopupExtender1.Show()
    End Sub
    ''' <summary>
    ''' Pre-fills blanks and 0.00, so an unknown serial leaves zero amounts in the popup. The query
    ''' keeps only serials that are not on lay-away and whose item is active or has no active flag.
    ''' The price falls back to 0 when SRP is null, and only the first matching row is used.
    ''' </summary>
    Public Sub GetItem(serialNo As String)
        txtCode.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = "0.00"
        txtDiscount.Text = "0.00"
        txtTotal.Text = "0.00"

        Dim dt As New DataTable
        Dim dbc As New BasePage
        Dim strsql As String = ""
        strsql = "SELECT  o.itemcode, " _
                & "        i.itmnme, " _
                & "        i.onhold, " _
                & "        o.`status`, " _
                & "        i.invntitem, " _
                & "        i.itmsgrpcod, " _
                & "        i.itmsgrpnam, " _
                & "        i.firmname, " _
                & "        ifnull(i.SRP,0) as price " _
                & "FROM osri o " _
                & "Left Join item i on i.itmcode=o.itemcode " _
                & "where ifnull(o.isLayAway,0) = 0 " _
                & "   and IfNull(i.isActive,1) = 1 " _
                & "   and o.itemcode='" & MySqlHelper.EscapeString(Trim(serialNo)) & "' "

        dt = dbc.GetSQLQuery(strsql, Session("dbName"))

        For Each rec As Object In dt.Rows
            txtCode.Text = rec("itemcode")
            txtDescription.Text = rec("itmnme")
            txtPrice.Text = FormatNumber(CType(rec("price"), Double), 2)
            txtDiscount.Text = "0.00"
            txtTotal.Text = FormatNumber(CType(rec("price"), Double), 2)

            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the line total as price minus discount whenever the discount is numeric. For
    ''' example, 1,000.00 with a 150 discount gives 850.00. The popup is reopened either way.
    ''' </summary>
    Protected Sub txtDiscount_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDiscount.TextChanged
        If IsNumeric(txtDiscount.Text) Then
            txtTotal.Text = FormatNumber(CType(txtPrice.Text, Double) - CType(txtDiscount.Text, Double), 2)
            txtDiscount.Text = FormatNumber(CType(txtDiscount.Text, Double), 2)

        End If
        ModalPopupExtender1.Show()
    End Sub

    ''' <summary>
    ''' Builds the next number for the session's branch. It casts the last six characters of each
    ''' exch transNo in that branch to an unsigned number, takes the maximum and adds one, then
    ''' zero-pads to six digits. With branch B1 and a highest suffix of 41, the result is
    ''' EC-B1-000042. With no rows, IFNULL yields 0 and the result is EC-B1-000001.
    ''' </summary>
    Public Function GenerateNewTransNo() As String

        Dim dt As New DataTable
        Dim dbc As New BasePage
        Dim strSql As String = ""
        Dim ncnt As Long = 0

        strSql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM exch where brcode='" & Session("brcode") & "'"
        dt = dbc.GetSQLQuery(strSql, Session("dbName"))

        For Each rec As Object In dt.Rows
            ncnt = rec("MaxTrans")
            Exit For
        Next

        Return "EC-" & Session("brcode") & "-" & (ncnt + 1).ToString.PadLeft(6, "0")

    End Function

    ''' <summary>
    ''' Inserts the popup item as a draft line, or updates it when the same serial is already in
    ''' this user's draft, so a serial appears once per draft. An update changes only the discount,
    ''' the line total and vatamt. vatamt is the total divided by 1.12 and is stored unrounded, so
    ''' 850.00 gives about 758.93.
    ''' </summary>
    Protected Sub btnAddItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddItem.Click

        Dim strsql As String = ""
        ''Check if item details already exist in the transaction
        Dim dt_chk As New DataTable
        Dim dbc As New BasePage

        strsql = "Select * from exchl where transno='' " _
                & "       and brcode='" & Session("brcode") & "' " _
                & "       and usercd='" & Session("usercd") & "' " _
                & "       and itemcd='" & MySqlHelper.EscapeString(Trim(txtSerialNo.Text)) & "' "
        dt_chk = dbc.GetSQLQuery(strsql, Session("dbName"))

        If dt_chk.Rows.Count = 0 Then
            strsql = "Insert Into exchl (" _
                & " transno, " _
                & " brcode, " _
                & " usercd, " _
                & " serno, " _
                & " itemcd, " _
                & " itemnm, " _
                & " qty, " _
                & " price, " _
                & " discount, " _
                & " linettl, " _
                & " vatamt " _
                & " ) Values ( " _
                & " '', " _
                & " '" & Session("brcode") & "', " _
                & " '" & Session("usercd") & "', " _
                & " '" & MySqlHelper.EscapeString(Trim(txtSerialNo.Text)) & "', " _
                & " '" & MySqlHelper.EscapeString(Trim(txtSerialNo.Text)) & "', " _
                & " '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "', " _
                & " '1', " _
                & " '" & CType(txtPrice.Text, Double) & "', " _
                & " '" & CType(txtDiscount.Text, Double) & "', " _
                & " '" & CType(txtTotal.Text, Double) & "', " _
                & " '" & CType(txtTotal.Text, Double) / 1.12 & "' " _
                & " ) "

        Else
            strsql = "Update exchl set " _
                    & "   discount = '" & CType(txtDiscount.Text, Double) & "', " _
                    & "   linettl = '" & CType(txtTotal.Text, Double) & "', " _
                    & "   vatamt='" & CType(txtTotal.Text, Double) / 1.12 & "' " _
                    & "where transno='' " _
                    & "       and brcode='" & Session("brcode") & "' " _
                    & "       and usercd='" & Session("usercd") & "' " _
                    & "       and itemcd='" & MySqlHelper.EscapeString(Trim(txtSerialNo.Text)) & "' "
        End If

        dbc.RunSQL(strsql, Session("dbName"))


        ' The popup boxes are cleared and the return item is saved to session before the redirect.
        ' LoadData then restores it and rebuilds the grid with the new or updated line.
        txtSerialNo.Text = ""
        txtCode.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = ""
        txtDiscount.Text = ""
        txtTotal.Text = ""

        Session("rtnSerialNo") = Trim(txtRtnSerialNo.Text)
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri())
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("ExchangeListForm.aspx")
    End Sub

    ''' <summary>
    ''' A blank serial is ignored here. In that case the return-item fields keep their current
    ''' values and enabled state.
    ''' </summary>
    Protected Sub txtRtnSerialNo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRtnSerialNo.TextChanged
        If Trim(txtRtnSerialNo.Text) = "" Then
            Return
        End If
        GetRtnItemBySerial(txtRtnSerialNo.Text)
    End Sub

    ''' <summary>
    ''' Finds the returned item by serial, trying sales lines first, most recent sale date first,
    ''' and judging only the first row. The query reads txtRtnSerialNo.Text rather than the
    ''' parameter, so callers pass that box's text. The outcome is saved to session so the redirects
    ''' made by the add and delete handlers keep it.
    ''' </summary>
    Public Sub GetRtnItemBySerial(serialNo As String)
        Dim dt As New DataTable
        Dim dbc As New BasePage
        Dim strsql As String = ""

        ' The flag is reset to False first. Only the stock-only fallback below turns it back on,
        ' so a failed or invoiced lookup leaves the return fields locked after the next redirect.
        Session("isEnableRtnFields") = False
        If Trim(serialNo) = "" Then
            EnableDisableReturnFields(False)
            Return
        End If

        strsql = "Select" _
        & "    ifnull(l.transNo,'') as transNo," _
        & "    ifnull(l.brCode,'') as brCode," _
        & "    ifnull(l.itemcd,'') as itemcd," _
        & "    ifnull(l.itemnm,'') as itemnm," _
        & "    ifnull(l.price,0) as price," _
        & "    ifnull(l.discount,0) as discount," _
        & "    ifnull(l.linettl,0) as linettl," _
        & "    h.transDate as transDate," _
        & "    h.invno, " _
        & "    h.orno," _
        & "    h.paytype," _
        & "    h.saleper," _
        & "    h.custno, " _
        & "    h.custname," _
        & "    h.custadd," _
        & "    h.plan," _
        & "    h.simcard " _
        & "From invl l left Join invh h on l.transNo=h.transNo Where l.itemcd = '" & MySqlHelper.EscapeString(Trim(txtRtnSerialNo.Text)) & "' Order by transDate desc "

        dt = dbc.GetSQLQuery(strsql, Session("dbName"))

        If dt.Rows.Count > 0 Then

            For Each rec As Object In dt.Rows
                ' An invl line with an empty transNo is a draft in the invoice module. Everything
                ' is cleared, the session is reset and the serial box is reopened so another
                ' serial can be entered.
                If Trim(rec("transNo")) = "" Then
                    EnableDisableReturnFields(False)
                    txtRtnCode.Text = ""
                    txtRtnDescription.Text = ""
                    txtRtnPrice.Text = ""
                    txtRtnDiscount.Text = ""
                    txtRtnTotal.Text = ""

                    lblTransDate.Text = ""
                    lblTransNo.Text = ""
                    lblInvNo.Text = ""
                    lblOrNo.Text = ""
                    lblPaymentType.SelectedIndex = -1
                    lblCustCode.Text = ""
                    lblCustName.Text = ""
                    lblPlan.Text = ""
                    lblSimCard.Text = ""

                    Session("rtnSerialNo") = ""
                    InitializeSession()
                    ShowPopupMessage("This item is still in saved as draft in the Invoice and Payment module. Kindly cancel the transaction in the Invoice and Payment module..", "Pending record in Invoice and Payment", PopupMessageType.Message)
                    txtRtnSerialNo.Enabled = True
                Else
                    ' A posted sale supplies the price, discount, total and original sale details.
                    ' These stay read-only, and the serial is locked so the draft keeps this
                    ' return item.
                    EnableDisableReturnFields(False)
                    txtRtnCode.Text = rec("itemcd")
                    txtRtnDescription.Text = rec("itemnm")
                    txtRtnPrice.Text = FormatNumber(CType(rec("price"), Double), 2)
                    txtRtnDiscount.Text = FormatNumber(CType(rec("discount"), Double), 2)
                    txtRtnTotal.Text = FormatNumber(CType(rec("linettl"), Double), 2)

                    lblTransDate.Text = VB.Format(CDate(rec("transdate")), "MM/dd/yyyy")
                    lblTransNo.Text = Trim(rec("transNo"))
                    lblInvNo.Text = Trim(rec("invNo"))
                    lblOrNo.Text = Trim(rec("orNo"))
                    lblPaymentType.SelectedValue = Trim(rec("paytype"))
                    lblCustCode.Text = Trim(rec("custNo"))
                    lblCustName.Text = Trim(rec("custname"))
                    lblPlan.Text = Trim(rec("plan"))
                    lblSimCard.Text = Trim(rec("simcard"))

                    txtRtnSerialNo.Enabled = False

                    Session("rtnSerialNo") = Trim(txtRtnSerialNo.Text)
                    SaveSession()
                End If
                Exit For

            Next
        Else
            ' With no sales line, the serial is looked up in osri stock and its item name. The
            ' amounts come back as zero and the sale details as blanks, to be entered by hand.
            strsql = "Select" _
            & "    '' as transNo," _
            & "    '' as brCode," _
            & "    ifnull(l.itemcode,'') as itemcd," _
            & "    ifnull(h.itmnme,'') as itemnm," _
            & "    0 as price," _
            & "    0 as discount," _
            & "    0 as linettl," _
            & "    '' as transDate," _
            & "    '' as invno, " _
            & "    '' as orno," _
            & "    '' as paytype," _
            & "    '' as saleper," _
            & "    '' as custno, " _
            & "    '' as custname," _
            & "    '' as custadd," _
            & "    '' as plan," _
            & "    '' as simcard " _
            & "From osri l left Join item h on l.itemcode=h.itmcode Where l.itemcode = '" & MySqlHelper.EscapeString(Trim(txtRtnSerialNo.Text)) & "' "

            dt = dbc.GetSQLQuery(strsql, Session("dbName"))
            If dt.Rows.Count > 0 Then
                For Each rec As Object In dt.Rows

                    ' Here the return fields are opened for editing and the flag is stored as
                    ' True, so LoadData reopens them after each redirect. This loop has no Exit
                    ' For, so if several osri rows match, the last row's values remain.
                    EnableDisableReturnFields(True)
                    Session("isEnableRtnFields") = True
                    txtRtnCode.Text = rec("itemcd")
                    txtRtnDescription.Text = rec("itemnm")
                    txtRtnPrice.Text = FormatNumber(CType(rec("price"), Double), 2)
                    txtRtnDiscount.Text = FormatNumber(CType(rec("discount"), Double), 2)
                    txtRtnTotal.Text = FormatNumber(CType(rec("linettl"), Double), 2)

                    lblTransDate.Text = ""
                    lblTransNo.Text = Trim(rec("transNo"))
                    lblInvNo.Text = Trim(rec("invNo"))
                    lblOrNo.Text = Trim(rec("orNo"))
                    lblPaymentType.SelectedIndex = -1
                    lblCustCode.Text = Trim(rec("custNo"))
                    lblCustName.Text = Trim(rec("custname"))
                    lblPlan.Text = Trim(rec("plan"))
                    lblSimCard.Text = Trim(rec("simcard"))

                    txtRtnSerialNo.Enabled = False

                    Session("rtnSerialNo") = Trim(txtRtnSerialNo.Text)
                    SaveSession()
                Next
            Else
                ' The serial was found neither in sales lines nor in stock. The fields are
                ' cleared, the session is reset, the user is told, and the serial box stays
                ' editable.
                EnableDisableReturnFields(False)
                txtRtnCode.Text = ""
                txtRtnDescription.Text = ""
                txtRtnPrice.Text = ""
                txtRtnDiscount.Text = ""
                txtRtnTotal.Text = ""

                lblTransDate.Text = ""
                lblTransNo.Text = ""
                lblInvNo.Text = ""
                lblOrNo.Text = ""
                lblPaymentType.SelectedIndex = -1
                lblCustCode.Text = ""
                lblCustName.Text = ""
                lblPlan.Text = ""
                lblSimCard.Text = ""

                Session("rtnSerialNo") = ""
                InitializeSession()
                ShowPopupMessage("This item has no record", "No record found!", PopupMessageType.Message)
                txtRtnSerialNo.Enabled = True
            End If

        End If

    End Sub
    'Check ( Grid Select Index Changed ) 
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The popup is filled from the selected grid row by fixed cell index: serial, code,
        ' description, price, discount and total. Reordering the grid's columns changes what lands
        ' in each box. The amounts arrive in their formatted text form.
        txtSerialNo.Text = gvList.SelectedRow.Cells(1).Text
        txtCode.Text = gvList.SelectedRow.Cells(2).Text
        txtDescription.Text = gvList.SelectedRow.Cells(3).Text
        txtPrice.Text = gvList.SelectedRow.Cells(5).Text
        txtDiscount.Text = gvList.SelectedRow.Cells(6).Text
        txtTotal.Text = gvList.SelectedRow.Cells(7).Text

        ModalPopupExtender1.Show()
    End Sub

    ''' <summary>
    ''' The delete link's CommandArgument carries the line's serial. The match uses the current
    ''' transno, which is empty while drafting, together with the user. Concatenating with "" turns
    ''' a missing session value into an empty string. A redirect follows, as in the add handlers.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim strsql As String = ""
        Dim dbc As New BasePage

        Dim serno As String = TryCast(sender, LinkButton).CommandArgument
        strsql = "Delete From exchl" _
        & " Where itemcd='" & MySqlHelper.EscapeString(Trim(serno)) & "' " _
                & "      and transno='" & MySqlHelper.EscapeString("" & Session("transNo")) & "'" _
                & "      and usercd = '" & Session("usercd") & "'"

        dbc.RunSQL(strsql, Session("dbName"))

        Session("rtnSerialNo") = Trim(txtRtnSerialNo.Text)
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri())
    End Sub

    ''' <summary>
    ''' Payments are matched by payment type, so every draft payment of that type for this branch
    ''' and user is removed at once. For example, two separate cash payments disappear together.
    ''' </summary>
    Protected Sub DeletePayRecord(sender As Object, e As EventArgs)
        Dim strsql As String = ""
        Dim dbc As New BasePage

        Dim paytype As String = TryCast(sender, LinkButton).CommandArgument
        strsql = "Delete From einpay1" _
        & " Where paytype='" & MySqlHelper.EscapeString(Trim(paytype)) & "' " _
                & "      and brcode='" & Session("brcode") & "' " _
                & "      and usercd='" & Session("usercd") & "' " _
                & "      and transno='" & MySqlHelper.EscapeString("" & Session("transNo")) & "'"

        dbc.RunSQL(strsql, Session("dbName"))

        Session("rtnSerialNo") = Trim(txtRtnSerialNo.Text)
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri())
    End Sub
    ''' <summary>
    ''' Blanks every return-item session key and the edit flag. Session("rtnSerialNo") is left
    ''' alone, so callers that need it cleared set it separately beforehand.
    ''' </summary>
    Public Sub InitializeSession()
        Session("rtnCode") = ""
        Session("rtnDescription") = ""
        Session("rtnPrice") = ""
        Session("rtnDiscount") = ""
        Session("rtnTotal") = ""

        Session("rtntransdate") = ""
        Session("rtntransNo") = ""
        Session("rtninvNo") = ""
        Session("rtnorNo") = ""
        Session("rtnpaymentType") = ""
        Session("rtncustCode") = ""
        Session("rtncustName") = ""
        Session("rtncustPlan") = ""
        Session("rtncustSimcard") = ""
        Session("isEnableRtnFields") = ""
    End Sub
    ''' <summary>
    ''' Copies the session keys written by SaveSession or SaveSessionWeb back into the return-item
    ''' boxes and labels. The payment type is restored by value, so the list must already hold that
    ''' code.
    ''' </summary>
    Public Sub GetSession()
        txtRtnCode.Text = Session("rtnCode")
        txtRtnDescription.Text = Session("rtnDescription")
        txtRtnPrice.Text = Session("rtnPrice")
        txtRtnDiscount.Text = Session("rtnDiscount")
        txtRtnTotal.Text = Session("rtnTotal")

        lblTransDate.Text = Session("rtntransdate")
        lblTransNo.Text = Session("rtntransNo")
        lblInvNo.Text = Session("rtninvNo")
        lblOrNo.Text = Session("rtnorNo")
        lblPaymentType.SelectedValue = Session("rtnpaymentType")
        lblCustCode.Text = Session("rtncustCode")
        lblCustName.Text = Session("rtncustName")
        lblPlan.Text = Session("rtncustPlan")
        lblSimCard.Text = Session("rtncustSimcard")

    End Sub

    ''' <summary>
    ''' Stores the current return-item boxes and labels in session under the keys GetSession reads.
    ''' Text values are trimmed, while the payment type is stored as its selected value.
    ''' </summary>
    Public Sub SaveSession()
        Session("rtnCode") = Trim(txtRtnCode.Text)
        Session("rtnDescription") = Trim(txtRtnDescription.Text)
        Session("rtnPrice") = Trim(txtRtnPrice.Text)
        Session("rtnDiscount") = Trim(txtRtnDiscount.Text)
        Session("rtnTotal") = Trim(txtRtnTotal.Text)

        Session("rtntransdate") = Trim(lblTransDate.Text)
        Session("rtntransNo") = Trim(lblTransNo.Text)
        Session("rtninvNo") = Trim(lblInvNo.Text)
        Session("rtnorNo") = Trim(lblOrNo.Text)
        Session("rtnpaymentType") = lblPaymentType.SelectedValue
        Session("rtncustCode") = Trim(lblCustCode.Text)
        Session("rtncustName") = Trim(lblCustName.Text)
        Session("rtncustPlan") = Trim(lblPlan.Text)
        Session("rtncustSimcard") = Trim(lblSimCard.Text)
    End Sub
    ''' <summary>
    ''' A shared page method with session access enabled, so client script can store return-item
    ''' values without a full postback. It writes the same keys as SaveSession but not the serial or
    ''' the edit flag, and returns the fixed text "Saved".
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Shared Function SaveSessionWeb(txtRtnCode As String _
                                      , txtRtnDescription As String _
                                      , txtRtnPrice As String _
                                      , txtRtnDiscount As String _
                                      , txtRtnTotal As String _
                                      , lblTransDate As String _
                                      , lblTransNo As String _
                                      , lblInvNo As String _
                                      , lblOrNo As String _
                                      , lblPaymentType As String _
                                      , lblCustCode As String _
                                      , lblCustName As String _
                                      , lblPlan As String _
                                      , lblSimCard As String) As String

        HttpContext.Current.Session("rtnCode") = Trim(txtRtnCode)
        HttpContext.Current.Session("rtnDescription") = Trim(txtRtnDescription)
        HttpContext.Current.Session("rtnPrice") = Trim(txtRtnPrice)
        HttpContext.Current.Session("rtnDiscount") = Trim(txtRtnDiscount)
        HttpContext.Current.Session("rtnTotal") = Trim(txtRtnTotal)

        HttpContext.Current.Session("rtntransdate") = Trim(lblTransDate)
        HttpContext.Current.Session("rtntransNo") = Trim(lblTransNo)
        HttpContext.Current.Session("rtninvNo") = Trim(lblInvNo)
        HttpContext.Current.Session("rtnorNo") = Trim(lblOrNo)
        HttpContext.Current.Session("rtnpaymentType") = lblPaymentType
        HttpContext.Current.Session("rtncustCode") = Trim(lblCustCode)
        HttpContext.Current.Session("rtncustName") = Trim(lblCustName)
        HttpContext.Current.Session("rtncustPlan") = Trim(lblPlan)
        HttpContext.Current.Session("rtncustSimcard") = Trim(lblSimCard)

        Return "Saved"
    End Function

    ''' <summary>
    ''' ShowPopupMessage distinguishes only ValidatePopUp; the other members all take its btnOk
    ''' branch. Error is bracketed because it is a reserved word in Visual Basic.
    ''' </summary>
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum
End Class
