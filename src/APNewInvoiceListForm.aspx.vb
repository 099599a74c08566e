' Lists the session branch's A/P invoice headers in a grid and sends the user to the invoice entry
' form, either for a new invoice or for the chosen row. Init fills the master page labels, checks
' module access and creates the create button; Load then hides that button for read-only users and
' binds the grid on the first request. The page index and search text are kept in session, and the
' sort in view state, so the list can be rebuilt after paging, sorting, searching or returning
' from the entry form. Row selection and the create button pass their values to the entry form
' through session.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore.QAccess
Partial Public Class APNewInvoiceListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set during Init by CheckUserAccess and read in Load; it is not kept in view state, so it is
    ''' recomputed on every request.
    ''' </summary>
    Private mModuleAccess As UserAccess.AccessType
    Private QUserAccess As New UserAccess
    ''' <summary>
    ''' Returns an empty string for non-numeric text; otherwise the value is formatted with the
    ''' session's Q_FormatQty pattern.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) = True Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    ''' <summary>
    ''' Formats with the session's Q_FormatPrice pattern; DisplayPercent works the same way with
    ''' Q_FormatPercent.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) = True Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) = True Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function
    ''' <summary>
    ''' Runs before Load and before postback events, so the dynamically created button exists on
    ''' every request and its Click can still fire on postback.
    ''' </summary>
    Private Sub APNewInvoiceListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("AP Invoice List")
        CheckUserAccess()
    End Sub
    Sub CheckUserAccess()

        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.modAPDirectInvoice, Session("dbName"))

        ' NoAccess leaves the page; every other level gets the button, and Load hides it again for
        ' Read access.
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If

    End Sub
    Sub CreateButtons()
        'Create Button Programmatically.
        Dim btn As New Button()
        ' DisableButtons looks the button up by this ID, so the two must match.
        btn.ID = "btnNewBranch"
        btn.Text = "Create New"
        btn.Style("background") = "#507CD1"
        btn.ForeColor = Color.White
        btn.Font.Bold = True
        'add new button method click handler
        AddHandler btn.Click, AddressOf btnNewBranch_Click
        'add new button control to panel control
        ActionPanel.Controls.Add(btn)
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the response, so the labels below are only filled for a logged-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        ' The master page must supply these four labels, because FindControl returns Nothing when
        ' one is absent.
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")

        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")

        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")

        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle

    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' These are cleared on every request, postbacks included.
        Session("transNo") = ""
        Session("transType") = ""

        ' Postbacks rely on the grid's view state unless a handler rebinds it.
        If Not IsPostBack Then
            If mModuleAccess = UserAccess.AccessType.Read Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub
    Sub DisableButtons()
        'disable create button accdg user type
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Falls back to ASC until a sort has been chosen; the value lives in view state, so it lasts
    ''' only for this page's postbacks.
    ''' </summary>
    Private Property SortDirection As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property
    ''' <summary>
    ''' The expression is saved so that later rebinds from paging or searching keep the same order.
    ''' </summary>
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        ' On the first visit the session value is Nothing, and CInt gives 0, so the first page is
        ' shown.
        gvList.PageIndex = CInt(Session("pagesession"))

        'for search code of edi purposes
        If Session("Searchcode") <> "" Then
            ' Search text stored by OnSelectedIndexChanged is restored once and then cleared, so
            ' it does not stick on later visits.
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If
        Dim base As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim SQLSearch As String = ""
        If Trim(txtSearch.Text) <> "" Then
            ' The term is matched as a substring of five columns. Backslashes are doubled before
            ' escaping so that, once MySQL unescapes the literal, LIKE still sees an escaped
            ' backslash and matches a literal one.
            SQLSearch = "    (p.transNo like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" & _
                        "       or       p.draftNo like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" & _
                        "       or       c.code like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" & _
                        "       or       c.vendorname like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" & _
                        "       or       p.vendorrefno like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" & _
                        "      ) "
        End If
        ' Drafts show their draft number. Rows kept are Open ones, the current user's unsubmitted
        ' (0 or null) or For Edit (4) drafts, and anyone's other drafts except Rejected (3). A
        ' search also admits matching Closed and Draft rows, and the trailing AND then limits
        ' every row to matches. For example, a Rejected draft appears only when a search term
        ' matches it.
        sql = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " & _
                        "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
                        "       ifnull(C.vendorName,'') as vendorName, " & _
                        "       format(P.totalPaymentDue,2) as totalPaymentDue, " & _
                        "       format(P.amountPaid,2) as amountPaid, " & _
                        "       format(P.amountBalance,2) as amountBalance, " & _
                        "       ifnull(p.`status`,'') as `status`, " & _
                        "       ifNUll((Case p.approvalStat  " & _
                        "               when 1 then 'Pending' " & _
                        "               when 2 then 'Approved' " & _
                        "               when 3 then 'Rejected' when 4 then 'For Edit' " & _
                        "               Else '' " & _
                        "               End),'') as approvalStat" & _
                        " From apinvoiceh p Left Join vendor C on p.vendorcode = C.code Where p.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'" & _
                        "   and ( " & _
                        "           (p.`status` = 'Open') " & _
                        "               or " & _
                        "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & MySqlHelper.EscapeString(CStr(Session("usercd")) & "") & "')      " & _
                        "               or " & _
                        "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 3 and ifnull(p.approvalStat,0) <> 4)      " & _
                        "                " & IIf(Trim(txtSearch.Text) = "", "", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " & SQLSearch & ") ") & _
                        "       ) " & _
                        IIf(Trim(txtSearch.Text) = "", "", " and " & SQLSearch & " ") & _
                        "   and p.`invType` = 'A/P Invoice'" & _
                        "Order by p.TransNo "

        dt = base.GetSQLQuery(sql, Session("dbName"))

        'populate gridview
        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            ' Each header click flips the direction whatever the column: after Vendor ASC,
            ' clicking Date sorts Date DESC.
            Me.SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & SortDirection
            Me.gvList.DataSource = dv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            ' Keeps the last chosen sort without flipping its direction.
            Dim dv As DataView = dt.AsDataView()
            dv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & SortDirection
            Me.gvList.DataSource = dv
        Else
            Me.gvList.DataSource = dt
        End If

        ' With no sort chosen, rows keep the query's order by transaction number.
        Me.gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Only data rows get the hover highlight; header and pager rows keep their style.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        ' These cell positions must match the grid's column layout. Cell 1 holds the displayed
        ' number, which is the draft number for drafts.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Dim transType As String = gvList.SelectedRow.Cells(7).Text
        Session("transNo") = transNo
        Session("stat") = transType
        ' Saved so that PopulateList can restore the filter when the user comes back to this list.
        Session("Searchcode") = txtSearch.Text
        Session("EditMode") = ""
        Response.Redirect("APNewInvoiceForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' This clears the same session values that row selection fills, so no earlier invoice is
        ' carried into the entry form.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("APNewInvoiceForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Stored in session because PopulateList reads the page index from there, not from the
        ' grid.
        Session("pagesession") = e.NewPageIndex
        PopulateList()
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new filter may produce fewer pages, so the list goes back to the first page.
        Session("pagesession") = 0
        PopulateList()
    End Sub
End Class
