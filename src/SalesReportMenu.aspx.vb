' Builds the sales report menu: on each request it fills the master page's header labels from
' session values and sets which navigation links show, and each menu link click sends the user to
' its report form. Init and Load both call InitiatePageDisplay, Init with an empty title and Load
' with "Reports". Because Load fires after Init, the Load call decides what is finally shown. A
' request without a usercd session value is redirected to the login page before any master control
' is touched.
Imports System.Web.UI.WebControls
Public Class SalesReportMenu
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs before Load, and its empty title selects the home-style link set, which Page_Load then
    ''' replaces.
    ''' </summary>
    Private Sub InventoryReportMenu(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        InitiatePageDisplay("Reports")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response here, so the master-page lookups below never run for
        ' a visitor without a usercd session value.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim labelObj As New Label
        ' Every FindControl result below is used without a null check, so each of these IDs must
        ' exist on the master page.
        labelObj = CType(Me.Page.Master.FindControl("lblName"), Label)
        labelObj.Text = Session("usernm")
        labelObj = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        labelObj.Text = Session("brnme")
        labelObj = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        labelObj.Text = Session("departmentName")
        labelObj = CType(Me.Page.Master.FindControl("lblModule"), Label)
        ' The module label shows the title as given, so it is blank after Init and reads Reports
        ' after Load.
        labelObj.Text = mTitle

        Dim linksObj As New LinkButton
        ' An empty title shows ChangePasswordLink and LogoutLink and hides MainMenuLink, while any
        ' other title, such as "Reports", shows only MainMenuLink.
        If mTitle = "" Then
            linksObj = CType(Me.Page.Master.FindControl("MainMenuLink"), LinkButton)
            linksObj.Visible = False
            linksObj = CType(Me.Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            linksObj.Visible = True
            linksObj = CType(Me.Page.Master.FindControl("LogoutLink"), LinkButton)
            linksObj.Visible = True
        Else
            linksObj = CType(Me.Page.Master.FindControl("MainMenuLink"), LinkButton)
            linksObj.Visible = True
            linksObj = CType(Me.Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            linksObj.Visible = False
            linksObj = CType(Me.Page.Master.FindControl("LogoutLink"), LinkButton)
            linksObj.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Each handler redirects to a form under the Reports folder, resolved relative to this page's
    ''' URL.
    ''' </summary>
    Protected Sub SalesReportLink_Click(sender As Object, e As EventArgs) Handles SalesReportLink.Click
        Response.Redirect("Reports/SaleReportForm.aspx")
    End Sub
    Protected Sub SalesReportperItemLink_Click(sender As Object, e As EventArgs) Handles SalesReportperItemLink.Click
        Response.Redirect("Reports/SalesReportperItemForm.aspx")
    End Sub
    Protected Sub SalesReportperItemwithSerialLink_Click(sender As Object, e As EventArgs) Handles SalesReportperItemwithSerialLink.Click
        Response.Redirect("Reports/SalesReportperItemwithserialForm.aspx")
    End Sub
    Protected Sub SalesReportperBranchLink_Click(sender As Object, e As EventArgs) Handles SalesReportperBranchLink.Click
        Response.Redirect("Reports/SalesReportPerBranchCrossTabForm.aspx")
    End Sub
    Protected Sub ExchangeReportLink_Click(sender As Object, e As EventArgs) Handles ExchangeReportLink.Click
        Response.Redirect("Reports/ExchangeReportForm.aspx")
    End Sub
    Protected Sub ReturnReportLink_Click(sender As Object, e As EventArgs) Handles ReturnReportLink.Click
        Response.Redirect("Reports/ReturnReportForm.aspx")
    End Sub
    Protected Sub DiscountReportLink_Click(sender As Object, e As EventArgs) Handles DiscountReportLink.Click
        Response.Redirect("Reports/DiscountReportForm.aspx")
    End Sub
    Protected Sub SalesReportperBranchWithAmountLink_Click(sender As Object, e As EventArgs) Handles SalesReportperBranchWithAmountLink.Click
        Response.Redirect("Reports/SalesReportPerBranchWithAmountCrossTabForm.aspx")
    End Sub
    Protected Sub CheckTransactionReportLink_Click(sender As Object, e As EventArgs) Handles CheckTransactionReportLink.Click
        Response.Redirect("Reports/CheckTransactionReportForm.aspx")
    End Sub
    Protected Sub GiftCertificateReportLink_Click(sender As Object, e As EventArgs) Handles GiftCertificateReportLink.Click
        Response.Redirect("Reports/GiftCertificateReportForm.aspx")
    End Sub
    Protected Sub ChequeForDepositReportLink_Click(sender As Object, e As EventArgs) Handles ChequeForDepositReportLink.Click
        Response.Redirect("Reports/ChequeDueListForm.aspx")
    End Sub
End Class
