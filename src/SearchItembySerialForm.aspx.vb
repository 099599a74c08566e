' Looks up which branches hold a serial number typed into txtItem, and shows one table row per
' branch and item with its availability. Init fills the master page's labels and links from
' session values, and redirects to the login page when no user code is in session. The table is
' built only when Refresh is clicked, by PopulateList running one query through
' BasePage.GetSQLQuery against the session's database name.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SearchItembySerialForm
    Inherits System.Web.UI.Page

#Region "Page Display"

    Private Sub SearchItembySerialForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Search Item by Serial Report")
    End Sub
    ''' <summary>
    ''' Since Init always passes a non-empty title, the main-menu link is shown and the
    ''' change-password and logout links are hidden.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim lblControl As New Label
        lblControl = Page.Master.FindControl("lblName")
        lblControl.Text = Session("usernm")

        lblControl = Page.Master.FindControl("lblBranch")
        lblControl.Text = Session("brnme")

        lblControl = Page.Master.FindControl("lblDepartment")
        lblControl.Text = Session("departmentName")

        lblControl = Page.Master.FindControl("lblModule")
        lblControl.Text = mTitle

        Dim lnkControl As New LinkButton
        If mTitle = "" Then
            lnkControl = Page.Master.FindControl("MainMenuLink")
            lnkControl.Visible = False
            lnkControl = Page.Master.FindControl("ChangePasswordLink")
            lnkControl.Visible = True
            lnkControl = Page.Master.FindControl("LogoutLink")
            lnkControl.Visible = True
        Else
            lnkControl = Page.Master.FindControl("MainMenuLink")
            lnkControl.Visible = True
            lnkControl = Page.Master.FindControl("ChangePasswordLink")
            lnkControl.Visible = False
            lnkControl = Page.Master.FindControl("LogoutLink")
            lnkControl.Visible = False
        End If
    End Sub

#End Region

#Region "Function"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Unlike a page that loads its data at startup, this page shows no table until a serial is
        ' entered and Refresh is clicked.
        If Not IsPostBack Then
            Session("transNo") = ""
        End If

    End Sub
    ''' <summary>
    ''' Rows added from code are not kept across postbacks, so each Refresh starts from the table's
    ''' markup.
    ''' </summary>
    Sub PopulateList()
        Dim dtJobOrder As New DataTable
        Dim dt As New DataTable
        Dim mBase As New BasePage
        Dim strSQL As String = ""
        Dim asOfDate As String = ""

        ' The input is trimmed, then each backslash and single quote is doubled before it goes
        ' into the SQL text. Filtering on o.serialNo keeps only items that have an osri row for
        ' that serial. A status of 1 reads as Unavailable; any other value, including a null
        ' status, reads as Available.
        strSQL = "Select I.itmCode, " & _
                 "      I.itmnme, " & _
                 "      B.brcode, " & _
                 "      B.brnme, " & _
                 "      (case o.`status` when 1 then 'Unavailable' else 'Available' end) as stat From Item I " & _
                 "left join osri o on I.itmCode=o.itemCode left join Branch B on o.brcode=B.brcode " & _
                 "where o.serialNo = '" & Replace(Replace(Trim(txtItem.Text), "\", "\\"), "'", "''") & "' group By o.brcode, I.itmCode "
        dt = mBase.GetSQLQuery(strSQL, Session("dbName"))

        If dt.Rows.Count > 0 Then
            Dim row As TableRow = New TableRow()
            Dim cell1 As TableCell = New TableCell()
            Dim cell2 As TableCell = New TableCell
            Dim cell3 As TableCell = New TableCell
            Dim cell4 As TableCell = New TableCell
            cell1.Text = "Branch"
            cell2.Text = "Item Code"
            cell3.Text = "Item Description"
            cell4.Text = "Status"

            row.Cells.Add(cell1)
            row.Cells.Add(cell2)
            row.Cells.Add(cell3)
            row.Cells.Add(cell4)
            tblInventoryBalanceReport.Rows.Add(row)

            For Each drRow In dt.Rows
                Dim row2 As TableRow = New TableRow()
                Dim cell5 As TableCell = New TableCell()
                Dim cell6 As TableCell = New TableCell
                Dim cell7 As TableCell = New TableCell
                Dim cell8 As TableCell = New TableCell

                ' The branch comes through a left join and may be null, so it is converted with
                ' ToString before encoding.
                cell5.Text = Server.HtmlEncode(drRow("brnme").ToString())
                cell6.Text = Server.HtmlEncode(drRow("itmCode"))
                cell7.Text = Server.HtmlEncode(drRow("itmnme"))
                ' The status is one of two fixed words produced by the query, so it is written
                ' without encoding.
                cell8.Text = drRow("stat")

                row2.Cells.Add(cell5)
                row2.Cells.Add(cell6)
                row2.Cells.Add(cell7)
                row2.Cells.Add(cell8)
                tblInventoryBalanceReport.Rows.Add(row2)
            Next
        End If
    End Sub
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' Each click runs the lookup again using the current contents of txtItem.
        PopulateList()
    End Sub

#End Region
End Class
