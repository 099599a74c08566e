' Lists the current branch's AP invoices in a paged grid and passes a chosen invoice to the
' invoice entry page through session state. Init checks the login and fills the master page
' header. Load clears the shared transNo and transType session keys and binds the grid on the
' first request. The grid's selection and paging events and the new button each post back to
' handlers here. Selecting a row or pressing the new button stores a transaction number, or an
' empty one, in the transNo session key and then redirects to APNewInvoiceForm.aspx.
Imports System.Data
Imports VBDBHelper
Imports QCore

Public Class APInvoiceListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Formatting helpers that apply the quantity, price and percent format strings kept in
    ''' session, so number style follows the session settings; DisplayQty returns an empty string
    ''' when its text is not numeric.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
    End Function

    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
    End Function


    ''' <summary>
    ''' Init runs before Load, so the login check and header setup happen before any data is
    ''' queried.
    ''' </summary>
    Private Sub APInvoiceListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("AP Invoice List")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a user code in session the request goes to the login page; Response.Redirect
        ' with one argument ends the response, so the header code below does not run for that
        ' request.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As Label = New Label
        ' Header labels and links live on the master page and are looked up by ID; if the master
        ' lacks an ID, the lookup returns Nothing and the assignment below throws.
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        Dim lblBranch As Label = New Label
        lblBranch = Page.Master.FindControl("lblBranch")
        lblBranch.Text = Session("brnme")

        Dim lblDepartment As Label = New Label
        lblDepartment = Page.Master.FindControl("lblDepartment")
        lblDepartment.Text = Session("departmentName")

        Dim lblModule As Label = New Label
        lblModule = Page.Master.FindControl("lblModule")
        lblModule.Text = mTitle

        Dim Link As LinkButton = New LinkButton
        ' An empty title marks the main menu page, which offers change password and logout instead
        ' of a link back to the menu; any titled page does the reverse.
        If mTitle = "" Then
            Link = Page.Master.FindControl("MainMenuLink")
            Link.Visible = False
            Link = Page.Master.FindControl("ChangePasswordLink")
            Link.Visible = True
            Link = Page.Master.FindControl("LogoutLink")
            Link.Visible = True
        Else
            Link = Page.Master.FindControl("MainMenuLink")
            Link.Visible = True
            Link = Page.Master.FindControl("ChangePasswordLink")
            Link.Visible = False
            Link = Page.Master.FindControl("LogoutLink")
            Link.Visible = False
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every request, postbacks included; Load runs before the grid's selection
        ' event, so the selection handler still sets transNo afterwards in the same request before
        ' redirecting.
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub

    Public Sub PopulateList()
        Dim dt As DataTable = New DataTable
        Dim cReports As BasePage = New BasePage
        Dim mySQL As String = ""
        ' Dates come back as mm/dd/yyyy text and totaldue as text rounded to two decimals with
        ' thousands separators (null shown as 0.00); newest dates first, ties broken by dtadded
        ' descending.
        mySQL = "select transno, " & _
                "       referrenceNo, " & _
                "       date_format(transDate, '%m/%d/%Y') as transDate, " & _
                "       format(ifnull(totaldue,0),2) as totaldue " & _
                "From " & _
                "apinvoiceh " & _
                "Where brcode='" & Session("brcode") & "' " & _
                "Order by apinvoiceh.transDate DESC, dtadded desc "

        dt = cReports.GetSQLQuery(mySQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

    End Sub

    ''' <summary>
    ''' Hover highlighting is applied only to data rows, so header and pager rows keep their own
    ''' style.
    ''' </summary>
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Takes the transaction number from the selected row's second cell, so this depends on the
        ' grid's column order.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = transNo
        Response.Redirect("APNewInvoiceForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Response.Redirect("APNewInvoiceForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        ' Grid data is not refetched on postback, so the new page index needs a fresh query and
        ' bind.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

End Class
