Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl

Public Class PicklistListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric text yields an empty string; numeric text is converted to Double and formatted
    ''' with the session pattern Q_FormatQty.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) = True Then
            DisplayQty = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats the value with the session pattern Q_FormatPrice.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) = True Then
            DisplayPrice = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        End If
    End Function

    ''' <summary>
    ''' Formats the value with the session pattern Q_FormatPercent.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) = True Then
            DisplayPercent = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        End If
    End Function
    ''' <summary>
    ''' Fills the master page header at Init, with the module title passed exactly as written.
    ''' </summary>
    Private Sub PicklistListForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("PPicklist List")
    End Sub
    ''' <summary>
    ''' Without a user code in session the request goes to the login page; the name, branch,
    ''' department and title are then copied into the master page labels looked up by ID.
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
        ' The selected picklist ID is cleared on every load, so only the selection handler or the
        ' new button sets it before redirecting.
        Session("ID") = ""
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub
    Public Sub PopulateList()
        Dim bP As New BasePage
        Dim sqlDt, sSearch As String
        Dim dtSQL As DataTable
        dtSQL = New DataTable
        sSearch = ""

        ' A filter is added only for non-blank search text. Each backslash becomes four, which the
        ' MySQL string literal reduces to two, which LIKE reads as one literal backslash. Quotes
        ' are doubled, so a search of a\b matches a stored a\b.
        If Not Trim(txtSearch.Text) = "" Then
            Dim sText As String = Replace(Replace(Trim(txtSearch.Text), "\", "\\\\"), "'", "''")
            ' A substring match against the header id, the picker, or the comma-joined distinct SO
            ' numbers and customer names of the picklist's lines, so SO1 also matches a header
            ' whose lines carry SO10,SO12.
            sSearch = " AND (p.id LIKE '%" & sText & "%' " &
                 " OR p.picker LIKE '%" & sText & "%' " &
                 " OR (SELECT GROUP_CONCAT(DISTINCT transNo) " &
                 "     FROM picklistl " &
                 "     WHERE parentID = p.id) LIKE '%" & sText & "%' " &
                 " OR (SELECT GROUP_CONCAT(DISTINCT B.customername) " &
                 "     FROM picklistl A " &
                 "     LEFT JOIN customer B ON A.bpcode = B.`code` " &
                 "     WHERE A.parentID = p.id) LIKE '%" & sText & "%') "
        End If

        ' soNumber and customer are comma-joined distinct values taken from the picklist's lines,
        ' and are blank when there are none. Only active headers are listed, newest first, and
        ' sSearch starts with AND so it can follow the isActive test.
        sqlDt = "select ID as ID, " &
                "       date_format(p.pickDate,'%m/%d/%Y') as pickdate, " &
                "       ifnull(p.picker,'') as picker, " &
                "       ifnull(p.`stat`,'') as stat, " &
                "       ifnull((select group_concat(distinct transNo) " &
                "               From picklistl " &
                "               Where parentID=p.id),'') as soNumber, " &
                "       ifnull((select group_concat(distinct B.customername) " &
                "               From picklistl A " &
                "               LEFT JOIN customer B ON A.bpcode = B.`code` " &
                "               Where A.parentID=p.id),'') as customer, " &
                "       ifnull(p.`remarks`,'') as remarks From picklisth p " &
                "Where isActive = 1 " & sSearch &
                "Order by p.dtAdded desc "

        ' The query runs against the session's database and the resulting table is bound straight
        ' to the grid.
        dtSQL = bP.GetSQLQuery(sqlDt, Session("dbName"))
        gvList.DataSource = dtSQL
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cell 1 of the selected row holds the picklist ID, which PicklistForm receives through
        ' the session key ID.
        Dim docNo As String = gvList.SelectedRow.Cells(1).Text
        Session("ID") = docNo
        Response.Redirect("PicklistForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' An empty ID sends the detail form in with no existing picklist.
        Session("ID") = ""
        Response.Redirect("PicklistForm.aspx")
    End Sub
    ''' <summary>
    ''' Paging reruns PopulateList, which reads the search box again, so the current filter holds
    ''' across pages.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
    ''' <summary>
    ''' Search reruns the same query with the box's current text and keeps the grid's current page
    ''' index.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
