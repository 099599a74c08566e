' Lists A/R credit memos for the session's branch in a grid, filtered by a search box and by which
' drafts the user may see, and hands a chosen memo to ARCreditMemoForm.aspx through session
' values. At Init the page fills the master-page labels, checks the user's access to the credit
' memo module and adds a Create New button to the action panel. Load hides that button for
' read-only users and fills the grid on the first request. Searching, paging and sorting each
' rebuild and rerun the query through PopulateList. The session keys Searchcode and pagesession
' carry the search text and page index to the edit form and back.
Imports QCore
Imports QCore.QAccess
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class ARCreditMemoListForm
    Inherits System.Web.UI.Page

    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel

    ''' <summary>
    ''' Set during Init by CheckUserAccess and read later in Page_Load, so the Init step must run
    ''' first.
    ''' </summary>
    Dim mModuleAccess As UserAccess.AccessType
    Private QUserAccess As New UserAccess

#Region "Functions"
    ''' <summary>
    ''' Each display helper formats with a format string kept in session and returns an empty string
    ''' for a non-numeric value; DisplayQty converts its text with CDbl first.
    ''' </summary>
    Function DisplayQty(iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
    End Function
    Function DisplayPrice(iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
    End Function
    Function DisplayPercent(iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
    End Function
    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, so a missing session value becomes an
    ''' empty SQL literal.
    ''' </summary>
    Private Function SqlEscape(value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End Region
#Region "Initiate"

    ''' <summary>
    ''' The button is created at Init on every request, including postbacks, so it exists again when
    ''' its Click event is raised.
    ''' </summary>
    Private Sub ARCreditMemoListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("A/R Credit Memo List")
        CheckUserAccess()
    End Sub
    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.AR_CREDIT_MEMO, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.ACCESS_DENIED Then
            ' Response.Redirect ends the request here, so denied users never get the Create New
            ' button.
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    Sub CreateButtons()
        Dim btnCreateNew As New Button

        'Server button
        '-----------
        btnCreateNew.ID = "btnNewBranch"
        btnCreateNew.Text = "Create New"
        btnCreateNew.Style("background") = "#507CD1"
        btnCreateNew.ForeColor = Drawing.Color.White
        btnCreateNew.Font.Bold = True
        AddHandler btnCreateNew.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btnCreateNew)

    End Sub
    Sub InitiatePageDisplay(mTitle As String)
        'Test if session is nothing
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblNme As New Label
        lblNme = CType(Page.Master.FindControl("lblName"), Label)
        lblNme.Text = Session("usernm")

        Dim lblBrn As Label
        lblBrn = CType(Page.Master.FindControl("lblBranch"), Label)
        lblBrn.Text = Session("brnme")

        Dim lblBrnDept As Label
        lblBrnDept = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblBrnDept.Text = Session("departmentName")

        Dim lblForm As Label
        lblForm = CType(Page.Master.FindControl("lblModule"), Label)
        lblForm.Text = mTitle
    End Sub
#End Region
#Region "Page Load"

    Protected Sub Page_Load(ByVal sender As Object,
                            ByVal e As System.EventArgs) Handles Me.Load

        ' This runs on postbacks too; the selection and Create New handlers set transNo again
        ' before they redirect.
        Session("transNo") = "" : Session("transType") = ""
        If Not IsPostBack Then
            ' Only on the first request, after CheckUserAccess has already set mModuleAccess
            ' during Init.
            If mModuleAccess = UserAccess.AccessType.READ_ONLY Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub

    Sub DisableButtons()
        Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btnAdd) Then btnAdd.Visible = False
    End Sub
    Private Property SortDirection() As String
        Get
            ' Kept in ViewState so it survives postbacks; it reads as "ASC" until first set.
            Return (IIf(ViewState("SortDirection") IsNot Nothing,
                   Convert.ToString(ViewState("SortDirection")), "ASC"))
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim SQLQuery As String = ""
        Dim sqlCondition As String = ""
        Dim dt As DataTable = New DataTable()
        Dim objCon As New BasePage

        ' A missing session value converts to page 0.
        gvList.PageIndex = Session("pagesession")
        'Search from List
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are doubled before SqlEscape doubles them again: typing a\b gives a\\\\b
            ' in the SQL, the string a\\b, which LIKE matches against a literal a\b. The % and _
            ' characters still act as wildcards.
            sqlCondition = "    (p.transNo like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                            "      or " &
                            "      p.draftNo like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                            "      or " &
                            "      c.customername like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                            "      or " &
                            "      p.customerrefno like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
                            "      ) "
        End If

        ' The shown number is the draft number for Draft rows, otherwise the transaction number.
        ' Rows kept: Open memos, the user's own drafts with no approval status or with status 4,
        ' any drafts with status 1 to 3, and Closed memos only when search text is given. The
        ' search condition is also ANDed onto the whole group. The WHERE test on c.isActive means
        ' each row needs an active matching customer.
        SQLQuery = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " &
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
                   "From arcreditmemoh p " &
                   "Left Join customer C on p.customercode = C.code " &
                   "Where p.brcode='" & SqlEscape(Session("brcode")) & "'" &
                   "AND c.isActive = '1' " &
                   "   and ( " &
                   "           (p.`status` = 'Open') " &
                   "               or " &
                   "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & SqlEscape(Session("usercd")) & "')      " &
                   "               or " &
                   "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
                   "                " & IIf(Trim(txtSearch.Text) = "", "", " or (p.`status`= 'Closed' and " & sqlCondition & ") ") &
                   "       ) " & IIf(Trim(txtSearch.Text) = "", "", " and " & sqlCondition & " ")

        ' Users outside this fixed set of user codes see only memos they added themselves.
        If Session("usercd") <> "manager" And
            Session("usercd") <> "ajones" And
            Session("usercd") <> "bsmith" And
            Session("usercd") <> "cbrown" And
            Session("usercd") <> "dtaylor" And
            Session("usercd") <> "ewilson" Then
            SQLQuery += "AND p.addedByUser = '" & SqlEscape(Session("usercd")) & "' "
        End If

        ' The 2000-row limit is applied after ordering by date added, newest first, so a grid sort
        ' only reorders those rows.
        SQLQuery += "Order by p.dtadded desc Limit 2000 "

        dt = objCon.GetSQLQuery(SQLQuery, Session("dbName"))


        ' Every sort request flips the stored direction whichever column is clicked. The default
        ' "ASC" flips to "DESC", so the first sort is descending. Paging and searching call
        ' PopulateList without an expression, so the sort is dropped.
        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If

        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Hover highlight for data rows only; header and footer rows keep their style.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The transaction number and status are read from the second and eighth cells, so these
        ' indexes must follow the grid's column order. For drafts the number is the draft number.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Dim stat As String = gvList.SelectedRow.Cells(7).Text

        ' Saving the search text lets PopulateList restore it when the user returns to this list.
        Session("Searchcode") = txtSearch.Text
        Session("transNo") = transNo
        Session("stat") = stat
        Session("EditMode") = ""
        Response.Redirect("ARCreditMemoForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' The cleared selection sends the user to the credit memo form with no memo chosen.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("ARCreditMemoForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' The page index is also kept in session, so it survives the trip to the edit form and
        ' back.
        Session("pagesession") = e.NewPageIndex
        PopulateList()
    End Sub
    'search
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' The search resets to the first page, since the old index may not exist in the new
        ' results.
        Session("pagesession") = 0
        PopulateList()
    End Sub

#End Region

End Class
