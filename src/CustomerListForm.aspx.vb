' Lists active customers in a paged grid and sends the user to the customer edit page. Init checks
' the login and fills the master page's header labels. Every Load, search click and page change
' rebuilds the SQL from the search box and session flags, then rebinds the grid through
' PopulateList. Selecting a row stores that row's code in Session("code") before redirecting,
' while both create buttons store an empty code there.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports QCore
Imports System.Web.UI.WebControls.GridView
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class CustomerListForm
    Inherits System.Web.UI.Page

    Private Sub CustomerListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Customer List")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing user code sends the visitor to the login page; Response.Redirect ends the
        ' request, so the label lookups below run only for logged-in sessions.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lbl As New Label
        ' Each FindControl result replaces the Label created above, so the master page must define
        ' all four labels or lbl is Nothing when its Text is set.
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = CStr(Session("usernm"))
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = CStr(Session("brnme"))
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = CStr(Session("departmentName"))
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        PopulateList()
    End Sub
    Sub PopulateList()
        Dim d As New BasePage
        Dim dt As New DataTable
        Dim Cond As String = ""
        Dim mySQL As String = ""
        ' The trimmed search text has its backslashes doubled and is then escaped, and is matched
        ' as a substring of either column; "ab" adds code LIKE '%ab%' or customerName LIKE '%ab%'.
        If Trim(txtSearch.Text) <> "" Then
            Cond = " and (      code LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                         "          or       customerName like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'      ) "
        End If
        ' The list is narrowed to PHP-currency customers only when Q_FilterFRGN is "Y" and
        ' U_AllowPoFrgn is "N".
        If Session("Q_FilterFRGN") = "Y" Then
            If Session("U_AllowPoFrgn") = "N" Then
                Cond = Cond + " and currencyCode = 'PHP' "
            End If
        End If
        ' Cond starts with " and", so it joins onto isActive = 1, and a null paymentTerms comes
        ' back as an empty string.
        mySQL = "select code,        customerName,        ifnull(paymentTerms,'') as paymentTerms From Customer Where isActive = 1 " & Cond & "Order by customerName ASC "
        dt = d.GetSQLQuery(mySQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The code is read from the selected row's second cell, so the grid must keep the code
        ' column in that position.
        Dim code As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = code
        Response.Redirect("CustomerForm.aspx")
    End Sub
    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Session("code") = ""
        Response.Redirect("CustomerForm.aspx")
    End Sub
    ''' <summary>
    ''' Setting PageIndex and then rebinding shows the requested page; Page_Load has already bound
    ''' the grid once during this postback.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub
    Protected Sub btnCreateNewTop_Click(sender As Object, e As EventArgs) Handles btnCreateNewTop.Click
        Session("code") = ""
        Response.Redirect("CustomerForm.aspx")
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Call PopulateList()
    End Sub
    ''' <summary>
    ''' Both print buttons only record the report type in the session and do not navigate.
    ''' </summary>
    Protected Sub btnPrintTop_Click(sender As Object, e As EventArgs) Handles btnPrintTop.Click
        Session("reportype") = "Customers"
    End Sub
    Protected Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        Session("reportype") = "Customers"
    End Sub

End Class
