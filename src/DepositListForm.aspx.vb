''' <summary>
''' Shows the session branch's 100 newest deposits in a grid and passes the chosen deposit number to
''' DepositForm.aspx through the session. Init sends users without a usercd session value to the
''' login page and fills the master page's name, branch and module labels. Load clears transNo and
''' transType on every request and binds the grid only on the first one. Picking a row stores its
''' number, while the new button leaves transNo empty, and both then redirect.
''' </summary>
Public Class DepositListForm
    Inherits System.Web.UI.Page

    Private Sub DepositListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Deposit List")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A one-argument Redirect ends the request, so the label code below runs only when usercd
        ' is set.
        If Session("usercd") = Nothing Then  '--- If session had timed out ---
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' The new Label is replaced at once by each FindControl result, and each lookup needs the
        ' master page to hold a control of that name.
        Dim lblTmp As New System.Web.UI.WebControls.Label
        lblTmp = Page.Master.FindControl("lblName")
        lblTmp.Text = Session("usernm")

        lblTmp = Page.Master.FindControl("lblBranch")
        lblTmp.Text = Session("brnme")


        lblTmp = Page.Master.FindControl("lblModule")
        lblTmp.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Cleared on every load, postbacks included. A row pick sets transNo again after Load
        ' runs.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then

            Call PopulateList()

        End If

    End Sub

    Sub PopulateList()
        Dim DBase As New BasePage
        Dim dt As New DataTable
        Dim sqlstr As String = ""

        ' The branch code is escaped before being joined into the text, and a deposit with no
        ' matching bank gets an empty bank name. Sorting by date then TransNo, both descending,
        ' before Limit 100 means paging only moves through those 100 rows.
        sqlstr = "select p.transno, " & _
        "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
        "       ifnull(B.bankName,'') as bankName, " & _
        "       P.amount as totalPaymentDue " & _
        "From deposith p Left Join banks B on p.bankCode = B.bankCode " & _
        "Where p.brcode='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" & _
        "Order by p.transDate desc, p.TransNo desc " & _
        "Limit 100 "

        dt = DBase.GetSQLQuery(sqlstr, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

        ' Only data rows get the hover colours, so the header and footer keep their own look.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim transNo As String
        ' Reads the deposit number from the second cell, so the grid's column order must keep
        ' transno in that position.
        transNo = gvList.SelectedRow.Cells(1).Text

        Session("transNo") = transNo
        Response.Redirect("DepositForm.aspx")

    End Sub

    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Response.Redirect("DepositForm.aspx")
    End Sub

    ''' <summary>
    ''' The grid is bound only on the first request, so each page change reruns the query.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub

End Class
