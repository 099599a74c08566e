' Lists a branch's AP down-payment invoices that still have a balance, in a paged grid, and sends
' the user to the detail form. Page_Load clears the selected transaction and, on the first
' request, calls PopulateList. PopulateList builds a MySQL query from the search box and the
' session branch, then binds the rows. Session carries state between pages: pagesession holds the
' grid page, Searchcode brings back the last search, and transNo passes the chosen row.
Imports VBDBHelper
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Web
Imports System.Web.Security
Imports MySql.Data.MySqlClient
Partial Public Class APDownPaymentInvoiceListForm
    Inherits System.Web.UI.Page

#Region " UI Functions "
    'Formatting
    Function DisplayQty(ByVal iValue As String) As String
        Dim Result As String = ""
        If IsNumeric(iValue) = True Then
            ' The format pattern comes from session; input that is not numeric returns an empty
            ' string instead of failing in CDbl.
            Result = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return Result
    End Function

    Function DisplayPrice(ByVal iValue As Double) As String
        Dim result As String = ""
        If IsNumeric(iValue) = True Then
            Result = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return Result
    End Function

    Function DisplayPercent(ByVal iValue As Double) As String
        Dim result As String = ""
        If IsNumeric(iValue) = True Then
            result = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return result
    End Function
#End Region

#Region " UI Design "
    Private Sub APDownPaymentInvoiceListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' This runs at Init, so the login check happens before Load fills the grid.
        InitiatePageDisplay("AP Downpayment Invoice List")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response here, so the master-page labels below are only
        ' filled for a logged-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        ' The master page must contain each named label; if FindControl returned Nothing, the Text
        ' assignment would throw.
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = CStr(Session("usernm"))

        lblName = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = CStr(Session("brnme"))

        lblName = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = CStr(Session("departmentName"))

        lblName = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub
#End Region

#Region " Page Load "
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Clearing transNo on every load means no earlier selection survives a visit to this list.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub

    Sub PopulateList()

        ' This restores the page the user last viewed; OnPageIndexChanging writes it and a search
        ' resets it to 0.
        gvList.PageIndex = Session("pagesession")

        ' Searchcode is read once and then cleared, so the saved search comes back only on the
        ' first return from the detail form.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        Dim BasePage As New BasePage
        Dim drlist As DataTable = New DataTable
        Dim mySQL As String = ""
        Dim crit As String = ""

        If Trim(txtSearch.Text) <> "" Then
            ' The same text is matched as a substring against transaction number, vendor code,
            ' vendor name and vendor reference. The grouped OR is used twice in the WHERE clause.
            crit = "    (p.transNo like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'    " &
                    "   or    " &
                    "   c.code like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'    " &
                    "   or    " &
                    "   c.vendorname like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'    " &
                    "   or    " &
                    "   p.vendorrefno like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'      " &
                    ") "
        End If

        ' With an empty search, only Open invoices are listed. With a search, the status test also
        ' admits Closed or Draft rows that match, and the second crit makes Open rows match too.
        ' Every row must be an 'invoice' with amountBalance above 0. Amounts arrive as two-decimal
        ' strings.
        mySQL = "select p.transno, " &
                "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
                "       ifnull(C.vendorName,'') as vendorName, " &
                "       format(P.totalPaymentDue,2) as totalPaymentDue, " &
                "       format(P.amountPaid,2) as amountPaid, " &
                "       format(P.amountBalance,2) as amountBalance " &
                "From apdownpaymentinvoiceh p " &
                "Left Join vendor C on p.vendorcode = C.code " &
                "Where p.brcode='" & Session("brcode") & "'" &
                "   and ( p.`status` = 'Open' " & IIf(Trim(txtSearch.Text) = "", ") ", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " & crit & ")  )") &
                IIf(Trim(txtSearch.Text) = "", "", " and " & crit & " ") &
                "   and p.`invType` = 'invoice'" &
                "   and p.`amountBalance` > 0 " &
                "Order by p.TransNo "

        ' The target database is taken from the session, not fixed in the page.
        drlist = BasePage.GetSQLQuery(mySQL, Session("dbName"))
        gvList.DataSource = drlist
        gvList.DataBind()

    End Sub
#End Region

#Region " Grid View "
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get the hover highlight; header and footer rows keep their style.
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Add onmouseover attribute
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            ' Add onmouseout attribute
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim transNo As String

        ' The number is read from the second cell, so the grid must keep transno in that column.
        transNo = gvList.SelectedRow.Cells(1).Text

        Session("transNo") = transNo
        ' The search is saved so PopulateList can restore it when the user comes back.
        Session("Searchcode") = txtSearch.Text

        Response.Redirect("APDownPaymentInvoiceForm.aspx")
    End Sub
#End Region

#Region " Buttons "
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' Unlike a row selection, this path sends no existing transaction to the form.
        Session("transNo") = ""
        Response.Redirect("APDownPaymentInvoiceForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex

        ' PopulateList sets PageIndex from pagesession, so it must be stored before rebinding.
        Session("pagesession") = e.NewPageIndex

        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new result set may be shorter, so it starts at page 0 rather than a page past its end.
        Session("pagesession") = 0
        PopulateList()
    End Sub
#End Region

End Class
