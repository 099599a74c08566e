' Lists a branch's purchase orders in a grid, filtered by status, document type and date range,
' and lets the user open one, start a new one or print the list. During Init the page first fills
' the master-page labels from session, sending users with no login to the login form, and then
' checks module access, redirecting users who have none. Search, paging and sorting rebuild a
' MySQL query from the filter controls and the session's branch code and rebind gvList. The
' selection, new-order and print handlers hand their data to other pages through session keys
' before redirecting or opening a window.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore
Imports QCore.QAccess

Public Class PurchaseOrderReportForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Filled during Init by CheckUserAccess, so it is already set when Page_Load reads it.
    ''' </summary>
    Dim mModuleAccess As UserAccess.AccessType
    Dim QUserAccess As New UserAccess
    ''1. To format the Qty
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        ' Non-numeric text such as "abc" returns an empty string; numeric text goes through CDbl
        ' and the session's quantity format, so with a format of {0:N2} the text "1234.5" becomes
        ' 1,234.50.
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    ''2. To format the Price
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function
    ''3. To format the PercentAge
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function

    Private Sub PurchaseOrderReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Runs before the access check so that a request with no login is sent to the login form
        ' first; Response.Redirect ends the request, so later steps do not run.
        InitiatePageDisplay("Purchase Order List")
        CheckUserAccess    'check access of user
    End Sub
    Public Sub CheckUserAccess()

        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), UserAccess.QObjModules.PurchaseOrder, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            ' Users without access leave here, so the button setup below runs only for users who
            ' have some access.
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons() 'create allowed buttons based on access right
        End If
    End Sub

    Public Sub CreateButtons()
        Dim btnNewBranch As New Button()
        btnNewBranch.ID = "btnNewBranch"
        btnNewBranch.Text = "Create New"
        btnNewBranch.Style("background") = "#1565c0"
        btnNewBranch.ForeColor = Color.White
        btnNewBranch.Font.Bold = True
        AddHandler btnNewBranch.Click, AddressOf btnNewBranch_Click
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        ' Each FindControl assumes the master page defines that label; a missing one would leave
        ' lbl as Nothing and the Text assignment would throw.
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
        ' Cleared on every request, postbacks included, so a transaction chosen earlier does not
        ' carry over while this list is shown.
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            If mModuleAccess = UserAccess.AccessType.Full Then

            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing and otherwise escapes the text with
    ''' MySqlHelper.EscapeString so it can sit inside the single-quoted literals of the queries
    ''' below.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(CStr(value))
    End Function

    Public Sub PopulateListALL(ByVal dateFrom As String, ByVal dateTo As String, ByVal docType As String, ByVal status As String, Optional ByVal sortExpression As String = Nothing)
        Dim ObjBase As New BasePage
        Dim dt As New DataTable
        Dim StrSQL As String = ""
        Dim FrgnCndtn As String = ""

        If Session("Q_FilterFRGN") = "Y" Then
            If Session("U_AllowPoFrgn") = "N" Then
                FrgnCndtn = FrgnCndtn & " and v.currencyCode = 'PHP' "
            End If
        End If

        ' Draft orders show their draft number in the transNo column; approvalStat codes 1 to 4
        ' become text and any other code shows as empty.
        StrSQL = "Select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo," _
                & "        date_format(p.transdate,'%m/%d/%Y') as transdate," _
                & "        ifnull(p.doctype,'') as doctype," _
                & "        ifnull(v.vendorname,'') as supplier," _
                & "        format(p.totalPaymentDue,2) as totalPaymentDue," _
                & "        ifnull(p.`status`,'') as `status`," _
                & "        ifNUll((Case p.approvalStat " _
                & "               when 1 then 'Pending' " _
                & "               when 2 then 'Approved' " _
                & "               when 3 then 'Rejected' when 4 then 'For Edit' " _
                & "               Else '' " _
                & "               End),'') as approvalStat," _
                & "        ifnull(p.`addedByUser`,'') as `addedByUser` From purchaseOrderh p Left Join vendor V on p.vendorcode = V.code Where p.brcode = '" & SqlText(Session("brcode")) & "' "

        ' An empty value and "All" both add no condition, so either one lists every status.
        If status = "" Then
        ElseIf status = "All" Then
        Else
            StrSQL &= "And p.status = '" & SqlText(status) & "' "
        End If

        If docType = "" Then
        ElseIf docType = "All" Then
        Else
            StrSQL &= "AND p.doctype = '" & SqlText(docType) & "' "
        End If

        ' The range applies only when both dates are given, so a single date is ignored. Both
        ' sides are turned into year/month/day text so that comparing the strings follows date
        ' order.
        If dateFrom <> "" And dateTo <> "" Then
            StrSQL &= "AND DATE_FORMAT(p.transDate, '%Y/%m/%d') >= DATE_FORMAT('" & SqlText(dateFrom) & "', '%Y/%m/%d') AND DATE_FORMAT(p.transDate, '%Y/%m/%d') <= DATE_FORMAT('" & SqlText(dateTo) & "', '%Y/%m/%d') "
        End If

        dt = ObjBase.GetSQLQuery(StrSQL, Session("dbName"))


        ' Each call with a sort expression flips the direction kept in ViewState: with nothing
        ' stored the getter gives ASC, so the first sort on supplier uses "supplier DESC" and the
        ' next one "supplier ASC".
        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dt
        End If

        gvList.DataBind()

    End Sub


    Private Property SortDirection() As String
        Get
            ' ViewState keeps the direction across postbacks; ASC is the default before any sort
            ' has run.
            Return IIf((Me.ViewState("SortDirection") IsNot Nothing), Convert.ToString(Me.ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            Me.ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        Call PopulateList(txtFromDate.Text, txtToDate.Text, cboDocType.Text, cboStatus.Text, e.SortExpression)
    End Sub

    ''' <summary>
    ''' Builds the same branch, status, document type and date query as PopulateListALL and binds
    ''' the table in the order GetSQLQuery returns it.
    ''' </summary>
    Public Sub PopulateList(ByVal dateFrom As String, ByVal dateTo As String, ByVal docType As String, ByVal status As String, Optional ByVal sortExpression As String = Nothing)
        Dim ObjBase As New BasePage
        Dim dt As New DataTable
        Dim StrSQL As String = ""

        StrSQL = "Select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo," _
                & "        date_format(p.transdate,'%m/%d/%Y') as transdate," _
                & "        ifnull(p.doctype,'') as doctype," _
                & "        ifnull(v.vendorname,'') as supplier," _
                & "        format(p.totalPaymentDue,2) as totalPaymentDue," _
                & "        ifnull(p.`status`,'') as `status`," _
                & "        ifNUll((Case p.approvalStat " _
                & "               when 1 then 'Pending' " _
                & "               when 2 then 'Approved' " _
                & "               when 3 then 'Rejected' when 4 then 'For Edit' " _
                & "               Else '' " _
                & "               End),'') as approvalStat," _
                & "        ifnull(p.`addedByUser`,'') as `addedByUser` From purchaseOrderh p Left Join vendor V on p.vendorcode = V.code Where p.brcode = '" & SqlText(Session("brcode")) & "' "

        If status = "" Then
        ElseIf status = "All" Then
        Else
            StrSQL &= "And p.status = '" & SqlText(status) & "' "
        End If

        If docType = "" Then
        ElseIf docType = "All" Then
        Else
            StrSQL &= "AND p.doctype = '" & SqlText(docType) & "' "
        End If

        If dateFrom <> "" And dateTo <> "" Then
            StrSQL &= "AND DATE_FORMAT(p.transDate, '%Y/%m/%d') >= DATE_FORMAT('" & SqlText(dateFrom) & "', '%Y/%m/%d') AND DATE_FORMAT(p.transDate, '%Y/%m/%d') <= DATE_FORMAT('" & SqlText(dateTo) & "', '%Y/%m/%d') "
        End If

        dt = ObjBase.GetSQLQuery(StrSQL, Session("dbName"))

        gvList.DataSource = dt

        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound

        ' Only data rows get the hover highlight; header and footer rows keep their own style.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged

        ' Reads cells by position, so this depends on the grid's column order: cell 1 must hold
        ' the transaction number and cell 6 the value kept as stat.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Dim stat As String = gvList.SelectedRow.Cells(6).Text

        Session("transNo") = transNo
        Session("stat") = stat
        Session("EditMode") = ""

        ' Session carries the selection to PurchaseOrderForm.aspx, and EditMode is reset so no
        ' earlier edit state goes with it.
        Response.Redirect("PurchaseOrderForm.aspx")

    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' Empty transNo and stat replace any earlier selection before PurchaseOrderForm.aspx is
        ' opened.
        Session("transNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("PurchaseOrderForm.aspx")
    End Sub

    'pagination

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new index is set before rebinding, so the rebound grid shows the requested page with
        ' the current filters.
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList(txtFromDate.Text, txtToDate.Text, cboDocType.Text, cboStatus.Text)
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs)
        Call PopulateList(txtFromDate.Text, txtToDate.Text, cboDocType.Text, cboStatus.Text)
    End Sub

    Protected Sub btnClearFilter_Click(sender As Object, e As EventArgs)
        txtFromDate.Text = ""
        txtToDate.Text = ""
        cboDocType.Text = ""
        cboStatus.Text = ""
        ' With every filter cleared, only the branch condition is left in the query, so all of the
        ' branch's orders are listed.
        Call PopulateListALL(txtFromDate.Text, txtToDate.Text, cboDocType.Text, cboStatus.Text)
    End Sub

    Public Sub btnPrint_Click(sender As Object, e As EventArgs)
        ' The filters are copied into session so they outlive this request, and then a script is
        ' registered that opens ReportPO.aspx in a new window once the page reaches the browser.
        Session("txtFromDate") = Me.txtFromDate.Text
        Session("txtToDate") = Me.txtToDate.Text
        Session("cboStatus") = Me.cboStatus.Text
        Session("cboDocType") = Me.cboDocType.Text
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "window.open('../Reports/ReportPO.aspx','_blank')", True)
    End Sub

End Class
