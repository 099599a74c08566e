Imports System.Web.UI.WebControls

Partial Public Class ServiceContractListForm
    Inherits System.Web.UI.Page

    Private Sub ServiceContractListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Service Call List")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Response.Redirect ends the response here, so the label setup below only runs for a
        ' logged-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Web.UI.WebControls.Label
        Dim lblBranch As New Web.UI.WebControls.Label
        Dim lblDepartment As New Web.UI.WebControls.Label
        Dim lblModule As New Web.UI.WebControls.Label

        ' The master page must provide lblName, lblBranch, lblDepartment and lblModule. The Labels
        ' created above are discarded.
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblBranch = Page.Master.FindControl("lblBranch")
        lblBranch.Text = Session("brnme")

        lblDepartment = Page.Master.FindControl("lblDepartment")
        lblDepartment.Text = Session("departmentName")

        lblModule = Page.Master.FindControl("lblModule")
        lblModule.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Both keys are cleared on every request, including postbacks, before any selection
        ' handler stores a new contractID.
        Session("contractID") = ""
        Session("transType") = ""

        ' The grid is bound only on first load. On postbacks it keeps its rows from view state
        ' until search or paging rebinds it explicitly.
        If Not IsPostBack Then
            PopulateList()
        End If

    End Sub

    Sub PopulateList()

        Dim db As New BasePage
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mCondSQL As String = ""
        Dim mSearch As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")

        If Trim(txtSearch.Text) <> "" Then
            ' The status test matches the decoded word rather than the stored code, so searching
            ' "Hold" finds rows with status 'O'. A code outside A, O, D and T decodes to NULL and
            ' never matches.
            mCondSQL = " WHERE contractID like '%" & mSearch & _
                "%'  OR  CstmrCode like '%" & mSearch & _
                "%'  Or  CstmrName like '%" & mSearch & _
                "%'  OR  Descriptio like '%" & mSearch & _
                "%'  OR  (case `status` when 'A' then 'Approved' when 'O' then 'On Hold' " & _
                "when 'D' then 'Draft' when 'T' then 'Terminated' end) like '%" & mSearch & "%' "
        End If

        ' Only the 1000 most recently added contracts are returned. Grid paging works within that
        ' set.
        mSQL = "select " & _
       "contractID, " & _
       "       CstmrCode, " & _
       "       CstmrName, " & _
       "       Descriptio, " & _
       "       (case `status` " & _
            "when 'A' then 'Approved' " & _
            "when 'O' then 'On Hold' " & _
            "when 'D' then 'Draft' " & _
            "when 'T' then 'Terminated' " & _
        "end) as `status` " & _
    "From octr " & _
    "/*Where `status` <> 2*/ " & mCondSQL & _
    "Order by dtAdded desc " & _
    "Limit 1000 "

        mTable = db.GetSQLQuery(mSQL, Session("dbName"))
        gvList.DataSource = mTable
        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

        ' The first cell of the selected row is passed to ServiceContractForm as the contract id
        ' through the session.
        Dim contractID As String = gvList.SelectedRow.Cells(0).Text

        Session("contractID") = contractID


        Response.Redirect("ServiceContractForm.aspx")

    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click

        ' An empty contractID tells ServiceContractForm to start a new contract.
        Session("contractID") = ""
        Response.Redirect("ServiceContractForm.aspx")

    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Setting PageIndex before rebinding makes the grid show the requested page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub

End Class
