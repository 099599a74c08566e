' Lists incoming stock transfers for the session's branch, at most the 500 newest, with a
' transaction-number search, column sorting and paging. Init shows the user in the master page
' header and checks module access, redirecting users who have none. It then adds a Create New
' button to ActionPanel. Load rebinds the grid on every request, clears the session transaction
' keys and hides that button for read-only users. Choosing a row or the button sets
' Session("transNo") and opens TransferInForm.aspx.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore
Public Class TransferInListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Init sets this access level, and Load reads it again to decide whether the Create New button
    ''' stays visible.
    ''' </summary>
    Private mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Private QUserAccess As New QCore.QAccess.UserAccess


    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function

    ''' <summary>
    ''' The order matters. The login redirect runs before the access lookup, and the button is built
    ''' during Init so it exists on postbacks before its click event is raised.
    ''' </summary>
    Private Sub TransferInListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Transfer In List")
        Call CheckUserAccess()
    End Sub

    Public Sub CheckUserAccess()
        ' NoAccess redirects away and ends the request. ReadOnly and every other level get the
        ' button, which Load may then hide.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.Transfer_In_Entry, Session("dbName"))
        If mModuleAccess = QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            Call CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' The button is created in code, so it has to be re-added on every request for its click
    ''' handler to fire after a postback.
    ''' </summary>
    Public Sub CreateButtons()
        Dim btnNewBranch As New Button
        btnNewBranch.ID = "btnNewBranch"
        btnNewBranch.Text = "Create New"
        btnNewBranch.Style("background") = "#1565c0"
        btnNewBranch.ForeColor = Color.White
        btnNewBranch.Font.Bold = True
        AddHandler btnNewBranch.Click, AddressOf btnNewBranch_Click
        Me.ActionPanel.Controls.Add(btnNewBranch)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim Name, Branch, Department, Module1 As Label
        Name = New Label
        Name = CType(Page.Master.FindControl("lblName"), Label)
        Name.Text = Session("usernm")

        Branch = CType(Page.Master.FindControl("lblBranch"), Label)
        Branch.Text = Session("brnme")


        Department = CType(Page.Master.FindControl("lblDepartment"), Label)
        Department.Text = Session("departmentName")

        Module1 = CType(Page.Master.FindControl("lblModule"), Label)
        Module1.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call PopulateList()
        Session("transNo") = ""
        Session("transType") = ""

        ' Hidden controls are not rendered, so read-only users get no Create New button to click.
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ReadOnly Then
            Call DisableButtons()
        End If
    End Sub

    Public Sub DisableButtons()
        ' TryCast returns Nothing when the button was never added, so this step does nothing
        ' instead of failing.
        Dim addUser As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(addUser) Then
            addUser.Visible = False
        End If
    End Sub

    Private Property SortDirection() As String
        Get
            ' Defaults to "ASC" when nothing is stored. ViewState keeps the value across
            ' postbacks.
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        Call Me.PopulateList(e.SortExpression)
    End Sub

    Private Function EscapeSql(ByVal value As Object) As String
        If IsNothing(value) Then
            Return ""
        End If
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(CStr(value))
    End Function

    Sub PopulateList(Optional sortExpression As String = Nothing)
        Dim dt As New DataTable
        Dim mySQL As String
        Dim [myBase] As New BasePage
        mySQL = ""
        Dim sFilterName As String = ""

        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are doubled before escaping so that LIKE treats them literally. Typing
            ' A\B becomes A\\B, then A\\\\B in the SQL text; the string parser reads that as A\\B,
            ' which LIKE matches against A\B. A % or _ typed in the box still acts as a wildcard.
            sFilterName = "    (t.transNo like '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%'      ) "
        End If

        ' The search clause is appended only when the box is not blank. Rows come newest first by
        ' trinID, capped at 500.
        mySQL = "select t.transno," & _
                "        date_format(t.transdate,'%m/%d/%Y') as transdate," &
                "        t.status," &
                "        t.ttlqty," &
                "        ifNUll(w1.warehouseName, '' ) as fromWarehouse," &
                "        ifNUll(w2.warehouseName, '' ) as toWarehouse " &
                "From trinh t" &
                " Left Join Warehouse w1 on t.fromWarehouse = w1.warehouseCode" &
                " Left Join Warehouse w2 on t.toWarehouse = w2.warehouseCode" &
                " Where brcode='" & EscapeSql(Session("brcode")) & "' " &
                IIf(Trim(txtSearch.Text) = "", "", " and " & sFilterName & " ") &
                "Order by trinID desc " &
                "Limit 500 "

        dt = [myBase].GetSQLQuery(mySQL, Session("dbName"))
        If Not sortExpression Is Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            ' The direction flips on every sort event, whatever the column. The first sort on
            ' transno gives "transno DESC", and the next sort on any column gives ASC.
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dataView
        Else
            ' Paging and searching pass no sort expression, so they bind rows in the query's
            ' order.
            gvList.DataSource = dt
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then

            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim transNo As String
        ' Relies on the transaction number being the text of the row's second cell.
        transNo = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = transNo
        Response.Redirect("TransferInForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        Response.Redirect("TransferInForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(Sender As Object, e As GridViewPageEventArgs)
        ' Sets the new index first, then binds again so the grid shows that page.
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' PopulateList reads the search box itself, so rebinding is all a search needs.
        Call PopulateList()
    End Sub

End Class
