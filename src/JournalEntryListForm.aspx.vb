Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess

''' <summary>
''' Lists journal entry headers, with an optional exact search on transaction number, and opens the
''' entry form for a selected or new entry. During Init the page fills the master labels and reads
''' the user's access to the journal entry module. Users with no access are redirected. Everyone
''' else gets the "Create New" button, which is created in code. Page_Load hides that button for
''' view-only users and rebinds the grid on every request. Sort, page and search events then rebind
''' it again.
''' </summary>
Public Class JournalEntryListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' This is set during Init by CheckUserAccess and read in Page_Load on the same request.
    ''' </summary>
    Dim mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New UserAccess

    Private Sub JournalEntryListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Journal Entry List Form")
        ' The button must be rebuilt in Init on every request so that its Click handler is wired
        ' before postback events are raised.
        CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.JournalEntry, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
            Exit Sub
        End If
        ' The button is created only for users who got past the NoAccess check.
        CreateButtons()
    End Sub

    Sub CreateButtons()
        Dim btnNew As New Button
        btnNew.ID = "btnNewJE"
        btnNew.Text = "Create New"
        btnNew.Style("background") = "#1565c0"
        btnNew.ForeColor = System.Drawing.Color.White
        btnNew.Font.Bold = True
        AddHandler btnNew.Click, AddressOf btnNewJE_Click
        ' The button is found again by the ID "btnNewJE" in DisableButtons.
        ActionPanel.Controls.Add(btnNew)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblText As Label = New Label
        lblText = CType(Page.Master.FindControl("lblName"), Label)
        lblText.Text = Session("usernm")

        lblText = CType(Page.Master.FindControl("lblBranch"), Label)
        lblText.Text = Session("brnme")

        lblText = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblText.Text = Session("departmentName")

        lblText = CType(Page.Master.FindControl("lblModule"), Label)
        lblText.Text = mTitle
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' View-only users keep the grid but lose the button that creates entries.
        If mModuleAccess = UserAccess.AccessType.View_only Then DisableButtons()
        ' transNo is cleared on every load, so a value left by an earlier visit does not reach the
        ' entry form.
        Session("transNo") = ""
        PopulateList()
    End Sub

    Sub DisableButtons()
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnNewJE"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
    End Sub

    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim filter As String = ""
        ' Draft entries show their draftNo in the transNo column. Posted entries show their real
        ' transNo.
        strSQL = "SELECT (case status when 'Draft' then draftNo else transNo end) as transNo, Origin, postingDate, dueDate, docdate, ref1, ref2, ref3, status FROM jeh "
        If txtSearch.Text <> "" Then
            ' The search filters on the table's own transNo column, because the alias of the same
            ' name is not visible in WHERE.
            strSQL = strSQL & "WHERE transNo = '" & Replace(Replace(txtSearch.Text, "\", "\\"), "'", "''") & "' "
        End If
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            ' Each sort click flips the direction. The first click stores "DESC" because the
            ' default is "ASC".
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            ' The sort expression is not saved, so paging and searching fall back to the query's
            ' own order.
            gvList.DataSource = dt
        End If

        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim mTransno As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = mTransno
        ' The ninth grid cell is passed as the entry's status alongside the transNo from the
        ' second cell.
        Session("stat") = gvList.SelectedRow.Cells(9).Text
        Response.Redirect("JournalEntryForm.aspx")
    End Sub

    Protected Sub btnNewJE_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        ' Clearing both values opens the form for a new entry.
        Session("EditMode") = ""
        Response.Redirect("~/Financials/JournalEntryForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' A page change rebinds without a sort, so rows return to query order.
        PopulateList()
    End Sub


    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub


End Class
