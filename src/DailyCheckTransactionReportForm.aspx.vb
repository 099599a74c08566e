' Shows a read-only grid of posted payment rows whose paytype is 'CHK-D', for a date range and
' branch passed in the query string. On the first request, Page_Load reads the dates, the branch
' code and the branch name. Any date that does not parse falls back to today's date. Page_Load
' then calls PopulateList, which builds the SQL and binds the result to gvList. The branch code
' reaches PopulateList only through the brcde field.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class DailyCheckTransactionReportForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set only during the first request's Page_Load; on a postback the page instance is new, so
    ''' this is "" again.
    ''' </summary>
    Dim brcde As String = ""

    Private Sub DailyCheckTransactionReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
    End Sub
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            lblStartDate.Text = Request.QueryString("s")
            lblEndDate.Text = Request.QueryString("e")
            brcde = Request.QueryString("b")
            lblBranch.Text = Server.HtmlEncode(Request.QueryString("bn"))

            If Not IsDate(lblStartDate.Text) Then lblStartDate.Text = Format(Now(), "MM/dd/yyyy")
            If Not IsDate(lblEndDate.Text) Then lblEndDate.Text = Format(Now(), "MM/dd/yyyy")

            PopulateList()
            PanelTransferOut.Visible = True
        End If
    End Sub

    Sub PopulateList()
        Dim htData As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim strbranch As String = ""

        ' A session branch of "000" may view any branch, and a brcde of "999" means no branch
        ' filter at all; every other user is limited to their own session branch, whatever the
        ' query string says.
        If Session("brcode") = "000" Then
            If brcde <> "999" Then
                strbranch = "   and d.brcode='" & MySqlHelper.EscapeString(If(brcde, "")) & "'"
            End If
        Else
            strbranch = "   and d.brcode='" & Session("brcode") & "'"
        End If

        strSQL = "select d.isbank, " _
       & "       date_format(d.dtCheck, '%m/%d/%Y') as dtCheck, " _
       & "       ifnull(d.transCode,'') as transCode, " _
       & "       ifnull(d.checkBranch,'') as checkBranch, " _
       & "       format(ifnull(d.payamnt,0),2) as payamnt " _
       & "From inpay1 d " _
       & "Left Join invh i on d.transno=i.transNo " _
       & "Left Join Branch b on d.brcode=b.brcode " _
       & "Where i.`status` = 'Posted' " _
       & "   and d.paytype = 'CHK-D' " _
       & strbranch _
       & "   and i.transDate between '" & Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' " _
       & "and '" & Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" _
       & "Order by d.isbank "

        htData = bp.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = htData
        gvList.DataBind()
    End Sub

End Class
