' Serves the inventory reports menu. On each request it sends users without a session user code to
' the login form and fills the master page's header labels from session values. It shows the
' per-serial audit trail link only when the session branch name is head office. Each link click
' redirects to its report form under the Reports folder. Init and Load both run the shared header
' routine, and Load runs second, so its "Reports" title is the one displayed.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class InventoryReportMenu
    Inherits System.Web.UI.Page

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Checks the login and fills the header before Load; the empty module title set here is
        ' replaced in Page_Load.
        InitiatePageDisplay("")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        InitiatePageDisplay("Reports")

        ' UCase makes the branch match ignore letter case. Visibility is reset on every load,
        ' postbacks included, so it always follows the current session branch.
        If UCase(Session("brnme")) = "HEAD OFFICE" Then
            AuditTrailPerSerialLink.Visible = True
        Else
            AuditTrailPerSerialLink.Visible = False
        End If
    End Sub

    Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect with only a URL ends the response, so the label assignments below do
        ' not run for users without a session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As Label = New Label
        ' Each label is looked up by ID on the master page. If the master lacks that ID, lbl is
        ' Nothing and the Text assignment throws.
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Protected Sub InventoryBalanceReportLink_Click(sender As Object, e As EventArgs) Handles InventoryBalanceReportLink.Click
        ' Paths without "~/" resolve relative to this page's folder.
        Response.Redirect("Reports/InventoryBalanceReportForm.aspx")
    End Sub

    Protected Sub DeliveyReceiptReportLink_Click(sender As Object, e As EventArgs) Handles DeliveyReceiptReportLink.Click
        Response.Redirect("Reports/DeliveyReceiptReportForm.aspx")
    End Sub

    Protected Sub InventoryDetailsLink_Click(sender As Object, e As EventArgs) Handles InventoryDetailsLink.Click
        Response.Redirect("Reports/InventoryCountPerSerialReportForm.aspx")
    End Sub

    Protected Sub SearchItemLink_Click(sender As Object, e As EventArgs) Handles SearchItemLink.Click
        Response.Redirect("Reports/SearchItemForm.aspx")
    End Sub

    Protected Sub SearchItemBySerialLink_Click(sender As Object, e As EventArgs) Handles SearchItemBySerialLink.Click
        Response.Redirect("Reports/SearchItembySerialForm.aspx")
    End Sub

    Protected Sub InventoryCountedItemsLink_Click(sender As Object, e As EventArgs) Handles InventoryCountedItemsLink.Click
        Response.Redirect("Reports/InventoryCountedItemsReportForm.aspx")
    End Sub

    Protected Sub InventoryBalanceReportperSerialLink_Click(sender As Object, e As EventArgs) Handles InventoryBalanceReportperSerialLink.Click
        Response.Redirect("Reports/InventoryBalanceReportPerSerialForm.aspx")
    End Sub

    Protected Sub InventoryBalanceReportperBranchLink_Click(sender As Object, e As EventArgs) Handles InventoryBalanceReportperBranchLink.Click
        Response.Redirect("Reports/BranchInventoryBalanceReportCrossTabForm.aspx")
    End Sub

    Protected Sub AuditTrailPerSerialLink_Click(sender As Object, e As EventArgs) Handles AuditTrailPerSerialLink.Click
        ' Rendered only when Page_Load has shown the link for a head-office branch.
        Response.Redirect("Reports/AuditTrailperSerialForm.aspx")
    End Sub

    Protected Sub DailyPullOutReportLink_Click(sender As Object, e As EventArgs) Handles DailyPullOutReportLink.Click
        Response.Redirect("Reports/DailyPullOutReportForm.aspx")
    End Sub

    Protected Sub DailyExpectedTransferLink_Click(sender As Object, e As EventArgs) Handles DailyExpectedTransferLink.Click
        Response.Redirect("Reports/DailyExpectedTransferForm.aspx")
    End Sub

    Protected Sub InventoryBalanceReportperBranchWithAmountLink_Click(sender As Object, e As EventArgs) Handles InventoryBalanceReportperBranchWithAmountLink.Click
        ' Same branch cross-tab as the link above, but the target form includes amounts.
        Response.Redirect("Reports/BranchInventoryBalanceWithAmountReportCrossTabForm.aspx")
    End Sub
End Class
