Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl

Public Class AnnualProcurementPlanListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string when the text is not numeric; otherwise converts it to Double and
    ''' applies the format pattern held in session under Q_FormatQty.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) = True Then
            DisplayQty = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Applies the session pattern Q_FormatPrice to the value through String.Format; a missing
    ''' session entry becomes an empty pattern.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) = True Then
            DisplayPrice = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        End If
    End Function

    ''' <summary>
    ''' Applies the session pattern Q_FormatPercent to the value through String.Format.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) = True Then
            DisplayPercent = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        End If
    End Function
    ''' <summary>
    ''' Runs at Init, so the master page header is filled before Load binds the grid.
    ''' </summary>
    Private Sub AnnualProcurementPlanListForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Annual Procurement Plan List")
    End Sub
    ''' <summary>
    ''' A session with no user code is sent to the login page; otherwise the user name, branch and
    ''' department from session and the given title are written into the master page labels found by
    ''' ID.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblCaption As New Label
        lblCaption = Page.Master.FindControl("lblName")
        lblCaption.Text = Session("usernm")
        lblCaption = Page.Master.FindControl("lblBranch")
        lblCaption.Text = Session("brnme")
        lblCaption = Page.Master.FindControl("lblDepartment")
        lblCaption.Text = Session("departmentName")
        lblCaption = Page.Master.FindControl("lblModule")
        lblCaption.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Every load, postbacks included, starts with no current transaction; only the grid
        ' selection and the new button set transNo again before leaving the page.
        Session("transNo") = ""
        Session("transType") = ""
        ' The grid is queried only on the first request; later postbacks keep it from view state,
        ' and paging rebinds it itself.
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub
    Public Sub PopulateList()
        Dim bP As New BasePage
        Dim sqlDt As String
        Dim dtSQL As DataTable
        dtSQL = New DataTable

        sqlDt = ""

        ' Draft rows show their draftNo as the document number and other rows show transNo; only
        ' rows of the session branch that are not Closed are listed, newest first, with MySQL
        ' format giving two decimals and thousands separators (12345.6 becomes 12,345.60).
        sqlDt = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " &
                "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
                "       ifnull(p.budgetYear,'') as budgetYear, " &
                "       format(p.totalPaymentDue,2) as totalPaymentDue, " &
                "       ifnull(p.`status`,'') as stat " &
                "From aprocurementh p " &
                "Where p.brcode='" & Replace(Replace(CStr(Session("brcode")), "\", "\\"), "'", "''") & "'" &
                "   and p.`status` <> 'Closed' " &
                "Order by p.dtAdded desc "

        ' The query runs against the database named in session and the table is bound straight to
        ' the grid.
        dtSQL = bP.GetSQLQuery(sqlDt, Session("dbName"))
        gvList.DataSource = dtSQL
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
            ' Only data rows get the hover highlight; header and footer rows are skipped.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cell positions follow the grid's column layout: cell 1 holds the document number and
        ' cell 5 the status, both handed to the detail form through session.
        Dim docNo As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = docNo
        Session("stat") = gvList.SelectedRow.Cells(5).Text
        Response.Redirect("AnnualProcurementPlanForm.aspx")
    End Sub
    ''' <summary>
    ''' Clearing both keys makes the detail form open with no existing transaction.
    ''' </summary>
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Session("stat") = ""
        Response.Redirect("AnnualProcurementPlanForm.aspx")
    End Sub
    ''' <summary>
    ''' No Handles clause, so it runs only if the grid markup names it; the new page index needs a
    ''' fresh query because PopulateList rebinds the whole table.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class
