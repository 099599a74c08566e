' Lists the active monthly consumption forecast header rows in a grid and sends the user to the
' detail form or the procurement report. On Init, the master page header labels are filled from
' session values and the user's access is checked: users with no access are redirected, and
' everyone else gets two buttons built in code. On the first load, view-only users lose the create
' button and the grid is bound. Sorting and paging re-run the query, and choosing a row or
' creating a new one passes an id to the detail form through Session("Id").
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore
Imports System.Web.UI.HtmlControls
Imports System.Drawing


Public Class MonthlyConsumptionForecastListForm
    Inherits System.Web.UI.Page
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Formats the value with the quantity format string stored in session. Non-numeric input, such
    ''' as "abc", gives an empty string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim rString As String = ""
        If IsNumeric(iValue) Then
            rString = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
        Return rString
    End Function
    ''' <summary>
    ''' Works like DisplayQty but uses the session's price format string.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim rString As String = ""
        If IsNumeric(iValue) Then
            rString = String.Format(CStr(Session("Q_FormatPrice")), CDbl(iValue))
        End If
        Return rString
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim rString As String = ""
        If IsNumeric(iValue) Then
            rString = String.Format(CStr(Session("Q_FormatPercent")), CDbl(iValue))
        End If
        Return rString
    End Function
    ''' <summary>
    ''' Runs at Init so the buttons exist before postback events are raised. Buttons added later in
    ''' the page cycle would not fire their Click handlers.
    ''' </summary>
    Private Sub MonthlyConsumptionForecastListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Goods Receipt Purchase Order List")
        CheckUserAccess()
    End Sub
    Public Sub CheckUserAccess()

        ' The access level depends on the session's user code, this module and the session
        ' database name. It is stored in mModuleAccess for Page_Load to read.
        mModuleAccess = QUserAccess.GetUserAccess(CStr(Session("usercd")), QCore.QAccess.UserAccess.QObjModules.MonthlyConsumptionForecast, CStr(Session("dbName")))

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
            Exit Sub
        Else
            ' Buttons are created only for users who have some access.
            CreateButtons()
        End If
    End Sub
    ''' <summary>
    ''' Called on every request, postbacks included, because buttons built in code are not kept
    ''' between requests.
    ''' </summary>
    Public Sub CreateButtons()
        Dim mbtnNewBranch As New Button
        mbtnNewBranch.ID = "btnNewBranch"
        mbtnNewBranch.Text = "Create New"
        mbtnNewBranch.Style.Item("background") = ("#1565c0")
        mbtnNewBranch.ForeColor = Color.White
        mbtnNewBranch.Font.Bold = True

        Dim mbtnProcurement As New Button
        mbtnProcurement.ID = "btnProcurement"
        mbtnProcurement.Text = "For Procurement"
        mbtnProcurement.Style.Item("background") = ("#1565c0")
        mbtnProcurement.ForeColor = Color.White
        mbtnProcurement.Font.Bold = True

        AddHandler mbtnNewBranch.Click, AddressOf btnNewBranch_Click
        AddHandler mbtnProcurement.Click, AddressOf btnProcure_Click
        ActionPanel.Controls.Add(mbtnNewBranch)
        ActionPanel.Controls.Add(mbtnProcurement)
    End Sub
    Sub InitiatePageDisplay(mTitle As String)
        Dim mLabel As New Label
        ' Each control found is cast to Label, and its Text is then set from the matching session
        ' value.
        mLabel = CType(Page.Master.FindControl("lblName"), Label)
        mLabel.Text = CStr(Session("usernm"))
        mLabel = CType(Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = CStr(Session("brnme"))
        mLabel = CType(Page.Master.FindControl("lblDepartment"), Label)
        mLabel.Text = CStr(Session("departmentName"))
        mLabel = CType(Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = CStr(mTitle)
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Both keys are cleared on every load, postbacks included.
        Session("grpotransNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            ' View-only users keep the procurement button and lose only the create button.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ViewOnly Then
                DisableButtons()
            End If

            PopulateList()
        End If
    End Sub
    Public Sub DisableButtons()
        Dim myButton As Button

        ' TryCast gives Nothing if the control is missing or is not a Button, and in that case
        ' nothing is hidden.
        myButton = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(myButton) Then
            myButton.Visible = False
        End If

    End Sub
    Private Property SortDirection() As String
        Get
            ' Returns "ASC" when no direction has been stored in ViewState yet.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim cmdDB As New BasePage
        Dim mDtStart As New DataTable
        Dim mSQL As String = ""

        ' Each label column joins the code and its looked-up name. IFNULL keeps a missing name
        ' from turning the whole value null, so the result reads as "code, ".
        mSQL = "select mh.id,CONCAT(IFNULL(maingroup,''),', ',IFNULL(mg.`name`,''))   maingroup, CONCAT(IFNULL(itmgroup,''),', ',IFNULL(ig.shortName,''))   itmgroup, DATE_FORMAT(mh.dtAdded, '%m/%d/%Y') dtAdded " &
               "         from q_mch mh " &
               "                     left join q_maingroup mg  on mh.maingroup = mg.`code`" &
               "                     left join itemgroup ig on mh.itmgroup = ig.`code`    " &
               "                where mh.inactive = 0; " &
               "                "

        mDtStart = cmdDB.GetSQLQuery(mSQL, CStr(Session("dbName")))

        If Not sortExpression Is Nothing Then
            Dim dt As DataTable = mDtStart
            Dim dv As DataView = dt.AsDataView()
            ' The direction flips on every sort, whatever the column. With nothing stored, the
            ' getter returns ASC, so the first sort is DESC and the next is ASC.
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression + " " + SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = mDtStart

        End If

        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound


        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Adds client-side hover highlighting to data rows only, leaving header and footer
            ' rows unchanged.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The record id is read from the lblId label in the first cell of the selected row.
        Dim lbl As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblId"), Label)
        Session("Id") = lbl.Text
        Response.Redirect("MonthlyConsumptionForecastForm.aspx")

    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' Clears any id left over from an earlier row selection before opening the form.
        Session("Id") = ""
        Response.Redirect("MonthlyConsumptionForecastForm.aspx")

    End Sub
    Protected Sub btnProcure_Click(sender As Object, e As EventArgs)
        Response.Redirect("../Reports/Purchasing/ForProcurementForm.aspx")

    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Re-queries without a sort expression, so each page follows query order and the stored
        ' direction stays as it was.
        gvList.PageIndex = e.NewPageIndex
        Me.PopulateList()
    End Sub
End Class
