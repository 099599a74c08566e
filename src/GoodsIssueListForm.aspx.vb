' Lists goods issue documents for the session's branch in a grid and hands the chosen document to
' GoodsIssueForm.aspx through session keys. During Init the page fills the master page's header
' labels, sends users without a session or without access away, and otherwise adds a Create New
' button. Load then rebinds the grid and hides that button for read-only users. Because Load reads
' mModuleAccess, the access check in Init has to run first. Sorting, paging and search events all
' rebuild the list by calling PopulateList.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess.UserAccess
Imports VB = Microsoft.VisualBasic

Public Class GoodsIssueListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by CheckUserAccess during Init and read in Page_Load, so it holds a value only after
    ''' Init has run.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

#Region "Display > "
    ''' <summary>
    ''' Non-numeric input gives an empty string; otherwise the value is converted with CDbl and
    ''' formatted with the session's quantity format, so "12.5" is formatted as 12.5.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim oValue As String = ""
        If IsNumeric(iValue) Then
            oValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return oValue
    End Function
    ''' <summary>
    ''' Because the parameter is a Double, the IsNumeric check passes for any argument and the
    ''' result depends only on the session price format.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim oValue As String = ""
        If IsNumeric(iValue) Then
            oValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return oValue
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim oValue As String = ""
        If IsNumeric(iValue) Then
            oValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return oValue
    End Function
#End Region

    ''' <summary>
    ''' InitiatePageDisplay runs first so that a request without a user code is redirected before
    ''' any access lookup.
    ''' </summary>
    Private Sub GoodsIssueListForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Goods Issue List")
        CheckUserAccess()
    End Sub

    Public Sub CheckUserAccess()

        ' Rights are looked up for the goods issue form module, so the list shares permissions
        ' with the detail form.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.mdGoodsIssueForm, Session("dbName"))

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            ' Response.Redirect ends the response here, so users with no access never get the
            ' button.
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If

    End Sub

    ''' <summary>
    ''' The button is recreated on every request so its Click handler can fire on postback; its
    ''' fixed ID lets DisableButtons find it later.
    ''' </summary>
    Public Sub CreateButtons()

        Dim Btn As New Button
        Btn.ID = "btnNewBranch"
        Btn.Text = "Create New"
        Btn.Style("background") = "#1565c0"
        Btn.ForeColor = Drawing.Color.White
        Btn.Font.Bold = True
        AddHandler Btn.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(Btn)

    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        ' Each FindControl result is cast directly, so the master page must contain all four
        ' labels.
        lbl = CType(Me.Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Me.Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        PopulateList()

        ' Load runs before control events, so this clear happens before OnSelectedIndexChanged
        ' stores a new transNo.
        Session("transNo") = ""

        ' NoAccess users have already been redirected, so only read-only users reach this branch
        ' and lose the button.
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ReadOnly Then
            DisableButtons()
        End If
    End Sub

    Public Sub DisableButtons()

        Dim b As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(b) Then
            b.Visible = False
        End If
    End Sub

    Private Property SortDirection() As String
        Get
            ' Defaults to "ASC" when no direction has been stored in ViewState yet.
            Return VB.IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing and doubles backslashes and single quotes, so O'Neil becomes O''Neil.
    ''' </summary>
    Private Function EscapeSql(ByVal iValue As String) As String
        If iValue Is Nothing Then
            Return ""
        End If
        Return iValue.Replace("\", "\\").Replace("'", "''")
    End Function

    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim DBHelper As New BasePage
        Dim dtList As New DataTable

        Dim mSQL As String = ""
        Dim strSearch As String = ""

        ' Backslashes are doubled here and doubled again in EscapeSql, so a search for a\b puts
        ' a\\\\b into each LIKE pattern.
        If Trim(txtSearch.Text) <> "" Then
            strSearch = "    (p.transNo like '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
                    "       or       p.draftNo like '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
                    "       or       p.docReference like '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
                    "      ) "
        End If

        ' Rows are limited to the session branch and to Open documents, the user's own drafts with
        ' approvalStat 0 or 4, and any other draft with approvalStat above 0. Posted documents appear
        ' only while search text is entered. The search text is also ANDed onto every row, and
        ' only the newest 1000 rows by dtAdded are returned. Drafts show draftNo in the transNo
        ' column.
        mSQL = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " &
               "       issuetype, " &
               "       docReference, " &
               "       date_format(transdate,'%m/%d/%Y') as transdate, " &
               "       ifnull(p.`status`,'') as `status`, " &
               "       ifNUll((Case p.approvalStat " &
               "               when 1 then 'Pending' " &
               "               when 2 then 'Approved' " &
               "               when 3 then 'Rejected' when 4 then 'For Edit' " &
               "               Else '' " &
               "               End),'') as approvalStat, " &
               "       ifnull(p.`addedByUser`,'') as `addedByUser` From gissueh p Where p.brcode='" & EscapeSql(CStr(Session("brcode"))) & "' " &
               "  and ( " &
               "           (p.`status` = 'Open') " &
               "               or " &
               "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & EscapeSql(CStr(Session("usercd"))) & "')      " &
               "               or " &
               "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " &
               "                " & IIf(Trim(txtSearch.Text) = "", "", " or (p.`status`= 'Posted' and " & strSearch & ") ") & "       ) " &
               IIf(Trim(txtSearch.Text) = "", "", " and " & strSearch & " ") &
               "Order by dtAdded desc " &
               "Limit 1000 "

        dtList = DBHelper.GetSQLQuery(mSQL, Session("dbName"))
        ' Each sort flips the stored direction before applying it. Since the default is ASC, the
        ' first click on a column sorts DESC. The direction is shared by all columns.
        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dtList.AsDataView()
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dtList
        End If

        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Highlights a data row while the mouse is over it and sets it back to white when the
            ' mouse leaves; header and footer rows are left alone.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Reads the grid's second and sixth cells by position, so these indexes must match the
        ' grid's column layout. For drafts the transNo value is the draftNo.
        Dim mCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mState As String = gvList.SelectedRow.Cells(5).Text

        Session("transNo") = mCode
        Session("stat") = mState
        Session("EditMode") = ""

        ' GoodsIssueForm.aspx reads the document number and status from the session keys set
        ' above.
        Response.Redirect("GoodsIssueForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Clearing these keys makes GoodsIssueForm.aspx open without an existing document.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""

        Response.Redirect("GoodsIssueForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' The list is rebound without a sort expression, so each new page returns to the query's
        ' dtAdded descending order.
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
