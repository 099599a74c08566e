Imports MySql.Data.MySqlClient

''' <summary>
''' Lists posted gift-certificate payments (pay type GC) for a date range and branch taken from the
''' query string. On the first request, Page_Load copies s, e, b and bn into the labels and the
''' brcde field, sets invalid dates to today, and calls PopulateList. PopulateList builds its query
''' from those labels and brcde, then binds gvList.
''' </summary>
Public Class DailyCertificateReportForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A new page instance is created for each request, so this value exists only while Page_Load
    ''' and PopulateList run on the first load.
    ''' </summary>
    Dim brcde As String = ""

#Region "Custom Subs and Functions"

    Private Sub DailyCertificateReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

    End Sub

    Public Sub PopulateList()
        Dim dtb As New DataTable
        Dim obj As New BasePage
        Dim strSQLQuery As String = ""
        Dim brFilter As String = ""
        ' For branch "000", the b parameter picks one branch, or "999" for all branches. Other
        ' users are limited to their session branch whatever b holds.
        If Session("brcode") = "000" Then
            If brcde <> "999" Then
                brFilter = "   and d.brcode='" & MySqlHelper.EscapeString(If(brcde, "")) & "'"
            End If
        Else
            brFilter = "   and d.brcode='" & Session("brcode") & "'"
        End If

        ' Dates come from the labels, which have already defaulted to today, and the end bound
        ' covers the whole end day.
        strSQLQuery = "select d.isbank, " _
                & "       ifnull(d.transCode,'') as transCode, " _
                & "       date_format(d.dtCheck, '%m/%d/%Y') as dtCheck, " _
                & "       format(ifnull(d.payamnt,0),2) as payamnt " _
                & "From inpay1 d Left Join invh i on d.transno=i.transNo " _
                & "Left Join Branch b on d.brcode=b.brcode " _
                & "Where i.`status` = 'Posted' " _
                & "   and d.paytype = 'GC' " _
                & "" & brFilter _
                & "   and i.transDate between '" & Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" _
                & "Order by d.isbank "

        dtb = obj.GetSQLQuery(strSQLQuery, Session("dbName"))
        gvList.DataSource = dtb
        gvList.DataBind()

    End Sub

#End Region

#Region "FORM EVENTS"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not (IsPostBack) Then
            lblStartDate.Text = Request.QueryString("s")
            lblEndDate.Text = Request.QueryString("e")
            brcde = Request.QueryString("b")
            ' The branch name from the query string is HTML-encoded because it is shown as label
            ' text.
            lblBranch.Text = Server.HtmlEncode(Request.QueryString("bn"))

            If Not IsDate(lblStartDate.Text) Then lblStartDate.Text = Format(Now(), "MM/dd/yyyy")
            If Not IsDate(lblEndDate.Text) Then lblEndDate.Text = Format(Now(), "MM/dd/yyyy")

            PopulateList()
            PanelTransferOut.Visible = True
        End If
    End Sub

#End Region

End Class
