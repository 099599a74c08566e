Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DBHelper

''' <summary>
''' Code-behind for the service-vehicle list page; the access level decided during Init controls
''' which actions Page_Load leaves visible.
''' </summary>
Public Class PlateNoListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by CheckUserAccess during Init and read again in Page_Load, which runs later in the same
    ''' request, to hide the create button for view-only users.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Private QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Returns an empty string when the text is not numeric; otherwise it formats the value with
    ''' the quantity format string kept in the session.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim impValue As String = ""
        If IsNumeric(iValue) Then : impValue = String.Format(Session("Q_FormatQty"), CDbl(iValue)) : End If
        Return impValue
    End Function

    ''' <summary>
    ''' Formats with the price format string kept in the session.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim impValue As String = ""
        If IsNumeric(iValue) Then : impValue = String.Format(Session("Q_FormatPrice"), iValue) : End If
        Return impValue
    End Function

    ''' <summary>
    ''' Formats with the percent format string kept in the session.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim impValue As String = ""
        If IsNumeric(iValue) Then : impValue = String.Format(Session("Q_FormatPercent"), iValue) : End If
        Return impValue
    End Function

    ''' <summary>
    ''' Init runs before Load, so the access check and the dynamic button both exist before the grid
    ''' is bound and before postback events are raised.
    ''' </summary>
    Private Sub PlateNoListForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Transfer List")
        CheckUserAccess()
    End Sub

    Sub CheckUserAccess()
        ' The access level comes from the session user code and database name for this module.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.PlateNoList, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NOACCESS Then
            ' Users with no access are sent away before any button is created.
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' The button is rebuilt on every request and its handler attached here, because a dynamically
    ''' added control must exist again on postback for its Click to fire.
    ''' </summary>
    Sub CreateButtons()
        Dim btnNewBranch As New Button()
        btnNewBranch.ID = "btnNewBranch"
        btnNewBranch.Text = "Create New"
        btnNewBranch.Style("background") = "#1565c0"
        btnNewBranch.ForeColor = Drawing.Color.White
        btnNewBranch.Font.Bold = True
        AddHandler btnNewBranch.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btnNewBranch)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)

        ' A request without a logged-in user code goes to the login page before the master-page
        ' labels are filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblCurLabel As New Label

        lblCurLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblCurLabel.Text = Session("usernm")

        lblCurLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblCurLabel.Text = Session("brnme")

        lblCurLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblCurLabel.Text = Session("departmentName")

        lblCurLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblCurLabel.Text = mTitle

    End Sub

    ''' <summary>
    ''' The grid is rebound on every request, postbacks included, so it always reflects the current
    ''' search box; pID is cleared so the editor only gets an ID set by a row selection.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
        Session("pID") = ""

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.VIEW Then
            DisableButtons()
        End If

    End Sub

    Sub DisableButtons()
        Dim btnNewBranch As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btnNewBranch) Then
            btnNewBranch.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Kept in ViewState so the direction survives postbacks; it defaults to "ASC" when nothing is
    ''' stored.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") _
                    IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        ' Stored so later rebinds from paging, searching or plain loads keep the same sort column.
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)

        Dim qBase As New BasePage
        Dim dt As New DataTable
        Dim qSQLStr As String = ""
        Dim qSearchStr As String = ""


        ' The search term is matched as a substring against driver name, plate type and plate
        ' number, with single quotes doubled.
        If Trim(txtSearch.Text) <> "" Then
            Dim qSearchText As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")
            qSearchStr = "WHERE B.usernm LIKE '%" & qSearchText & "%' OR A.plateType LIKE '%" & qSearchText & "%' OR A.plateNo LIKE '%" & qSearchText & "%' "
        End If


        ' The left join keeps vehicles whose driverID matches no user, and their driverName comes
        ' back null.
        qSQLStr = "SELECT A.pID, " & _
                  "       B.usernm AS driverName, " & _
                  "       A.plateType, " & _
                  "       A.plateNo FROM servicevehicle A" & _
                  " LEFT JOIN users B ON A.driverID = B.usercd " & qSearchStr

        dt = qBase.GetSQLQuery(qSQLStr, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            ' Each header click flips the shared direction whatever the column: with nothing
            ' stored, the first click on plateNo turns "ASC" into "DESC" and sorts "plateNo DESC",
            ' and the next click gives "ASC".
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            dataView.Sort = Convert.ToString(ViewState("SortExpression")) & " " & SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If

        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Hover highlighting applies only to data rows, not to header or pager rows.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The record ID is read from the text of the first cell, so the grid's first column has to
        ' show pID.
        Dim mID As String = gvList.SelectedRow.Cells(0).Text
        Session("pID") = mID
        Response.Redirect("PlateNoForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        ' Clears pID before opening the editor, which is the same value a fresh list load leaves.
        Session("pID") = ""
        Response.Redirect("PlateNoForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The page index is changed first and the grid then rebound, using the stored sort, so the
        ' new page is shown.
        gvList.PageIndex = e.NewPageIndex
        Me.PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub


End Class
