Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports MySql
Imports MySql.Data
Imports System.Web
Imports System.Web.Services

Partial Public Class InvoicePaymentForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Chooses how ShowPopupMessage sets up the message popup. Only ValidatePopUp differs: it
    ''' switches the OK control to btnOk2, while Error, Message, Warning and Success all share
    ''' btnOk.
    ''' </summary>
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum
    ''' <summary>
    ''' Formats a quantity with the format string held in Session("Q_FormatQty"). Text that
    ''' IsNumeric rejects yields an empty string, so CDbl is never reached for it.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue

    End Function

    ''' <summary>
    ''' Formats a price with the format string kept in Session("Q_FormatPrice") and returns the
    ''' formatted text, or an empty string when the check fails.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Follows the same pattern as DisplayPrice, using the percent format string kept in
    ''' Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Escapes user-typed text through MySqlHelper.EscapeString before the handlers below splice it
    ''' between single quotes in their SQL.
    ''' </summary>
    Private Function EscapeText(ByVal mValue As String) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(mValue)
    End Function

    ''' <summary>
    ''' Runs on every request, postbacks included, so the master page header and the login check are
    ''' applied before Page_Load runs.
    ''' </summary>
    Private Sub InvoicePayment_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Cash Sales")
    End Sub

    ''' <summary>
    ''' A blank title shows the change-password and logout links and hides the main menu link. Any
    ''' other title does the reverse, including the "Cash Sales" title passed by the Init handler.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a user code the visitor is sent to the login page. Response.Redirect ends the
        ' response there, so the label code below is not reached.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' FindControl returns the master page's label. The New Label is replaced at once and only
        ' serves as a declaration.
        Dim lbl As New Label
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")

        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle

        Dim lnk As New LinkButton
        If mTitle = "" Then
            lnk = Page.Master.FindControl("MainMenuLink")
            lnk.Visible = False
            lnk = Page.Master.FindControl("ChangePasswordLink")
            lnk.Visible = True
            lnk = Page.Master.FindControl("LogoutLink")
            lnk.Visible = True
        Else
            lnk = Page.Master.FindControl("MainMenuLink")
            lnk.Visible = True
            lnk = Page.Master.FindControl("ChangePasswordLink")
            lnk.Visible = False
            lnk = Page.Master.FindControl("LogoutLink")
            lnk.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Lookups and data load only on the first GET; postbacks rely on view state. The dropdowns are
    ''' filled before LoadData because GetSession and ViewData set SelectedValue on them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulatePayType()
            PopulateSalesPerson()
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Session("transNo") picks the mode. Empty means an unposted draft, whose lines and payments
    ''' live in invl and inpay1 with an empty transno and are scoped to this branch and user.
    ''' Otherwise the posted transaction with that number is shown read-only.
    ''' </summary>
    Public Sub LoadData()
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            ' These numbers are generated for display. btnPost_Click checks the transaction number
            ' again and regenerates it if another post has taken it in the meantime.
            txtTransNo.Text = GenerateNewTransNo()
            txtCustomerCode.Text = GenerateNewCustomerNo()
            lblStatus.Text = "New"
            ' Restores the header fields that SaveSession stored before the redirect that follows
            ' adding or deleting an item or payment, so the user's typing survives the reload.
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False

        Else
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            lblStatus.Text = "Posted"
            ' Clears the saved draft header values, so a later new draft does not start out filled
            ' with another draft's leftovers.
            InitializeSession()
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
        ' Items must load before payments, because PopulatePayments computes the change from
        ' txtAmountdue, which PopulateItems sets.
        PopulateItems()
        PopulatePayments()
    End Sub

    ''' <summary>
    ''' Takes the highest number found in the last six characters of this branch's transNo values
    ''' and adds one. Example: with brcode "01" and a top value "IP-01-000041", the cast gives 41
    ''' and the result is "IP-01-000042". With no rows, ifnull yields 0 and the result is
    ''' "IP-01-000001".
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim mSQL As String = ""
        Dim mNo As Long = 0
        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" &
               " FROM invh where brcode='" & Session("brcode") & "'"
        dt = obj.GetSQLQuery(mSQL, Session("dbName"))

        ' The aggregate query returns a single row; the loop only reads it and stops.
        For Each dRow As Object In dt.Rows
            mNo = dRow("MaxTrans")
            Exit For
        Next

        ' PadLeft fills the counter to six digits with leading zeros, so 42 becomes "000042".
        Return "IP-" & Session("brcode") & "-" & (mNo + 1).ToString.PadLeft(6, "0")

    End Function

    ''' <summary>
    ''' Uses the same scheme as GenerateNewTransNo over the custno column of invh, with the prefix
    ''' "CU-". The next code therefore follows the highest customer code already stored in a header
    ''' for this branch; for example, a top value of "CU-01-000007" gives "CU-01-000008".
    ''' </summary>
    Public Function GenerateNewCustomerNo() As String
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim mSQL As String = ""
        Dim mNo As Long = 0
        mSQL = "SELECT  ifnull(max(cast(right(custno,6) as unsigned)),0) as MaxCust" &
               " FROM invh where brcode='" & Session("brcode") & "'"
        dt = obj.GetSQLQuery(mSQL, Session("dbName"))

        For Each dRow As Object In dt.Rows
            mNo = dRow("MaxCust")
            Exit For
        Next

        Return "CU-" & Session("brcode") & "-" & (mNo + 1).ToString.PadLeft(6, "0")

    End Function

    ''' <summary>
    ''' Binds the line items of either the current user's draft or the posted transaction. It then
    ''' totals their linettl values and derives the VAT breakdown shown under the grid.
    ''' </summary>
    Public Sub PopulateItems()
        Dim tbl As New DataTable
        Dim obj As New BasePage
        Dim mSQL As String = ""
        If Session("transNo") = "" Then
            mSQL = "select transno," &
                   "        brcode," &
                   "        serno," &
                   "        itemcd," &
                   "        itemnm," &
                   "        qty," &
                   "        format(price,2) as price," &
                   "        format(discount,2) as discount," &
                   "        format(linettl,2) as linettl " &
                    "From invl where transno='' " &
                   "        and brcode='" & Session("brcode") & "'" &
                   "       and usercd = '" & Session("usercd") & "'"
        Else
            mSQL = "select transno," &
                   "        brcode," &
                   "        serno," &
                   "        itemcd," &
                   "        itemnm," &
                   "        qty," &
                   "        format(price,2) as price," &
                   "        format(discount,2) as discount," &
                   "        format(linettl,2) as linettl " &
                   "From invl where transno='" & Session("transNo") & "' "
        End If

        tbl = obj.GetSQLQuery(mSQL, Session("dbName"))
        gvList.DataSource = tbl
        gvList.DataBind()
        lblVatable.Text = 0
        lblVat.Text = 0
        lblTotalDue.Text = 0
        ' Once a line exists, the header payment type is locked. It is unlocked again only when
        ' the item list is empty.
        If tbl.Rows.Count > 0 Then
            cboPaymentType.Enabled = False
            For Each dRow As Object In tbl.Rows
                ' The label text serves as the running total: each row's formatted linettl is
                ' converted back with CDbl and added to it.
                lblTotalDue.Text = CDbl(lblTotalDue.Text) + CDbl(dRow("linettl"))
            Next
        Else
            cboPaymentType.Enabled = True
        End If

        ' Treats the total as VAT-inclusive at 12 percent. Example: a total of 1,120.00 gives
        ' vatable 1,000.00 and VAT 120.00. Rounding the vatable part first and subtracting it
        ' makes the two labels add back exactly to the total.
        lblVatable.Text = FormatNumber(CDbl(lblTotalDue.Text) / 1.12, 2)
        lblVat.Text = FormatNumber(CDbl(lblTotalDue.Text) - CDbl(lblVatable.Text), 2)
        lblTotalDue.Text = FormatNumber(lblTotalDue.Text, 2)
        ' The amount due mirrors the formatted total. PopulatePayments and the posting insert both
        ' read it back from this textbox.
        txtAmountdue.Text = FormatNumber(lblTotalDue.Text, 2)

        ' Grid columns 7 and 8 and the add-item link appear only for a draft. The add-payment link
        ' also needs at least one item to exist.
        If Session("transNo") = "" Then
            gvList.Columns(7).Visible = True
            gvList.Columns(8).Visible = True
            AddItemLink.Visible = True
            If tbl.Rows.Count = 0 Then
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
    ''' Binds the payment rows for the draft or the posted transaction, then recomputes amount paid,
    ''' amount received and change from them.
    ''' </summary>
    Public Sub PopulatePayments()
        Dim tbl As New DataTable
        Dim obj As New BasePage
        Dim mSQL As String = ""
        If Session("transNo") = "" Then
            mSQL = "select transno," &
                   "        payno," &
                   "        paytype," &
                   "        format(payamnt,2) as payamnt," &
                   "        transcode," &
                   "        isbank " &
                    "From inpay1 where transno='' " &
                   "        and brcode='" & Session("brcode") & "'" &
                   "       and usercd = '" & Session("usercd") & "'"
        Else
            mSQL = "select transno," &
                   "        payno," &
                   "        paytype," &
                   "        format(payamnt,2) as payamnt," &
                   "        transcode," &
                   "        isbank " &
                   "From inpay1 where transno='" & Session("transNo") & "' "
        End If

        tbl = obj.GetSQLQuery(mSQL, Session("dbName"))
        gridPaylist.DataSource = tbl
        gridPaylist.DataBind()

        txtAmountPaid.Text = "0"
        txtAmountReceived.Text = "0"
        If tbl.Rows.Count > 0 Then
            ' Both textboxes accumulate the same sum, so amount paid and amount received are equal
            ' after this loop.
            For Each dRow As Object In tbl.Rows
                txtAmountPaid.Text = CDbl(txtAmountPaid.Text) + CDbl(dRow("payamnt"))
                txtAmountReceived.Text = CDbl(txtAmountReceived.Text) + CDbl(dRow("payamnt"))
            Next
        End If

        ' Change is received minus due, and it goes negative when payments fall short. Example:
        ' due 1,120.00 with payments of 1,000.00 and 200.00 gives received 1,200.00 and change
        ' 80.00; with only the 1,000.00 payment, change is -120.00.
        txtChange.Text = FormatNumber(CDbl(txtAmountReceived.Text) - CDbl(txtAmountdue.Text), 2)
        txtAmountdue.Text = FormatNumber(CDbl(txtAmountdue.Text), 2)
        txtAmountReceived.Text = FormatNumber(CDbl(txtAmountReceived.Text), 2)

        ' Column 5 of the payment grid is shown only while the transaction is a draft.
        If Session("transNo") = "" Then
            gridPaylist.Columns(5).Visible = True
        Else
            gridPaylist.Columns(5).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Resets the header inputs, and SelectedIndex -1 clears the dropdown selections. Line and
    ''' payment rows stored in the database are left untouched.
    ''' </summary>
    Public Sub ClearFields()
        txtTransNo.Text = ""
        txtInvoiceNo.Text = ""
        txtOrNo.Text = ""
        txtTransDate.Text = ""

        cboPaymentType.SelectedIndex = -1
        cboSalesPerson.SelectedIndex = -1

        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        txtCustomerAddress.Text = ""
        txtCustomerPlan.Text = ""
        txtCustomerSimcard.Text = ""
        txtCustomerEmail.Text = ""
        txtDiscountApprovedBy.Text = ""
    End Sub

    ''' <summary>
    ''' The transaction number, date and customer code stay disabled in both modes, because the page
    ''' generates them rather than the user typing them.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTransNo.Enabled = False
        txtInvoiceNo.Enabled = mEnable
        txtOrNo.Enabled = mEnable
        txtTransDate.Enabled = False

        cboPaymentType.Enabled = mEnable
        cboSalesPerson.Enabled = mEnable

        txtCustomerCode.Enabled = False
        txtCustomerName.Enabled = mEnable
        txtCustomerAddress.Enabled = mEnable
        txtCustomerPlan.Enabled = mEnable
        txtCustomerSimcard.Enabled = mEnable
        txtCustomerEmail.Enabled = mEnable
        txtDiscountApprovedBy.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Reads the header and totals for the number in txtTransNo, so that box must already hold the
    ''' transaction number when this is called.
    ''' </summary>
    Public Sub ViewData()
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim dt2 As New DataTable
        Dim mSQL As String = ""
        mSQL = "select brcode," &
               "        brcust," &
               "        status," &
               "        invno, " &
               "        orno," &
               "        transDate," &
               "        paytype," &
               "        saleper," &
               "        custno, " &
               "        custname," &
               "        custadd," &
               "        ifnull(custEmail,'') as custEmail," &
               "        plan," &
               "        simcard," &
               "        remarks," &
               "        docttl," &
               "        ifnull(discountApprovedBy,'') as discountApprovedBy " &
               "From invh Where transNo='" & Trim(txtTransNo.Text) & "'"

        dt = obj.GetSQLQuery(mSQL, Session("dbName"))

        ' Only the first header row is used. If none matches, the fields keep whatever values they
        ' already had.
        For Each dRow As Object In dt.Rows
            txtInvoiceNo.Text = dRow("invno")
            txtOrNo.Text = dRow("orno")
            txtTransDate.Text = Format(CDate(dRow("transDate")), "MM/dd/yyyy")
            cboPaymentType.SelectedValue = dRow("paytype")
            cboSalesPerson.SelectedValue = dRow("saleper")

            txtCustomerCode.Text = dRow("custno")
            txtCustomerName.Text = dRow("custname")
            txtCustomerAddress.Text = dRow("custadd")
            txtCustomerPlan.Text = dRow("plan")
            txtCustomerSimcard.Text = dRow("simcard")
            txtCustomerEmail.Text = dRow("custEmail")
            txtRemarks.Text = dRow("remarks")
            txtDiscountApprovedBy.Text = dRow("discountApprovedBy")
            Exit For
        Next

        ' Reads the totals row that posting writes to inpay2; only the received amount and the
        ' change are shown from it.
        mSQL = "select docdisc," &
               "        amntdue," &
               "        amntrec," &
               "        amntchange, " &
               "        amntpaid " &
               "From inpay2 Where transNo='" & Trim(txtTransNo.Text) & "'"

        dt2 = obj.GetSQLQuery(mSQL, Session("dbName"))

        For Each dRow As Object In dt2.Rows
            txtAmountReceived.Text = FormatNumber(CDbl(dRow("amntrec")), 2)
            txtChange.Text = FormatNumber(CDbl(dRow("amntchange")), 2)
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Both the header dropdown and the payment popup dropdown get the same list: payment types
    ''' whose hold flag is '0', sorted by name, with the code as each item's value.
    ''' </summary>
    Public Sub PopulatePayType()
        Dim obj As New BasePage
        Dim tbl As New DataTable
        Dim mSQL As String = ""

        mSQL = "select paycd, paynm from paytype where hold='0' Order by paynm "
        tbl = obj.GetSQLQuery(mSQL, Session("dbName"))
        cboPaymentType.Items.Clear()
        cboDivPaymentType.Items.Clear()
        For Each dRow As Object In tbl.Rows
            cboPaymentType.Items.Add(New ListItem(dRow("paynm"), dRow("paycd")))
            cboDivPaymentType.Items.Add(New ListItem(dRow("paynm"), dRow("paycd")))
        Next

    End Sub

    ''' <summary>
    ''' Fills the salesperson dropdown with employees whose inactive flag is 0, sorted by name, with
    ''' the employee code as each item's value.
    ''' </summary>
    Public Sub PopulateSalesPerson()
        Dim tbl As New DataTable
        Dim obj As New BasePage
        Dim mSQL As String = ""

        mSQL = "select sempcd,  sempnm from salesemp where inactive=0 Order by sempnm "

        tbl = obj.GetSQLQuery(mSQL, Session("dbName"))
        cboSalesPerson.Items.Clear()
        For Each dRow As Object In tbl.Rows
            cboSalesPerson.Items.Add(New ListItem(dRow("sempnm"), dRow("sempcd")))
        Next

    End Sub

    ''' <summary>
    ''' Discards the draft by deleting this user's unposted lines and payments in the branch. It
    ''' then clears the saved header values and returns to the list page.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Dim mSQL As String = ""
        Dim mExec As New BasePage

        mSQL = "Delete from invl Where transNo=''" &
               "    and brCode = '" & Session("brcode") & "'" &
                "   and usercd = '" & Session("usercd") & "'"
        mExec.RunSQL(mSQL, Session("dbName"))

        mSQL = "Delete from inpay1 Where transNo=''" &
               "    and brCode = '" & Session("brcode") & "'" &
                "   and usercd = '" & Session("usercd") & "'"
        mExec.RunSQL(mSQL, Session("dbName"))

        InitializeSession()
        Session("transNo") = ""
        Response.Redirect("InvoicePaymentListForm.aspx")
    End Sub

    ''' <summary>
    ''' Recomputes the line total as price minus discount. Example: a price of 1,500.00 and a
    ''' discount of 200 give a total of 1,300.00, and the discount is shown as 200.00. Show is
    ''' called so the item popup stays open after the postback.
    ''' </summary>
    Protected Sub txtDiscount_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtDiscount.TextChanged
        If IsNumeric(txtDiscount.Text) Then
            txtTotal.Text = FormatNumber(CDbl(txtPrice.Text) - CDbl(txtDiscount.Text), 2)
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        End If
        ModalPopupExtender1.Show()
    End Sub

    ''' <summary>
    ''' The entered serial number serves as both serno and itemcd. If a draft line with that code
    ''' already exists for this user and branch, its discount and totals are updated; otherwise a
    ''' new line with quantity 1 is inserted.
    ''' </summary>
    Protected Sub btnAddItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddItem.Click
        Dim mSQL As String = ""
        Dim exist As New DataTable
        Dim obj As New BasePage

        mSQL = "Select * from invl where transno=''" &
               "        and brcode='" & Session("brcode") & "' " &
               "       and itemcd='" & EscapeText(Trim(txtSerialNo.Text)) & "' " &
               "       and usercd = '" & Session("usercd") & "'"
        exist = obj.GetSQLQuery(mSQL, Session("dbName"))

        If exist.Rows.Count = 0 Then
            ' vatamt receives the line total divided by 1.12, so a total of 560.00 stores 500.00.
            mSQL = "Insert Into invl (" &
                   " transno, " &
                   " brcode, " &
                   " usercd, " &
                   " serno, " &
                   " itemcd, " &
                   " itemnm, " &
                   " qty, " &
                   " price, " &
                   " discount, " &
                   " linettl, " &
                   " vatamt " &
                   " ) Values ( " &
                   " '', " &
                   " '" & Session("brcode") & "', " &
                   " '" & Session("usercd") & "', " &
                   " '" & EscapeText(Trim(txtSerialNo.Text)) & "', " &
                   " '" & EscapeText(Trim(txtSerialNo.Text)) & "', " &
                   " '" & EscapeText(Trim(txtDescription.Text)) & "', " &
                   " '1', " &
                   " '" & CDbl(txtPrice.Text) & "', " &
                   " '" & CDbl(txtDiscount.Text) & "', " &
                   " '" & CDbl(txtTotal.Text) & "', " &
                   " '" & CDbl(txtTotal.Text) / 1.12 & "' " &
                   " ) "
        Else
            mSQL = "Update invl set   " &
                   " discount = '" & CDbl(txtDiscount.Text) & "', " &
                   " linettl = '" & CDbl(txtTotal.Text) & "', " &
                   " vatamt='" & CDbl(txtTotal.Text) / 1.12 & "'" &
                   "  where transno=''" &
                   "        and brcode='" & Session("brcode") & "' " &
                   "       and itemcd='" & EscapeText(Trim(txtSerialNo.Text)) & "' " &
                   "       and usercd = '" & Session("usercd") & "'"

        End If
        ' After the write, the popup inputs are cleared and the header is stored in session. The
        ' redirect that follows issues a fresh GET, in which Page_Load reloads everything and
        ' GetSession restores the header.
        obj.RunSQL(mSQL, Session("dbName"))
        txtSerialNo.Text = ""
        txtCode.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = ""
        txtDiscount.Text = ""
        txtTotal.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Posting requires an invoice number, at least one line and at least one payment for the
    ''' current draft or transaction. The first missing requirement shows a popup and returns False.
    ''' </summary>
    Public Function ValidateFields() As Boolean

        If Trim(txtInvoiceNo.Text) = "" Then
            ShowPopupMessage("Please enter a invoice no.", "No invoice number!", PopupMessageType.Message)
            txtCode.Focus()
            Return False
        End If

        Dim tbl As New DataTable
        Dim obj As New BasePage
        Dim dt2 As New DataTable
        Dim mSQL As String = ""
        If Session("transNo") = "" Then
            mSQL = "select * From invl where transno=''" &
                   "        and brcode='" & Session("brcode") & "'" &
                    "       and usercd = '" & Session("usercd") & "'"
        Else
            mSQL = "select * From invl where transno='" & Session("transNo") & "' "
        End If

        tbl = obj.GetSQLQuery(mSQL, Session("dbName"))
        If tbl.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item", PopupMessageType.Message)
            Return False
        End If

        If Session("transNo") = "" Then
            mSQL = "select * From inpay1 where transno=''" &
                   "        and brcode='" & Session("brcode") & "'" &
                    "       and usercd = '" & Session("usercd") & "'"
        Else
            mSQL = "select * From inpay1 where transno='" & Session("transNo") & "' "
        End If

        dt2 = obj.GetSQLQuery(mSQL, Session("dbName"))
        If dt2.Rows.Count = 0 Then
            ShowPopupMessage("Please add payment first before posting.", "No payment", PopupMessageType.Message)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Posts the draft. It picks a free transaction number, then writes the header, the totals, the
    ''' stock card entries and the serial status, and stamps the draft rows with the number, all
    ''' inside one database transaction.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPost.Click
        If ValidateFields() Then
            Dim mSQL As String = ""
            Dim obj As New BasePage
            Dim exist As New DataTable
            Dim mExists As Boolean = True

            ' If another post has already used the displayed number, a new one is generated and
            ' checked again. The loop ends once a free number is found and the posting branch has
            ' run.
            While mExists = True
                mSQL = "Select * From invh where transNo = '" & Trim(txtTransNo.Text) & "'"

                exist = obj.GetSQLQuery(mSQL, Session("dbName"))
                If exist.Rows.Count > 0 Then
                    mExists = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    mExists = False

                    Dim MyConnection As New MySql.Data.MySqlClient.MySqlConnection
                    Dim mytrans As MySql.Data.MySqlClient.MySqlTransaction
                    Dim MyCommand As New MySql.Data.MySqlClient.MySqlCommand
                    Dim MyDataAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                    Dim MyData As New DataSet

                    MyConnection = obj.GetConnection(Session("dbName"))
                    MyConnection.Open()
                    ' Every statement below runs through this transaction, so a failure at any
                    ' step rolls back the header, totals, stock card entries and draft updates
                    ' together.
                    mytrans = MyConnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    With MyCommand
                        .Connection = MyConnection
                        .Transaction = mytrans
                    End With
                    Try
                        mSQL = "Insert Into invh (" &
                                 " transno, " &
                                 " brcode, " &
                                " brcust, " &
                                 " status, " &
                                " invno, " &
                                " orno, " &
                                " transDate, " &
                                " paytype, " &
                                " saleper, " &
                                " custno, " &
                                " custname, " &
                                " custadd, " &
                                " plan, " &
                                " simcard, " &
                                " custEmail, " &
                                " remarks, " &
                                " docttl, " &
                                " discountApprovedBy " &
                                " ) Values ( " &
                                " '" & Trim(txtTransNo.Text) & "', " &
                                " '" & Session("brcode") & "', " &
                                " '" & Session("brcode") & "', " &
                                " 'Posted', " &
                                " '" & EscapeText(Trim(txtInvoiceNo.Text)) & "', " &
                                " '" & EscapeText(Trim(txtOrNo.Text)) & "', " &
                                " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                " '" & cboPaymentType.SelectedValue & "', " &
                                " '" & cboSalesPerson.SelectedValue & "', " &
                                " '" & EscapeText(Trim(txtCustomerCode.Text)) & "', " &
                                " '" & EscapeText(Trim(txtCustomerName.Text)) & "', " &
                                " '" & EscapeText(Trim(txtCustomerAddress.Text)) & "', " &
                                " '" & EscapeText(Trim(txtCustomerPlan.Text)) & "', " &
                                " '" & EscapeText(Trim(txtCustomerSimcard.Text)) & "', " &
                                " '" & EscapeText(Trim(txtCustomerEmail.Text)) & "', " &
                                " '" & EscapeText(Trim(txtRemarks.Text)) & "', " &
                                " '" & CDbl(lblTotalDue.Text) & "', " &
                                " '" & EscapeText(Trim(txtDiscountApprovedBy.Text)) & "' " &
                                " ) "

                        'Execute query.
                        With MyCommand
                            .CommandText = mSQL
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With

                        ' docdisc is always written as 0. The other amounts come from the
                        ' textboxes that PopulateItems and PopulatePayments filled.
                        mSQL = "Insert Into inpay2 (" &
                                " transno, " &
                                " docdisc, " &
                                " amntdue, " &
                                " amntrec, " &
                                " amntchange, " &
                                " amntpaid " &
                                " ) Values ( " &
                                " '" & Trim(txtTransNo.Text) & "', " &
                                " '" & 0 & "', " &
                                " '" & CDbl(txtAmountdue.Text) & "', " &
                                " '" & CDbl(txtAmountReceived.Text) & "', " &
                                " '" & CDbl(txtChange.Text) & "', " &
                                " '" & CDbl(txtAmountPaid.Text) & "' " &
                                " ) "

                        'Execute query.
                        With MyCommand
                            .CommandText = mSQL
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With

                        Dim myData2 As New DataTable
                        ' Reads the draft lines together with the status of their matching osri
                        ' record. Items without such a record get status 0 through the left join
                        ' and ifnull.
                        mSQL = " Select ifnull(o.status,0) as stat, " &
                               "        o.serialNo, " &
                               "        t.itemcd as itemcode " &
                               " From invl t " & 'TABLE FROM
                               " Left Join osri o on t.itemcd=o.itemcode " & 'JOIN
                               " where t.transno='' " &
                               "       and t.brcode='" & Session("brcode") & "'" &
                               "       and t.usercd='" & Session("usercd") & "'" 'CRITERIA
                        With MyCommand
                            .CommandText = mSQL
                            .CommandTimeout = 360
                        End With
                        MyDataAdapter = New MySql.Data.MySqlClient.MySqlDataAdapter(MyCommand)
                        'compose ds
                        MyDataAdapter.Fill(MyData)
                        myData2 = MyData.Tables(0)
                        For Each dRow As Object In myData2.Rows
                            ' A status of 1 writes a stock card entry with stat 'IPX'; any other
                            ' status writes 'IP'. In both cases the item code fills both serialNo
                            ' and itemCode.
                            If dRow("stat") = 1 Then
                                mSQL = "Insert into stockcard (" &
                                            " transno, " &
                                            " brcode, " &
                                            " stat, " &
                                            " serialNo, " &
                                            " itemCode, " &
                                            " usercd, " &
                                            " dateAdded " &
                                            " )" &
                                            " Values (" &
                                            " '" & Trim(txtTransNo.Text) & "', " &
                                            " '" & Session("brcode") & "', " &
                                            " 'IPX', " &
                                            " '" & EscapeText(dRow("itemcode")) & "', " &
                                            " '" & EscapeText(dRow("itemcode")) & "', " &
                                            " '" & Session("usercd") & "', " &
                                            " now() " &
                                            " ) "
                                'Execute query.
                                With MyCommand
                                    .CommandText = mSQL
                                    .CommandType = CommandType.Text
                                    .ExecuteNonQuery()
                                End With
                            Else

                                mSQL = "Insert into stockcard (" &
                                           " transno, " &
                                           " brcode, " &
                                           " stat, " &
                                           " serialNo, " &
                                           " itemCode, " &
                                           " usercd, " &
                                           " dateAdded " &
                                           " )" &
                                           " Values (" &
                                           " '" & Trim(txtTransNo.Text) & "', " &
                                           " '" & Session("brcode") & "', " &
                                           " 'IP', " &
                                           " '" & EscapeText(dRow("itemcode")) & "', " &
                                           " '" & EscapeText(dRow("itemcode")) & "', " &
                                           " '" & Session("usercd") & "', " &
                                           " now() " &
                                           " ) "
                                'Execute query.
                                With MyCommand
                                    .CommandText = mSQL
                                    .CommandType = CommandType.Text
                                    .ExecuteNonQuery()
                                End With
                            End If
                            ' The item's osri record is then set to status 1, so the same item
                            ' code takes the 'IPX' branch in any later posting.
                            mSQL = "Update osri set   " &
                                   " status='1' where itemcode = '" & EscapeText(dRow("itemcode")) & "'"
                            With MyCommand
                                .CommandText = mSQL
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With
                        Next

                        ' Stamping the draft lines and payments with the new number comes last,
                        ' because the stock query above selects its lines by an empty transno.
                        mSQL = "Update invl set   " &
                               " transno='" & Trim(txtTransNo.Text) & "' " &
                               "  where transno=''" &
                               "        and brcode='" & Session("brcode") & "'" &
                                "       and usercd = '" & Session("usercd") & "'"
                        'Execute query.
                        With MyCommand
                            .CommandText = mSQL
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With

                        mSQL = "Update inpay1 set   " &
                               " transno='" & Trim(txtTransNo.Text) & "' " &
                               "  where transno=''" &
                               "        and brcode='" & Session("brcode") & "'" &
                                "       and usercd = '" & Session("usercd") & "'"
                        'Execute query.
                        With MyCommand
                            .CommandText = mSQL
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With


                        ' The commit happens only after every step has succeeded, and the
                        ' connection is closed on both the success and the error path.
                        mytrans.Commit()
                        MyDataAdapter.Dispose()
                        MyCommand.Dispose()
                        MyConnection.Close()
                    Catch ex As Exception
                        ' On any error everything is rolled back, the message is shown and the
                        ' handler returns. The draft rows and the displayed number stay as they
                        ' were.
                        mytrans.Rollback()
                        MyDataAdapter.Dispose()
                        MyCommand.Dispose()
                        MyConnection.Close()
                        ShowPopupMessage("Unable to post the transaction. " & ex.Message, "Error!", PopupMessageType.Error)
                        Exit Sub
                    End Try
                End If
            End While

            ' From here the page switches to posted mode for the new number, as LoadData does, but
            ' without a redirect.
            Session("transNo") = txtTransNo.Text
            InitializeSession()
            EnableFields(False)
            ShowPopupMessage("Record Successfully Saved!", "Saved!", PopupMessageType.Message)
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            lblStatus.Text = "Posted"
            ViewData()
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
            PopulateItems()
            PopulatePayments()
        End If
    End Sub

    ''' <summary>
    ''' Adds a draft payment row from the payment popup. On invalid input the message is shown and
    ''' ModalPopupExtender2 reopens the popup.
    ''' </summary>
    Protected Sub btnAddPayment_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddPayment.Click
        If IsNumeric(txtPayAmount.Text) = False Then
            ShowPopupMessage("Please enter a valid amount.", "Invalid Amount!", PopupMessageType.ValidatePopUp)
            ModalPopupExtender2.Show()
            Return
        End If

        ' Payment types whose display text is CHECK or GIFT CHECK, compared case-insensitively,
        ' require a valid date.
        If UCase(cboDivPaymentType.SelectedItem.Text) = "CHECK" Or
            UCase(cboDivPaymentType.SelectedItem.Text) = "GIFT CHECK" Then
            If IsDate(txtDtCheck.Text) = False Then
                ShowPopupMessage("Please enter a valid date for Check Date / GC Valid Until.", "Invalid Date!", PopupMessageType.ValidatePopUp)
                ModalPopupExtender2.Show()
                Return
            End If
        End If

        ' For other payment types the date is optional, and text that is not a date is stored as
        ' SQL null.
        Dim mdDTcheck As Date?
        If IsDate(txtDtCheck.Text) = False Then 'can blank
            mdDTcheck = Nothing
        Else
            mdDTcheck = CDate(txtDtCheck.Text)
        End If

        'now save
        Dim obj As New BasePage
        Dim mSQL As String = ""
        ' The payment is saved with an empty transno under this branch and user, which is how the
        ' draft queries find it until posting stamps it. The issuing bank text goes into the
        ' isbank column.
        mSQL = "Insert Into inpay1 (" &
                " transno, " &
                " brcode, " &
                " usercd, " &
                " paytype, " &
                " payamnt, " &
                " transcode, " &
                " isbank, " &
                " dtCheck, " &
                " checkBranch " &
                " ) Values ( " &
                " '', " &
                " '" & Session("brcode") & "', " &
                " '" & Session("usercd") & "', " &
                " '" & cboDivPaymentType.SelectedValue & "', " &
                " '" & CDbl(txtPayAmount.Text) & "', " &
                " '" & EscapeText(Trim(txtApprovalCode.Text)) & "', " &
                " '" & EscapeText(Trim(txtIssuingBank.Text)) & "', " &
                " " & IIf(IsDate(mdDTcheck), "'" & Format(mdDTcheck, "yyyy-MM-dd") & "'", "null") & ", " &
                " '" & EscapeText(Trim(txtCheckBranch.Text)) & "' " &
                " ) "
        obj.RunSQL(mSQL, Session("dbName"))
        cboDivPaymentType.SelectedIndex = -1
        txtPayAmount.Text = ""
        txtApprovalCode.Text = ""
        txtIssuingBank.Text = ""
        txtDtCheck.Text = ""
        txtCheckBranch.Text = ""
        ' Uses the same save-and-redirect step as btnAddItem_Click, so the reload recomputes the
        ' totals and restores the header.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Recalculates the change when both amounts are numeric; for example, due 500.00 and received
    ''' 600 give 100.00. If only one of them is numeric, that one is reformatted and the change is
    ''' set to 0.00.
    ''' </summary>
    Protected Sub txtAmountReceived_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtAmountReceived.TextChanged
        If IsNumeric(txtAmountdue.Text) And IsNumeric(txtAmountReceived.Text) Then
            Me.txtChange.Text = FormatNumber(CDbl(txtAmountReceived.Text) - CDbl(txtAmountdue.Text), 2)
            txtAmountdue.Text = FormatNumber(CDbl(txtAmountdue.Text), 2)
            txtAmountReceived.Text = FormatNumber(CDbl(txtAmountReceived.Text), 2)
        ElseIf IsNumeric(txtAmountdue.Text) Then
            txtAmountdue.Text = FormatNumber(CDbl(txtAmountdue.Text), 2)
            txtChange.Text = "0.00"
        ElseIf IsNumeric(txtAmountReceived.Text) Then
            txtAmountReceived.Text = FormatNumber(CDbl(txtAmountReceived.Text), 2)
            txtChange.Text = "0.00"
        End If
    End Sub

    ''' <summary>
    ''' Returns to the list page without touching the draft rows or any session values.
    ''' </summary>
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        Response.Redirect("InvoicePaymentListForm.aspx")

    End Sub

    ''' <summary>
    ''' The item code comes from the CommandArgument of the clicked LinkButton. Rows are matched on
    ''' Session("transNo"), which is empty for a draft, and on the current user.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim obj As New BasePage
        Dim mSQL As String = ""
        Dim mItemCode As String = TryCast(sender, LinkButton).CommandArgument

        mSQL = "Delete From invl Where itemcd='" & EscapeText(Trim(mItemCode)) & "'" &
               "       and transno='" & Session("transNo") & "'" &
               "      and usercd='" & Session("usercd") & "'"
        obj.RunSQL(mSQL, Session("dbName"))
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' The argument is matched against paytype, so every draft payment of that type for this branch
    ''' and user is removed together. For example, two separate cash payments both disappear with
    ''' one click.
    ''' </summary>
    Protected Sub DeletePayRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim mSQL As String = ""
        Dim obj As New BasePage
        Dim mItemCode As String = TryCast(sender, LinkButton).CommandArgument

        mSQL = "Delete From inpay1 Where paytype='" & EscapeText(Trim(mItemCode)) & "'" &
                "       and brcode='" & Session("brcode") & "' " &
               "      and transno='" & Session("transNo") & "'" &
               "      and usercd='" & Session("usercd") & "'"
        obj.RunSQL(mSQL, Session("dbName"))
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Fills and shows the shared message popup. The heading and text are set on every call, and
    ''' the OK button choice depends only on the message type.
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
    ''' Starts a new draft in place. With transNo cleared, the grids reload whatever unposted lines
    ''' and payments this user still has in the branch; then the header is reset and new numbers are
    ''' generated.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        PopulateItems()
        PopulatePayments()
        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        txtCustomerCode.Text = GenerateNewCustomerNo()
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
    End Sub

    ''' <summary>
    ''' Copies the selected grid row into the item popup so its discount can be edited. The cell
    ''' positions must match the grid's column order, and cell 4 is not copied.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        txtSerialNo.Text = gvList.SelectedRow.Cells(1).Text
        txtCode.Text = gvList.SelectedRow.Cells(2).Text
        txtDescription.Text = gvList.SelectedRow.Cells(3).Text
        txtPrice.Text = gvList.SelectedRow.Cells(5).Text
        txtDiscount.Text = gvList.SelectedRow.Cells(6).Text
        txtTotal.Text = gvList.SelectedRow.Cells(7).Text
        ModalPopupExtender1.Show()
    End Sub

    ''' <summary>
    ''' Blanks the draft header values that SaveSession and SaveSessionWeb store and GetSession
    ''' reads back.
    ''' </summary>
    Public Sub InitializeSession()


        Session("InvoiceNo") = ""
        Session("ORNo") = ""
        Session("PaymentType") = ""
        Session("SalesPerson") = ""

        Session("CustName") = ""
        Session("CustAddress") = ""
        Session("CustPlan") = ""
        Session("CustSimcard") = ""
        Session("CustEmail") = ""

        Session("DiscountApprovedBy") = ""

    End Sub
    ''' <summary>
    ''' Puts the stored header values back on the form. Page_Load fills the dropdowns first, so
    ''' these values can match an existing item.
    ''' </summary>
    Public Sub GetSession()
        txtInvoiceNo.Text = Session("InvoiceNo")
        txtOrNo.Text = Session("ORNo")
        cboPaymentType.SelectedValue = Session("PaymentType")
        cboSalesPerson.SelectedValue = Session("SalesPerson")

        txtCustomerName.Text = Session("CustName")
        txtCustomerAddress.Text = Session("CustAddress")
        txtCustomerPlan.Text = Session("CustPlan")
        txtCustomerSimcard.Text = Session("CustSimcard")
        txtCustomerEmail.Text = Session("CustEmail")

        txtDiscountApprovedBy.Text = Session("DiscountApprovedBy")
    End Sub
    ''' <summary>
    ''' Copies the header inputs into session right before a redirect, so GetSession can restore
    ''' them after the reload.
    ''' </summary>
    Public Sub SaveSession()
        Session("InvoiceNo") = Trim(txtInvoiceNo.Text)
        Session("ORNo") = Trim(txtOrNo.Text)
        Session("PaymentType") = cboPaymentType.SelectedValue
        Session("SalesPerson") = cboSalesPerson.SelectedValue
        Session("CustName") = Trim(txtCustomerName.Text)
        Session("CustAddress") = Trim(txtCustomerAddress.Text)
        Session("CustPlan") = Trim(txtCustomerPlan.Text)
        Session("CustSimcard") = Trim(txtCustomerSimcard.Text)
        Session("CustEmail") = Trim(txtCustomerEmail.Text)

        Session("DiscountApprovedBy") = Trim(txtDiscountApprovedBy.Text)
    End Sub

    ''' <summary>
    ''' A page method that stores the header values in session from a client script call; the
    ''' attribute enables session access. CustEmail is not among its parameters, so the email keeps
    ''' the value last stored by SaveSession.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal invoiceNo As String,
                                          ByVal orNo As String,
                                          ByVal paymentType As String,
                                          ByVal salesPerson As String,
                                          ByVal custName As String,
                                          ByVal custAddress As String,
                                          ByVal custPlan As String,
                                          ByVal custSimcard As String,
                                           ByVal discountApprovedBy As String) As String

        HttpContext.Current.Session("InvoiceNo") = Trim(invoiceNo)
        HttpContext.Current.Session("ORNo") = Trim(orNo)
        HttpContext.Current.Session("PaymentType") = paymentType
        HttpContext.Current.Session("SalesPerson") = salesPerson
        HttpContext.Current.Session("CustName") = Trim(custName)
        HttpContext.Current.Session("CustAddress") = Trim(custAddress)
        HttpContext.Current.Session("CustPlan") = Trim(custPlan)
        HttpContext.Current.Session("CustSimcard") = Trim(custSimcard)
        HttpContext.Current.Session("DiscountApprovedBy") = Trim(discountApprovedBy)
        Return "Saved"
    End Function

End Class
