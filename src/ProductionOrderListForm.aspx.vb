' Lists the session branch's production orders whose status is neither Closed nor Cancelled, most
' recently added first. Init sends users without a session user code to login and fills the master
' page labels. Every load, postbacks included, clears transNo and transType before anything else
' runs. A row click or the new button then sets transNo (empty for a new order) and redirects to
' the order form.
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Partial Class ProductionOrderListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric text gives an empty string; otherwise the session quantity format is applied.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        DisplayQty = sValue
    End Function

    ''' <summary>
    ''' Any Double passes the IsNumeric test, so the session price format is always applied.
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        DisplayPrice = sValue
    End Function

    ''' <summary>
    ''' Any Double passes the IsNumeric test, so the session percent format is always applied.
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
        DisplayPercent = sValue
    End Function

    Private Sub ProductionOrderListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Production Order List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the request, so the labels are filled only for a logged-in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As New Label
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")
        lblName = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")
        lblName = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")
        lblName = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Load runs before postback event handlers, so the select and new handlers below see these
        ' keys cleared and set transNo themselves.
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub

    Sub PopulateList()
        Dim mSQL As String, cRoutine As New BasePage, dt As New DataTable

        mSQL = ""
        ' The date is returned as month/day/year text and ordering uses dtadded instead; ifnull
        ' turns missing product fields into empty cells. A null status fails both <> tests, so
        ' such orders are not listed.
        mSQL = "select p.transno, " & _
               "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
               "       ifnull(p.productNo,'') as productNo, " & _
               "       ifnull(i.itmnme,'') as itmnme, " & _
               "       ifnull(p.productionStat,'') as productionStat From ProductionOrderh p " & _
               "Left Join Item i on p.productNo = i.itmcode " & _
               "Where p.brcode='" & Session("brcode") & "'" & _
               "   and p.`productionStat` <> 'Closed'" & _
               "   and p.`productionStat` <> 'Cancelled'" & _
               "Order by p.dtadded desc "

        dt = cRoutine.GetSQLQuery(mSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The transaction number comes from the first cell's rendered text.
        Dim mCode As String = gvList.SelectedRow.Cells(0).Text

        Session("transNo") = mCode
        Response.Redirect("ProductionOrderForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' An empty transNo tells the order form to start a new order.
        Session("transNo") = ""
        Response.Redirect("ProductionOrderForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        ' PageIndex is set before rebinding so the fresh query result opens on the chosen page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

End Class
