' Shows a branch's A/R reserve invoices in a paged, sortable grid and sends the user to
' ARReserveInvoiceForm.aspx to open one or create a new one. Init fills the master page labels,
' checks module access and adds the Create New button, and Load binds the grid on the first
' request. Every refresh goes through PopulateList, which builds a MySQL query from the search box
' or a default status filter, runs it through BasePage.GetSQLQuery and binds the result. Session
' carries the page index, search text and chosen transaction across redirects, while ViewState
' keeps the sort column and direction.
Imports QCore.QAccess
Imports System.Data
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient


Public Class ARReserveInvoiceListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set by CheckUserAccess during Init on every request, so Page_Load can read it afterwards.
    ''' </summary>
    Dim mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New UserAccess
    ''' <summary>
    ''' Returns an empty string for non-numeric text; otherwise, for example, "12.5" is converted to
    ''' 12.5 and formatted with the session's quantity pattern.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
    End Function
    ''' <summary>
    ''' Runs before Load on every request, so the dynamic button exists on postbacks and its Click
    ''' handler can fire.
    ''' </summary>
    Private Sub ARReserveInvoiceListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("A/R Reserve Invoice List")
        CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.ARReserveInvoice, Session("dbName"))
        ' Exit Sub keeps the Create New button from being built for users with no access.
        If mModuleAccess = UserAccess.AccessType.None Then Response.Redirect("../AccessDeniedForm.aspx") : Exit Sub
        CreateButtons()
    End Sub
    ''' <summary>
    ''' The button is rebuilt on each request because dynamically added controls are not kept
    ''' between postbacks.
    ''' </summary>
    Sub CreateButtons()
        Dim mLink As New Button
        mLink.ID = "btnNewBranch"
        mLink.Text = "Create New"
        mLink.Style("background") = "#507CD1"
        mLink.ForeColor = Drawing.Color.White
        mLink.Font.Bold = True
        AddHandler mLink.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(mLink)
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect with one argument ends the response, so the label lookups below are
        ' skipped when nobody is logged in.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mlbl As New Label
        mlbl = DirectCast(Master.FindControl("lblName"), Label)
        mlbl.Text = Session("usernm")
        mlbl = DirectCast(Master.FindControl("lblBranch"), Label)
        mlbl.Text = Session("brnme")
        mlbl = DirectCast(Master.FindControl("lblDepartment"), Label)
        mlbl.Text = Session("departmentName")
        mlbl = DirectCast(Master.FindControl("lblModule"), Label)
        mlbl.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            ' View-only users get the Create New button hidden.
            If mModuleAccess = UserAccess.AccessType.Views Then DisableButtons()
            PopulateList(Nothing)
        End If
    End Sub
    Sub DisableButtons()
        Dim mButt As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(mButt) Then
            mButt.Visible = False
        End If
    End Sub
#Region "Sorting"
    Private Property SortDirection() As String
        Get
            ' Falls back to "ASC" when nothing has been stored yet.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub


#End Region
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)

        Dim vb As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String
        Dim mCondition As String = ""

        ' PAGING
        gvList.PageIndex = CInt(Session("pagesession"))

        ' Search text saved by OnSelectedIndexChanged is restored once and then cleared, so coming
        ' back from the detail form keeps the filter.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If


        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are doubled before escaping so LIKE matches them literally: input a\b
            ' becomes a\\b, is escaped into the SQL literal, and LIKE then matches the text a\b.
            Dim mSearch As String = MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
            mCondition = "  and  (p.transNo like '%" + mSearch + "%'" +
                       "       or       p.draftNo like '%" + mSearch + "%'" +
                       "       or       c.customername like '%" + mSearch + "%'" +
                       "       or       p.customerrefno like '%" + mSearch + "%'" +
                       "      ) "
        Else
            ' With no search, the grid shows Open rows, the user's own drafts whose approval
            ' status is empty, 0 or 4, and any draft whose status is above 0 and not 4.
            mCondition += "   and (            (p.`status` = 'Open')                or            " &
                        "(p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 " &
                        "or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "') " &
                        "               or " &
                        "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4) " &
                        "       ) "
        End If

        ' Drafts show their draft number in the transNo column, and the amounts come back as text
        ' already formatted to two decimals.
        mSQL = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo,        " &
                "date_format(p.transdate,'%m/%d/%Y') as transdate,        " &
                "ifnull(C.customerName,'') as customerName,        " &
                "format(P.totalPaymentDue,2) as totalPaymentDue,        " &
                "format(P.amountPaid,2) as amountPaid,        " &
                "format(P.amountBalance,2) as amountBalance,        " &
                "ifnull(p.`status`,'') as `status`,        " &
            "ifNUll((Case p.approvalStat   " &
             "             when 1 then 'Pending'  " &
             "             when 2 then 'Approved' " &
             "             when 3 then 'Rejected' when 4 then 'For Edit'" &
             "             Else ''" &
             "             End),'') as approvalStat" &
         " From invoiceh p Left Join customer C on p.customercode = C.code" &
         " Where p.brcode='" & Session("brcode") & "' " &
         "AND c.isActive = '1' "


        ' Users outside this fixed list of user codes see only the rows they added; users in the
        ' list see all rows for the branch.
        If Session("usercd") <> "manager" And Session("usercd") <> "asmith" And Session("usercd") <> "bjones" And Session("usercd") <> "cbrown" And Session("usercd") <> "dlee" And Session("usercd") <> "ewong" And Session("usercd") <> "fgarcia" And Session("usercd") <> "gmartin" And Session("usercd") <> "hnguyen" Then
            mSQL += "AND p.addedByUser = '" & Session("usercd") & "' "
        End If
        ' These two accounts see the rows added by either of them.
        If Session("usercd") = "gmartin" Or Session("usercd") = "hnguyen" Then
            mSQL += "AND (p.addedByUser = 'gmartin' OR p.addedByUser = 'hnguyen') "
        End If
        ' Only the 1000 most recently added rows are fetched, and any sorting below reorders just
        ' those rows in memory.
        mSQL += mCondition + "   " +
                    "and p.`invType` = 'A/R Reserve Invoice' " +
                      "Order by p.dtAdded desc " +
                      "Limit 1000 "
        dt = vb.GetSQLQuery(mSQL, Session("dbName"))

#Region "Sorting"
        If sortExpression IsNot Nothing Then

            Dim dataView As DataView = dt.AsDataView()

            ' Each sorted call flips the direction, so repeated header clicks alternate; with
            ' nothing stored, "ASC" flips and the first sort is descending.
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")

            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If
#End Region

        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The cell positions must match the grid's column order, so reordering columns changes
        ' what is stored in Session for the detail form.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Dim mstat As String = gvList.SelectedRow.Cells(7).Text
        Session("transNo") = transNo
        Session("Searchcode") = txtSearch.Text
        Session("stat") = mstat
        Session("EditMode") = ""
        ' Redirect ends the response, so the Session values must be set before this line.
        Response.Redirect("ARReserveInvoiceForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Clearing these values makes the detail form start a new invoice instead of reopening the
        ' last one.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("ARReserveInvoiceForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Stored in Session because PopulateList reads the page index from there, not from the
        ' grid.
        Session("pagesession") = e.NewPageIndex
        Dim mSortExpression As String = TryCast(ViewState("SortExpression"), String)
        If mSortExpression IsNot Nothing Then
            ' PopulateList flips the direction, so flip it first to keep the current one.
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")
        End If
        PopulateList(mSortExpression)
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search always starts on the first page.
        Session("pagesession") = 0
        PopulateList()
    End Sub

End Class
