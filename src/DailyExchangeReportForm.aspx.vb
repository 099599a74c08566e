Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class DailyExchangeReportForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' brcde is filled only on the first request, from query-string "b"; every postback creates a
    ''' new page instance where it is back to "", which is why PopulateList is called only inside
    ''' the Not IsPostBack branch.
    ''' </summary>
    Dim brcde As String = ""

    Private Sub DailyExchangeReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Runs at Init, before Page_Load, so the report query is never built for a request without
        ' a logged-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

            lblStartDate.Text = Request.QueryString("s")
            lblEndDate.Text = Request.QueryString("e")
            brcde = Request.QueryString("b")
            lblBranch.Text = Server.HtmlEncode(Request.QueryString("bn"))

            ' IsDate guards the later CDate calls: a missing or unparseable "s" or "e" falls back
            ' to today instead of throwing.
            If Not IsDate(lblStartDate.Text) Then
                lblStartDate.Text = Format(Now, "MM/dd/yyyy")
            End If
            If Not IsDate(lblEndDate.Text) Then
                lblEndDate.Text = Format(Now, "MM/dd/yyyy")
            End If

            PopulateList()

            PanelTransferOut.Visible = True

        End If
    End Sub

    Sub PopulateList()

        Dim dtl As New DataTable
        Dim bp As New BasePage

        Dim mySQL As String = ""
        Dim brX As String = ""

        ' Only head office ("000") may choose a branch through "b", and "999" means all branches,
        ' so no filter is added; any other user is always limited to their own session branch,
        ' whatever "b" says.
        If Session("brcode") = "000" Then
            If brcde <> "999" Then
                brX = "   and d.brcode='" & MySqlHelper.EscapeString(If(brcde, "")) & "'"
            End If
        Else
            brX = "   and d.brcode='" & Session("brcode") & "'"
        End If


        ' Each exchange's lines are folded into one column; lines A1/Fan and B2/Lamp give "A1-Fan
        ' and B2-Lamp". The end date gets " 23:59:59" appended, so the last day is included in
        ' full.
        mySQL = "select d.transNo, " &
     "       date_format(d.transDate, '%m/%d/%Y') as transdate, " &
     "       ifnull(b.brnme,'') as brnme, " &
     "       ifnull(d.hserno,'') as hserno, " &
     "       ifnull(d.hitemnm,'') as hitemnm, " &
     "   ifnull((SELECT GROUP_CONCAT(distinct concat(ln.serNo,'-',ln.itemnm) " &
     "               SEPARATOR ' and ') " &
     "           FROM exchl ln " &
     "           Where ln.transNo = d.transNO),'') as exItem, " &
     "       ifnull(d.reason,'') as reason " &
     "From exch d " &
     "Left Join Branch b on d.brcode=b.brcode " &
     "Where d.`status` = 'Posted' " & brX & "  " &
     " and d.transDate between '" & Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" &
     "Order by d.transDate, d.transno "

        dtl = bp.GetSQLQuery(mySQL, Session("dbName"))

        gvList.DataSource = dtl
        gvList.DataBind()

    End Sub


End Class
