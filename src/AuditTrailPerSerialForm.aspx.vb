' Builds an audit trail report for a single serial number typed into txtItem. On Init, the page
' sends users without a session user code to the login page. It then fills the master page's name,
' branch, department and module labels from session values. Clicking the refresh button runs
' PopulateList, which collects stock card movements and posted inventory count lines for that
' serial. It writes them, newest first, as rows of tblInventoryBalanceReport, querying the
' database named in Session("dbName") through a BasePage helper.
Imports AjaxControlToolkit
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Imports VBDBHelper
Imports VBDBHelper.DataTableExtension

Public Class AuditTrailPerSerialForm
    Inherits System.Web.UI.Page

#Region "loads"
    Private Sub AuditTrailPerSerialForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Audit Trail by Serial No Report")
    End Sub

    ''' <summary>
    ''' The title decides which master-page links show. An empty title shows Change Password and
    ''' Logout and hides Main Menu. Any other title, such as the one passed from Init, does the
    ''' reverse.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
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

        Dim lblLinkControl As New LinkButton
        If mTitle = "" Then
            lblLinkControl = Page.Master.FindControl("MainMenuLink")
            lblLinkControl.Visible = False
            lblLinkControl = Page.Master.FindControl("ChangePasswordLink")
            lblLinkControl.Visible = True
            lblLinkControl = Page.Master.FindControl("LogoutLink")
            lblLinkControl.Visible = True
        Else
            lblLinkControl = Page.Master.FindControl("MainMenuLink")
            lblLinkControl.Visible = True
            lblLinkControl = Page.Master.FindControl("ChangePasswordLink")
            lblLinkControl.Visible = False
            lblLinkControl = Page.Master.FindControl("LogoutLink")
            lblLinkControl.Visible = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            ' Clears the session transaction number only on the first request, so postbacks such
            ' as the refresh click leave it unchanged.
            Session("transNo") = ""
        End If

    End Sub
#End Region

#Region "procedure/function"
    ''' <summary>
    ''' Appends rows to the report table rather than clearing it first. Every call builds the rows
    ''' from the current text box value.
    ''' </summary>
    Sub PopulateList()

        Dim tbl As New DataTable
        Dim bp As New BasePage

        Dim sSQL As String = ""

        ' The first branch reads stockcard rows and strips every 'X' from stat before joining
        ' transmaster, so a stat like 'TOX' resolves like 'TO'. For 'TO' rows the branch reads
        ' "source to destination", with the destination coming from a trout subquery that must
        ' return at most one row per transNo. The second branch keeps only lines whose invcount
        ' header is POSTED and labels 'VARIANCE' lines separately. The serial is trimmed and
        ' escaped in both branches, and UNION drops rows that match exactly.
        sSQL = ("SELECT TransType, Branch, TransNo, ByUser, DateAdded " &
                "FROM     (         " &
                "(         select ifnull(T.transName,'') as TransType, " &
                "                 (Case replace(S.stat,'X','')  " &
                "                   When 'TO' Then  " &
                "                      concat(B.brnme,' to ',(Select tobrnnm from trout where transNo = S.transNo) )  " &
                "                   Else B.brnme " &
                "                End) as Branch, " &
                "                /*B.brnme as Branch,*/ " &
                "                 S.TransNo, " &
                "                 U.usernm as Byuser, " &
                "                 S.dateAdded as DateAdded " &
                "         From Stockcard S " &
                "         Left Join Branch B on S.brcode=B.brcode " &
                "         Left Join Users U on U.usercd=S.usercd " &
                "         Left Join transmaster T on T.transCode=replace(S.stat,'X','') " &
                "         Where S.serialNo = '" & MySqlHelper.EscapeString(Trim(txtItem.Text)) & "' " &
                "         ) " &
                "         Union " &
                "         ( " &
                "         select (case stat when 'VARIANCE' then 'Inventory Count - Variance' else 'Inventory Count' end)  as TransType, " &
                "                 B.brnme as Branch, " &
                "                 S.TransNo, " &
                "                 U.usernm as Byuser, " &
                "                 S.dtAdded as DateAdded " &
                "         From invcountln S " &
                "         Left Join invcount H on H.transNo=S.transNo " &
                "         Left Join Branch B on S.brcode=B.brcode " &
                "         Left Join Users U on U.usercd=S.usercd " &
                "         Where H.`status` = 'POSTED'  " &
                "          and S.serNo = '" & MySqlHelper.EscapeString(Trim(txtItem.Text)) & "' " &
                "         ) " &
                "    ) as tmpTbl " &
                " ORDER BY dateAdded DESC")
        ' Each result row carries TransType, Branch, TransNo, ByUser and DateAdded, the names read
        ' below.
        tbl = bp.GetSQLQuery(sSQL, Session("dbName"))

        ' A header row is written only when data exists. With no rows, a single cell spanning all
        ' five columns reports that nothing was found.
        If tbl.Rows.Count > 0 Then
            Dim row As New TableRow
            Dim cell1 As New TableCell
            Dim cell2 As New TableCell
            Dim cell3 As New TableCell
            Dim cell4 As New TableCell
            Dim cell5 As New TableCell

            cell1.Text = "TransType"
            cell2.Text = "Branch"
            cell3.Text = "TransNo"
            cell4.Text = "User"
            cell5.Text = "Log Date"

            row.Cells.Add(cell1)
            row.Cells.Add(cell2)
            row.Cells.Add(cell3)
            row.Cells.Add(cell4)
            row.Cells.Add(cell5)

            tblInventoryBalanceReport.Rows.Add(row)

            For Each R In tbl.Rows
                Dim tr As New TableRow
                Dim tc1 As New TableCell
                Dim tc2 As New TableCell
                Dim tc3 As New TableCell
                Dim tc4 As New TableCell
                Dim tc5 As New TableCell

                ' Text columns are HTML-encoded before display, and Convert.ToString turns
                ' database nulls into empty text.
                tc1.Text = Server.HtmlEncode(Convert.ToString(R("TransType")))
                tc2.Text = Server.HtmlEncode(Convert.ToString(R("Branch")))
                tc3.Text = Server.HtmlEncode(Convert.ToString(R("TransNo")))
                tc4.Text = Server.HtmlEncode(Convert.ToString(R("ByUser")))
                ' The date value is assigned through VB's implicit conversion to string, without
                ' encoding.
                tc5.Text = R("DateAdded")

                tr.Cells.Add(tc1)
                tr.Cells.Add(tc2)
                tr.Cells.Add(tc3)
                tr.Cells.Add(tc4)
                tr.Cells.Add(tc5)

                tblInventoryBalanceReport.Rows.Add(tr)
            Next
        Else
            Dim tr As New TableRow
            Dim tc As New TableCell

            tc.Text = "No Record found"
            tc.ColumnSpan = 5

            tr.Cells.Add(tc)
            tblInventoryBalanceReport.Rows.Add(tr)
        End If


    End Sub

#End Region

#Region "Button"
    ''' <summary>
    ''' Each click rebuilds the report from whatever serial number the text box holds at that
    ''' moment.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub
#End Region

End Class
