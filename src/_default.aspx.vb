Imports System.Data
Imports System.Web.UI.WebControls
Imports VBDBHelper
Imports MySql.Data.MySqlClient
Imports QCore
Imports Newtonsoft.Json

''' <summary>
''' The home page uses the user's department to choose which panels show, and lists equipment with a
''' PM date in the coming week in a sortable grid.
''' </summary>
Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' An empty title leaves the module label blank on this page.
    ''' </summary>
    Private Sub _default_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim sql As String = ""

        ' If(..., "") turns a missing session value into an empty string, and the query then
        ' matches no user.
        sql = "SELECT departmentCode 
                     FROM users
                     WHERE usercd = '" & MySqlHelper.EscapeString(If(CStr(Session("usercd")), "")) & "'"
        dt = obj.GetSQLQuery(sql, Session("dbName"))

        ' With no matching row, all panels stay visible. Department "SERV" sees gvlist and DuePM
        ' but not graphSoPo. Every other department sees only graphSoPo of the three.
        If dt.Rows.Count > 0 Then
            If dt.Rows(0)("departmentCode") <> "SERV" Then
                gvlist.Visible = False
                DuePM.Visible = False
            Else
                graphSoPo.Visible = False
            End If
        End If

        ' The grid is rebound on every request, postbacks included, with no sort expression.
        PopulateList()
    End Sub

    ''' <summary>
    ''' Returns the menu rows for one parent. The Integer is written as digits inside a quoted
    ''' literal, which MySQL compares with ParentMenuId.
    ''' </summary>
    Private Function GetData(parentMenuId As Integer) As DataTable
        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim sqlstr As String = ""

        sqlstr = "Select `MenuId`, `Title`, `Description`, `Url` FROM `Menu` WHERE ParentMenuId = '" & parentMenuId & "'"
        dt = obj.GetSQLQuery(sqlstr, Session("dbName"))

        Return dt
    End Function

    ''' <summary>
    ''' This does the same session check and master labels as ChangePasswordForm, plus the
    ''' department label.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Public Sub PopulateList(Optional sortExpression As String = Nothing)
        Dim obj As New BasePage
        Dim dt As New DataTable

        Dim sql As String = ""
        Dim sqlStr As String = ""

        ' A row matches when any of its four PM dates falls from today up to, but not including,
        ' now plus 7 days. For example, a date six days ahead is listed and one eight days ahead
        ' is not. NULL dates never satisfy a comparison, and IFNULL shows 'N/A' for missing
        ' values.
        sql = "SELECT insID AS id,
                            IFNULL(custmrName, 'N/A') AS customerName,
                     	    IFNULL(itemName, 'N/A') AS itemName,
                            IFNULL(manufSN, 'N/A') AS manufacturerSN,
                            IFNULL(internalSN, 'N/A') AS internalSN,
                            IFNULL(cntctPhone, 'N/A') AS ContactNumber,
                            IFNULL(instLction, 'N/A') AS Address,
                            IFNULL(DATE_FORMAT(dtFirstPM, '%M %d, %Y'), 'N/A') AS firstPM,
                            IFNULL(DATE_FORMAT(dtSecondPM, '%M %d, %Y'), 'N/A') AS secondPM,
                            IFNULL(DATE_FORMAT(dtThirdPM, '%M %d, %Y'), 'N/A') AS thirdPM,
                            IFNULL(DATE_FORMAT(dtFourthPM, '%M %d, %Y'), 'N/A') AS fourthPM
                     FROM equipmentcard
                     WHERE (DATE_FORMAT(dtFirstPM, '%Y-%m-%d') >= CURDATE()
                     	    AND DATE_FORMAT(dtFirstPM, '%Y-%m-%d') < NOW() + INTERVAL 7 DAY)
                     OR (DATE_FORMAT(dtSecondPM, '%Y-%m-%d') >= CURDATE()
                         AND DATE_FORMAT(dtSecondPM, '%Y-%m-%d') < NOW() + INTERVAL 7 DAY)
                     OR (DATE_FORMAT(dtThirdPM, '%Y-%m-%d') >= CURDATE()
                     	AND DATE_FORMAT(dtThirdPM, '%Y-%m-%d') < NOW() + INTERVAL 7 DAY)
                     OR (DATE_FORMAT(dtFourthPM, '%Y-%m-%d') >= CURDATE()
                     	AND DATE_FORMAT(dtFourthPM, '%Y-%m-%d') < NOW() + INTERVAL 7 DAY) "


        dt = obj.GetSQLQuery(sql, Session("dbName"))

        ' Each sort request flips the stored direction before using it. Since the default is
        ' "ASC", the first click on any column sorts DESC and the next sorts ASC. The direction is
        ' shared across all columns.
        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            SortDirection = If(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & SortDirection
            gvlist.DataSource = dv
        Else
            gvlist.DataSource = dt
        End If
        gvlist.DataBind()
    End Sub

    ''' <summary>
    ''' The direction is kept in ViewState so it survives postbacks. It reads as "ASC" when nothing
    ''' has been stored yet.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return If(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    ''' <summary>
    ''' The clicked column's sort expression is used by the DataView as a column name, so it must
    ''' match an alias from the query, such as customerName.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        PopulateList(e.SortExpression)
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvlist.SelectedIndexChanged
        ' The first cell's text is carried across the redirect in Session("insID").
        Dim strInsID As String = gvlist.SelectedRow.Cells(0).Text
        Session("insID") = strInsID

        Response.Redirect("/QPortal/Service/EquipmentCardForm.aspx")
    End Sub
End Class
