Option Explicit On
Option Strict Off
Imports QCore.Helper
Imports QCore.Helper.Tools
Imports QCore.SessionManager
Imports System.Web.UI.WebControls


''' <summary>
''' Lists active report layouts in a paged grid with a text search, and passes the chosen layout's
''' code to ReportLayoutForm.aspx through Session("code").
''' </summary>
Public Class ReportLayoutListForm
    Inherits System.Web.UI.Page

    Private Sub ReportLayoutListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Report Layout List")
    End Sub
    ''' <summary>
    ''' Fills the master page's header labels from session values and the given title; it runs from
    ''' Init, before Load. When no user code is in session, the response is redirected to the login
    ''' page.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblMaster As New Label

        lblMaster = CType(Page.Master.FindControl("lblName"), Label)
        lblMaster.Text = CStr(Session("usernm"))

        lblMaster = CType(Page.Master.FindControl("lblBranch"), Label)
        lblMaster.Text = CStr(Session("brnme"))

        lblMaster = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblMaster.Text = CStr(Session("departmentName"))

        lblMaster = CType(Page.Master.FindControl("lblModule"), Label)
        lblMaster.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the database on each call, so Load, paging and Search all apply the
    ''' current search text.
    ''' </summary>
    Sub PopulateList()

        Dim helper As New BasePage
        Dim dt As New DataTable
        Dim sqlq As String = ""
        Dim search As String = ""

        ' With search text, a row matches when layoutid equals it exactly or layoutName contains
        ' it. Single quotes are doubled. Backslashes are doubled for the equality test and
        ' quadrupled inside the LIKE pattern.
        If Trim(txtSearch.Text) <> "" Then
            search = " and (      r.layoutid='" & Replace(Replace(Trim(txtSearch.Text), "\", "\\"), "'", "''") & "' " & _
                     "          or       r.layoutName like '%" & Replace(Replace(Trim(txtSearch.Text), "\", "\\\\"), "'", "''") & "%'      ) "
        End If


        ' Only active layouts are listed, highest layoutID first. The left join keeps layouts that
        ' have no matching menu row and gives them an empty module name. reportType codes other
        ' than L or R produce NULL.
        sqlq = "select r.layoutID, " & _
               "       r.layoutName, " & _
               "       ifnull(m.Description,'') as moduleName, " & _
               "       (case ifnull(r.reportType,'') when 'L' then 'Layout' when 'R' then 'Report' end)  as reportType " & _
               "From RPTLOUT r Left JOIN menu m on r.moduleID=m.menuID " & _
               "Where r.isActive = 1 " & search & _
               "Order by r.layoutID desc "

        ' The query runs against the database named in Session("dbName").
        dt = helper.GetSQLQuery(sqlq, CStr(Session("dbName")))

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
        ' Cell 1 is read as the layout ID, so this depends on the grid's column order.
        Dim id As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = id
        Response.Redirect("ReportLayoutForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' Clears any previously selected code before the layout form opens.
        Session("code") = ""
        Response.Redirect("ReportLayoutForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        ' The new page index is set before rebinding so that the grid shows the requested page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnCreateNewTop_Click(sender As Object, e As EventArgs) Handles btnCreateNewTop.Click
        Session("code") = ""
        Response.Redirect("ReportLayoutForm.aspx")
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub

End Class
