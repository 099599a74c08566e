' Lists the session branch's AP credit memo headers in a GridView, joined to vendor names, and
' opens a chosen memo in apcreditMemoForm.aspx. Init fills the master page's header labels and
' checks module access, redirecting or adding a Create New button. Load clears the transaction
' keys and fills the grid on the first request. Search, paging and header sorting all re-run
' PopulateList. The session keys pagesession and Searchcode carry the page index and search text
' to the edit form and back, so the list reopens where the user left it.
Option Explicit On
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class APCreditMemoListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Init and read in Page_Load, so it is always filled before Load checks it.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Takes a string so that a non-numeric value returns an empty string instead of failing in
    ''' CDbl. Numeric values use the session's Q_FormatQty pattern.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim result As String = ""
        If IsNumeric(iValue) Then
            result = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Formats with the session's Q_FormatPrice pattern.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim result As String = ""
        If IsNumeric(iValue) Then
            result = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return result
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim result As String = ""
        If IsNumeric(iValue) Then
            result = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return result
    End Function

    Private Sub apcreditMemoListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Runs first so that a visitor without a session user is redirected before any access
        ' lookup.
        InitiatePageDisplay("A/R Credit Memo List")
        CheckUserAccess()
    End Sub

    Public Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.APCreditMemo, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            ' The button is created during Init on every request, postbacks included, so its Click
            ' handler is attached before ASP.NET raises postback events. Adding it later would
            ' lose the click.
            CreateButtons()
        End If
    End Sub

    Public Sub CreateButtons()
        Dim newButton As New Button
        newButton.ID = "btnNewBranch"
        newButton.Text = "Create New"
        newButton.Style("background") = "#507CD1"
        newButton.ForeColor = System.Drawing.Color.White
        newButton.Font.Bold = True
        AddHandler newButton.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(newButton)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response here, so the labels below are only filled for a
        ' logged-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every request, postbacks included.
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.DisplayOnly Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub

    Public Sub DisableButtons()
        Dim newButton As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(newButton) Then
            newButton.Visible = False
        End If
    End Sub

    Private Property SortDirection() As String
        Get
            ' Defaults to ASC when no sort has been stored yet.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' Stored so that later repopulations from paging or search keep the chosen column.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        ' A page index that was never stored converts to 0.
        gvList.PageIndex = Session("pagesession")
        ' Search text saved when leaving for the edit form is restored once, then cleared so it
        ' does not reapply later.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim searchFilter As String = ""

        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are doubled before escaping because backslash is LIKE's escape
            ' character. For example, typed a\b becomes a\\b, then a\\\\b in the SQL literal,
            ' which LIKE reads as a literal a\b.
            Dim searchText As String = MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
            searchFilter = "    (p.transNo like '%" + searchText + "%'" & _
                           "       or       p.draftNo like '%" + searchText + "%'" & _
                           "       or       c.code like '%" + searchText + "%'" & _
                           "       or       c.vendorname like '%" + searchText + "%'" & _
                           "       or       p.vendorrefno like '%" + searchText + "%'" & _
                           "      ) "
        End If

        ' Rows shown are Open memos, the user's own drafts that are unsubmitted (approvalStat null
        ' or 0) or returned for edit (4), and any user's drafts with approvalStat 1 or 2. When
        ' search text is given, Closed memos and other Drafts also qualify if they match, and
        ' every row must match the filter. For example, another user's rejected draft (3) appears
        ' only through a matching search. Drafts display draftNo as their number.
        sql = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo," & _
              "        date_format(p.transdate,'%m/%d/%Y') as transdate," & _
              "        ifnull(C.vendorName,'') as vendorName," & _
              "        format(P.totalPaymentDue,2) as totalPaymentDue," & _
              "        format(P.amountPaid,2) as amountPaid," & _
              "        format(P.amountBalance,2) as amountBalance," & _
              "        ifnull(p.`status`,'') as `status`," & _
              "        ifNUll((Case p.approvalStat" & _
              "                when 1 then 'Pending'" & _
              "                when 2 then 'Approved'" & _
              "                when 3 then 'Rejected' when 4 then 'For Edit'" & _
              "                Else ''" & _
              "                End),'') as approvalStat From apcreditmemoh p Left Join vendor C on p.vendorcode = C.code Where p.brcode='" & Session("brcode") & "'" & _
              "   and ( " & _
              "           (p.`status` = 'Open') " & _
              "               or " & _
              "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "')      " & _
              "               or " & _
              "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 3 and ifnull(p.approvalStat,0) <> 4)      " & _
              "                " & IIf(Trim(txtSearch.Text) = "", "", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " + searchFilter + ") ") & _
              "       ) " & _
              IIf(Trim(txtSearch.Text) = "", "", " and " + searchFilter + " ") & _
              "Order by TransNo "

        dt = bp.GetSQLQuery(sql, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            ' Each header click flips the stored direction, and that direction is shared by all
            ' columns. The first click turns the default ASC into DESC, and a second click gives
            ' ASC.
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            ' Keeps the last chosen sort without flipping its direction.
            Dim dv As DataView = dt.AsDataView()
            dv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & Me.SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dt
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Highlights the row under the mouse and restores white when the mouse leaves.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cells are read by position, so the grid markup must keep the transaction number in
        ' column 1 and the status in column 7.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Dim stat As String = gvList.SelectedRow.Cells(7).Text
        Session("transNo") = transNo
        Session("stat") = stat
        ' Saved so that PopulateList restores the search when the user returns.
        Session("Searchcode") = txtSearch.Text
        Session("EditMode") = ""
        Response.Redirect("apcreditMemoForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Clears any earlier selection so that the edit form opens without a previous transaction.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("apcreditMemoForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Saved so that the page survives the trip to the edit form and back.
        Session("pagesession") = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search changes the result set, so paging restarts at the first page.
        Session("pagesession") = 0
        PopulateList()
    End Sub
End Class
