' Lists the current branch's sales orders in a grid, lets the user search, sort, page and export
' them, and opens an order's detail page. Init reads the user's module access, then either
' redirects or adds a "Create New" button. Load then fills the grid through PopulateList on first
' display. The grid's sort, page and search events call PopulateList again. Session carries the
' search text, page index and chosen order across redirects to and from SalesOrderForm.aspx, while
' ViewState keeps the sort column and direction between postbacks.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess

Public Class SalesOrderListForm
    Inherits System.Web.UI.Page
    Dim mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New UserAccess
    ''' <summary>
    ''' Returns an empty string for non-numeric text; otherwise formats the number with the pattern
    ''' held in Session("Q_FormatQty").
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal by doubling backslashes and quotes, e.g.
    ''' O'Brien becomes O''Brien; Nothing and DBNull give an empty string.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' The button is created during Init so that it exists on every request, including postbacks,
    ''' before ASP.NET raises its Click event.
    ''' </summary>
    Private Sub SalesOrderListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Order List")
        CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        ' The access level is kept in mModuleAccess because Page_Load reads it later to hide the
        ' create button for read-only users.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.SalesOrder, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    Sub CreateButtons()
        Dim newButton As New Button()

        newButton.ID = "btnNewBranch"
        newButton.Text = "Create New"
        newButton.Style("background") = "#1565c0"
        newButton.ForeColor = Drawing.Color.White
        newButton.Font.Bold = True
        ' The handler is attached in code because the button is created dynamically, and this runs
        ' again on every request.
        AddHandler newButton.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(newButton)

    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mlbl As New Label

        ' Each header label is looked up on the master page and filled from session values set at
        ' login.
        mlbl = CType(Page.Master.FindControl("lblName"), Label)
        mlbl.Text = Session("usernm")
        mlbl = CType(Page.Master.FindControl("lblBranch"), Label)
        mlbl.Text = Session("brnme")
        mlbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        mlbl.Text = Session("departmentName")
        mlbl = CType(Page.Master.FindControl("lblModule"), Label)
        mlbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These values are cleared on every request, so a detail page cannot reuse a transaction
        ' number left over from an earlier visit.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            If mModuleAccess = UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub

    Sub DisableButtons()
        Dim newBtn As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(newBtn) Then
            newBtn.Visible = False
        End If
    End Sub

    Private Property SortDirection() As String
        Get
            ' With nothing stored yet, the direction reads as "ASC", so the first sort actually
            ' runs DESC because PopulateList flips it before applying it.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' The column is kept in ViewState so that paging can reapply the same sort.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub
    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim iBase As New BasePage
        Dim iDT As New DataTable
        Dim iSQL As String = ""
        Dim filt2 As String = ""

        ' The page index comes from session rather than the grid, so that returning from the
        ' detail page shows the same page.
        gvList.PageIndex = Session("pagesession")

        ' Search text saved by OnSelectedIndexChanged is restored once and then cleared, so it
        ' does not return on later visits.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Trim(txtSearch.Text) <> "" Then
            ' Any search term matches as a substring against the order number, draft number,
            ' customer name or customer reference.
            filt2 = "  and  (p.transNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" _
                    & "       or       p.draftNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" _
                    & "       or       c.customername like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" _
                    & "       or       p.customerrefno like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" _
                    & "      ) "
        Else
            ' With no search term, the list shows open orders, the user's own drafts with approval
            ' 0 or 4 (null counts as 0), other drafts with any other approval state, and closed or
            ' paid orders.
            filt2 += _
            "   and (            " &
            "(p.`status` = 'Open')                " &
            "or            " &
            "(p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & SqlText(Session("usercd")) & "')      " &
            "               or " &
            "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
            "                " &
            "           or (p.`status`= 'Closed' or p.status='Paid' )" &
            "       ) "
        End If

            ' Drafts are shown by their draft number and all other orders by their transaction
            ' number. The approval codes 1 to 4 are turned into labels here.
            iSQL = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " & _
                   "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
                   "       ifnull(C.customerName,'') as customer, " & _
                    "              format(p.totalPaymentDue, 2) as totalPaymentDue, " & _
                   "       ifnull(p.`status`,'') as `status`, " & _
                   "       ifNUll((Case p.approvalStat " & _
                   "                when 1 then 'Pending' " & _
                   "                when 2 then 'Approved' " & _
                   "                when 3 then 'Rejected' when 4 then 'For Edit' " & _
                   "                Else '' " & _
                   "                End),'') as approvalStat " & _
                   "From SalesOrderh p " & _
                   "Left Join customer C on p.customercode = C.code " & _
                   "Where p.brcode='" & SqlText(Session("brcode")) & "' " & _
                   "AND c.isActive = '1' "

            ' The six user codes listed here see every order in the branch. The four sales team
            ' codes see orders added by any of those four, and every other user sees only their
            ' own.
            If Session("usercd") <> "manager" And Session("usercd") <> "supervisor1" And Session("usercd") <> "supervisor2" And Session("usercd") <> "supervisor3" And Session("usercd") <> "audit1" And Session("usercd") <> "audit2" Then
                If Session("usercd") = "salesteam1" Or Session("usercd") = "salesteam2" Or Session("usercd") = "salesteam3" Or Session("usercd") = "salesteam4" Then
                    iSQL += "And (p.addedByUser = 'salesteam1' OR p.addedByUser = 'salesteam2' OR p.addedByUser = 'salesteam3' OR p.addedByUser = 'salesteam4') "
                Else
                    iSQL += "AND p.addedByUser = '" & SqlText(Session("usercd")) & "' "
                End If
            End If

            ' The newest 2000 orders by creation time are fetched; sorting by column happens later
            ' in memory on those rows only.
            iSQL += filt2 & _
                   "Order by p.dtadded desc " & _
                   "Limit 2000 "

        iDT = iBase.GetSQLQuery(iSQL, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = iDT.AsDataView()
            ' Each sorted call flips the stored direction, so clicking the same column again
            ' reverses the order, e.g. DESC then ASC.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = iDT
        End If
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' These attributes add a client-side hover highlight to data rows only; header and
            ' pager rows are left unchanged.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cells are read by position, so this depends on the grid's column order: cell 1 holds the
        ' order number and cell 5 the status.
        Dim transNo As String = gvList.Rows(gvList.SelectedIndex).Cells(1).Text
        Dim stat As String = gvList.Rows(gvList.SelectedIndex).Cells(5).Text

        ' The search text is saved so PopulateList can restore it when the user comes back to the
        ' list.
        Session("Searchcode") = txtSearch.Text
        Session("transNo") = transNo
        Session("stat") = stat
        Session("EditMode") = "False"
        Response.Redirect("SalesOrderForm.aspx?id=" & transNo)
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = "True"
        ' An empty id together with EditMode "True" tells the order form to start a new order.
        Response.Redirect("SalesOrderForm.aspx?id=")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        'reloads the datagrid on paging

        gvList.PageIndex = e.NewPageIndex
        ' Stored before PopulateList, which reads the index from session.
        Session("pagesession") = e.NewPageIndex
        ' A sort column is present only after OnSorting has run on this page; without one, the
        ' page keeps the query's creation-time order.
        Dim mSortExpression As String = TryCast(ViewState("SortExpression"), String)
        If mSortExpression IsNot Nothing Then
            ' PopulateList flips the direction, so flip it first to keep the current one.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
        End If
        PopulateList(mSortExpression)
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' Paging restarts at the first page, so a smaller result set is not opened at a page index
        ' past its end.
        Session("pagesession") = 0
        PopulateList()
    End Sub

    Private Sub btnExtract_Click(sender As Object, e As EventArgs) Handles btnExtract.Click
        Try
            Dim iBase As New BasePage
            Dim iDT As New DataTable
            Dim iSQL As String = ""
            Dim filt2 As String = ""

            If Trim(txtSearch.Text) <> "" Then
                filt2 = "    (p.transNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" _
                        & "       or       p.draftNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" _
                        & "       or       c.customername like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" _
                        & "       or       p.customerrefno like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" _
                        & "      ) "
            End If

            ' Unlike the list, the export subtracts the summed line discounts from the amount due
            ' and always limits rows to the current user's own orders. Closed orders are included
            ' only when the search text matches them, and paid orders are never included.
            iSQL = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " & _
                       "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
                       "       ifnull(C.customerName,'') as customer, " & _
                        "              format(p.totalPaymentDue - IFNULL((SELECT IFNULL(SUM(discountamount), 0) FROM salesorderl WHERE transNo = p.transNo), 0), 2) as totalPaymentDue, " & _
                       "       ifnull(p.`status`,'') as `status`, " & _
                       "       ifNUll((Case p.approvalStat " & _
                       "                when 1 then 'Pending' " & _
                       "                when 2 then 'Approved' " & _
                       "                when 3 then 'Rejected' when 4 then 'For Edit' " & _
                       "                Else '' " & _
                       "                End),'') as approvalStat " & _
                       "From SalesOrderh p " & _
                       "Left Join customer C on p.customercode = C.code " & _
                       "Where p.brcode='" & SqlText(Session("brcode")) & "' " & _
                       "   And p.addedByUser = '" & SqlText(Session("usercd")) & "' " & _
                       "   And ( " & _
                       "           (p.`status` = 'Open') " & _
                       "               or " & _
                       "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & SqlText(Session("usercd")) & "')      " & _
                       "               or " & _
                       "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0)      " & _
                       "                " & IIf(Trim(txtSearch.Text) = "", "", " or (p.`status`= 'Closed' and " & filt2 & ") ") & _
                       "       ) " & IIf(Trim(txtSearch.Text) = "", "", " and " & filt2 & " ") & _
                       "Order by p.dtadded desc " & _
                       "Limit 2000 "

            iDT = iBase.GetSQLQuery(iSQL, Session("dbName"))

            ' A temporary grid, not part of the page, is bound only so its HTML can be rendered
            ' into the download.
            Dim dg As New GridView
            dg.DataSource = iDT
            dg.DataBind()

            Response.Clear()
            Response.Buffer = True
            ' The rendered HTML table is sent as an attachment named SOList.xls with the Excel
            ' content type, which spreadsheet programs open as a sheet.
            Response.AddHeader("content-disposition", "attachment;filename=SOList.xls")
            Response.Charset = ""
            Response.ContentType = "application/vnd.ms-excel"
            Using sw As New IO.StringWriter()
                Dim hw As New HtmlTextWriter(sw)
                dg.RenderControl(hw)
                Dim style As String = "<style> .textmode { font-size: 8px } </style>"

                ' The heading and style are written ahead of the rendered grid, so they come first
                ' in the downloaded file.
                Response.Write("<h2>Sales Order List</h2>")
                Response.Write(style)

                Response.Output.Write(sw.ToString())
                Response.Flush()
                ' Response.End stops the request by throwing ThreadAbortException; the first Catch
                ' rethrows it so the general handler does not treat it as an error.
                Response.End()
            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Any other failure writes the stack trace into the response in place of the file.
            Response.Write(ex.StackTrace.ToString())
        End Try
        Response.End()
    End Sub
    ''' <summary>
    ''' Left empty so that rendering the temporary grid outside a server form does not raise the
    ''' usual ASP.NET exception.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As Control)
    End Sub

End Class
