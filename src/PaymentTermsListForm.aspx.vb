Partial Class PaymentTermsListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs at Init, before Load and the postback event handlers, so the master page's header
    ''' labels and links are set up first.
    ''' </summary>
    Private Sub PaymentTermsListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Payment Terms List")
    End Sub

    ''' <summary>
    ''' Fills the master page's header labels from session values and switches its links: an empty
    ''' title shows only Change Password and Logout, while any other title, such as "Payment Terms
    ''' List" here, shows only Main Menu.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A visitor with no user code in session is sent to the login page.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblMod As New Label
        lblMod = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblMod.Text = Session("usernm")
        lblMod = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblMod.Text = Session("brnme")
        lblMod = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblMod.Text = Session("departmentName")
        lblMod = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblMod.Text = mTitle

        Dim lBtn As New LinkButton

        If mTitle = "" Then
            lBtn = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lBtn.Visible = False
            lBtn = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lBtn.Visible = True
            lBtn = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lBtn.Visible = True
        Else
            lBtn = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lBtn.Visible = True
            lBtn = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lBtn.Visible = False
            lBtn = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lBtn.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included, so the stored code is cleared and the grid
    ''' rebound before the button and grid handlers run, which then call PopulateList again.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session("paymentTypeCode") = ""
        PopulateList()
    End Sub

    ''' <summary>
    ''' Finds active payment terms whose code or due-date basis contains the search text, sorted by
    ''' code, and binds them to the grid.
    ''' </summary>
    Public Sub PopulateList()
        Dim mBase As New BasePage
        Dim dtbl As New DataTable
        Dim mstr As String = ""
        ' Doubling single quotes keeps a typed quote, as in O'Neil, inside the SQL string literal,
        ' and each backslash becomes four.
        Dim searchText As String = Trim(Me.txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")

        mstr = "select paymentTypeCode, " &
                "       DueDateBasedOn, " &
                "       StartMonths, " &
                "       StartDays, " &
                "       NoOfInstallments " &
                "From paymentterms where isactive=1 " &
                "AND (paymentTypeCode LIKE '%" & searchText & "%' " &
                "     OR DueDateBasedOn LIKE '%" & searchText & "%') " &
                "Order by paymentTypeCode "

        ' The query runs against the database named in the session.
        dtbl = mBase.GetSQLQuery(mstr, Session("dbName"))
        gvList.DataSource = dtbl
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Only data rows get hover highlighting, not header, footer or pager rows.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The selected row's second cell is read as the payment type code and handed to the edit
        ' form through session.
        Dim cCD As String = gvList.SelectedRow.Cells(1).Text
        Session("paymentTypeCode") = cCD
        Response.Redirect("PaymentTermsForm.aspx")
    End Sub

    Protected Sub btnNewItem_Click(sender As Object, e As EventArgs) Handles btnNewItem.Click
        ' Stores the same empty code that Page_Load sets before opening the edit form.
        Session("paymentTypeCode") = ""
        Response.Redirect("PaymentTermsForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Setting the page index before rebinding makes the grid show the requested page of the
        ' fresh results.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
