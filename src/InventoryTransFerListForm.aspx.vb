' Lists up to 1000 inventory transfers for the session's branch in a sortable, pageable grid, and
' passes the chosen transfer number to the transfer entry form through the session. Init fills the
' master page's header labels and sends users with no login to the login page and users with no
' module access to the denied page. It then adds the create button. Load rebinds the grid on every
' request and clears the transfer keys in session. The selection and create handlers set those
' keys before redirecting, which works because control events run after Load.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Partial Public Class InventoryTransFerListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set during Init and read again in Page_Load to hide the create button, so Init must run
    ''' first.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Private QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Uses the session's format string as a composite format; text that is not numeric gives an
    ''' empty string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session.Item("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session.Item("Q_FormatPrice"), iValue)
        End If
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session.Item("Q_FormatPercent"), iValue)
        End If
    End Function

    Private Sub InventoryTransFerListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Transfer List")
        CheckUserAccess()
    End Sub
    Public Sub CheckUserAccess()

        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.InventoryTransfer, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If

    End Sub

    Public Sub CreateButtons()

        ' The button is built during Init, so it is recreated on every postback and its click
        ' event can still be raised. Its ID must match the lookup in DisableButtons.
        Dim button As Button = New Button
        button.ID = "btnNewBranch"
        button.Text = "Create New"
        button.Style("background") = "#1565c0"
        button.ForeColor = System.Drawing.Color.White
        button.Font.Bold = True
        AddHandler button.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(button)

    End Sub
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        Dim lblName As New Label
        Dim lblBranch As Label
        Dim lblDepartment As Label
        Dim lblModule As Label

        ' Redirect ends the request, so the access check and the label code only run for a
        ' logged-in user.
        If Session.Item("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' The master page must contain each of these labels, or the cast gives Nothing and setting
        ' Text fails.
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session.Item("usernm")
        lblBranch = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblBranch.Text = Session.Item("brnme")
        lblDepartment = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblDepartment.Text = Session.Item("departmentName")
        lblModule = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblModule.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        PopulateList()

        Session.Item("transNo") = ""
        Session.Item("transType") = ""

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ReadOnly Then
            DisableButtons()
        End If
    End Sub
    Public Sub DisableButtons()
        Dim button As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(button) Then
            button.Visible = False
        End If
    End Sub
#Region "GridView Paging and Sorting"
    Private Property SortDirection() As String
        Get
            ' Defaults to ASC when no direction has been stored yet.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set
            ViewState("SortDirection") = Value
        End Set
    End Property
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub
    ''' <summary>
    ''' Rebuilds the query from the search box on every call, so paging and sorting keep the current
    ''' filter.
    ''' </summary>
    Public Sub PopulateList(Optional ByVal sortExpression As String = Nothing)

        Dim lstData As New BasePage
        Dim dt_List As New DataTable
        Dim sql As String = ""
        Dim replyQry As String = ""


        ' Matches transaction numbers that contain the search text anywhere.
        If Trim(txtSearch.Text) <> "" Then
            replyQry += "    (t.transNo like '%" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'      ) "
        End If

        ' Left joins keep transfers whose warehouse code has no match and show a blank name. Rows
        ' come newest first by troutID and are capped at 1000.
        sql = "select t.transno, " &
                "       ifNUll(w1.warehouseName, '' ) as fromWarehouse, " &
                "       ifNUll(w2.warehouseName, '' ) as toWarehouse, " &
                "       date_format(t.transdate,'%m/%d/%Y') as transdate" &
                " From InventoryTransferh t" &
                " Left Join Warehouse w1 on t.fromWarehouse = w1.warehouseCode" &
                " Left Join Warehouse w2 on t.toWarehouse = w2.warehouseCode" &
                " Where t.brcode='" & Session.Item("brcode") & "'" &
                IIf(Trim(txtSearch.Text) = "", "", " and " & replyQry & " ") &
                "Order by t.troutID desc " &
                "Limit 1000 "


        dt_List = lstData.GetSQLQuery(sql, Session.Item("dbName"))
        ' Sorting happens in memory on the rows already fetched, not in the query.
        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt_List.AsDataView()
            ' Flips the stored direction on each sort. With nothing stored the getter gives ASC,
            ' so the first click sorts DESC and the next sorts ASC. One direction is shared by all
            ' columns, so changing columns also flips it.
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dt_List
        End If
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

        Dim mTransNo As String
        ' Takes the transfer number from the row's second cell, so the grid's column order must
        ' keep it there.
        mTransNo = gvList.SelectedRow.Cells(1).Text
        Session.Item("transNo") = mTransNo
        Response.Redirect("InventoryTransferForm.aspx")

    End Sub
    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs)
        Session.Item("transNo") = ""
        Response.Redirect("InventoryTransferForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The grid keeps no data between requests, so it must be refetched. No sort expression is
        ' passed, so changing page goes back to newest-first order.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

#End Region

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
