Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports System.Web.UI.WebControls
Imports QCore

Partial Public Class DeliveryListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set in CheckUserAccess during Init and read again in Page_Load, where ViewOnly hides the
    ''' create button.
    ''' </summary>
    Dim mModuleAccess As QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess()
#Region "CodeGenerated functions"
    '******************************************************************************************************
    '*   CODE GENERATED USER DEFINED FUNCTION START
    '******************************************************************************************************
    Public Function DisplayQty(ByVal iValue As String) As String
        ' Text that IsNumeric rejects gives an empty string; numeric text is converted to Double
        ' and formatted with the pattern held in Session("Q_FormatQty").
        Dim retval As String = ""
        If IsNumeric(iValue) Then
            retval = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Formats the value with the pattern held in Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim retval As String = ""
        If IsNumeric(iValue) Then
            retval = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Formats the value with the pattern held in Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim retval As String = ""
        If IsNumeric(iValue) Then
            retval = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
        Return retval
    End Function

    '******************************************************************************************************
    '*   CODE GENERATED USER DEFINED FUNCTION ENDS
    '******************************************************************************************************

#End Region
    ''' <summary>
    ''' Init runs before Load, so the access level and the dynamic button are both in place before
    ''' Page_Load. Because the button is built in code, it has to be created again on every request,
    ''' postbacks included, or its Click handler would never fire.
    ''' </summary>
    Private Sub DeliveryListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Delivery List")
        Call CheckUserAccess()
    End Sub

    Public Sub CheckUserAccess()
        ' Access is looked up per request for the Delivery module, using the user code and
        ' database name kept in session.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QAccess.UserAccess.QObjModules.Delivery, Session("dbName"))

        If mModuleAccess = QAccess.UserAccess.AccessType.NoAccess Then

            ' Users with no access leave here, and no buttons are created for them.
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            ' load components as needed
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' Adds a "Create New" button to ActionPanel under the ID "btnNewBranch", which DisableButtons
    ''' later searches for.
    ''' </summary>
    Public Sub CreateButtons()
        Dim btnNewBranch As New Button()
        btnNewBranch.ID = "btnNewBranch"
        btnNewBranch.Text = "Create New"
        btnNewBranch.Style("background") = "#507CD1"
        btnNewBranch.ForeColor = Drawing.Color.White
        btnNewBranch.Font.Bold = True
        ' The handler is attached in code rather than markup, so it exists only on requests where
        ' CreateButtons has run.
        AddHandler btnNewBranch.Click, AddressOf btnNewBranch_Click
        ' Now add the Button to the Panel.
        ActionPanel.Controls.Add(btnNewBranch)

    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a logged-in user code, the request goes to the login page before the master page
        ' labels are filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Retrieve data of logged user to be used in masterpage
        Dim userName As New System.Web.UI.WebControls.Label()
        ' FindControl looks in the master page, so each label named here must exist there or the
        ' assignment on the next line fails.
        userName = CType(Page.Master.FindControl("lblName"), Label)
        userName.Text = CType(Session("usernm"), String)

        Dim branchName As New System.Web.UI.WebControls.Label()
        branchName = CType(Page.Master.FindControl("lblBranch"), Label)
        branchName.Text = CType(Session("brnme"), String)

        Dim departmentname As New System.Web.UI.WebControls.Label()
        departmentname = CType(Page.Master.FindControl("lblDepartment"), Label)
        departmentname.Text = CType(Session("departmentName"), String)

        'Set name of module
        Dim moduleName1 As New System.Web.UI.WebControls.Label()
        moduleName1 = CType(Page.Master.FindControl("lblModule"), Label)
        moduleName1.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These values are cleared on every request, postbacks included, so the list never carries
        ' a previously chosen transaction forward.
        Session("transNo") = ""
        Session("transType") = ""

        ' The grid is filled only on the first load; postbacks refill it through the sorting,
        ' paging and search handlers.
        If Not IsPostBack Then
            ' to load information, all information and details  
            If mModuleAccess = QAccess.UserAccess.AccessType.ViewOnly Then
                ' View-only users can browse the list but cannot start a new delivery.
                DisableButtons()
            End If
            ''initialization of page should put here
            PopulateList()

        End If
    End Sub

    Public Sub DisableButtons()
        ' Looks up the button by the ID given in CreateButtons; nothing happens if it is not
        ' found.
        Dim btnNewPayment = TryCast(Me.ActionPanel.FindControl("btnNewBranch"), System.Web.UI.WebControls.Button)

        If Not IsNothing(btnNewPayment) Then
            btnNewPayment.Visible = False
        End If

    End Sub

    Private Property SortDirection() As String
        Get
            ' When ViewState has no entry yet the direction reads as "ASC".
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' The expression is kept in ViewState so OnPageIndexChanging can reapply the same sort.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim datalist As New BasePage()
        Dim dtDetails As New DataTable
        Dim query As String = ""
        Dim searchquery As String = ""

        ' The page index is restored from session so that coming back from DeliveryForm shows the
        ' same grid page.
        gvList.PageIndex = Session("pagesession")

        ' Search text saved when a row was opened is restored once and then cleared, so it does
        ' not reapply on later visits.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        ' Single quotes are doubled and each backslash becomes four backslashes before the text
        ' goes into the LIKE patterns; for example O'Neil becomes O''Neil.
        Dim searchText As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")

        If Trim(txtSearch.Text) <> "" Then
            ' Matches the text anywhere in the transaction number, draft number, customer name or
            ' customer reference.
            searchquery = "    (p.transNo like '%" & searchText & "%'" & _
                          "       or       p.draftNo like '%" & searchText & "%'" & _
                          "       or       c.customername like '%" & searchText & "%'" & _
                          "       or       p.customerrefno like '%" & searchText & "%'" & _
                          "      ) "
        End If

        ' Draft rows show their draft number in the transNo column. Approval codes 1 to 4 become
        ' Pending, Approved, Rejected or For Edit, and any other value gives an empty string. Rows
        ' are limited to the session branch and to active or missing customers. Without search
        ' text, Open and Draft rows are listed; with search text, Closed rows are allowed too, but
        ' the search filter is ANDed onto the whole status group, so only matching rows appear.
        query = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo," & _
                "        date_format(p.transdate,'%m/%d/%Y') as transdate," & _
                "        ifnull(C.customerName,'') as customer," & _
                "        ifnull(p.`status`,'') as `status`," & _
                "        ifNUll((Case p.approvalStat " & _
                "               when 1 then 'Pending' " & _
                "               when 2 then 'Approved' " & _
                "               when 3 then 'Rejected' when 4 then 'For Edit'" & _
                "               Else ''" & _
                "               End),'') as approvalStat" & _
                " From Deliveryh p" & _
                " Left Join customer C on p.customercode = C.code" & _
                " Where p.brcode='" & Session("brcode") & "'" & _
                "AND (c.code is null or c.isActive = '1') " & _
                "   and ( " & _
                "           (p.`status` = 'Open') " & _
                "           /*    or " & _
                "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "')      " & _
                "               or " & _
                "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0) */ " & _
                "               or " & _
                "           (p.`status` = 'Draft') " & _
                      IIf(Trim(txtSearch.Text) = "", "", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " & searchquery & ") ") & _
                "       ) " & _
                      IIf(Trim(txtSearch.Text) = "", "", " and " & searchquery & " ")

        ' Users outside this fixed set of seven user codes see only the deliveries they added
        ' themselves.
        If Session("usercd") <> "manager" And Session("usercd") <> "jdoe" And Session("usercd") <> "asmith" And Session("usercd") <> "bjones" And Session("usercd") <> "ckent" And Session("usercd") <> "dprince" And Session("usercd") <> "rgray" Then
            query += "AND p.addedByUser = '" & Session("usercd") & "' "
        End If

        ' Newest first, capped at 1000 rows, so sorting and paging work only within those rows.
        query += "Order by p.dtadded desc Limit 1000 "


        dtDetails = datalist.GetSQLQuery(query, Session("dbName"))

        ' A Nothing argument fails this test, which leaves the data in query order. Each sorted
        ' call flips the stored direction, so the first click on a column, starting from the
        ' default "ASC", sorts it "DESC".
        If (TypeOf sortExpression Is String) Then
            Dim dataView As New DataView(dtDetails)
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")

            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dtDetails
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
        ' Cells are read by position: cell 1 holds the transaction number and cell 4 the status,
        ' so reordering the grid columns changes what is passed on.
        Dim transNo As String = CType(gvList.SelectedRow.Cells(1).Text, String)
        Dim stat As String = CType(gvList.SelectedRow.Cells(4).Text, String)
        ' The search text is saved so PopulateList can restore it when the user comes back to this
        ' list.
        Session("Searchcode") = txtSearch.Text
        Session("transNo") = transNo
        Session("stat") = stat
        Session("EditMode") = ""
        Response.Redirect("DeliveryForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty transNo and stat are passed to DeliveryForm when a new delivery is started.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("DeliveryForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Saving the index in session lets PopulateList, which reads it back, keep this page.
        Session("pagesession") = e.NewPageIndex
        Dim mSortExpression As String = TryCast(ViewState("SortExpression"), String)
        If mSortExpression IsNot Nothing Then
            ' PopulateList flips the direction, so flip it first to keep the current one.
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")
        End If
        PopulateList(mSortExpression)
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search always starts at the first page of results.
        Session("pagesession") = 0
        PopulateList()
    End Sub
End Class
