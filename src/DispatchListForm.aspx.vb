Imports System.Web
Imports System.Web.UI
Imports system.Drawing
Imports System.Web.UI.WebControls
Public Class DispatchListForm
    Inherits System.Web.UI.Page
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Non-numeric input gives an empty string; otherwise the value is formatted with the pattern
    ''' held in Session("Q_FormatQty"). For example, if that pattern were "{0:N2}", "1234.5" would
    ''' become "1,234.50".
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim mStrData As String = ""
        If IsNumeric(iValue) Then mStrData = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        Return mStrData
    End Function
    ''' <summary>
    ''' Works like DisplayQty but uses the Q_FormatPrice session pattern, and its argument is
    ''' already a Double.
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim mStrData As String = ""
        If IsNumeric(iValue) Then mStrData = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        Return mStrData
    End Function
    Public Function DisplayPercent(iValue As Double) As String
        Dim mStrData As String = ""
        If IsNumeric(iValue) Then mStrData = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        Return mStrData
    End Function
    ''' <summary>
    ''' Init runs before Load, so a missing login or missing access redirects the user before any
    ''' list query is made.
    ''' </summary>
    Private Sub DispatchListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Dispatch List")
        CheckUserAccess()
    End Sub
    ''' <summary>
    ''' NoAccess redirects away. Every other access type gets the create button, which Page_Load
    ''' later hides for CanRead users.
    ''' </summary>
    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.Dispatch, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
            Exit Sub
        End If
        CreateButtons()
    End Sub
    ''' <summary>
    ''' The button is added in Init on every request, postbacks included, so its Click handler is
    ''' wired again each time and can fire. The ID btnNewBranch is the key DisableButtons looks up.
    ''' </summary>
    Sub CreateButtons()
        Dim btnNew As New Button
        btnNew.ID = "btnNewBranch"
        btnNew.Text = "Create New"
        btnNew.Style("background") = "#507CD1"
        btnNew.ForeColor = Drawing.Color.White
        btnNew.Font.Bold = True
        AddHandler btnNew.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btnNew)
    End Sub
    ''' <summary>
    ''' With no usercd in session the user is sent to the login page. Otherwise the master page's
    ''' name, branch, department and module labels are filled from session values and the given
    ''' title.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim lbl As New Label
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
        ''End of Display Master Form"


    End Sub
    ''' <summary>
    ''' Both session keys are reset to empty on every request. The list is bound here only on the
    ''' first request, because sorting, paging and search handlers rebind it themselves.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            ' mModuleAccess was already set during Init, so the access check can be read here.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.CanRead Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub
    Sub DisableButtons()
        Dim mButton = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(mButton) Then
            mButton.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' The direction is kept in ViewState so it survives postbacks, and it reads as ASC when it has
    ''' never been set.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property
    ''' <summary>
    ''' Passing the column tells PopulateList to flip the stored direction. Because the direction is
    ''' shared by all columns, the first click on any header sorts descending.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim mList As New BasePage
        Dim mTbl As New DataTable
        Dim mSQLQuery As String, mFilter As String = ""
        Dim mSearchFilter As String = ""

        ' A search term saved before leaving for the detail form is put back once, then cleared so
        ' later requests do not reapply it.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If
        ' When there is search text, the saved page index is reused. Backslashes are doubled
        ' before escaping so they match literally inside the LIKE patterns.
        If (Trim(txtSearch.Text) <> "") Then
            gvList.PageIndex = Session("pagesession")
            Dim mSearchText As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
            mSearchFilter = "    (p.transNo like '%" + mSearchText + "%'       or       " +
                "p.draftNo like '%" + mSearchText + "%'       or       " +
                "p.plate like '%" + mSearchText + "%'       or       " +
                "p.driver like '%" + mSearchText + "%'       or       " +
                "p.`status` like '%" + mSearchText + "%'      ) "
        End If
        ' Draft rows show draftNo in place of transNo. Rows are limited to the session branch and
        ' to Open or Draft status, and Closed rows are added only when searching. The search
        ' filter is also ANDed onto the whole condition, so only matching rows remain. Results are
        ' newest-added first, capped at 1000, before any grid sort.
        mSQLQuery = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " +
            "       date_format(p.transdate,'%m/%d/%Y') as transdate, " +
            "       ifnull(p.driver,'') as driver, " +
            "       ifnull(p.plate,'') as plate, " +
            "       ifnull(p.`status`,'') as `status`, " +
            "       ifNUll((Case p.approvalStat " +
            "               when 1 then 'Pending' " +
            "               when 2 then 'Approved' " +
            "               when 3 then 'Rejected' when 4 then 'For Edit' " +
            "               Else ''" +
            "               End),'') as approvalStat" +
            " From dispatchh p" +
            " Where p.brcode='" & Session("brcode") & "'" &
            "   and ( " &
            "           (p.`status` = 'Open') " &
            "               or " &
            "           (p.`status` = 'Draft') " &
            "               or " &
            "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "')      " &
            "               or " &
            "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
            IIf(Trim(txtSearch.Text) = "", "", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " + mSearchFilter + ") ") &
            "       ) " &
            IIf(Trim(txtSearch.Text) = "", "", " and " + mSearchFilter + " ") &
            "Order by p.dtAdded desc " &
            "Limit 1000 "
        mTbl = mList.GetSQLQuery(mSQLQuery, Session("dbName"))

        ' A new sort expression flips the direction and is remembered. Without one, a remembered
        ' expression is reapplied with the stored direction. Otherwise the query's own order is
        ' kept.
        If Not sortExpression Is Nothing Then
            ViewState("SortExpression") = sortExpression
            Dim mDv As DataView = mTbl.AsDataView()
            ' For example, a stored ASC becomes DESC, and the next header click turns it back to
            ' ASC.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            mDv.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = mDv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim mDv As DataView = mTbl.AsDataView()
            mDv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & SortDirection
            gvList.DataSource = mDv
        Else
            gvList.DataSource = mTbl
        End If
        gvList.DataBind()
    End Sub
    ''' <summary>
    ''' Only data rows get the hover colours; header and footer rows are left unchanged.
    ''' </summary>
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If
    End Sub
    ''' <summary>
    ''' The text of cell 1 of the selected row is passed as the id. The current search text is saved
    ''' so that coming back restores the filtered list.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim mCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mStatus As String = gvList.SelectedRow.Cells(7).Text

        Session("Searchcode") = txtSearch.Text
        Response.Redirect("DispatchForm.aspx" + "?id=" + mCode)


    End Sub
    ''' <summary>
    ''' An empty id opens DispatchForm for a new record.
    ''' </summary>
    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        Response.Redirect("DispatchForm.aspx" + "?id=")
    End Sub

    ''' <summary>
    ''' The new page index is saved in session so PopulateList can restore it when a search term is
    ''' present.
    ''' </summary>
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Session("pagesession") = e.NewPageIndex
        PopulateList()
    End Sub
    ''' <summary>
    ''' A new search always starts from the first page.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Session("pagesession") = 0
        PopulateList()
    End Sub

End Class
