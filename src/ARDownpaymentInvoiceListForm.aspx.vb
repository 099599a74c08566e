' Lists A/R downpayment invoices for the signed-in user's branch in a sortable, pageable grid and
' passes a chosen row to the invoice form. During Init the header labels are filled from session
' values and module access is checked: users without access are redirected, and the rest get a
' Create New button, which read-only users lose on first load. PopulateList builds one MySQL query
' from the search box, branch and user code, then binds the grid, optionally through a sorted
' DataView. Search text and page index are kept in session so the list comes back the same after
' the detail form, while sort expression and direction live in ViewState.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess
Imports VB = Microsoft.VisualBasic

Public Class ARDownpaymentInvoiceListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set during Init by CheckUserAccess and read later in Page_Load, so Init must run first in
    ''' each request.
    ''' </summary>
    Dim mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New UserAccess

    'Added 3-7-13
    Function DisplayQty(iValue As String) As String
        ' Non-numeric input gives an empty string instead of an exception; numeric input is
        ' formatted with the quantity format string held in session.
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function
    Function DisplayPrice(iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function
    Function DisplayPercent(iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function

    Private Sub ARDownpaymentInvoiceListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Runs before the access check so that a request with no user code in session is sent to
        ' login before GetUserAccess reads that code.
        InitiatePageDisplay("A/R Downpayment List")
        CheckUserAccess()
    End Sub
    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.ARDP, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    Sub CreateButtons()
        ' The button is built on every Init, postbacks included, so its Click handler is attached
        ' before postback events are raised; building it only on first load would drop the click.
        Dim btnNew As New Button

        'New Button
        btnNew.ID = "btnNewBranch"
        btnNew.Text = "Create New"
        btnNew.Style("background") = "#507CD1"
        btnNew.ForeColor = Drawing.Color.White
        btnNew.Font.Bold = True
        AddHandler btnNew.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btnNew)
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the request here, so the label lookups below run only when a user
        ' code exists.
        If Session("usercd") = Nothing = True Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim uname As New Label
        ' Each label is looked up on the master page; if the master has no control with that ID,
        ' uname becomes Nothing and setting Text throws.
        uname = Me.Page.Master.FindControl("lblName")
        uname.Text = Session("usernm")

        uname = Me.Page.Master.FindControl("lblBranch")
        uname.Text = Session("brnme")

        uname = Me.Page.Master.FindControl("lblDepartment")
        uname.Text = Session("departmentName")

        uname = Me.Page.Master.FindControl("lblModule")
        uname.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every load so an old selection is not carried into the detail form; a row
        ' click or Create New sets the session values again before redirecting.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            If mModuleAccess = UserAccess.AccessType.Read Then DisableButtons()
            PopulateList()
        End If
    End Sub
    Sub DisableButtons()
        Dim btnNew As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btnNew) Then btnNew.Visible = False
    End Sub

    Private Property SortDirection() As String
        Get
            ' With nothing stored yet the direction reads as ASC, which PopulateList flips before
            ' it is used.
            Dim _sortDirection As String = IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
            Return (_sortDirection)
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        ' Kept in ViewState so OnPageIndexChanging can apply the same sort to the new page.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim dbConn As New BasePage
        Dim mySource As New DataTable
        Dim sqlStr As String = ""
        Dim mCriteria As String = ""

        gvList.PageIndex = CInt(Session("pagesession")) ' Setting the default Pageindex is zero

        ' Searchcode is set when a row is selected; it is restored into the box once on return and
        ' then cleared so later loads keep whatever the user typed.
        If Session("Searchcode") <> "" Then
            Me.txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Not Trim(txtSearch.Text) = "" Then
            ' Backslashes are doubled and the text escaped before it goes inside the LIKE '%…%'
            ' patterns used on four columns.
            Dim mSearch As String = MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
            mCriteria = "    (p.transNo like '%" & mSearch & "%' " &
                        "      or " &
                        "      p.draftNo like '%" & mSearch & "%' " &
                        "      or " &
                        "      c.customername like '%" & mSearch & "%' " &
                        "      or " &
                        "      p.customerrefno like '%" & mSearch & "%' " &
                        "     ) "
        End If
        ' Draft rows show their draft number as transNo. Rows shown are Open ones, the user's own
        ' drafts not yet submitted or sent back (approvalStat null, 0 or 4), and drafts under
        ' approval. Closed rows appear only when they match a search, and any search also narrows
        ' all of these groups.
        sqlStr = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo,   " &
                 "       date_format(p.transdate,'%m/%d/%Y') as transdate,   " &
                 "       ifnull(C.customerName,'') as customerName,   " &
                 "       format(P.totalPaymentDue,2) as totalPaymentDue,   " &
                 "       format(P.amountPaid,2) as amountPaid,   " &
                 "       format(P.amountBalance,2) as amountBalance,   " &
                 "       ifnull(p.`status`,'') as `status`,   " &
                 "       ifNUll((Case p.approvalStat " &
                 "               when 1 then 'Pending' " &
                 "               when 2 then 'Approved' " &
                 "               when 3 then 'Rejected' when 4 then 'For Edit' " &
                 "               Else '' " &
                 "               End),'') as approvalStat From ardownpaymentinvoiceh p " &
                 "Left Join customer C on p.customercode = C.code " &
                 "Where p.brcode='" & Session("brcode") & "'" &
                 "AND c.isActive = '1' " &
                 "   and ( " &
                 "           (p.`status` = 'Open') " &
                 "               or " &
                 "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "')      " &
                 "               or " &
                 "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
                 "                " & IIf(Trim(txtSearch.Text) = "", "", " or (p.`status`= 'Closed' and " & mCriteria & ") ") &
                 "       ) " &
                 IIf(Trim(txtSearch.Text) = "", "", " and " & mCriteria & " ") &
                 "   and p.`invType` = 'A/R Downpayment Invoice' "

        ' User codes outside this fixed list see only the rows they added themselves.
        If Session("usercd") <> "manager" And Session("usercd") <> "jdoe" And Session("usercd") <> "asmith" And Session("usercd") <> "bjones" And Session("usercd") <> "opsone" And Session("usercd") <> "opstwo" And Session("usercd") <> "cwhite" And Session("usercd") <> "dgreen" Then
            sqlStr += "AND p.addedByUser = '" & Session("usercd") & "' "
        End If
        ' These two codes are in the list above but still see only rows added by either of the
        ' two.
        If Session("usercd") = "cwhite" Or Session("usercd") = "dgreen" Then
            sqlStr += "AND (p.addedByUser = 'cwhite' OR p.addedByUser = 'dgreen') "
        End If
        ' Newest first, capped at 1000 rows; any grid sort reorders only these rows.
        sqlStr += "Order by p.dtAdded desc Limit 1000 "

        mySource = dbConn.GetSQLQuery(sqlStr, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = mySource.AsDataView()
            ' The direction flips on every call with an expression. The first header click turns
            ' the default ASC into DESC, so the first sort is descending, and the next click gives
            ' ascending.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = mySource
        End If
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The values are read by cell position, so the grid's columns must keep the transaction
        ' number in the second cell and the status in the eighth.
        Dim selecteduser As String = gvList.SelectedRow.Cells(1).Text
        Dim selectedstat As String = gvList.SelectedRow.Cells(7).Text

        Session("Searchcode") = Me.txtSearch.Text
        Session("transNo") = selecteduser
        Session("stat") = selectedstat
        Session("EditMode") = ""

        Response.Redirect("ARDownpaymentInvoiceForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("ARDownpaymentInvoiceForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Kept in session so the grid reopens on the same page after returning from the detail
        ' form.
        Session("pagesession") = e.NewPageIndex
        Dim mSortExpression As String = TryCast(ViewState("SortExpression"), String)
        If mSortExpression IsNot Nothing Then
            ' PopulateList flips the direction, so flip it first to keep the current one.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
        End If
        PopulateList(mSortExpression)
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search starts from the first page, since the old page index may be past the end of
        ' the new result.
        Session("pagesession") = 0
        PopulateList()
    End Sub
End Class
