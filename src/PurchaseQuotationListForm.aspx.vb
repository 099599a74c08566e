' Lists the current branch's open purchase quotations, filtered by free-text search, and passes a
' selected or new quotation to the quotation form through session state. The search text and grid
' page survive the trip to that form and back. Selecting a row saves the search text in session,
' and paging saves the page index; the next query restores both. Init fills the master page header
' and redirects users without a user code to login. Load clears the transaction keys and queries
' on the first request only.
Imports System.Data
Imports System.Web.UI.WebControls
Public Class PurchaseQuotationListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise formats with the session's quantity
    ''' format string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function
    Private Sub PurchaseQuotationListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Purchase Quotation List")
    End Sub
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Init runs before Load, so a missing user code redirects before any query; the master
        ' page must supply all four labels or the assignments fail on Nothing.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblTitle As New Label
        lblTitle = Page.Master.FindControl("lblName")
        lblTitle.Text = Session("usernm")

        lblTitle = Page.Master.FindControl("lblBranch")
        lblTitle.Text = Session("brnme")

        lblTitle = Page.Master.FindControl("lblDepartment")
        lblTitle.Text = Session("departmentName")

        lblTitle = Page.Master.FindControl("lblModule")
        lblTitle.Text = mTitle

    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Cleared on every request; the selection handler runs after Load and sets the number
        ' again before redirecting.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then

            PopulateList()

        End If

    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value cannot close the quoted literal, e.g.
    ''' ab'c becomes ab''c.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As Object) As String
        Dim text As String = Convert.ToString(value)
        Return text.Replace("\", "\\").Replace("'", "''")
    End Function

    Sub PopulateList()

        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""

        ' Restores the page saved by OnPageIndexChanging; when nothing is saved, the missing value
        ' converts to page 0.
        gvList.PageIndex = Session("pagesession")

        ' A search saved on row selection is restored once and then cleared, so later postbacks
        ' use whatever is in the box.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        Dim search As String = EscapeSql(txtSearch.Text.Replace("\", "\\"))

        ' Every term is matched with LIKE '%...%' against the raw total, supplier name, number and
        ' document type, so an empty box matches any non-null value; the total is compared as
        ' stored, not in the comma-formatted form shown.
        sql = "select p.transno,  " & _
            "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
            "       ifnull(p.doctype,'') as doctype, " & _
            "       ifnull(v.vendorname,'') as supplier, " & _
            "       format(p.totalPaymentDue,2) as totalPaymentDue " & _
            "From purchaseQuotationh p " & _
            "Left Join vendor V on p.vendorcode = V.code " & _
            "Where p.brcode='" & EscapeSql(Session("brcode")) & "'" & _
            "   and p.`status` = 'Open'" & _
            " AND (p.totalPaymentDue like '%" & search & "%' OR v.vendorname like '%" & search & "%' OR p.transno like '%" & search & "%' OR p.doctype like '%" & search & "%') " & _
            "Order by p.dtAdded desc "


        dt = bp.GetSQLQuery(sql, Session("dbName"))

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

        ' The second grid cell must hold the transaction number.
        Dim transno As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = transno
        ' Saved here so the filter comes back when the user returns to this list.
        Session("Searchcode") = txtSearch.Text

        Response.Redirect("purchaseQuotationForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Response.Redirect("purchaseQuotationForm.aspx")

    End Sub

    ''' <summary>
    ''' Keeps the new page in session so it outlasts the visit to the form; PopulateList reads it
    ''' back before binding.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Session("pagesession") = e.NewPageIndex
        PopulateList()
    End Sub

End Class
