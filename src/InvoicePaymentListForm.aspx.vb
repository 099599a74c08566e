' Lists cash sales invoices for the session's branch in a grid and passes the chosen transaction
' number to the payment entry form through the session. Init fills the master page's header labels
' and menu links, and sends users with no session user code to the login page. Load clears the
' session transaction keys and binds the grid only on the first request, so paging has to rebind
' by itself. Selecting a row or pressing the new-entry button sets Session("transNo") and
' redirects to InvoicePaymentForm.aspx.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class InvoicePaymentListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Formats a numeric string with the session's quantity pattern; for example, "12.5" with a
    ''' pattern of "{0:N2}" gives "12.50". Non-numeric input returns an empty string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats with the session's price pattern, and DisplayPercent below uses the percent pattern.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function

    Private Sub InvoicePaymentListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Cash Sales List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the request here, so the label code below runs only for a
        ' signed-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim Name, Branch, Department, Module1 As Label
        Name = New Label
        Name = CType(Page.Master.FindControl("lblName"), Label)
        Name.Text = Session("usernm")

        Branch = CType(Page.Master.FindControl("lblBranch"), Label)
        Branch.Text = Session("brnme")


        Department = CType(Page.Master.FindControl("lblDepartment"), Label)
        Department.Text = Session("departmentName")

        Module1 = CType(Page.Master.FindControl("lblModule"), Label)
        Module1.Text = mTitle


        Dim homeLink, changePassword, logoutLink As LinkButton
        homeLink = New LinkButton
        ' An empty title shows the change-password and logout links and hides the main menu link.
        ' Init passes a title, so the else branch applies on this page.
        If mTitle = "" Then
            homeLink = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            homeLink.Visible = False
            changePassword = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            changePassword.Visible = True
            logoutLink = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            logoutLink.Visible = True
        Else
            homeLink = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            homeLink.Visible = True
            changePassword = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            changePassword.Visible = False
            logoutLink = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            logoutLink.Visible = False
        End If

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Load runs before postback events, so clearing the keys here does not undo a value that
        ' the selection handler sets later in the same request.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing and otherwise the MySQL-escaped string form, so a
    ''' session value can sit inside a single-quoted SQL literal.
    ''' </summary>
    Private Function EscapeSql(ByVal value As Object) As String
        If IsNothing(value) Then
            Return ""
        End If
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(CStr(value))
    End Function

    Sub PopulateList()
        Dim dt As New DataTable
        Dim mySQL As String
        Dim [myBase] As New BasePage
        mySQL = ""
        ' Newest invoices come first by row id, limited to the branch in Session("brcode"). The
        ' date arrives already formatted as month/day/year text.
        mySQL = "select transno," & _
                "       invno," & _
                "       orno," &
                "       date_format(transDate, '%m/%d/%Y') as transDate " &
                "From invh " &
                "Where brcode='" & EscapeSql(Session("brcode")) & "' " &
                "Order by invhID DESC "
        dt = [myBase].GetSQLQuery(mySQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get the hover highlight, so header and footer rows keep their styling.
        If e.Row.RowType = DataControlRowType.DataRow Then

            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim transNo As String
        ' Relies on the transaction number being the text of the row's second cell.
        transNo = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = transNo
        Response.Redirect("InvoicePaymentForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Response.Redirect("InvoicePaymentForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(Sender As Object, e As GridViewPageEventArgs)
        ' Load binds only on the first request, so each page change sets the index and queries
        ' again.
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub
End Class
