' Lists posted transfer-out records whose destination is one branch, or any branch, within a date
' range. Both the range and the branch come from the query string. Init sends users without a
' login session to the login page. On the first load, Page_Load fills the labels and the brcde
' field before it calls PopulateList, which reads both to build the query and bind gvList.
Imports QCore.BaseClass
Imports VB = Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Public Class DRSummaryForm
    Inherits System.Web.UI.Page

    Private Sub DRSummaryForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Init runs before Load, so the login check happens before any query is built.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' This is only set during the first load. On a postback it keeps its initial empty string.
    ''' </summary>
    Private brcde As String = ""

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If IsPostBack = False Then

            lblStartDate.Text = Request.QueryString("s")
            lblEndDate.Text = Request.QueryString("e")
            brcde = Request.QueryString("b")
            lblBranch.Text = Server.HtmlEncode(Request.QueryString("bn"))

            ' If a date is missing or unparseable, it falls back to today, so the CDate calls in
            ' PopulateList do not throw.
            If IsDate(lblStartDate.Text) = False Then
                lblStartDate.Text = VB.Format(Now, "MM/dd/yyyy")
            End If
            If IsDate(lblEndDate.Text) = False Then
                lblEndDate.Text = VB.Format(Now, "MM/dd/yyyy")
            End If


            Call PopulateList()

            PanelTransferOut.Visible = True

        End If
    End Sub

    Sub PopulateList()
        Dim bfunc As New BasePage
        Dim dt As New DataTable

        Dim sql As String = ""
        Dim crit As String = ""


        ' A session branch of "000" may choose any destination, and "999" adds no filter. Any
        ' other session is limited to its own branch, whatever the query string says.
        If Session("brcode") = "000" Then
            If brcde <> "999" Then
                crit = "   and t.tobrncd='" & MySqlHelper.EscapeString(brcde & "") & "'"
            End If
        Else
            crit = "   and t.tobrncd='" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'"
        End If

        sql = "select t.transno,        date_format(t.transDate, '%m/%d/%Y') as transDate,        b.brnme as 'Origin',        t.ttlqty as qty,        t.nobox,        t.remarks" &
                    " From trout t" &
                    " Left Join branch B on t.brCode=B.brcode" &
                    " Where t.`status` = 'Posted' " & crit &
                    "   and t.transDate between '" & VB.Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' and '" & VB.Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" &
                     "Order by t.transDate, t.transno "

        dt = bfunc.GetSQLQuery(sql, Session("dbName"))


        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

End Class
