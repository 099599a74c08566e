' Lists inventory count transactions in a grid and opens InventoryCountForm.aspx for a chosen or
' new count, passing the choice through Session("transNo"). Init checks for a logged-in user and
' fills the master page labels. Load then runs PopulateList, which queries the database named in
' Session("dbName") and binds the result. Row selection, the new button and paging each either
' redirect or rebind.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient


Public Class InventoryCountListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric text gives an empty string; otherwise the session pattern formats it, e.g.
    ''' pattern "{0:N2}" with "12.5" gives "12.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim RetVal As String = ""
        If IsNumeric(iValue) Then
            RetVal = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
        Return RetVal
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim RetVal As String = ""
        If IsNumeric(iValue) Then
            RetVal = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        End If
        Return RetVal
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim RetVal As String = ""
        If IsNumeric(iValue) Then
            RetVal = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        End If
        Return RetVal
    End Function
    Private Sub InventoryCountListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Count List")
    End Sub
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A one-argument Response.Redirect ends the request, so the label code below runs only
        ' when a user code is in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        'Here you can use master page Label's
        Dim lblName As New Label
        ' The master page must contain each named label, or the cast result is Nothing and setting
        ' Text throws.
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = CStr(Session("usernm"))
        lblName = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = CStr(Session("brnme"))
        lblName = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = CStr(Session("departmentName"))
        lblName = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' This runs on every request, postbacks included, so the grid is rebuilt from the database
        ' each time.
        PopulateList()


    End Sub
    Sub PopulateList()

        Dim bpage As New BasePage
        Dim DT As New DataTable
        Dim strsql As String = ""


        ' Branch code "000" sees counts from every branch; any other code sees only its own
        ' branch's counts.
        If Session("brcode") = "000" Then
            strsql = "select I.transno, " & _
       "       I.brcode as Code, " & _
       "       B.brnme as 'Branch Name', " & _
       "       date_format(I.transdate,'%m/%d/%Y') as transdate " & _
       "From InvCount I Left Join Branch B on I.brCode=B.brCode " & _
       "Order by TransNo desc"
        Else
            strsql = "select I.transno, " & _
       "       I.brcode as Code, " & _
       "       B.brnme as 'Branch Name', " & _
       "       date_format(I.transdate,'%m/%d/%Y') as transdate " & _
       "From InvCount I Left Join Branch B on I.brCode=B.brCode " & _
       "Where I.brcode='" & MySqlHelper.EscapeString(CStr(If(Session("brcode"), ""))) & "'" & _
       "Order by I.TransNo desc"
        End If


        DT = bpage.GetSQLQuery(strsql, CStr(Session("dbName")))
        gvList.DataSource = DT
        gvList.DataBind()

    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The transaction number is read from the second cell, so the grid must keep that column
        ' in that position.
        Dim transno As String = gvList.SelectedRow.Cells(1).Text

        Session("transNo") = transno

        Response.Redirect("InventoryCountForm.aspx")

    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' Clears any earlier selection so a stale number is not carried to the form.
        Session("transNo") = ""
        Response.Redirect("InventoryCountForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The grid does not keep its data between posts, so it is queried again after moving to
        ' the new page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

End Class
