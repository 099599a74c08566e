' Code-behind for a page that lists return transactions for the current branch and lets the user
' open one or start a new one. On Init it fills the master page's header labels, checks module
' access and builds the "Create New" button. PopulateList builds a MySQL query from session values
' and the search box, then binds the rows to the grid. The page index, sort and search text live
' in session and ViewState, so they survive postbacks and the trip to NewReturnForm.aspx and back.
' Selecting a row or clicking "Create New" stores the transaction number and status in session
' before redirecting.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess
Imports System.Web
Imports MySql.Data.MySqlClient

Public Class NewReturnListForm
    Inherits System.Web.UI.Page

    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel

    Dim mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New UserAccess

    ''' <summary>
    ''' Formats a quantity with the session's quantity pattern. Input that is not numeric gives an
    ''' empty string instead of an error.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mReturnValue As String = ""
        Dim mQty As Double = 0
        If IsNumeric(iValue) Then
            mQty = CDbl(iValue)
            mReturnValue = String.Format(Session("Q_FormatQty"), mQty)
        End If
        Return mReturnValue
    End Function

    ''' <summary>
    ''' The IsNumeric check always passes for a Double, so the result always comes from the
    ''' session's price pattern.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mReturnValue As String = ""
        If IsNumeric(iValue) Then
            mReturnValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mReturnValue
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mReturnValue As String = ""
        If IsNumeric(iValue) Then
            mReturnValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mReturnValue
    End Function


    ''' <summary>
    ''' Runs before Load. The dynamically created button must exist this early on every request, or
    ''' its Click event will not fire on postback.
    ''' </summary>
    Private Sub NewReturnListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Return List")
        CheckUserAccess()
    End Sub

    ''' <summary>
    ''' Stores the access level in mModuleAccess. Page_Load reads it to decide whether to hide the
    ''' create button.
    ''' </summary>
    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.Returns, Session("dbName"))
        ' The redirect ends the request, so no buttons are created.
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' The ID "btnNewBranch" is what DisableButtons looks up. Keep the two in step.
    ''' </summary>
    Sub CreateButtons()
        Dim btnNew As New Button
        btnNew.ID = "btnNewBranch"
        btnNew.Text = "Create New"
        btnNew.Style.Item("background") = "#507CD1"
        btnNew.ForeColor = Color.White
        btnNew.Font.Bold = True
        AddHandler btnNew.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btnNew)
    End Sub

    ''' <summary>
    ''' Each FindControl result is used without a check, so the master page must contain all four
    ''' labels.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblusercd As New Label
        lblusercd = CType(Page.Master.FindControl("lblName"), Label)
        lblusercd.Text = CType(Session("usernm"), String)

        Dim lblbrcode As Label
        lblbrcode = CType(Page.Master.FindControl("lblBranch"), Label)
        lblbrcode.Text = CType(Session("brnme"), String)

        Dim lblDepartment As Label
        lblDepartment = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblDepartment.Text = CType(Session("departmentName"), String)

        Dim lblModule As Label
        lblModule = CType(Page.Master.FindControl("lblModule"), Label)
        lblModule.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Clears any transaction left from an earlier visit to the detail form, on every request.
        Session("transNo") = ""
        Session("transType") = ""
        If IsPostBack = False Then
            If mModuleAccess = UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If

            PopulateList()
        End If
    End Sub

    Sub DisableButtons()

        Dim mbutton As Button

        mbutton = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(mbutton) Then
            mbutton.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Defaults to "ASC" when nothing is stored yet. PopulateList flips it before its first use, so
    ''' the first click on a column sorts descending.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        Call PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional sortExpression As String = Nothing)
        Dim gSQL As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim mWhere As String = ""

        ' Restores the page saved by OnPageIndexChanging, so returning from the detail form shows
        ' the same grid page.
        gvList.PageIndex = Session("pagesession")
        ' Search text saved when a row was selected is put back once, then cleared, so a later
        ' return does not reuse it.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If


        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are doubled before escaping, so a typed backslash matches literally in
            ' LIKE. % and _ in the input still act as wildcards.
            Dim mSearch As String = MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
            mWhere = "    (p.transNo like '%" & mSearch & "%' " &
                     "      or " &
                     "      p.draftNo like '%" & mSearch & "%' " &
                     "      or " &
                     "      c.customername like '%" & mSearch & "%' " &
                     "      or " &
                     "      p.customerrefno like '%" & mSearch & "%' " &
                     "     ) "
        End If

        ' Open returns always show. Drafts with approvalStat 0 or 4 show only to the user who
        ' added them. Drafts with approvalStat 1 or 2 show to anyone. With a search, matching
        ' Closed and Draft rows are also allowed, and every row must match. For example, a
        ' Rejected draft (3) appears only through a matching search. The isActive test also drops
        ' rows that have no matching customer.
        sql = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo," &
            "        date_format(p.transdate,'%m/%d/%Y') as transdate," &
            "        ifnull(C.customerName,'') as customer," &
            "        ifnull(p.customerRefNo,'') as customerRefNo," &
            "        ifnull(p.`status`,'') as `status`," &
            "        ifNUll((Case p.approvalStat" &
            "                when 1 then 'Pending'" &
            "                when 2 then 'Approved'" &
            "                when 3 then 'Rejected' when 4 then 'For Edit'" &
            "                Else ''" &
            "                End),'') as approvalStat From Returnh p Left Join customer C on p.customercode = C.code Where p.brcode='" & Session("brcode") & "'" &
            "AND c.isActive = '1' " &
            "   and ( " &
            "           (p.`status` = 'Open') " &
            "               or " &
            "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "')      " &
            "               or " &
            "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 3 and ifnull(p.approvalStat,0) <> 4)      " &
            "                " & IIf(Trim(txtSearch.Text) = "", "", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " & mWhere & ") ") &
            "       ) " & IIf(Trim(txtSearch.Text) = "", "", " and " & mWhere & " ")



        ' Users outside this fixed set of user codes see only rows they added themselves.
        If (Session("usercd") <> "manager" And Session("usercd") <> "asantos" And Session("usercd") <> "bcruz" And Session("usercd") <> "dramos" And Session("usercd") <> "pqr" And Session("usercd") <> "xyz") Then
            sql += "AND p.addedByUser = '" & Session("usercd") & "' "
        End If

        ' Rows come newest first, capped at 1000. Grid sorting is done afterwards in memory, over
        ' those rows only.
        sql += "Order by p.dtadded desc Limit 1000 "

        dt = gSQL.GetSQLQuery(sql, Session("dbName"))

        ' A new sort request toggles the direction and remembers the column. Later rebinds, such
        ' as paging, reuse both without toggling.
        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            ViewState("SortExpression") = sortExpression
            dv.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView
            dv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dt
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cells are read by position, so reordering the grid's columns changes what is stored in
        ' session here.
        Dim mTransno As String = gvList.SelectedRow.Cells(1).Text
        Dim mStatus As String = gvList.SelectedRow.Cells(5).Text
        ' Saved so that PopulateList can restore the search when the user comes back.
        Session("Searchcode") = txtSearch.Text

        Session("transNo") = mTransno
        Session("stat") = mStatus
        Session("EditMode") = ""

        Response.Redirect("NewReturnForm.aspx")
    End Sub

    ''' <summary>
    ''' Empty session values tell the detail form to start a new return.
    ''' </summary>
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("NewReturnForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Changing pages runs the query again and keeps the current sort from ViewState.
        gvList.PageIndex = e.NewPageIndex
        Session("pagesession") = e.NewPageIndex
        Call PopulateList()
    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        ' A new search starts again from the first page.
        Session("pagesession") = 0
        Call PopulateList()
    End Sub

End Class
