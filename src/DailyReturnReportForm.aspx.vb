' Lists posted return (refund) transactions for one branch or all branches over a date range taken
' from the query string, and sends users without a session login to the login page. On first load,
' Page_Load reads the start date, end date, branch code and branch name from the URL and falls
' back to today for any date that does not parse. It then calls PopulateList, which queries refndh
' joined to Branch and binds the rows to gvList.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Public Class DailyReturnReportForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the branch code from query string "b". It is set only on the first load, so on any
    ''' postback it is back to an empty string.
    ''' </summary>
    Dim brcde As String = ""

    Private Sub DailyReturnReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            lblStartDate.Text = Request.QueryString("s")
            lblEndDate.Text = Request.QueryString("e")
            brcde = Request.QueryString("b")
            ' The branch name comes straight from the URL, so it is HTML-encoded before it is
            ' shown.
            lblBranch.Text = Server.HtmlEncode(Request.QueryString("bn"))
            If IsDate(lblStartDate.Text) = False Then
                lblStartDate.Text = Format(Now, "MM/dd/yyyy")
            End If
            If IsDate(lblEndDate.Text) = False Then
                lblEndDate.Text = Format(Now, "MM/dd/yyyy")
            End If
            PopulateList()
            PanelTransferOut.Visible = True
        End If
    End Sub

    Public Sub PopulateList()
        Dim dtb As New DataTable
        Dim bp As New BasePage
        Dim strSQLQueryString As String = ""
        Dim cCode As String = ""

        ' Session branch "000" may report on any branch, and "999" drops the branch filter
        ' entirely. Every other user is limited to their own session branch, whatever "b" holds.
        If Session("brcode") = "000" Then
            If brcde <> "999" Then
                cCode = "   and d.brcode='" & MySqlHelper.EscapeString(If(brcde, "")) & "'"
            End If
        Else
            cCode = "   and d.brcode='" & MySqlHelper.EscapeString(CStr(If(Session("brcode"), ""))) & "'"
        End If
        ' The end date gets " 23:59:59" appended so that transactions from all of the last day
        ' fall inside BETWEEN. Equal start and end dates therefore cover that whole single day.
        strSQLQueryString = "select d.transNo," & _
                            "       date_format(d.transDate, '%m/%d/%Y') as transdate," & _
                            "       ifnull(b.brnme,'') as brnme," & _
                            "   ifnull((SELECT GROUP_CONCAT(distinct concat(ln.serNo,'-',ln.itemnm)" & _
                            "               SEPARATOR ' and ') " & _
                            "           FROM refndl ln " & _
                            "           Where ln.transNo = d.transNO),'') as reItem," & _
                            "       ifnull(d.rpayType,'') as rpayType," & _
                            "       FORMAT(ifnull(d.cancelAmount,0),2) as cancelAmount," & _
                            "       FORMAT(ifnull(d.cashOut,0),2) as cashOut," & _
                            "       FORMAT(ifnull(d.totalAmountRefund,0),2) as totalAmountRefund," & _
                            "       ifnull(d.reason,'') as reason" & _
                            " From refndh d" & _
                            " Left Join Branch b on d.brcode=b.brcode" & _
                            " Where d.`status` = 'Posted' " & cCode & _
                            "   and d.transDate between '" & Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" & _
                            "Order by d.transDate, d.transno "

        dtb = bp.GetSQLQuery(strSQLQueryString, Session("dbName"))

        gvList.DataSource = dtb
        gvList.DataBind()
    End Sub
End Class
