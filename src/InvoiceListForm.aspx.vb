' Lists the branch's A/R invoices in a sortable, pageable grid and sends the user to
' ARInvoiceForm.aspx to open one or create one. On Init the page fills the master page's header
' labels, redirects users with no module access, and otherwise adds a "Create New" button; Load
' then hides that button for read-only access and fills the grid on the first request.
' PopulateList builds one MySQL query from the search box and session values, and sorting, paging
' and searching all call back into it. Session carries the page index, the saved search text and
' the chosen transaction between this page and the invoice form.
Imports QCore.QAccess.UserAccess
Imports System.Web
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class InvoiceListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set in CheckUserAccess during Init and read in Page_Load, which relies on Init running
    ''' before Load.
    ''' </summary>
    Dim mModuleAccess As AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Takes a string so non-numeric text yields an empty string instead of a conversion error; the
    ''' composite format comes from Session("Q_FormatQty").
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim stringout As String = ""
        If IsNumeric(iValue) Then
            stringout = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return stringout
    End Function

    ''' <summary>
    ''' A Double always passes IsNumeric, so any conversion of a bound value happens in the caller.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim stringout As String = ""
        If IsNumeric(iValue) Then
            stringout = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return stringout
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim stringout As String = ""
        If IsNumeric(iValue) Then
            stringout = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return stringout
    End Function

    ''' <summary>
    ''' The header labels are filled first, then access decides between redirecting and adding the
    ''' button.
    ''' </summary>
    Private Sub InvoiceListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Invoice List")
        CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        ' The result drives the whole page: NoAccess redirects, and ReadAccess later hides the new
        ' button in Page_Load.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.AR_Invoice, Session("dbName"))
        If mModuleAccess = AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
            Exit Sub
        End If

        CreateButtons()
    End Sub
    Sub CreateButtons()
        Dim btnNew As New Button
        ' This ID must match the lookup in DisableButtons.
        btnNew.ID = "btnNewBranch"
        btnNew.Text = "Create New"
        btnNew.Style("background") = "#507CD1"
        btnNew.ForeColor = Drawing.Color.White
        btnNew.Font.Bold = True
        ' The button is created in Init on every request, so it exists in time for its Click event
        ' to fire on postback.
        AddHandler btnNew.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btnNew)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        ' Each label must exist on the master page, or setting Text fails.
        lbl = Me.Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")

        lbl = Me.Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")

        lbl = Me.Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")

        lbl = Me.Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These are cleared on every load, including postbacks; OnSelectedIndexChanged runs after
        ' Load and sets transNo again before redirecting.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            ' This runs only on the first request; Visible is kept in view state afterwards, so
            ' the button stays hidden on postbacks.
            If mModuleAccess = AccessType.ReadAccess Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub
    Sub DisableButtons()
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)

        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Defaults to "ASC" when nothing is stored, and view state keeps it across postbacks.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, _
                Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        ' The expression is saved so OnPageIndexChanging can reapply it.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim SQL As String
        Dim wC As String
        Dim dt As New Data.DataTable
        Dim db As New BasePage

        wC = ""
        SQL = ""

        ' The page index is restored from session; btnSearch_Click resets it to 0.
        gvList.PageIndex = Session("pagesession")

        ' The search text saved when opening an invoice is restored once, then cleared, so coming
        ' back shows the same filtered list.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Not Trim(txtSearch.Text) = "" Then
            ' The text matches when any of the four columns contains it, so "INV" matches a
            ' transNo "AR-INV-0001". Doubling backslashes before EscapeString turns one backslash
            ' into four in the SQL literal, which becomes two in the LIKE pattern and matches one
            ' literal backslash.
            wC = _
                "    (p.transNo like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'  " & _
                "     or  " & _
                "     p.draftNo like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'  " & _
                "     or  " & _
                "     c.customername like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'  " & _
                "     or  " & _
                "     p.customerrefno like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'  " & _
                "    ) "
        End If

        ' Closed invoices are listed only when there is search text. The same search filter is
        ' also ANDed onto every status, so a search narrows open and draft rows too. Drafts with
        ' approvalStat 0 or 4 show only to the user who added them. Only the newest 1000 rows by
        ' dtAdded are fetched, and sorting reorders just those. The date and amounts are shown as
        ' formatted text, so the grid sorts them by the raw values kept beside them as "...Sort".
        SQL = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " & _
              "       date_format(p.transdate,'%m/%d/%Y') as transdate, p.transdate as transdateSort, " & _
              "       ifnull(C.customerName,'') as customer, " & _
              "       format(P.totalPaymentDue,2) as totalPaymentDue, P.totalPaymentDue as totalPaymentDueSort, " & _
              "       format(P.amountPaid,2) as amountPaid, P.amountPaid as amountPaidSort, " & _
              "       format(P.amountBalance,2) as amountBalance, P.amountBalance as amountBalanceSort, " & _
              "       ifnull(p.`status`,'') as `status`, " & _
              "       ifNUll((Case p.approvalStat " & _
              "               when 1 then 'Pending' " & _
              "               when 2 then 'Approved' " & _
              "               when 3 then 'Rejected' when 4 then 'For Edit' " & _
              "               Else '' " & _
              "               End),'') as approvalStat " & _
              "From invoiceh p " & _
              "Left Join customer C on p.customercode = C.code " & _
              "Where p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" & _
              "   and ( " & _
              "           (p.`status` = 'Open') " & _
              "               or " & _
              "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "')      " & _
              "               or " & _
              "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " & _
              "                " & IIf(Trim(txtSearch.Text) = "", "", " or (p.`status`= 'Closed' and " & wC & ") ") & _
              "       ) " & _
              IIf(Trim(txtSearch.Text) = "", "", " and " & wC & " ") & _
              "   and p.`invType` = 'A/R Invoice' "

        ' Users outside this fixed set of user codes see only the invoices they added; the listed
        ' codes see every invoice of the branch.
        If Session("usercd") <> "manager" _
               And Session("usercd") <> "approver01" _
               And Session("usercd") <> "approver02" _
               And Session("usercd") <> "approver03" _
               And Session("usercd") <> "approver04" _
               And Session("usercd") <> "approver05" _
               And Session("usercd") <> "approver06" Then
            SQL += "AND p.addedByUser = '" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' "
        End If

        ' This is appended last so that the ordering and the row limit follow every filter.
        SQL += "Order by p.dtAdded desc Limit 1000 "

        dt = db.GetSQLQuery(SQL, Session("dbName"))

        If Not sortExpression Is Nothing Then
            Dim dataView As Data.DataView = dt.AsDataView()
            ' Each sorted call flips the stored direction, so starting from the default "ASC" the
            ' first sort is descending, and clicking again toggles it, even when the column
            ' changes.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")

            ' The grid's sort expression must name a column of dt, such as transdateSort.
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If (e.Row.RowType = DataControlRowType.DataRow) Then
            ' The hover highlight is applied in the browser only and does not post back.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cells are read by position, so the grid's column order must put transNo in cell 1 and
        ' status in cell 7; for drafts this transNo holds the draftNo chosen by the query.
        Dim transno As String = gvList.SelectedRow.Cells(1).Text
        Dim status As String = gvList.SelectedRow.Cells(7).Text
        ' Saved so PopulateList restores the same search after returning from the invoice form.
        Session("Searchcode") = txtSearch.Text
        Session("transNo") = transno
        Session("stat") = status
        Session("EditMode") = ""

        Response.Redirect("ARInvoiceForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Blank values send the invoice form no transaction number or status.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("ARInvoiceForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Storing the index in session keeps the same page when PopulateList runs again, including
        ' after returning from the invoice form.
        gvList.PageIndex = e.NewPageIndex
        Session("pagesession") = e.NewPageIndex
        Dim mSortExpression As String = TryCast(ViewState("SortExpression"), String)
        If mSortExpression IsNot Nothing Then
            ' PopulateList flips the direction, so flip it first to keep the current one.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
        End If
        PopulateList(mSortExpression)
    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        ' A new search always starts on the first page.
        Session("pagesession") = 0
        PopulateList()
    End Sub

End Class
