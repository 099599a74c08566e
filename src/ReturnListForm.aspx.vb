Imports System.Web.UI.WebControls

Public Class ReturnListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Text that is not numeric gives an empty string. Otherwise the value is converted to Double
    ''' and formatted with the pattern held in the session.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim nRetValue As String = ""
        If IsNumeric(iValue) Then
            nRetValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return nRetValue
    End Function

    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim nRetValue As String = ""
        If IsNumeric(iValue) Then
            nRetValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return nRetValue
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim nRetValue As String = ""
        If IsNumeric(iValue) Then
            nRetValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return nRetValue
    End Function

    Private Sub ReturnListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Return List")
    End Sub

    ''' <summary>
    ''' An empty title shows the password and logout links and hides the main menu link. Any other
    ''' title does the reverse.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect ends the response here, so the label code below runs only for a
        ' logged-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim nLabel As New Label
        nLabel = Page.Master.FindControl("lblName")
        nLabel.Text = Session("usernm")

        nLabel = Page.Master.FindControl("lblBranch")
        nLabel.Text = Session("brnme")

        nLabel = Page.Master.FindControl("lblDepartment")
        nLabel.Text = Session("departmentName")

        nLabel = Page.Master.FindControl("lblModule")
        nLabel.Text = mTitle

        Dim lb As New LinkButton
        If mTitle = "" Then
            lb = Page.Master.FindControl("MainMenuLink")
            lb.Visible = False
            lb = Page.Master.FindControl("ChangePasswordLink")
            lb.Visible = True
            lb = Page.Master.FindControl("LogoutLink")
            lb.Visible = True
        Else
            lb = Page.Master.FindControl("MainMenuLink")
            lb.Visible = True
            lb = Page.Master.FindControl("ChangePasswordLink")
            lb.Visible = False
            lb = Page.Master.FindControl("LogoutLink")
            lb.Visible = False
        End If

    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' These keys are cleared on every load, postbacks included, so ReturnForm sees a transNo
        ' only when a handler below sets one.
        Session("transNo") = ""
        Session("transType") = ""
        If IsPostBack = False Then
            PopulateList()
        End If
    End Sub

    Sub PopulateList()
        Dim dtList As New DataTable
        Dim [myBase] As New BasePage
        Dim mSQLQuery As String = ""

        ' Dates come back as mm/dd/yyyy, and a null refund total shows as 0.00. Rows run newest
        ' first, and rows with the same date are ordered by transno descending.
        mSQLQuery = "select transno, " & _
                    "       date_format(transDate,'%m/%d/%Y') as transDate, " & _
                    "       CMNo, " & _
                    "       format(ifnull(totalAmountRefund,0),2) as docttl " & _
                    "From refndh Where brcode='" & Session("brcode") & "' " & _
                    "      and `status`='Posted' " & _
                    "Order by refndh.transDate desc, TransNo desc"

        dtList = [myBase].GetSQLQuery(mSQLQuery, Session("dbName"))

        gvList.DataSource = dtList
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The second cell's text is taken as the transaction number that ReturnForm will load.
        Dim index As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = index
        Response.Redirect("ReturnForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' An empty transNo makes ReturnForm open blank for a new entry.
        Session("transNo") = ""
        Response.Redirect("ReturnForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The data is not kept between requests, so each page change runs the query again.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class
