' Lists the incoming payments of the session's branch in a grid with search, sorting and paging,
' and sends the user to IncomingPaymentForm.aspx for a chosen or new payment through session keys.
' Init fills the master page labels, checks module access and adds the Create New button, in that
' order; Load then hides the button for read-only users and binds the list on the first request.
' PopulateList builds one three-branch SQL query from the search box and session values and binds
' either the raw table or a sorted view. Sorting, paging and searching all rebind through
' PopulateList, with the sort column and direction kept in ViewState between postbacks.
Imports System.Drawing
Imports System.Web.UI.WebControls
Public Class IncomingPaymentListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set in Init on every request and read in Page_Load; Init always runs before Load, so the
    ''' value is current when Load checks it.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Module identifier passed to GetUserAccess to get this page's access level.
    ''' </summary>
    Const CurrentModule As QCore.QAccess.UserAccess.QObjModules = 42
    ''' <summary>
    ''' Formats the value with the session's quantity format string after converting it to Double;
    ''' text that is not numeric gives an empty string.
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim stat As String = ""
        If IsNumeric(iValue) Then
            stat = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return stat
    End Function

    ''' <summary>
    ''' Formats the value with the session's price format string.
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim stat As String = ""
        If IsNumeric(iValue) Then
            stat = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return stat
    End Function

    ''' <summary>
    ''' Formats the value with the session's percent format string.
    ''' </summary>
    Public Function DisplayPercent(iValue As Double) As String
        Dim stat As String = ""
        If IsNumeric(iValue) Then
            stat = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return stat
    End Function

    ''' <summary>
    ''' InitiatePageDisplay runs first because it redirects a user with no session login, which ends
    ''' the request before CheckUserAccess reads Session("usercd").
    ''' </summary>
    Private Sub IncomingPaymentListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Incoming Payment List")

        ' Set reference in access
        Call CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        ' No access sends the user to the denied page, and Response.Redirect ends the request
        ' there; any other level keeps the page and adds the Create New button.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), CurrentModule, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            Call CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' Called from Init on every request, including postbacks, so the dynamic button exists again
    ''' when ASP.NET dispatches its Click event; a button added only on the first load would not
    ''' raise btnNewBranch_Click. Its ID is the key DisableButtons looks up.
    ''' </summary>
    Sub CreateButtons()
        Dim btnCreate As New Button()
        btnCreate.ID = "btnNewBranch"
        btnCreate.Text = "Create New"
        btnCreate.Style.Item("background") = "#507CD1"
        btnCreate.ForeColor = Color.White
        btnCreate.Font.Bold = True
        AddHandler btnCreate.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btnCreate)
    End Sub

    ''' <summary>
    ''' Requires the master page to contain lblName, lblBranch and lblModule; if FindControl returns
    ''' Nothing, setting Text throws.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim labelCntrl = New Label()
        labelCntrl = Page.Master.FindControl("lblName")
        labelCntrl.Text = Session("usernm")

        labelCntrl = Page.Master.FindControl("lblBranch")
        labelCntrl.Text = Session("brnme")

        labelCntrl = Page.Master.FindControl("lblModule")
        labelCntrl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These keys are cleared on every load, postbacks included; grid selection and Create New
        ' set Session("transNo") again in event handlers, which run after Load, just before
        ' redirecting.
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            ' Read-only access hides the Create New button. This runs only on the first load.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ReadOnly Then Call DisableButtons()
            Call PopulateList()
        End If
    End Sub

    Sub DisableButtons()
        ' TryCast gives Nothing if the button was not added, and then nothing is hidden.
        Dim btnbtn As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btnbtn) Then
            btnbtn.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Defaults to ASC when ViewState holds no direction.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' The direction flips on every sort click, whichever column is clicked. With nothing
        ' stored, ASC flips to DESC, so the first click sorts descending.
        SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
        Call PopulateList(e.SortExpression)
    End Sub

    ''' <summary>
    ''' Doubles each backslash and each single quote so the value can sit inside a single-quoted SQL
    ''' literal; Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlText(value As Object) As String
        Dim text As String = Convert.ToString(value)
        Return text.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Adds a typed copy of a text column and returns the name to sort on. Rows whose text does not
    ''' parse keep DBNull in the copy. Any other column name is returned unchanged and sorted as it
    ''' stands.
    ''' </summary>
    Private Function SortableColumn(table As DataTable, columnName As String) As String
        If String.Equals(columnName, "transdate", StringComparison.OrdinalIgnoreCase) Then
            table.Columns.Add("transdateSort", GetType(DateTime))
            For Each row As DataRow In table.Rows
                Dim d As DateTime
                If DateTime.TryParseExact(Convert.ToString(row("transdate")), "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, d) Then row("transdateSort") = d
            Next
            Return "transdateSort"
        ElseIf String.Equals(columnName, "totalPaymentDue", StringComparison.OrdinalIgnoreCase) Then
            ' format(amntPaid,2) returns text such as 1,234.50, which NumberStyles.Number parses
            ' with the invariant culture to 1234.50. Sorting the text would put 10.00 before 9.00.
            table.Columns.Add("totalPaymentDueSort", GetType(Decimal))
            For Each row As DataRow In table.Rows
                Dim v As Decimal
                If Decimal.TryParse(Convert.ToString(row("totalPaymentDue")), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, v) Then row("totalPaymentDueSort") = v
            Next
            Return "totalPaymentDueSort"
        End If
        Return columnName
    End Function

    ''' <summary>
    ''' Re-runs the full query on each call, from the first load, search, sort and paging. A call
    ''' without a sort expression also clears the stored sort, so a new search shows the query's
    ''' transaction-number order.
    ''' </summary>
    Sub PopulateList(Optional sortExpression As String = Nothing)
        Dim nTable As New BasePage
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mCrit As String = ""

        ' The trimmed search text is matched as a substring of the transaction number, customer
        ' code and name. For example, A'B becomes like '%A''B%'. The supplier and account branches
        ' swap customerName for their own name column.
        If Trim(txtSearch.Text) <> "" Then
            mCrit = "    (p.transNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                   "      or " &
                   "      p.customercode like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                   "      or " &
                   "      c.customerName like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                   "     ) "
        End If

        ' There are three branches, for customer (a null docType counts as Customer), supplier and
        ' account payments, each joined to its own name table under alias C. Every branch shows
        ' Closed and Cancelled payments. Drafts with approvalStat 0, null or 4 (For Edit) are limited
        ' to their creator. Any other draft with approvalStat above 0 is shown to all users.
        ' The outer ORDER BY and LIMIT cap the combined result at 2000 rows.
        mSQL = "(select p.transno, " &
               "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
               "       ifnull(C.customerName,'') as customer, " &
               "       format(P.amntPaid,2) as totalPaymentDue, " &
               "       ifnull(p.`status`,'') as `status`, " &
               "       ifnull(docType,'Customer') as docType, " &
               "       ifNUll((Case p.approvalStat " &
               "               when 1 then 'Pending' " &
               "               when 2 then 'Approved' " &
               "               when 3 then 'Rejected' when 4 then 'For Edit' " &
               "               Else '' " &
               "               End),'') as approvalStat " &
               "From incomingpaymenth p " &
               "Left Join customer C on p.customercode = C.code " &
               "Where p.brcode='" & SqlText(Session("brcode")) & "'" &
               "   and ifnull(docType,'Customer') = 'Customer' " &
               "   and ( " &
               "           (p.`status` = 'Closed') " &
               "               or " &
               "           (p.`status` = 'Cancelled') " &
               "               or " &
               "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & SqlText(Session("usercd")) & "')      " &
               "               or " &
               "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
               "       ) " &
               "" & IIf(Trim(txtSearch.Text) = "", "", " and " & mCrit & " ") & "" &
               "Order by p.transNo DESC) " &
               " UNION " &
               "(select p.transno, " &
               "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
               "       ifnull(C.vendorName,'') as customer, " &
               "       format(P.amntPaid,2) as totalPaymentDue, " &
               "       ifnull(p.`status`,'') as `status`, " &
               "       ifnull(docType,'Customer') as docType, " &
               "       ifNUll((Case p.approvalStat " &
               "               when 1 then 'Pending' " &
               "               when 2 then 'Approved' " &
               "               when 3 then 'Rejected' when 4 then 'For Edit' " &
               "               Else '' " &
               "               End),'') as approvalStat " &
               "From incomingpaymenth p " &
               "Left Join vendor C on p.customercode = C.code " &
               "Where p.brcode='" & SqlText(Session("brcode")) & "'" &
               "   and docType = 'Supplier' " &
               "   and ( " &
               "           (p.`status` = 'Closed') " &
               "               or " &
               "           (p.`status` = 'Cancelled') " &
               "               or " &
               "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & SqlText(Session("usercd")) & "')      " &
               "               or " &
               "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
               "       ) " &
               "" & IIf(Trim(txtSearch.Text) = "", "", " and " & mCrit.Replace("customerName", "vendorname") & " ") & "" &
               "Order by p.transNo DESC) " &
               " UNION " &
               "(select p.transno, " &
               "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
               "       ifnull(C.acctName,'') as customer, " &
               "       format(P.amntPaid,2) as totalPaymentDue, " &
               "       ifnull(p.`status`,'') as `status`, " &
               "       ifnull(docType,'Customer') as docType, " &
               "       ifNUll((Case p.approvalStat " &
               "               when 1 then 'Pending' " &
               "               when 2 then 'Approved' " &
               "               when 3 then 'Rejected' when 4 then 'For Edit' " &
               "               Else '' " &
               "               End),'') as approvalStat " &
               "From incomingpaymenth p " &
               "Left Join OACT C on p.customercode = C.acctCode " &
               "Where p.brcode='" & SqlText(Session("brcode")) & "'" &
               "   and docType = 'Account' " &
               "   and ( " &
               "           (p.`status` = 'Closed') " &
               "               or " &
               "           (p.`status` = 'Cancelled') " &
               "               or " &
               "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & SqlText(Session("usercd")) & "')      " &
               "               or " &
               "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
               "       ) " &
               "" & IIf(Trim(txtSearch.Text) = "", "", " and " & mCrit.Replace("customerName", "acctname") & " ") & "" &
               "Order by p.transNo DESC) " &
               "ORDER BY transNo DESC " &
               "Limit 2000 "
        ' The table has transno, transdate, customer, totalPaymentDue, status, docType and
        ' approvalStat columns, with the date and amount as formatted text.
        mTable = nTable.GetSQLQuery(mSQL, Session("dbName"))

        If Not sortExpression Is Nothing Then
            ' Saved so that paging can rebind with the same sort column.
            ViewState("SortExpression") = sortExpression
            ' The transdate and totalPaymentDue columns come back as text from date_format and
            ' format, so they are sorted on typed copies of their values.
            Dim sortColumn As String = SortableColumn(mTable, sortExpression)
            Dim dataView As DataView = mTable.AsDataView()
            ' The view's sort string joins the column and direction, for example
            ' totalPaymentDueSort DESC.
            dataView.Sort = sortColumn & " " & SortDirection
            gvList.DataSource = dataView
        Else
            ViewState("SortExpression") = Nothing
            gvList.DataSource = mTable
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get hover colouring; header, footer and pager rows keep their style.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cells are read by position, so cell 1 is passed on as the transaction number and cell 6
        ' as the status. Reordering the grid's columns changes what the edit form receives.
        Dim transno As String = gvList.SelectedRow.Cells(1).Text
        Dim stat As String = gvList.SelectedRow.Cells(6).Text
        Session("transNo") = transno
        Session("stat") = stat
        Session("EditMode") = ""
        ' The edit form reads transNo, stat and EditMode from the session, so they must be set
        ' before the redirect.
        Response.Redirect("IncomingPaymentForm.aspx")
    End Sub

    ''' <summary>
    ''' Empty session keys make IncomingPaymentForm.aspx open with no transaction selected.
    ''' </summary>
    Protected Sub btnNewBranch_Click(sender As Object, e As System.EventArgs)
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("IncomingPaymentForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index is set before rebinding so that DataBind shows the requested page.
        gvList.PageIndex = e.NewPageIndex
        ' Paging rebinds with the sort last chosen, if any.
        Call PopulateList(TryCast(ViewState("SortExpression"), String))
    End Sub

    ''' <summary>
    ''' Re-queries with the current search text and no sort, dropping any sort chosen earlier.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Call PopulateList()
    End Sub
End Class
