' Lists lay-away invoices for the session's branch in a grid, with search, column sorting, paging
' and a link to LayawayForm.aspx for creating or opening a transaction. During Init the master
' page labels are filled, module access is read, and a NoAccess user is redirected; otherwise the
' Create New button is built. Page_Load resets the transaction session keys and, on first load,
' fills the grid. PopulateList is the one query path used by load, search, sort and paging, and it
' reads the sort direction from ViewState and flips it. Choosing a row or Create New passes the
' transaction through session and redirects.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports BeldeTix.clsUtilityClass
Imports QCore.QAccess
Public Class LayawayListForm
    Inherits System.Web.UI.Page
    Private mModuleAccess As UserAccess.AccessType
    Private QUserAccess As New UserAccess
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim myVal As String = ""
        ' Session("Q_FormatQty") is used as a composite format string, so it must reference
        ' argument {0}; text that is not numeric yields an empty string instead of an error.
        If IsNumeric(iValue) Then myVal = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        Return myVal
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim myVal As String = ""
        If IsNumeric(iValue) Then myVal = String.Format(Session("Q_FormatPrice"), iValue)
        Return myVal
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim myVal As String = ""
        If IsNumeric(iValue) Then myVal = String.Format(Session("Q_FormatPercent"), iValue)
        Return myVal
    End Function

    ''' <summary>
    ''' Init runs before Load, so mModuleAccess is set and the button exists before Page_Load reads
    ''' them.
    ''' </summary>
    Private Sub LayawayListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Lay Away List")
        CheckUserAccess()
    End Sub
    Public Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.SALES_LAYAWAY, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' A control added in code is not restored from view state, so this runs on every request,
    ''' postbacks included, which lets the Click handler fire; DisableButtons finds the button by
    ''' the ID btnNewBranch.
    ''' </summary>
    Public Sub CreateButtons()
        Dim btnAdd As New Button
        btnAdd.ID = "btnNewBranch"
        btnAdd.Text = "Create New"
        btnAdd.Style("background") = "#507CD1"
        btnAdd.ForeColor = Color.White
        btnAdd.Font.Bold = True
        AddHandler btnAdd.Click, AddressOf Me.btnNewBranch_Click
        ActionPanel.Controls.Add(btnAdd)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the response, so the labels below are not filled for a session without a
        ' user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mLabel As New Label
        ' The master page must contain lblName, lblBranch, lblDepartment and lblModule for these
        ' casts to yield usable labels.
        mLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        mLabel.Text = Session("usernm")

        mLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = Session("brnme")

        mLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        mLabel.Text = Session("departmentName")

        mLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' These keys are cleared on every load, postbacks included; the row and Create New
        ' handlers run after Load and set transNo again before redirecting.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            ' View access hides Create New on first load; any other level that passed
            ' CheckUserAccess keeps it.
            If mModuleAccess = UserAccess.AccessType.View Then
                DisableButtons()
            End If
            PopulateList()

        End If
    End Sub
    Public Sub DisableButtons()
        Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btnAdd) Then
            btnAdd.Visible = False
        End If
    End Sub
#Region "Populate Gridview"
    Private Property SortDirection() As String
        Get
            ' Defaults to ASC when nothing is stored yet.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' The expression is kept so OnPageIndexChanging can reapply it on later pages.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Private Function SqlText(ByVal value As Object) As String
        Dim mText As String = CStr(value)
        ' An unset session value converts to Nothing, which becomes an empty string here.
        If mText Is Nothing Then Return ""
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(mText)
    End Function

    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim mBasePage As BasePage = New BasePage
        Dim mDT As DataTable = New DataTable
        Dim mStrQuery As String = ""
        Dim mStrWhere As String = ""

        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are doubled before EscapeString doubles them again, so in the LIKE
            ' pattern a backslash in the search term matches a literal backslash.
            mStrWhere = "    (p.transNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
              "       or       p.draftNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
              "       or       c.customername like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
              "       or       p.customerrefno like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
               "      ) "
        End If


        ' Open rows are shown, drafts with approvalStat null, 0 or 4 only to the user who added
        ' them, and other drafts to everyone; a draft's draftNo fills the transNo column. With a
        ' search term, Closed rows matching it and Paid rows are added, then every row must also
        ' match the term. Amounts come back as text from format(x,2), so sorting them in the
        ' DataView is by string. Only the 1000 most recently added rows are returned.
        mStrQuery = "select (case p.`status` " &
                "when 'Draft' then p.draftNo else p.transNo end) as transNo, " &
                "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
                "       ifnull(C.customerName,'') as customerName, " &
                "       format(P.totalPaymentDue,2) as totalPaymentDue, " &
                "       format(P.amountPaid,2) as amountPaid, " &
                "       format(P.amountBalance,2) as amountBalance, " &
                "       ifnull(p.`status`,'') as `status`, " &
                "       ifNUll((Case p.approvalStat " &
                "               when 1 then 'Pending' " &
                "               when 2 then 'Approved' " &
                "               when 3 then 'Rejected' when 4 then 'For Edit' " &
                "               Else '' " &
                "               End),'') as approvalStat " &
                "From invoiceh p " &
                "Left Join customer C on p.customercode = C.code " &
                "Where p.brcode='" & SqlText(Session("brcode")) & "'" &
                "   and ( " &
                "           (p.`status` = 'Open') " &
                "               or " &
                "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & SqlText(Session("usercd")) & "')      " &
                "               or " &
                "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
                "                " &
                 IIf(Trim(txtSearch.Text) = "", "", " or (p.`status`= 'Closed' and " & mStrWhere & ") or p.status='Paid' ") &
                "       ) " &
                   IIf(Trim(txtSearch.Text) = "", "", " and " & mStrWhere & " ") &
                "   and p.`invType` = 'Lay Away'" &
                "Order by p.dtAdded desc " &
                "Limit 1000 "
        mDT = mBasePage.GetSQLQuery(mStrQuery, Session("dbName"))
        If sortExpression IsNot Nothing Then
            Dim dv As DataView = mDT.AsDataView()
            ' Each sorted call flips the stored direction before applying it, so with the ASC
            ' default the first click on a column sorts DESC and the next sorts ASC.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = mDT
        End If

        gvList.DataBind()
    End Sub
#End Region
    Protected Sub gvList_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get the hover colours; header and pager rows keep their style.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' These cell positions follow the column order declared in the page markup.
        Dim txlNo As String = gvList.SelectedRow.Cells(1).Text
        Dim status As String = gvList.SelectedRow.Cells(7).Text

        Session("transNo") = txlNo
        Session("stat") = status
        Session("EditMode") = ""
        Response.Redirect("LayawayForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' Empty values tell the next page that no existing transaction was chosen.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("LayawayForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Without a stored expression the page is rebound in query order. Example: current DESC is
        ' flipped to ASC here, then PopulateList flips it back to DESC.
        Dim mSortExpression As String = TryCast(ViewState("SortExpression"), String)
        If mSortExpression IsNot Nothing Then
            ' PopulateList flips the direction, so flip it first to keep the current one.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
        End If
        PopulateList(mSortExpression)
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' Searching rebinds without a sort expression, so the grid shows query order while
        ' ViewState keeps the old expression for later paging.
        PopulateList()
    End Sub

End Class
