Imports System.Web.UI.WebControls
Imports QCore.QAccess
Public Class TeamListForm
    Inherits System.Web.UI.Page

    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel

    ''' <summary>
    ''' Set during Init by CheckUserAccess and read later in Page_Load to decide whether the Create
    ''' New button is hidden.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise converts to Double and applies the
    ''' session's Q_FormatQty pattern.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return mValue
    End Function

    ''' <summary>
    ''' Applies the session's Q_FormatPrice pattern; DisplayPercent below works the same way with
    ''' Q_FormatPercent.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If

        Return mValue
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If

        Return mValue
    End Function

    ''' <summary>
    ''' Init runs before Load, so the header labels and access check come first. The Create New
    ''' button is built here on every request, postbacks included, so it exists in time for its
    ''' Click event to be raised.
    ''' </summary>
    Private Sub TeamListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        'Initiate Page Display
        InitiatePageDisplay("Inventory Transfer List")

        'Check User Access Rights over the Page
        CheckUserAccess()
    End Sub
    Sub CheckUserAccess()
        ' Access is looked up for the ServiceTeams module in the session's database; NoAccess
        ' redirects away, and every other level gets the button.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.ServiceTeams, Session("dbName"))

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            'No Access
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    Sub CreateButtons()
        Dim ButtonNew As New Button()
        ' The fixed ID lets DisableButtons find this button later through ActionPanel.FindControl.
        ButtonNew.ID = "btnNewBranch"
        ButtonNew.Text = "Create New"
        ButtonNew.Style("background") = "#1565c0"
        ButtonNew.ForeColor = Drawing.Color.White
        ButtonNew.Font.Bold = True
        AddHandler ButtonNew.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(ButtonNew)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing user code sends the visitor to the login page before the master page labels
        ' are read.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim mLabel As New Label
        'User Details
        mLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        mLabel.Text = Session("usernm")

        'User Branch
        mLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = Session("brnme")

        'User Department
        mLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        mLabel.Text = Session("departmentName")

        'Page Title
        mLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The list is rebound on every request, postbacks included, so the grid always reflects
        ' the current search text.
        PopulateList()

        ' Load runs before postback events, so this clearing happens first, and a row selection in
        ' the same request can still set teamID before redirecting.
        Session("teamID") = ""

        'Disable New Button
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.Viewer Then
            DisableButtons()
        End If
    End Sub

    Sub DisableButtons()
        Dim btnNew As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btnNew) Then
            btnNew.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Kept in ViewState so the direction survives postbacks; it reads as "ASC" until something is
    ''' stored.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As System.Web.UI.WebControls.GridViewSortEventArgs)
        ' Storing the expression lets later rebinds from paging or searching keep the same column
        ' order.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional sortExpression As String = Nothing)
        Dim clsBase As New BasePage
        Dim ds As New DataTable
        Dim mSQL As String = ""
        Dim mWhere As String = ""
        If Trim(txtSearch.Text) <> "" Then
            ' Single quotes are doubled so the search text stays inside the SQL string literal.
            ' The WHERE clause matches rows whose teamID or teamName contains the text anywhere.
            Dim mSearch As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")
            mWhere = "WHERE teamID LIKE '%" & mSearch & "%' OR teamName LIKE '%" & mSearch & "%' "
        End If
        mSQL = "SELECT teamID,        teamName FROM serviceteamh " & mWhere
        ds = clsBase.GetSQLQuery(mSQL, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = ds.AsDataView()
            ' Each header click flips the direction. On a fresh page the getter gives "ASC", so
            ' the first click stores and sorts "DESC", and a second click on the same column sorts
            ' "ASC".
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dataView
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dataView As DataView = ds.AsDataView()
            dataView.Sort = Convert.ToString(ViewState("SortExpression")) & " " & Me.SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = ds
        End If

        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get hover colouring, so header, footer and pager rows are left unchanged.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If


    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The second cell's text is the value passed to TeamForm through the session.
        Dim mItemValue As String = gvList.SelectedRow.Cells(1).Text     'Get Selected Record
        Session("teamID") = mItemValue         'Global Session
        Response.Redirect("TeamForm.aspx")

    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' Clearing teamID keeps a team chosen earlier from carrying over into the form opened by
        ' Create New.
        Session("teamID") = ""
        Response.Redirect("TeamForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The new page index only shows after a rebind, and PopulateList without an argument keeps
        ' the stored sort untoggled.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
