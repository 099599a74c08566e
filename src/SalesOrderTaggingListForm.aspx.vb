' Lists the branch's sales orders and A/R reserve invoices that have no pick list line yet, and
' lets the user set a for-picking flag (Y/N) on each one. Init checks the login and module access
' and adds the Update button on every request. Load binds the grid only on the first request, and
' search, paging and sorting rebind it through PopulateList. Update compares each row's bound flag
' with its dropdown and writes only the changed rows back to the document's own table; rows newly
' set to Y also send notifications to the recipient users. Search text and page index are shared
' through Session, and the sort column and direction through ViewState.
Imports Database
Imports System.Data
Imports MySql.Data.MySqlClient
Imports BeldeTix.GlobalModule
Imports QCore.QAccess
Imports System.Web.UI.WebControls
Imports System.Web.UI


Partial Public Class SalesOrderTaggingListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled in by CheckUserAccess during Init and read by Page_Load. A page field lives for one
    ''' request only, so Init must set it again on every request.
    ''' </summary>
    Dim mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Takes a string, so non-numeric text such as "abc" returns "" instead of throwing. The format
    ''' string comes from Session("Q_FormatQty"); for example, "{0:N2}" would turn "1234.5" into
    ''' "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mFormatString As String = ""

        If IsNumeric(iValue) = True Then
            mFormatString = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return mFormatString
    End Function

    ''' <summary>
    ''' The value arrives as a Double, so the result is whatever Session("Q_FormatPrice") makes of
    ''' it.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mFormatString As String = ""

        If IsNumeric(iValue) = True Then
            mFormatString = String.Format(Session("Q_FormatPrice"), iValue)
        End If

        Return mFormatString
    End Function

    ''' <summary>
    ''' Uses Session("Q_FormatPercent") as the composite format for the value.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mFormatString As String = ""

        If IsNumeric(iValue) = True Then
            mFormatString = String.Format(Session("Q_FormatPercent"), iValue)
        End If

        Return mFormatString
    End Function

    ''' <summary>
    ''' Login is checked before access, so a user with no session is sent to login before any access
    ''' lookup runs. The button is created here, before postback events are raised, so its Click
    ''' handler is attached again on each postback.
    ''' </summary>
    Private Sub SalesOrderTaggingListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Order List")
        CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        ' Looks up the current user's rights on the SO tagging module in the session's database.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.modSOTagging, Session("dbName"))

        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' The ID "btnUpdate" is the name DisableButtons searches for.
    ''' </summary>
    Sub CreateButtons()
        Dim btn As New Button()
        btn.ID = "btnUpdate"
        btn.Text = "Update"
        btn.Style("background") = "#1565c0"
        btn.ForeColor = Drawing.Color.White
        btn.Font.Bold = True
        AddHandler btn.Click, AddressOf btnUpdate_Click
        ActionPanel.Controls.Add(btn)
    End Sub

    ''' <summary>
    ''' Response.Redirect(url) ends the response, so the master page labels are filled only for a
    ''' logged-in user. The master page must contain all four labels, because each FindControl
    ''' result is used directly.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = vbNullString Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label

        lbl = Page.Master.FindControl("lblName")
        lbl.Text = CStr(Session("usernm"))

        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = CStr(Session("brnme"))

        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = CStr(Session("departmentName"))

        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These are cleared on every load, postbacks included. Event handlers that set transNo run
        ' after Load, so their values are still there when the next page reads them.
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            ' Only checked on the first load. Read-only users get the list but no Update button.
            If mModuleAccess = UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub

    ''' <summary>
    ''' Hides the button instead of removing it. If no button was created, nothing happens.
    ''' </summary>
    Sub DisableButtons()
        Dim button = TryCast(ActionPanel.FindControl("btnUpdate"), Button)

        If Not IsNothing(button) Then
            button.Visible = False
        End If
    End Sub

    ' Here I am storing direction in view state
    Private Property SortDirection() As String
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
        Get
            Return IIf(Not ViewState("SortDirection") Is Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
    End Property

    ''' <summary>
    ''' Each header click toggles the stored direction before applying it, even when the user
    ''' switches to another column.
    ''' </summary>
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        Call PopulateList(e.SortExpression)
    End Sub

    ''' <summary>
    ''' Every rebind runs the query again. An empty search gives the full list; otherwise both
    ''' halves of the union are filtered by the same criteria.
    ''' </summary>
    Sub PopulateList(Optional sortExpression As String = vbNullString)
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim SearchCriteria As String = ""
        Dim SearchString As String = ""

        ' The search text saved when a document was opened is restored once, then cleared.
        If Session("Searchcode") <> "" Then
            ' A value saved by OnSelectedIndexChanged is put back into the box so the user returns
            ' to the same filtered list.
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Trim(txtSearch.Text) <> "" Then
            ' Restores the page kept by OnPageIndexChanging; a new search resets it to the first.
            gvList.PageIndex = CInt(Session("pagesession"))

            ' Backslashes are doubled before SqlText escapes the text. For example, a\b becomes
            ' a\\b, then a\\\\b in the SQL literal, which LIKE reads as a literal backslash. The
            ' criteria match the stored transNo and draftNo, the customer name and code, and the
            ' status.
            SearchCriteria = "    " & _
                                    "(p.transNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                                    "      or       " & _
                                    "p.draftNo like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                                    "      or       " & _
                                    "c.customername like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                                    "      or       " & _
                                    "c.code like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                                    "      or       " & _
                                    "p.`status` like '%" & SqlText(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                                    "     ) "
        End If

        ' For drafts the number column shows draftNo, which is why the update and the search also
        ' match on draftNo. Joining picklistl with lid is null keeps only documents that no pick
        ' list line refers to. UNION drops identical rows, and t.dtadded gives the default
        ' oldest-first order.
        SearchString = "Select transNo, " & _
                       "       Document, " & _
                       "       transdate, " & _
                       "       dtAdded, " & _
                       "       customer, " & _
                       "       totalPaymentDue, " & _
                       "       `status`, " & _
                       "       U_ForPicking, " & _
                       "       approvalStat, " & _
                       "       amountBalance, " & _
                       "       amountPaid " & _
                       " From ( " & _
                       "       ( select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " & _
                       "              'Sales Order' as Document, " & _
                       "              date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
                       "              p.dtAdded, " & _
                       "              ifnull(C.customerName,'') as customer, " & _
                       "              format(p.totalPaymentDue, 2) as totalPaymentDue, " & _
                       "              ifnull(p.`status`,'') as `status`, " & _
                       "              ifnull(p.U_ForPicking,'N') as U_ForPicking, " & _
                       "              ifNUll((Case p.approvalStat " & _
                       "                      when 1 then 'Pending' " & _
                       "                      when 2 then 'Approved' " & _
                       "                      when 3 then 'Rejected' when 4 then 'For Edit' " & _
                       "                      Else '' " & _
                       "                      End),'') as approvalStat, " & _
                       "              0.00 AS amountBalance, " & _
                       "              0.00 AS amountPaid " & _
                       "       From SalesOrderh p " & _
                       "       Left Join customer C on p.customercode = C.code " & _
                       "       Left Join picklistl l on p.transno = l.transNo " & _
                       "       Where p.brcode='" & Session("brcode") & "'" & _
                       "          and l.`lid` is null " & _
        IIf(Session("Q_customSOTagging") = "Y", " and c.U_BPGroup=100 and p.status='Open' ", "") & _
        IIf(Trim(Replace(txtSearch.Text, "'", "''")) = "", "", " and " & SearchCriteria) & _
                       "       ) Union " & _
                       "       ( select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " & _
                       "              'A/R Reserve' as Document, " & _
                       "              date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
                       "              p.dtAdded, " & _
                       "              ifnull(C.customerName,'') as customer, " & _
                       "              format(p.totalPaymentDue,2) as totalPaymentDue, " & _
                       "              ifnull(p.`status`,'') as `status`, " & _
                       "              ifnull(p.U_ForPicking,'N') as U_ForPicking, " & _
                       "              ifNUll((Case p.approvalStat " & _
                       "                      when 1 then 'Pending' " & _
                       "                      when 2 then 'Approved' " & _
                       "                      when 3 then 'Rejected' when 4 then 'For Edit' " & _
                       "                      Else '' " & _
                       "                      End),'') as approvalStat, " & _
                       "              FORMAT(p.amountBalance, 2) AS amountBalance, " & _
                       "              FORMAT(p.amountPaid, 2) AS amountPaid " & _
                       "       From invoiceh p " & _
                       "       Left Join customer C on p.customercode = C.code " & _
                       "       Left Join picklistl l on p.transno = l.transNo " & _
                       "       Where p.brcode='" & Session("brcode") & "'" & _
                       "          and l.`lid` is null and p.invtype='A/R Reserve Invoice' " & _
        IIf(Session("Q_customSOTagging") = "Y", " and (c.U_BPGroup=102 OR c.U_BPGroup=100) and (p.status='Paid' and p.amountbalance=0) ", "") & _
        IIf(Trim(Replace(txtSearch.Text, "'", "''")) = "", "", " and " & SearchCriteria & " ") & _
                       "       ) " & _
                       "      ) as t " & _
                       "Order by t.dtadded "


        ' The totals come back as text from FORMAT(x, 2). Sales orders always show 0.00 for
        ' balance and paid.
        dt = bp.GetSQLQuery(SearchString, Session("dbName"))

        ' Only column-header sorting passes an expression. Search, paging and update calls leave
        ' it Nothing, so the grid reuses the last column sort kept in view state, or the SQL order
        ' by dtAdded when none was chosen.
        If sortExpression IsNot Nothing Then
            ' A fresh header sort: the direction flips (a first click stores "DESC" because the
            ' getter starts at "ASC"), and the column is saved for later rebinds.
            Dim dataView As DataView = dt.AsDataView()
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            ViewState("SortExpression") = sortExpression
            dataView.Sort = sortExpression + " " + SortDirection
            gvList.DataSource = dataView
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            ' A rebind with no new header click applies the saved column and direction again
            ' without flipping, so searching or paging keeps the user's sort.
            Dim dataView As DataView = dt.AsDataView()
            dataView.Sort = Convert.ToString(ViewState("SortExpression")) + " " + SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If

        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' Gives data rows a client-side hover highlight; header, footer and pager rows are left
    ''' unchanged.
    ''' </summary>
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Reads by cell position, so these indexes depend on the column order in the page markup:
        ' cell 1 is the number and cell 5 the status.
        Dim mTransno As String = gvList.Rows(gvList.SelectedIndex).Cells(1).Text
        Dim mStatus As String = gvList.Rows(gvList.SelectedIndex).Cells(5).Text

        ' Saving the search text lets PopulateList restore the filter when the user comes back.
        ' This handler always opens SalesOrderForm, whatever the Document column shows.
        Session("Searchcode") = txtSearch.Text
        Session("transNo") = mTransno
        Session("stat") = mStatus
        Session("EditMode") = "False"
        Response.Redirect("SalesOrderForm.aspx?id=" + mTransno)
    End Sub

    ''' <summary>
    ''' Visits only the rows on the current grid page. Each row is updated only when the dropdown
    ''' differs from the label that holds the value bound from the database.
    ''' </summary>
    Protected Sub btnUpdate_Click(sender As Object, e As EventArgs)
        Dim sqlString As String = ""
        Dim bp As New BasePage

        For Each mRow As GridViewRow In gvList.Rows
            If mRow.RowType = DataControlRowType.DataRow Then
                Dim cboPick = TryCast(mRow.Cells(0).FindControl("cboPick"), DropDownList)
                Dim lblPick As Label = mRow.FindControl("lblPick")
                Dim lnkTransno As LinkButton = mRow.FindControl("lnkTransno")
                ' Cell 2 holds the Document text from the query, "Sales Order" or "A/R Reserve".
                ' It decides which header table is updated.
                Dim mDocuemnt As String = mRow.Cells(2).Text
                Dim mDoc As String = ""

                If lblPick.Text <> cboPick.SelectedValue Then
                    If mDocuemnt = "Sales Order" Then
                        mDoc = "salesOrderh"
                    ElseIf mDocuemnt = "A/R Reserve" Then
                        mDoc = "invoiceh"
                    End If

                    If cboPick.SelectedValue = "N" Then
                        ' Clearing the flag also clears who tagged the document and when. The
                        ' WHERE clause matches either a posted transNo or the draftNo of a draft,
                        ' because the link shows draftNo for drafts.
                        sqlString = "Update " & mDoc & " set " & _
                                    "   U_forPicking = '" & SqlText(cboPick.SelectedValue) & "', " & _
                                    "   U_DtTagged = null, " & _
                                    "   U_taggedByUser = null " & _
                                    " Where (transNo = '" & SqlText(lnkTransno.Text) & "' " & _
                                    "   or (`status` = 'Draft' and draftNo = '" & SqlText(lnkTransno.Text) & "')) "
                        bp.RunSQL(sqlString, Session("dbName"))

                    ElseIf cboPick.SelectedValue = "Y" Then
                        ' Tagging records the current time and the session user as the tagger.
                        sqlString = "Update " & mDoc & " set " & _
                                    "   U_forPicking = '" & SqlText(cboPick.SelectedValue) & "', " & _
                                    "   U_DtTagged = now(), " & _
                                    "   U_taggedByUser = '" & SqlText(Session("usercd")) & "'  " & _
                                    " Where (transNo = '" & SqlText(lnkTransno.Text) & "' " & _
                                    "   or (`status` = 'Draft' and draftNo = '" & SqlText(lnkTransno.Text) & "')) "
                        bp.RunSQL(sqlString, Session("dbName"))

                        '========================insert to notification================================
                        InsertAlertNotif(lnkTransno.Text)

                    End If

                End If
            End If
        Next

        ' The rows stay in the list after tagging, because the query filters on pick list lines
        ' and not on U_ForPicking. The rebind shows the saved flags.
        Call PopulateList()
        ShowPopupMessage("Record(s) successfully updated", "Success")
    End Sub

    ''' <summary>
    ''' Inserts one alertnotification row per recipient for the given document number, tagged with
    ''' the module the number belongs to.
    ''' </summary>
    Sub InsertAlertNotif(ByVal transno As String)
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        Dim bp As New BasePage
        Dim sqlstr As String = ""
        Dim mModuleFrom As Integer

        ' Sales orders are checked first. A number found in neither table falls back to the SO
        ' tagging module ID.
        sqlstr = "select transno from salesorderh where transno = '" & SqlText(transno) & "' "
        dt = bp.GetSQLQuery(sqlstr, Session("dbname"))

        If dt.Rows.Count > 0 Then
            mModuleFrom = UserAccess.QObjModules.modSalesOrder
        Else
            sqlstr = "select transno from invoiceh where transno = '" & SqlText(transno) & "' "
            dt = bp.GetSQLQuery(sqlstr, Session("dbname"))
            If dt.Rows.Count > 0 Then
                mModuleFrom = UserAccess.QObjModules.modARReserveInvoice
            Else
                mModuleFrom = UserAccess.QObjModules.modSOTagging
            End If
        End If

        '=========================notification recipients=====================
        sqlstr = "select b.usercd from apptemp1 a
                         JOIN users b ON a.UserID = b.userid AND a.WtmCode = 0"
        dt2 = bp.GetSQLQuery(sqlstr, Session("dbname"))

        For Each mrow1 In dt2.Rows
            ' The subject is fixed at 'SO Tagging', and the text is the document number followed
            ' by " - Cleared for Delivery". isOpened starts at 0 and IsActive at 1.
            sqlstr = "Insert Into alertnotification(AlertType,
                                                           Priority,
                                                           Subject,
                                                           UserText,
                                                           fromUsercd,
                                                           dtAdded,
                                                           isOpened,
                                                           toUserCd,
                                                           IsActive,
                                                           fromModuleID,
                                                           transNo,
                                                           wddCode)VALUES('M',
                                                                          'M',
                                                                          'SO Tagging',
                                                                          '" & SqlText(transno) & " - Cleared for Delivery',
                                                                          '" & SqlText(Session("usercd")) & "',
                                                                          now(),
                                                                          0,
                                                                          '" & SqlText(mrow1("usercd")) & "',
                                                                          1,
                                                                          " & mModuleFrom & ",
                                                                          '" & SqlText(transno) & "',
                                                                          0)"
            bp.RunSQL(sqlstr, Session("dbname"))
        Next
    End Sub

    ''' <summary>
    ''' Turns any value, Nothing included, into text through Convert.ToString, then escapes quotes
    ''' and backslashes for MySQL. Callers still wrap the result in single quotes.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' The new page is also kept in Session because PopulateList resets PageIndex from
    ''' Session("pagesession") whenever the search box has text.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Session("pagesession") = e.NewPageIndex
        Call PopulateList()
    End Sub

    ''' <summary>
    ''' Sets each row's dropdown to the bound U_ForPicking value. SelectedValue throws if that text
    ''' is not one of the dropdown's items; the query turns NULL into 'N', so a missing value never
    ''' reaches here.
    ''' </summary>
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim ddlForPicking As DropDownList = DirectCast(e.Row.FindControl("cboPick"), DropDownList)
            Dim lblPick As Label = DirectCast(e.Row.FindControl("lblPick"), Label)

            ddlForPicking.SelectedValue = lblPick.Text
        End If
    End Sub

    ''' <summary>
    ''' Calls a client-side AlertMessage function. The message and heading are placed inside
    ''' single-quoted script strings, so they must not contain an apostrophe.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search starts at the first page, since PopulateList reads this value whenever the
        ' search box has text.
        Session("pagesession") = 0
        Call PopulateList()
    End Sub

    ''' <summary>
    ''' The link's CommandArgument must be "number;document", for example "X;Sales Order", or
    ''' reading MCommands(1) fails. The number goes into Session("transNo"), which is set here after
    ''' Page_Load has cleared it. The reserve invoice form gets the number only through that session
    ''' value; the sales order form also gets it in the query string. Any other document text opens
    ''' nothing.
    ''' </summary>
    Public Sub RedirectToDocument(ByVal sender As Object, ByVal e As EventArgs)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sqlstr As String = ""
        Dim mdoc As String = ""
        Dim msource As String = ""
        Dim MCommands As String()

        MCommands = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")
        mdoc = MCommands(0)
        msource = MCommands(1)
        Session("transNo") = mdoc

        If msource = "A/R Reserve" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../../QPortal/Sales/ARReserveInvoiceForm.aspx','_blank')", True)
        ElseIf msource = "Sales Order" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../../QPortal/Sales/SalesOrderForm.aspx?id=" + mdoc + "','_blank')", True)
        End If
    End Sub

End Class
