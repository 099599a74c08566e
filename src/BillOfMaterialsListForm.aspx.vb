' Lists the session branch's active bill-of-materials records in a grid, optionally narrowed by
' search text matched anywhere in product number, name or type. On init the page sends users
' without a session user code to the login page and fills the master page's labels. The first
' load, a search click and a page change each rebuild the grid from a fresh query. Choosing a row
' or clicking the new button stores a product number in the session (empty for a new entry) and
' clears isEntry, then redirects to the detail form.
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine

Partial Class BillOfMaterialsListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric text gives an empty string; otherwise the value is formatted with the session's
    ''' quantity format string.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        DisplayQty = sValue
    End Function

    ''' <summary>
    ''' The parameter is already a Double, so the IsNumeric test passes for any value given and the
    ''' result is always the session price format applied.
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        DisplayPrice = sValue
    End Function

    ''' <summary>
    ''' As with price, any Double passed is formatted, here with the session's percent format.
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
        DisplayPercent = sValue
    End Function

    Private Sub BillOfMaterialsListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Bill of Materials List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the request here, so the label code below runs only when a user
        ' code is in the session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As New Label
        ' If the master page lacks a control with this ID, DirectCast yields Nothing and the Text
        ' assignment throws.
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")
        lblName = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")
        lblName = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")
        lblName = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Only the first request binds here; later binds come from the search and paging handlers.
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub

    Sub PopulateList()
        Dim mSQL As String, dt As New DataTable, cRoutine As New BasePage, sFilter As String

        mSQL = ""
        sFilter = ""
        ' Backslashes are doubled before escaping so a typed backslash stays literal through both
        ' string and LIKE escaping; the % on each side makes "ab" match any value containing "ab".
        If txtSearch.Text <> "" Then
            sFilter = "AND (b.productNo LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' 
                              OR b.bomName LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'
                              OR b.bomType LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%') "
        End If
        ' The filter starts with AND and ends with a space, so it slots between the branch
        ' condition and Order by; an empty filter leaves only the active-and-branch conditions.
        mSQL = "select b.productNo, " &
               "       b.bomName, " &
               "       b.bomType From bomproduct b " &
               "Left Join Item i on i.itmcode = b.productNo Where b.isactive = 1 " &
               "and b.brcode='" & Session("brcode") & "' " & sFilter & "Order by b.productNo "

        ' The query runs against the session's database name, and the returned table replaces the
        ' grid's data.
        dt = cRoutine.GetSQLQuery(mSQL, Session("dbName"))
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
        ' The key is read from the second cell. Cell text arrives HTML-encoded, so it is decoded
        ' before storing; "A&amp;B" becomes "A&B".
        Dim mCode As String = gvList.SelectedRow.Cells(1).Text

        Session("productNo") = HttpUtility.HtmlDecode(mCode)
        Session("isEntry") = ""
        Response.Redirect("BillofMaterialsForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("productNo") = ""
        Session("isEntry") = ""
        Response.Redirect("BillofMaterialsForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        ' PageIndex is set before rebinding so the requeried data opens on the chosen page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
