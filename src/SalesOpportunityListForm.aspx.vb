' Lists up to 1000 active sales opportunities in a GridView and passes the chosen one to the edit
' form through the session key "OpprId". On Init, every request fills the master page labels from
' session values and looks up the user's module access. It then either redirects to the
' access-denied page or adds a "Create New" button to the action panel. Load clears "OpprId" and,
' on first load only, hides that button for view-only users and binds the grid. Sorting and paging
' rerun the query, while row selection and the button both leave for the form.
Imports System.Drawing
Imports System.Web.UI.WebControls

Public Class SalesOpportunityListForm
    Inherits System.Web.UI.Page

    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents ActionPanel As Global.System.Web.UI.WebControls.Panel

    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Non-numeric text gives an empty string; otherwise the number is formatted with the session
    ''' pattern Q_FormatQty, so "12.5" with a pattern such as "{0:N2}" becomes "12.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim RetVal As String = ""
        If IsNumeric(iValue) Then
            RetVal = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
        Return RetVal
    End Function

    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim RetVal As String = ""
        ' The check passes for any Double, so the output depends only on the Q_FormatPrice session
        ' pattern.
        If IsNumeric(iValue) Then
            RetVal = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        End If
        Return RetVal
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim RetVal As String = ""
        If IsNumeric(iValue) Then
            RetVal = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        End If
        Return RetVal
    End Function

    Private Sub SalesOpportunityListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Runs first so a visitor without a session user code is sent to login before the access
        ' lookup reads that code.
        InitiatePageDisplay("Sales Opportunity List")
        CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        ' Kept in a field so Page_Load can test for view-only access, and recomputed on every
        ' request, postbacks included.
        mModuleAccess = QUserAccess.GetUserAccess(CStr(Session("usercd")), QCore.QAccess.UserAccess.QObjModules.SalesOpportunity, CStr(Session("dbName")))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            ' The button is created dynamically, so it must be rebuilt on every request for its
            ' Click event to be raised on postback.
            CreateButtons()
        End If
    End Sub

    Sub CreateButtons()
        ' Create and configure a new button
        Dim btnNewBranch As New Button()
        btnNewBranch.ID = "btnNewBranch"
        btnNewBranch.Text = "Create New"
        btnNewBranch.Style("background") = "#1565c0"
        btnNewBranch.ForeColor = Drawing.Color.White
        btnNewBranch.Font.Bold = True
        AddHandler btnNewBranch.Click, AddressOf btnNewBranch_Click

        ' Add the button to the panel
        ActionPanel.Controls.Add(btnNewBranch)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing session entry compares equal to Nothing here.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx") 'redirect
        End If

        Dim mMasterLbl As New Label
        ' Each lookup is cast and written without a check, so the master page must contain all
        ' four labels.
        mMasterLbl = CType(Me.Page.Master.FindControl("lblName"), Label)
        mMasterLbl.Text = CStr(Session("usernm"))
        mMasterLbl = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        mMasterLbl.Text = CStr(Session("brnme"))
        mMasterLbl = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        mMasterLbl.Text = CStr(Session("departmentName"))
        mMasterLbl = CType(Me.Page.Master.FindControl("lblModule"), Label)
        mMasterLbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every request so an id from an earlier selection never reaches the form;
        ' selection sets it again just before redirecting.
        Session("OpprId") = ""
        If Not Page.IsPostBack Then
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.View Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub

    Sub DisableButtons()
        Dim btnNewBranch As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btnNewBranch) Then
            btnNewBranch.Visible = False
        End If
    End Sub

    Private Property SortDirection() As String
        Get
            ' Falls back to "ASC" when nothing has been stored yet.
            Return CStr(IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC"))
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim mBasePage As New BasePage
        Dim mDt As New DataTable
        Dim mQuery As String = ""
        ' Maps status codes O/W/L to text and replaces nulls. It takes the newest 1000 rows by
        ' dtAdded, and later sorting only reorders those rows in memory.
        mQuery = "select    o.OpprId,    o.bpCode,    ifnull(c.customername,'') as custmrName,    o.name,    o.bpContactCode,    (Case o.`status` when 'O' then 'Open' when 'W' then 'Won' when 'L' then 'Lost' end) as `status`,    o.OpenDate,    ifnull(o.TerritoryID,0) as TerritoryID,    ifnull(o.TerritoryName,'') as TerritoryName,    o.CloseDate,    o.SlpCode,    o.owner,    ifnull(o.CloPrcnt,0) as CloPrcnt,    ifnull(o.remarks,'') as remarks From SalesOpprtunity o Left Join Customer c on o.bpCode=c.code Where o.isactive=1 Order by o.dtAdded desc Limit 1000 "

        mDt = mBasePage.GetSQLQuery(mQuery, CStr(Session("dbName")))

        If Not sortExpression Is Nothing Then
            Dim dataView As DataView = mDt.AsDataView()
            ' Flips on every sort request, whatever the column. The default "ASC" becomes "DESC",
            ' so the first click on name sorts "name DESC" and the next "name ASC".
            SortDirection = CStr(IIf(SortDirection = "ASC", "DESC", "ASC"))
            dataView.Sort = sortExpression & " " & SortDirection

            gvList.DataSource = dataView
        Else
            gvList.DataSource = mDt
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        Dim row As GridViewRow = e.Row
        If row.RowType = DataControlRowType.DataRow Then
            ' Only data rows get the hover highlight; header, footer and pager rows do not.
            row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Assumes the first column shows OpprId as plain text, so the grid's column order must
        ' keep it there.
        Dim myVal As String = gvList.SelectedRow.Cells(0).Text

        Session("OpprId") = myVal
        Response.Redirect("SalesOpportunityForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("OpprId") = ""
        ' An empty id makes the form open for a new record.
        Response.Redirect("SalesOpportunityForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Rebinds without a sort expression, so each page uses the query's date order rather than
        ' the last chosen sort.
        PopulateList()
    End Sub

End Class
