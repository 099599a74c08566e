' Lists one branch's purchase orders in a sortable, pageable grid and links each row to the
' order's edit form. On Init the page fills the master page's user labels, looks up the user's
' access to the purchase-order module, and either redirects or adds the Create New button. Load
' then hides that button for read-only users and binds the grid on the first request. PopulateList
' builds the query from the branch, user and search text, applies any sort kept in ViewState, and
' binds. Session keys carry the search text and page index to the order form and back.
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports BeldeTix.basePage
Imports QCore.QAccess
Imports QCore.QAccess.UserAccess

Public Class PurchaseOrderListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set by CheckUserAccess during Init on every request. It is not persisted, so Page_Load can
    ''' read it only because Init always runs first.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New UserAccess

    ''' <summary>
    ''' Returns an empty string for text that is not numeric. Otherwise it converts the text to
    ''' Double and formats it with the composite format string stored in Session("Q_FormatQty").
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    ''' <summary>
    ''' Takes a Double, so the IsNumeric test always passes and the result always comes from
    ''' Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function
    Public Function DisplayPercent(iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' The button is rebuilt and its handler rewired here on every request, before postback events
    ''' are raised. Without that, a Create New click would find no Click handler on postback.
    ''' </summary>
    Private Sub PurchaseOrderListForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Purchase Order List")
        CheckUserAccess()
    End Sub
    Sub CheckUserAccess()
        ' The module constant and the session user and database decide the access level. Disabled
        ' access leaves the page; any other level gets the button.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.modPurchaseOrder, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.accessDisabled Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    Sub CreateButtons()
        Dim mbutton As New Button
        mbutton.ID = "btnNewBranch"
        mbutton.Text = "Create New"
        mbutton.Style("background") = "#1565c0"
        mbutton.ForeColor = Color.White
        mbutton.Font.Bold = True
        AddHandler mbutton.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(mbutton)
    End Sub

    Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect(url) ends the current response, so a missing login never reaches the
        ' label lookups below.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mlabel As New Label
        mlabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        mlabel.Text = Session("usernm")

        mlabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        mlabel.Text = Session("brnme")

        mlabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        mlabel.Text = Session("departmentName")

        ' Set Title Based on Current Page
        mlabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        mlabel.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Clears the selected transaction on every load, including postbacks. Selecting a row or
        ' clicking Create New sets these values again just before redirecting.
        Session("transNo") = ""
        Session("transType") = ""
     If Not IsPostBack Then
            ' The button is hidden only when the grid is first built. Later postbacks leave its
            ' visibility as set on that first request.
            If mModuleAccess = UserAccess.AccessType.accessReadOnly Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub
    Sub DisableButtons()
        Dim btnNew As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If IsNothing(btnNew) = False Then
            btnNew.Visible = False
        End If
    End Sub

    Private Property SortDirection() As String
        Get
            ' Falls back to "ASC" when nothing has been stored yet. Because the value lives in
            ' ViewState, it persists across postbacks of this page only.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property
    ''' <summary>
    ''' The column is saved so later paging or searching reuses it. Passing it to PopulateList is
    ''' what makes the direction toggle.
    ''' </summary>
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    ''' <summary>
    ''' Doubles backslashes first, then single quotes, so the value can be placed inside a quoted
    ''' literal in the query text. For example, O'Brien becomes O''Brien.
    ''' </summary>
    Private Function SqlEscape(ByVal value As Object) As String
        Dim text As String = Convert.ToString(value)
        text = Replace(text, "\", "\\")
        Return Replace(text, "'", "''")
    End Function

    Sub PopulateList(Optional sortExpression As String = Nothing)
        Dim mClass As New BasePage
        Dim rsList As New DataTable
        Dim sql As String
        Dim WhereList As String = ""
        sql = ""

        ' Restores the grid page saved by OnSelectedIndexChanged when the user comes back from the
        ' order form, then resets it so later binds keep the grid's own page index.
        If Session("pagesession") <> 0 Then
            gvList.PageIndex = Session("pagesession")
            Session("pagesession") = 0
        End If

        ' Same round trip for the search box. The saved text is put back once and then cleared.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Trim(txtSearch.Text) <> "" Then
            ' One fragment is reused twice: as an extra OR branch that lets Closed and Draft
            ' orders match, and as an outer AND that filters every row. It matches the text
            ' against the transaction and draft numbers, vendor code, vendor name and vendor
            ' reference.
            WhereList = "    (p.transNo like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%'       or       p.draftNo like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%'       or       v.code like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%'       or       v.vendorname like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%'       or       p.vendorrefno like '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%'      ) "
        End If
        ' Drafts show their draftNo in the transNo column, so the grid's number column holds
        ' either kind of number. Approval codes 1 to 4 become text, and anything else becomes an
        ' empty string.
        sql = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo," & _
                "        date_format(p.transdate,'%m/%d/%Y') as transdate," & _
                "        ifnull(p.doctype,'') as doctype," & _
                "        ifnull(v.vendorname,'') as supplier," & _
                "        format(p.totalPaymentDue,2) as totalPaymentDue," & _
                "        ifnull(p.`status`,'') as `status`," & _
                "        ifNUll((Case p.approvalStat" & _
                "                when 1 then 'Pending'" & _
                "                when 2 then 'Approved'" & _
                "                when 3 then 'Rejected' when 4 then 'For Edit'" & _
                "                Else ''" & _
                "                End),'') as approvalStat," & _
                 "        ifnull(p.`addedByUser`,'') as `addedByUser` " & _
                 "From purchaseOrderh p " & _
                 "Left Join vendor V on p.vendorcode = V.code " & _
                 "Where p.brcode='" & SqlEscape(Session("brcode")) & "'"

        ' Rows shown: all Open orders; the current user's own drafts not yet submitted
        ' (approvalStat null or 0) or returned for edit (4); and any draft with approvalStat 1 or 2,
        ' but never rejected (3). With search text, Closed orders and any draft may also
        ' match, but the outer AND then keeps only rows matching the search. At most the 2000 most
        ' recently added rows come back.
        sql = sql & "   and ( " & _
                    "           (p.`status` = 'Open') " & _
                    "               or " & _
                    "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & SqlEscape(Session("usercd")) & "')      " & _
                    "               or " & _
                    "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 3 and ifnull(p.approvalStat,0) <> 4)      " & _
                    "                " & IIf(Trim(txtSearch.Text) = "", "", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " & WhereList & ") ") & _
                    "       ) " & _
                     IIf(Trim(txtSearch.Text) = "", "", " and " & WhereList) & _
                     " Order by p.dtadded desc " & _
                     " Limit 2000 "

        rsList = mClass.GetSQLQuery(sql, Session("dbName"))
 
        ' TypeOf is False for Nothing, so only a header click enters this branch. On the first
        ' click the default ASC flips to DESC, so a column first sorts descending, and each
        ' further click reverses the direction.
        If TypeOf sortExpression Is String Then
            Dim dv As DataView = rsList.AsDataView()
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dv As DataView = rsList.AsDataView()
            dv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = rsList
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Only data rows get the hover colour; header, footer and pager rows do not. Mouse-out
            ' always sets white, whatever the row's colour was before.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim supcd, stat As String
        ' The second cell is used as the transaction number, which is a draft number for drafts.
        ' The seventh cell's text is stored as the status.
        supcd = gvList.SelectedRow.Cells(1).Text
        stat = gvList.SelectedRow.Cells(6).Text
        ' Saves the search text and page index so PopulateList can restore the same view when the
        ' user returns.
        Session("Searchcode") = txtSearch.Text
        Session("pagesession") = gvList.PageIndex

        Session("transNo") = supcd
        Session("stat") = stat
        Session("EditMode") = ""
        Response.Redirect("PurchaseOrderForm.aspx?id=" & supcd)
    End Sub
        Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        ' An empty transNo and an empty id ask the order form for a new record.
        Response.Redirect("PurchaseOrderForm.aspx?id=")
    End Sub
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The grid is bound by hand to a DataTable, so after changing the page it must be rebound.
        ' PopulateList reapplies the stored sort during that rebind.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' Rebinding with the current search text resets nothing else: the page index and stored
        ' sort stay as they are.
        PopulateList()
    End Sub
End Class
