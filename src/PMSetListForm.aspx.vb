Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PMSetListForm
    Inherits System.Web.UI.Page

    Dim QUserAccess As New QCore.QAccess.UserAccess
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType

    ''' <summary>
    ''' Returns an empty string for input that is not numeric; otherwise the value is converted to
    ''' Double and formatted with the pattern held in Session("Q_FormatQty").
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim sData As String = ""
        If IsNumeric(iValue) Then
            sData = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return sData
    End Function

    ''' <summary>
    ''' Formats with the pattern held in Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim sData As String = ""
        If IsNumeric(iValue) Then
            sData = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return sData
    End Function

    ''' <summary>
    ''' Formats with the pattern held in Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim sData As String = ""
        If IsNumeric(iValue) Then
            sData = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return sData
    End Function

    ''' <summary>
    ''' Runs during Init so that mModuleAccess is set before Page_Load reads it. The dynamic button
    ''' is also rebuilt on every request, including postbacks, so its Click handler is attached in
    ''' time for ASP.NET to raise the event.
    ''' </summary>
    Private Sub PMSetListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("PM Set List")
        CheckUserAccess()
    End Sub

    Public Sub CheckUserAccess()

        ' The access level for the PMSets module is looked up per request from the session user
        ' and database. Nothing is cached across requests.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.PMSets, Session("dbName"))

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then '--ACCESS DENIED
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            ' The button is created for any access level other than NoAccess. Page_Load hides it
            ' again for Read access.
            CreateButtons()
        End If

    End Sub

    Public Sub CreateButtons()

        Dim mButton As New Button

        mButton.ID = "btnNewBranch"
        mButton.Text = "Create New"
        mButton.Style("background") = "#1565c0"
        mButton.ForeColor = Drawing.Color.White
        mButton.Font.Bold = True
        AddHandler mButton.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(mButton)

    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Response.Redirect with a single argument ends the response, so the label code below does
        ' not run for a user who is not logged in.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Web.UI.WebControls.Label
        Dim lblBranch As New Web.UI.WebControls.Label
        Dim lblDepartment As New Web.UI.WebControls.Label
        Dim lblModule As New Web.UI.WebControls.Label

        ' Each New Label above is replaced by the master page's control. The master page must
        ' contain all four labels, or setting Text fails.
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblBranch = Page.Master.FindControl("lblBranch")
        lblBranch.Text = Session("brnme")

        lblDepartment = Page.Master.FindControl("lblDepartment")
        lblDepartment.Text = Session("departmentName")

        lblModule = Page.Master.FindControl("lblModule")
        lblModule.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The list is rebuilt on every request, including postbacks, before any sort, page or
        ' search event handler runs.
        PopulateList()
        ' Clears any team selection left in the session by other pages.
        Session("teamID") = ""

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.Read Then '--READ ONLY
            DisableButtons()
        End If
    End Sub

    Sub DisableButtons()

        Dim mButton As Button

        mButton = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(mButton) Then
            mButton.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Falls back to "ASC" when ViewState holds no value, so the first sort request flips it to
    ''' "DESC".
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' The expression is stored so that later rebinds without an argument (paging, search,
        ' load) keep the same column order.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)

        Dim db As New BasePage
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mCondSQL As String = ""
        ' Each backslash becomes four backslashes and each single quote is doubled before the text
        ' is placed inside the LIKE patterns below.
        Dim mSearch As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")

        If Trim(txtSearch.Text) <> "" Then
            ' The same term is matched anywhere within the id, set name and all four PM columns.
            ' Any single match includes the row.
            mCondSQL = "WHERE id LIKE '%" & mSearch & "%' OR setName LIKE '%" & mSearch & "%' 
                              OR firstPM LIKE '%" & mSearch & "%' 
                              OR secondPM LIKE '%" & mSearch & "%' 
                              Or thirdPM Like '%" & mSearch & "%' 
                              Or fourthPM Like '%" & mSearch & "%' "
        End If
        mSQL = "SELECT id, 
                            setName,
                            IFNULL(firstPM, '') AS firstPM,
                            IFNULL(secondPM, '') AS secondPM,
                            IFNULL(thirdPM, '') AS thirdPM,
                            IFNULL(fourthPM, '') AS fourthPM
                     FROM pmseth " & mCondSQL
        mTable = db.GetSQLQuery(mSQL, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = mTable.AsDataView()
            ' The direction toggles on every sort request, whatever the column. For example,
            ' starting from the default ASC, the first click gives DESC and a second click, on any
            ' column, gives ASC.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            ' Reapplies the stored column with the current direction without toggling, so paging
            ' or searching keeps the order the user last chose.
            Dim dataView As DataView = mTable.AsDataView()
            dataView.Sort = Convert.ToString(ViewState("SortExpression")) & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = mTable
        End If

        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
            ' Only data rows get the hover highlight. Header, footer and pager rows are left
            ' unchanged.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

        ' Takes the first cell's displayed text as the set id and hands it to PMSetForm through
        ' the session.
        Dim estID As String = gvList.SelectedRow.Cells(0).Text

        Session("setID") = estID
        Response.Redirect("PMSetForm.aspx")

    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)

        ' An empty setID is what this page passes to PMSetForm for a new set.
        Session("setID") = ""
        Response.Redirect("PMSetForm.aspx")

    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' PageIndex must be set before PopulateList rebinds, otherwise the grid would redraw the
        ' old page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub


End Class
