' Searches items by name and reports, per branch, how many osri serial records with status 0 each
' matching item has. Load only clears the transNo session key on the first request. Nothing is
' queried until the refresh button calls PopulateList, which writes a header row and one row per
' branch and item into tblInventoryBalanceReport. Those rows are not kept in view state, so they
' appear only in the response that built them.
Imports System.Data
Imports VBDBHelper
Imports QCore

Public Class SearchItemForm
    Inherits System.Web.UI.Page

    Private Sub SearchItemForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Search Item Report")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Missing user code in session redirects to the login page and ends the response before
        ' the header is filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As Label = New Label
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        Dim lblBranch As Label = New Label
        lblBranch = Page.Master.FindControl("lblBranch")
        lblBranch.Text = Session("brnme")

        Dim lblDepartment As Label = New Label
        lblDepartment = Page.Master.FindControl("lblDepartment")
        lblDepartment.Text = Session("departmentName")

        Dim lblModule As Label = New Label
        lblModule = Page.Master.FindControl("lblModule")
        lblModule.Text = mTitle

        Dim Link As LinkButton = New LinkButton
        If mTitle = "" Then
            Link = Page.Master.FindControl("MainMenuLink")
            Link.Visible = False
            Link = Page.Master.FindControl("ChangePasswordLink")
            Link.Visible = True
            Link = Page.Master.FindControl("LogoutLink")
            Link.Visible = True
        Else
            Link = Page.Master.FindControl("MainMenuLink")
            Link.Visible = True
            Link = Page.Master.FindControl("ChangePasswordLink")
            Link.Visible = False
            Link = Page.Master.FindControl("LogoutLink")
            Link.Visible = False
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Session("transNo") = ""
        End If
    End Sub

    Public Sub PopulateList()
        Dim dt As DataTable = New DataTable
        Dim dBal As DataTable = New DataTable
        Dim cReports As BasePage = New BasePage
        Dim mySQL As String = ""
        Dim retVal As String = ""
        ' The filter on o.status means items without an osri row of status 0 are not listed
        ' despite the left join, and the branch fields fall back to empty text when a brcode has
        ' no Branch match. The trimmed search text matches anywhere in the name. Each backslash
        ' becomes four because MySQL unescapes once for the string literal and again for the LIKE
        ' pattern, leaving one literal backslash.
        mySQL = "Select I.itmCode, " & _
                "      I.itmnme, " & _
                "      ifnull(B.brcode,'') as brcode, " & _
                "      ifnull(B.brnme,'') as brnme, " & _
                "      count(o.serialNo) as qty " & _
                "From Item I left join osri o on I.itmCode=o.itemCode left join Branch B on o.brcode=B.brcode " & _
                "where o.`status`=0  " & _
                "      and I.itmnme like '%" & Replace(Replace(Trim(txtItem.Text), "\", "\\\\"), "'", "''") & "%'  " & _
                "      /*and b.brnme not like '" & Session("invBranchName") & "%Variance'*/ " & _
                "group By o.brcode, I.itmCode "
        dBal = cReports.GetSQLQuery(mySQL, Session("dbName"))
        ' The header row is written only when results exist, so a search with no matches leaves
        ' the table empty.
        If dBal.Rows.Count > 0 Then
            Dim tr As New TableRow
            Dim tc1 As New TableCell
            Dim tc2 As New TableCell
            Dim tc3 As New TableCell
            Dim tc4 As New TableCell
            tc1.Text = "Branch"
            tc2.Text = "Item Code"
            tc3.Text = "Item Description"
            tc4.Text = "Qty"
            tr.Cells.Add(tc1)
            tr.Cells.Add(tc2)
            tr.Cells.Add(tc3)
            tr.Cells.Add(tc4)
            tblInventoryBalanceReport.Rows.Add(tr)
            For Each dRow In dBal.Rows
                Dim tr1 As New TableRow
                Dim tc5 As New TableCell
                Dim tc6 As New TableCell
                Dim tc7 As New TableCell
                Dim tc8 As New TableCell
                tc8.HorizontalAlign = HorizontalAlign.Right
                ' Columns are branch name, item code, description and a right-aligned count; the
                ' text fields are HTML-encoded before being placed in cells.
                tc5.Text = Server.HtmlEncode(Convert.ToString(dRow("brnme")))
                tc6.Text = Server.HtmlEncode(Convert.ToString(dRow("itmCode")))
                tc7.Text = Server.HtmlEncode(Convert.ToString(dRow("itmnme")))
                tc8.Text = dRow("qty")
                tr1.Cells.Add(tc5)
                tr1.Cells.Add(tc6)
                tr1.Cells.Add(tc7)
                tr1.Cells.Add(tc8)
                tblInventoryBalanceReport.Rows.Add(tr1)
            Next
        End If
    End Sub

    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' This handler is the only caller shown, so the search runs only when the user asks for
        ' it.
        PopulateList()
    End Sub

End Class
