' Lists the inventory movements of one item, optionally within a date range, and passes the same
' filter to a separate report page for printing. On Init the page fills master-page labels from
' session and checks module access, redirecting users with no user code or no access. The user
' picks an item from a search popup, which writes the item code into a label. Search, sorting,
' paging and printing all read that label back as the filter. PopulateList runs a MySQL query
' through BasePage.GetSQLQuery against the session database and binds a sortable view, with the
' sort column and direction kept in ViewState across postbacks.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QAccess
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MySql.Data.MySqlClient

Public Class ReportInventoryPostingList
    Inherits System.Web.UI.Page
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Applies the format string stored in session under Q_FormatQty. Non-numeric text returns an
    ''' empty string, so CDbl never sees it; for example "12.5" with a "{0:N2}" format gives
    ''' "12.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim sRet As String = ""
        If IsNumeric(iValue) Then sRet = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        Return sRet
    End Function

    ''' <summary>
    ''' The Double parameter is always numeric, so the output depends only on the session format
    ''' string; DisplayPercent below works the same way.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim sRet As String = ""
        If IsNumeric(iValue) Then sRet = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        Return sRet
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim sRet As String = ""
        If IsNumeric(iValue) Then sRet = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        Return sRet
    End Function

    ''' <summary>
    ''' Init runs before Load, so the login redirect and the access check happen before Page_Load
    ''' resets the transaction session keys.
    ''' </summary>
    Private Sub ReportInventoryPostingList_Init(sender As Object, e As EventArgs) Handles Me.Init
        'CURRENT PAGE TITLE
        InitiatePageDisplay("Purchase Order List")

        'CHECK USER ACCESS
        CheckUserAccess()
    End Sub


    Public Sub CheckUserAccess()
        ' Access is looked up for the session user against the purchase order module in the
        ' session database; a NoAccess result ends the request with the redirect.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.PurchaseOrder, Session("dbName"))

        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            'CREATE BUTTON CREATE NEW
            CreateButtons()
        End If

    End Sub

    ''' <summary>
    ''' Builds a styled button and wires its click to btnNewBranch_Click, which clears the
    ''' transaction keys before opening the form.
    ''' </summary>
    Public Sub CreateButtons()
        'CREATE NEW BUTTON
        Dim btnNewBranchBTN As Button = New Button()
        btnNewBranchBTN.ID = "btnNewBranch"
        btnNewBranchBTN.Text = "Create New"
        btnNewBranchBTN.Style("background") = "#1565c0"
        btnNewBranchBTN.ForeColor = Color.White
        btnNewBranchBTN.Font.Bold = True
        AddHandler btnNewBranchBTN.Click, AddressOf btnNewBranch_Click
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Comparing a session value to Nothing with = is also true for an empty string, so a
        ' missing key or a blank one both go to login.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mLabel As Label = New Label()

        ' The master page must define lblName, lblBranch, lblDepartment and lblModule; each lookup
        ' replaces the label reference created above.
        mLabel = Page.Master.FindControl("lblName")
        mLabel.Text = Session("usernm")

        mLabel = Page.Master.FindControl("lblBranch")
        mLabel.Text = Session("brnme")

        mLabel = Page.Master.FindControl("lblDepartment")
        mLabel.Text = Session("departmentName")

        mLabel = Page.Master.FindControl("lblModule")
        mLabel.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These keys are reset on every load, postbacks included, so a transaction chosen earlier
        ' does not carry into this page.
        Session("transNo") = ""
        Session("transType") = ""


        If Not IsPostBack Then
            If mModuleAccess = UserAccess.AccessType.ReadOnly Then
            End If
        End If

    End Sub

    ''' <summary>
    ''' Kept in ViewState so the direction survives postbacks; it defaults to "ASC" when nothing is
    ''' stored.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return If(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set
            ViewState("SortDirection") = Value
        End Set
    End Property


    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateList(txtFromDate.Text, txtToDate.Text, lblitemCode.Text, e.SortExpression)
    End Sub

    Public Sub PopulateList(ByVal dateFrom As String, dateTo As String, itemCode As String, Optional ByVal sortExpression As String = Nothing)
        Dim dbsetting As New BasePage
        Dim DTCompanyInfo As DataTable = New DataTable
        Dim SQL As String

        SQL = ""
        ' The CASE gives one Qty column for receipts and issues: InQty 0 with OutQty 5 yields Qty
        ' 5. The join and the filter both use the escaped item code, and If turns Nothing into an
        ' empty string.
        SQL = " " &
            "SELECT " &
                " DATE_FORMAT(invm.dtAdded,'%M %d, %Y') as postingdate, " &
                " invm.fromModule As Document, " &
                " invm.warehouseCode, " &
                " itm.inventoryUoM as inventoryUoM, " &
                " CASE WHEN invm.InQty = 0 then invm.OutQty ELSE invm.InQty END as Qty, " &
                " invm.InQty, " &
                " invm.OutQty, " &
                " invm.endQty, " &
                " invm.beginQty, " &
                " invm.unitPrice as priceAfterDesc, " &
                " invm.endQty as Balance, " &
                " itm.itmnme as itemname " &
            " from inventorymovement	invm  " &
            " LEFT JOIN item itm on itm.itmcode = '" & MySqlHelper.EscapeString(If(itemCode, "")) & "'  " &
            " WHERE invm.itemcode = '" & MySqlHelper.EscapeString(If(itemCode, "")) & "' "

        ' The date filter applies only when both bounds are filled. Both sides become yyyy/mm/dd
        ' text, so the comparison is string order and the time of day is dropped, which makes the
        ' To date include its whole day.
        If dateFrom <> "" And dateTo <> "" Then
            SQL += " And DATE_FORMAT(invm.dtadded, '%Y/%m/%d') >= DATE_FORMAT('" & MySqlHelper.EscapeString(dateFrom) & "', '%Y/%m/%d') AND DATE_FORMAT(invm.dtadded, '%Y/%m/%d') <= DATE_FORMAT('" & MySqlHelper.EscapeString(dateTo) & "', '%Y/%m/%d') "
        End If

        DTCompanyInfo = dbsetting.GetSQLQuery(SQL, Session("dbName"))

        ' Any new sort expression flips the stored direction, ASC to DESC and back, so clicking a
        ' column twice reverses its order.
        If Not String.IsNullOrEmpty(sortExpression) Then
            Me.SortDirection = If(Me.SortDirection = "ASC", "DESC", "ASC")
            ViewState("SortExpression") = sortExpression
        End If
        ' Callers that pass no expression reuse the stored one, which keeps the order across
        ' searches and page changes.
        If ViewState("SortExpression") IsNot Nothing Then
            DTCompanyInfo.DefaultView.Sort = Convert.ToString(ViewState("SortExpression")) & " " & Me.SortDirection
        End If
        ' The grid binds to DefaultView rather than the table, so the Sort set above takes effect.
        gvList.DataSource = DTCompanyInfo.DefaultView
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Only data rows get the client-side hover colours; header and footer rows keep their
            ' style.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cells are read by position, so the grid's column order must match indexes 1 and 6.
        Dim sDocNo As String = gvList.SelectedRow.Cells(1).Text
        Dim sStatus As String = gvList.SelectedRow.Cells(6).Text

        Session("transNo") = sDocNo
        Session("stat") = sStatus
        Session("EditMode") = ""

        Response.Redirect("PurchaseOrderForm.aspx")
    End Sub


    ''' <summary>
    ''' Empty keys make the form open with no existing transaction.
    ''' </summary>
    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""

        Response.Redirect("PurchaseOrderForm.aspx")
    End Sub


    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' PageIndex must be set before the rebind, or the grid would show the old page.
        gvList.PageIndex = e.NewPageIndex
        ' A page change re-queries and keeps the last sort.
        PopulateList(txtFromDate.Text, txtToDate.Text, lblitemCode.Text)
    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The check is on the visible name, but the query uses the code in lblitemCode; both are
        ' set together on item selection and cleared together by the filter reset.
        If txtItemname.Text = "" Then
            ShowPopupMessage("Please Select Item.", "No Items")
        Else
            PopulateList(txtFromDate.Text, txtToDate.Text, lblitemCode.Text)
        End If
    End Sub

    ''' <summary>
    ''' The grid is not rebound here, so earlier results stay visible until the next search.
    ''' </summary>
    Protected Sub btnClearFilter_Click(ByVal sender As Object, ByVal e As EventArgs)
        txtFromDate.Text = ""
        txtToDate.Text = ""
        txtItemname.Text = ""
        lblitemCode.Text = ""
    End Sub

    Protected Sub btnSearchItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchItem.Click
        ' SQL For Getting Item
        Dim DTItems As New DataTable
        Dim dbsetting As New BasePage
        Dim strSQL As String = ""
        Dim sFilter As String = ""
        Dim sLimit As String = ""
        ' The trimmed, escaped text is reused three times: a partial match on the name or the
        ' manufacturer description, and an exact match on the code. The left join keeps items that
        ' have no manufacturer, and only purchase items qualify.
        Dim sSearch As String = MySqlHelper.EscapeString(Trim(txtSearchItem.Text))


        strSQL = "select itmnme, "
        strSQL += "       itmcode "
        strSQL += "From Item i "
        strSQL += "Left Join manufacturer mf on i.firmcode = mf.code "
        strSQL += "where (itmnme like '%" & sSearch & "%' "
        strSQL += "        or mf.description like '%" & sSearch & "%' "
        strSQL += "        or itmcode = '" & sSearch & "') "
        strSQL += "   and ( (i.purchaseItem = 1 /*and i.itemType = 'Items'*/) ) " & _
                   sFilter & sLimit & _
                  "Order by itmnme "

        DTItems = dbsetting.GetSQLQuery(strSQL, Session("dbName"))
        gvItemList.DataSource = DTItems
        gvItemList.DataBind()

        ' Registering ShowSearchItem after the bind reopens the popup on the client after the
        ' postback, so the results appear.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelect.Click


    End Sub

    Public Sub btnPrint_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The report page reads its filters from these session keys, so they are written before
        ' the script opens it in a new window.
        Session("txtFromDate") = txtFromDate.Text
        Session("txtToDate") = txtToDate.Text
        Session("ItemCode") = lblitemCode.Text
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../Reports/InventoryReportPosting.aspx','_blank')", True)
    End Sub

    Protected Sub gvItemList_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Cell 0 holds the code and cell 1 the name; HtmlDecode reverses the bound-field encoding,
        ' so a name like "A & B" is stored as typed.
        Dim strCode As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(0).Text)
        Dim stritemname As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(1).Text)

        txtItemname.Text = stritemname
        lblitemCode.Text = strCode
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideSearchItem();", True)
    End Sub

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' The heading and message are placed inside single-quoted JavaScript literals without
        ' escaping, so callers pass text without apostrophes.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub
End Class
