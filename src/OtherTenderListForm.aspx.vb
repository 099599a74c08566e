' An ASP.NET page that lists "other tenders" from the session's database, with search, sorting and
' paging, and that hands a chosen tender to OtherTenderForm.aspx through Session("tenderID"). Init
' fills the master-page labels and then checks access, which creates the Create New button. Load
' runs after Init, so it can read the stored access level and hide that button for read-only
' users. The list is bound on the first request and rebound by the search, sort and page handlers.
' Sort column and direction are kept in ViewState so they carry across postbacks.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data

Public Class OtherTenderListForm
    Inherits System.Web.UI.Page

    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel

    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Returns an empty string for non-numeric text such as "abc"; otherwise formats the value with
    ''' the quantity format held in Session("Q_FormatQty").
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim cValue As String = ""
        If IsNumeric(iValue) Then
            cValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return cValue
    End Function

    ''' <summary>
    ''' Formats a price with the format string held in Session("Q_FormatPrice").
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim cValue As String = ""
        If IsNumeric(iValue) Then
            cValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return cValue
    End Function

    ''' <summary>
    ''' Formats a percentage with the format string held in Session("Q_FormatPercent").
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim cValue As String = ""
        If IsNumeric(iValue) Then
            cValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return cValue
    End Function

#Region "Page Display"
    'This sub will initiate when you open the page
    Private Sub OtherTenderListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' The session check inside runs before CheckUserAccess, so a user with no session goes to
        ' the login page before any access lookup.
        InitiatePageDisplay("Other Tender List")

        ' Check user access
        CheckUserAccess()
    End Sub

#End Region

#Region "Form Function Permission"

    ''' <summary>
    ''' Stores the access level in mModuleAccess, which Page_Load reads later to decide whether to
    ''' hide Create New.
    ''' </summary>
    Sub CheckUserAccess()
        ' Check access 
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.moOtherTender, Session("dbName"))

        ' Check if have access
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")

        Else
            ' The button is rebuilt on every Init, postbacks included, so it exists when ASP.NET
            ' raises its Click event.
            CreateButtons()

        End If
    End Sub

    Sub CreateButtons()
        ' Define New Button
        Dim btnNewBranch As New Button

        ' DisableButtons finds the button by this exact ID, so the two must stay the same.
        btnNewBranch.ID = "btnNewBranch"
        btnNewBranch.Text = "Create New"
        btnNewBranch.Style("background") = "#1565c0"
        btnNewBranch.ForeColor = Drawing.Color.White
        btnNewBranch.Font.Bold = True

        AddHandler btnNewBranch.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btnNewBranch)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        'Check for User Session before redirecting to this page
        If Session("usercd") = vbNullString Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        'Assign values to labels             
        Dim label As New Label

        ' If the master page has no control with this ID, the cast gives Nothing and setting Text
        ' throws.
        label = CType(Page.Master.FindControl("lblName"), Label)
        label.Text = CStr(Session("usernm"))

        label = CType(Page.Master.FindControl("lblBranch"), Label)
        label.Text = CStr(Session("brnme"))

        label = CType(Page.Master.FindControl("lblDepartment"), Label)
        label.Text = CStr(Session("departmentName"))

        label = CType(Page.Master.FindControl("lblModule"), Label)
        label.Text = mTitle
    End Sub

#End Region

#Region "Form For Approval Function"

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' On postbacks the grid is not rebound here; the search, sort or page handler rebinds it.
        If Not IsPostBack Then
            Call PopulateList()
        End If
        ' Load runs before postback event handlers, so a row click clears tenderID here and then
        ' sets it in OnSelectedIndexChanged.
        Session("tenderID") = ""

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ReadAccess Then
            DisableButtons()

        End If


    End Sub

    Sub DisableButtons()
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
    End Sub

    ' Variables for Sort
    Private Property SortDirection As String
        Get
            ' With no stored value, this returns "ASC".
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property
    ' Sub for Sort
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        ' Each click flips the stored direction, even when a different column is clicked. With
        ' nothing stored, the first sort reads "ASC" and flips it, so the first click gives DESC.
        SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
        ' This is stored so that OnPageIndexChanging can reapply the same sort.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    'Get Table Data
    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim TaskMasterBase As New BasePage
        Dim DT As New DataTable
        Dim strQuery As String = ""
        Dim strWhere As String = ""

        ' An empty or all-space search adds no WHERE clause, so every tender is listed.
        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are escaped for the SQL string and again for LIKE, and single quotes
            ' are doubled. A % or _ typed in the search still acts as a LIKE
            ' wildcard.
            Dim searchText As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")
            strWhere = "WHERE A.tenderName LIKE '%" & searchText & "%' " &
                        "OR B.AcctName LIKE '%" & searchText & "%' " &
                        "OR A.glAccount LIKE '%" & searchText & "%' "
        End If

        ' The LEFT JOIN keeps tenders that have no matching account. The column named glAccount
        ' holds the account name, while the search also matches the raw code in A.glAccount.
        strQuery = "SELECT " &
                    "A.tenderID,        " &
                    "A.tenderName,        " &
                    "B.AcctName AS glAccount " &
                    "FROM othertenders A " &
                    "LEFT JOIN oact B ON A.glAccount = B.AcctCode " & strWhere

        DT = TaskMasterBase.GetSQLQuery(strQuery, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = DT.AsDataView()
            ' For example, sorting on "tenderName" while SortDirection is "DESC" gives "tenderName
            ' DESC".
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = DT
        End If

        gvList.DataBind()
    End Sub

    'RowDataBound Sub for mouse over event in rows and row click
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    'Handle Clicking on Rows
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' This takes the first cell's text as the tender ID, so the grid's first column must show
        ' tenderID.
        Dim Selected_docentry As String = gvList.SelectedRow.Cells(0).Text
        Session("tenderID") = Selected_docentry

        Response.Redirect("OtherTenderForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' Clearing tenderID first means the detail form opens with no tender selected.
        Session("tenderID") = ""
        Response.Redirect("OtherTenderForm.aspx")
    End Sub

    'Handle Page Change
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Paging rebinds with the sort last chosen, if any.
        PopulateList(TryCast(ViewState("SortExpression"), String))
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search drops any sort, so later paging shows rows in query order.
        ViewState("SortExpression") = Nothing
        Call PopulateList()
    End Sub

#End Region

End Class
