' Lists the session branch's sales quotations in a sortable, pageable grid. Selecting a row or
' creating a new quotation sends the user to SalesQuotationForm.aspx. At Init the page fills the
' master-page header labels, checks module access (redirecting when there is none) and adds a
' Create New button. Load then hides that button for view-only users and fills the grid on the
' first request. PopulateList builds one SQL query from the search box, session branch and user
' code, runs it through BasePage.GetSQLQuery, optionally sorts it in a DataView, and binds it.
' Session values carry the search text and the chosen transaction between this list and the
' editing form.
Imports System.Drawing.Color
Imports System.Web.UI
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Drawing
Imports System.Data
Imports System.Web
Imports System.Web.Mail
Imports System.Data.SqlClient.SqlDataAdapter
Imports System.Data.SqlClient
Imports BeldeTix.GlobalCode
Imports Newtonsoft.Json

Public Class SalesQuotationListForm
    Inherits System.Web.UI.Page

    '''<summary>
    '''txtSearch control.
    '''</summary>
    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnSearch control.
    '''</summary>
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''gvList control.
    '''</summary>
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''ActionPanel control.
    '''</summary>
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel

    ''' <summary>
    ''' Filled by CheckUserAccess during Init, so it already holds the user's access level when
    ''' Page_Load compares it with ViewOnly.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Returns an empty string for non-numeric input, e.g. "abc" gives "", and otherwise applies
    ''' the session quantity pattern.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim rString As String = ""
        If IsNumeric(iValue) = True Then
            rString = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return rString
    End Function

    Function DisplayPrice(ByVal iValue As Double) As String
        Dim rString As String = ""
        If IsNumeric(iValue) = True Then
            rString = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return rString
    End Function

    Function DisplayPercent(ByVal iValue As Double) As String
        Dim rString As String = ""
        If IsNumeric(iValue) = True Then
            rString = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return rString
    End Function

    ''' <summary>
    ''' Init runs before Load and before postback events. The dynamic button is therefore recreated
    ''' on every request, which its Click handler needs in order to fire.
    ''' </summary>
    Private Sub SalesQuotationListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Quotation List")

        CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.SalesQuotationTransactions, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' DisableButtons finds this button by the ID "btnNewBranch", so both places must use the same
    ''' ID.
    ''' </summary>
    Sub CreateButtons()
        Dim btn As New Button()
        btn.ID = "btnNewBranch"
        btn.Text = "Create New"
        btn.Style("background") = "#1565c0"
        btn.ForeColor = Color.White
        btn.Font.Bold = True
        AddHandler btn.Click, AddressOf btnNewBranch_Click
        Me.ActionPanel.Controls.Add(btn)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Redirect ends the request, so a session with no user code never reaches the label
        ' assignments below.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every request, postbacks included. The selection and Create New handlers run
        ' after Load and set these again before redirecting.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ViewOnly Then
                DisableButtons()
            End If

            PopulateList()
        End If
    End Sub

    Sub DisableButtons()
        Dim _btnNew As Button = TryCast(Me.ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(_btnNew) Then
            _btnNew.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Reads the last direction from ViewState and defaults to "ASC" when none has been stored.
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
    ''' The expression is stored so that later rebinds from paging or searching keep the same column
    ''' order.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim bspg As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim searchcriteria As String = ""

        ' Search text saved when leaving for the editing form is restored once and then cleared.
        ' Returning to the list reapplies the previous filter a single time.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are escaped for the SQL string and again for LIKE, and quotes are
            ' doubled. Percent and underscore still act as LIKE wildcards.
            Dim searchText As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")
            searchcriteria = "    (p.transNo like '%" & searchText & "%'" &
                       "       or       p.draftNo like '%" & searchText & "%'" &
                       "       or       c.customername like '%" & searchText & "%'" &
                       "       or       p.customerrefno like '%" & searchText & "%'" &
                      "      ) "
        End If

        ' Draft rows show their draft number in the transNo column. ApprovalStat codes 1 to 4
        ' become text, and any other value becomes empty.
        sql = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " &
              "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
              "       ifnull(C.customerName,'') as customer, " &
              "       format(p.totalPaymentDue,2) as totalPaymentDue, " &
              "       ifnull(p.`status`,'') as `status`, " &
              "       ifNUll((Case p.approvalStat " &
              "               when 1 then 'Pending' " &
              "               when 2 then 'Approved' " &
              "               when 3 then 'Rejected' when 4 then 'For Edit' " &
              "               Else '' " &
              "               End),'') as approvalStat " &
              "From SalesQuotationh p " &
              "Left Join customer C on p.customercode = C.code " &
              "Where p.brcode='" & Session("brcode") & "'" &
              "AND c.isActive = '1' "

        ' Without search text, the list shows open quotations, the user's own drafts with
        ' approvalStat null, 0 or 4, and any draft whose approvalStat is above 0 and not 3 or 4.
        ' With search text, closed quotations and all drafts are also allowed when they match, and
        ' the trailing AND restricts every row to the criteria. For example, searching "Q12" shows
        ' a closed quotation numbered Q12 but hides an open one without Q12 in any searched field.
        sql &= "   and ( " &
               "           (p.`status` = 'Open') " &
               "               or " &
               "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "')      " &
               "               or " &
               "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 3 and ifnull(p.approvalStat,0) <> 4)      " &
               "                " & IIf(Trim(txtSearch.Text) = "", "", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " & searchcriteria & ") ") &
               "       ) " &
               IIf(Trim(txtSearch.Text) = "", "", " and " & searchcriteria & " ")

        ' Users outside the first list of six codes see only the rows they added. The three codes
        ' in the inner list see rows added by any of those three.
        If Session("usercd") <> "manager" And Session("usercd") <> "jdoe" And Session("usercd") <> "msmith" And
            Session("usercd") <> "tbrown" And Session("usercd") <> "pgarcia" And Session("usercd") <> "lnguyen" Then
            If Session("usercd") = "kwilson" Or Session("usercd") = "sjones" Or
               Session("usercd") = "dmiller" Then

                sql = sql & "AND (p.addedByUser = 'kwilson' OR p.addedByUser = 'sjones' OR p.addedByUser = 'dmiller') "
            Else
                sql += "AND p.addedByUser = '" & Session("usercd") & "' "
            End If
        End If

        ' Limit 1000 is applied by the database before any DataView sort, so grid sorting only
        ' reorders those newest 1000 rows.
        sql += "Order by p.transNo desc Limit 1000 "

        dt = bspg.GetSQLQuery(sql, Session("dbName"))
        ' A new sort expression flips the stored direction on each call. Because the default is
        ' "ASC", the first click on a column sorts it descending and the second ascending. Rebinds
        ' without a new expression reuse the stored expression and direction unchanged.
        If sortExpression IsNot Nothing Then
            Dim dv As New DataView(dt)
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dv As New DataView(dt)
            dv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & Me.SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dt
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    ''' <summary>
    ''' Cells are read by position: index 1 is taken as the transaction number and index 5 as the
    ''' status. Reordering the grid's columns changes what is passed on.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim myID As String
        Dim myStat As String

        myID = gvList.SelectedRow.Cells(1).Text
        myStat = gvList.SelectedRow.Cells(5).Text

        ' The current search is saved so that PopulateList restores it when the user comes back to
        ' this list.
        Session("Searchcode") = txtSearch.Text
        Session("transNo") = myID
        Session("stat") = myStat
        Session("EditMode") = ""

        Response.Redirect("SalesQuotationForm.aspx?id=" & myID)
    End Sub

    ''' <summary>
    ''' Clears any selected transaction state, then opens the editing form with an empty id.
    ''' </summary>
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""

        Response.Redirect("SalesQuotationForm.aspx?id=")
    End Sub

    ''' <summary>
    ''' The new page index is also kept in session. PopulateList runs without an expression, so a
    ''' remembered sort still applies.
    ''' </summary>
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Session("pagesession") = e.NewPageIndex
        PopulateList()
    End Sub

    ''' <summary>
    ''' Rebinds with the current search text and remembered sort, and keeps the current page index.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
