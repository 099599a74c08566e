' Lists goods return transactions for the session's branch in a paged grid and opens the entry
' form for a selected or new transaction. On init it checks for a logged-in user and fills the
' master page labels. On the first load it queries the database, restoring the page index and
' search text left in session by an earlier row selection, so returning from the entry form shows
' the same view. Paging and the search button query again; the search also resets the grid to the
' first page.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports System.Data
Imports System.Security.Cryptography
Imports System.Web.UI.HtmlControls

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports MySql.Data.MySqlClient
Public Class GoodsReturnListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Uses the session's quantity format string; text that is not numeric returns an empty string
    ''' rather than letting CDbl throw.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String

        Dim sFormat As String = ""
        If IsNumeric(iValue) Then
            sFormat = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return sFormat


    End Function
    ''' <summary>
    ''' Works the same way as DisplayQty but uses the session's price format; the argument is
    ''' already a Double.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String

        Dim sFormat As String = ""
        If IsNumeric(iValue) Then
            sFormat = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        Return sFormat


    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String

        Dim sFormat As String = ""
        If IsNumeric(iValue) Then
            sFormat = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
        Return sFormat


    End Function
    Private Sub GoodsReturnListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Goods Return List")
    End Sub
    ''' <summary>
    ''' Response.Redirect ends the response by default, so the labels are not filled for a user who
    ''' is not logged in.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' Each FindControl result is cast straight to a Label, so the master page must contain all
        ' four named labels or the assignment throws.
        Dim mLabel = New Label
        mLabel = CType(Page.Master.FindControl("lblName"), Label)
        mLabel.Text = Session("usernm")
        mLabel = CType(Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = Session("brnme")
        mLabel = CType(Page.Master.FindControl("lblDepartment"), Label)
        mLabel.Text = Session("departmentName")
        mLabel = CType(Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Load runs before control events, so these values are cleared first and the row-selection
        ' handler can then set transNo for the redirect.
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub


    Sub PopulateList()
        Dim base As New BasePage
        Dim mst As New DataTable
        Dim sql As String = ""
        Dim cri As String = ""

        ' The saved page index is applied once and then cleared, so later paging is not
        ' overridden.
        If Session("pagesession") IsNot Nothing Then
            gvList.PageIndex = Session("pagesession")
            Session("pagesession") = Nothing
        End If

        ' In VB a missing session value compares equal to an empty string, so an absent key skips
        ' this step.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Trim(txtSearch.Text) <> "" Then
            Dim sSearch As String = MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
            ' One criterion matches the text as a substring of the transaction number, vendor
            ' code, vendor name or vendor reference.
            cri = "    (p.transNo like '%" & sSearch & "%' " &
                        "      or " &
                        "      v.code like '%" & sSearch & "%' " &
                        "      or " &
                        "      v.vendorname like '%" & sSearch & "%' " &
                        "      or " &
                        "      p.vendorrefno like '%" & sSearch & "%' " &
                        "     ) "
        End If

        ' With no search text, only Open returns are listed. With search text, Closed and Draft
        ' returns are also allowed, and the trailing criterion limits every status to matches. For
        ' example, "AB" yields (Open or Closed/Draft matching "AB") and matching "AB". Line
        ' quantities are summed per header, a header with no lines shows 0, and at most 2000 rows
        ' come back, newest first.
        sql =
            "select p.transno, " & _
                    "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
                    "       ifnull(p.doctype,'') as doctype, " & _
                    "       ifnull(v.vendorname,'') as supplier, " & _
                    "       ifnull(sum(l.qty),0) as qty " & _
              "From goodsreturnh p " & _
                   "Left Join goodsreturnl l on p.transNo = l.transNo " & _
                   "Left Join vendor V on p.vendorcode = V.code " & _
              "Where p.brcode='" & Session("brcode") & "'" & _
                   "   and ( p.`status` = 'Open' " & IIf(Trim(txtSearch.Text) = "", _
                   ") ", _
                   " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " & cri & ")  )" _
                   ) & _
                   IIf(Trim(txtSearch.Text) = "", "", " and " & cri & " ") & _
                   "Group by p.transNo " & _
              "Order by p.dtadded desc " & _
              "Limit 2000 "

        mst = base.GetSQLQuery(sql, Session("dbName"))
        gvList.DataSource = mst
        gvList.DataBind()

    End Sub
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' highlight the row while the mouse is over it
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            ' reset the background color to white when the mouse leaves the row
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The transaction number is read from the second cell, so the grid's column order must
        ' keep it there.
        Dim id As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = id
        Session("Searchcode") = txtSearch.Text
        Session("pagesession") = gvList.PageIndex

        Response.Redirect("GoodsReturnForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""

        Response.Redirect("GoodsReturnForm.aspx")
    End Sub
    ''' <summary>
    ''' Rebinding is needed because the grid's data source is not kept across postbacks.
    ''' </summary>
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
    ''' <summary>
    ''' Setting 0 makes PopulateList go back to the first page, since the old index may be past the
    ''' end of the filtered results.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Session("pagesession") = 0
        PopulateList()
    End Sub

End Class
