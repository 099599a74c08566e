' Lists goods receipts for the user's branch and hands a chosen one to GoodsReceiptForm.aspx. Init
' confirms a login, fills the master-page labels, looks up module access and adds the Create New
' button. Load then queries and binds the grid and hides that button for read-only users. Search,
' sorting and paging all rebuild the grid through PopulateList. Selecting a row or clicking Create
' New sets the Session keys transNo, stat and EditMode before redirecting, and the receipt form
' reads those keys.
Imports QCore
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class GoodsReceiptListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set during Init by CheckUserAccess and read later in Page_Load, so it depends on Init
    ''' running before Load on each request.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Returns an empty string for non-numeric text such as "abc". Otherwise it converts the text
    ''' to Double and formats it with the format string stored in Session "Q_FormatQty".
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats with the format string stored in Session "Q_FormatPrice".
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats with the format string stored in Session "Q_FormatPercent".
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function
    ''' <summary>
    ''' InitiatePageDisplay runs first, so a session without a user code is sent to the login page
    ''' before any access lookup happens.
    ''' </summary>
    Private Sub GoodsReceiptListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Goods Receipt List")
        CheckUserAccess()
    End Sub
    ''' <summary>
    ''' NoAccess redirects to the access-denied page. Any other level gets the Create New button. A
    ''' read-only level hides that button again in Page_Load.
    ''' </summary>
    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.Goods_Receipt, Session("dbName"))

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    ''' <summary>
    ''' The button is built in code, so it has to be re-added on every request (here during Init)
    ''' for its Click handler to fire on postback. DisableButtons finds it by the ID btnNewBranch.
    ''' </summary>
    Sub CreateButtons()
        Dim newSubButton As New Button

        newSubButton.ID = "btnNewBranch"
        newSubButton.Text = "Create New"
        newSubButton.Style.Item("background") = "#1565c0"
        newSubButton.ForeColor = Drawing.Color.White
        newSubButton.Font.Bold = True
        AddHandler newSubButton.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(newSubButton)


    End Sub
    ''' <summary>
    ''' The four labels are located by ID on the master page and filled from Session values, with
    ''' mTitle as the module name.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = vbNullString Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim FindLabel As Label = New Label
        FindLabel = Page.Master.FindControl("lblName")
        FindLabel.Text = Session("usernm")
        FindLabel = Page.Master.FindControl("lblBranch")
        FindLabel.Text = Session("brnme")
        FindLabel = Page.Master.FindControl("lblDepartment")
        FindLabel.Text = Session("departmentName")
        FindLabel = Page.Master.FindControl("lblModule")
        FindLabel.Text = mTitle
    End Sub
    ''' <summary>
    ''' Runs on every request, postbacks included, so the grid is rebound and Session "transNo" is
    ''' reset to empty each time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call PopulateList()
        Session("transNo") = ""
        If mModuleAccess = QAccess.UserAccess.AccessType.ReadOnly Then
            DisableButtons()
        End If
    End Sub
    Sub DisableButtons()
        Dim itm As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(itm) Then
            itm.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Kept in ViewState so the direction survives postbacks. It reads "ASC" until it is first set.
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
    ''' Passes the clicked column's sort expression so PopulateList can apply a sorted view.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        Call PopulateList(e.SortExpression)
    End Sub
    ''' <summary>
    ''' Builds the branch query, binds the result to gvList and optionally sorts it. Trimmed search
    ''' text is escaped and placed inside a LIKE pattern that matches any part of transNo, draftNo
    ''' or docReference.
    ''' </summary>
    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim baseP As New BasePage
        Dim dt As New DataTable
        Dim SQLQuery As String = ""
        Dim filterString As String = ""

        If Trim(txtSearch.Text) <> "" Then
            Dim searchText As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
            filterString = "    (p.transNo like '%" & searchText & "%'" & _
                            "       or       p.draftNo like '%" & searchText & "%'" & _
                            "       or       p.docReference like '%" & searchText & "%'" & _
                            "      ) "
        End If

        ' Branch-wide rows are open receipts and drafts that have any approval status. Drafts
        ' never submitted (approvalStat null or 0) or For Edit (4) appear only to the user who added them. Posted
        ' receipts appear only while a search is active, and the search filter is also applied to
        ' every row. Only the newest 1000 by dtAdded are returned.
        SQLQuery = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " & _
                        "       issuetype, " & _
                        "       docReference, " & _
                        "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
                        "       ifnull(p.`status`,'') as `status`, " & _
                            "       ifNUll((Case p.approvalStat " & _
                                        "               when 1 then 'Pending' " & _
                                        "               when 2 then 'Approved' " & _
                                        "               when 3 then 'Rejected' when 4 then 'For Edit' " & _
                                        "               Else '' " & _
                                        "               End),'') as approvalStat" & _
                                    " From greceipth p Where p.brcode='" & Session("brcode") & "'" & _
                        "   and ( " & _
                        "           (p.`status` = 'Open') " & _
                        "               or " & _
                        "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "')      " & _
                        "               or " & _
                        "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " & _
                        "                " & IIf(Trim(txtSearch.Text) = "", "", " or (p.`status`= 'Posted' and " & filterString & ") ") & _
                        "       ) " & _
                        "" & IIf(Trim(txtSearch.Text) = "", "", " and " & filterString & " ") & _
                        "Order by dtAdded desc " & _
                        "Limit 1000 "

        ' Runs the query against the database named in Session "dbName".
        dt = baseP.GetSQLQuery(SQLQuery, Session("dbName"))


        ' The stored direction flips before each sort is applied. Starting from the default "ASC",
        ' the first sort sets "DESC" and the next sets "ASC". The flag is shared by all columns,
        ' so sorting column A and then column B gives A DESC and then B ASC.
        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dv
        Else
            ' Without a sort expression the grid keeps the query's newest-first order by dtAdded.
            gvList.DataSource = dt
        End If


        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get hover highlighting; header and footer rows are left unchanged.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    ''' <summary>
    ''' Reads the selected row's cells by position: the second cell goes to Session "transNo" and
    ''' the sixth to Session "stat". The grid's column order must keep these positions.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim stitle As String = gvList.SelectedRow.Cells(1).Text
        Dim sStat As String = gvList.SelectedRow.Cells(5).Text

        Session("transNo") = stitle
        Session("stat") = sStat
        Session("EditMode") = ""
        Response.Redirect("GoodsReceiptForm.aspx")
    End Sub
    ''' <summary>
    ''' Clears the same keys a row selection sets, so GoodsReceiptForm receives no transaction
    ''' number.
    ''' </summary>
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("GoodsReceiptForm.aspx")
    End Sub

    ''' <summary>
    ''' Moves to the new page and rebinds without a sort expression, so paging shows the query's own
    ''' order.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub

    ''' <summary>
    ''' Rebinds using the current search box text.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Call PopulateList()
    End Sub
End Class
