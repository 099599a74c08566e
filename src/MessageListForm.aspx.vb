' Shows the signed-in user's alert notifications in a searchable, pageable grid, and lets a row
' link open a related document in a new browser window. Init checks the login and fills the
' master-page labels. PopulateList runs on every load, search click and page change.
' RedirectToDocument reads an "id;module" argument from the clicked LinkButton, stores the id in
' session, and registers a window.open script chosen by the module name.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports BeldeTix.BasePage

Public Class MessageListForm
    Inherits System.Web.UI.Page

    Private Sub MessageListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Message List")
    End Sub

    Public Sub InitiatePageDisplay(mTitle As String)

        ' The redirect ends the response, so the label code below runs only for a logged-in user.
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

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim mBP As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim mSearch As String = ""

        ' Text made only of spaces passes this test but trims to empty, giving LIKE '%%' in every
        ' branch. Otherwise, the same escaped term is matched as a substring against subject,
        ' sender name, sender code, transaction number and user text, joined with OR. Backslashes
        ' are doubled for LIKE as well as escaped.
        If txtSearch.Text <> "" Then
            mSearch = "AND (a.subject LIKE '%" + MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) + "%' " +
                      "     OR b.usernm LIKE '%" + MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) + "%' " +
                      "     OR b.usercd LIKE '%" + MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) + "%' " +
                      "     OR a.transNo LIKE '%" + MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) + "%' " +
                      "     OR a.UserText LIKE '%" + MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) + "%' " +
                      ") "
        End If

        ' The left joins keep notifications that have no matching sender or status row; fromUsercd
        ' is then NULL. Rows addressed to the session user are kept when they have no workflow
        ' code (NULL or 0), or when their appstatus row has status 'P'. Quotes are stripped from
        ' the user code before escaping, and the newest codes come first.
        strSQL = "SELECT" &
                 " a.code, " & _
                 "        a.subject as subject, " &
                 "       a.dtAdded, " & _
                 "       B.usernm AS fromUsercd, " & _
                 "       ifnull(a.transNo,'') as transNo, " & _
                 "       a.isOpened, " & _
                 "       a.UserText " & _
                 "FROM alertnotification a " & _
                 "Left Join appstatus s on a.wddcode = s.wddcode " & _
                 "LEFT JOIN users B ON A.fromUsercd = B.usercd " & _
                 "Where a.toUsercd = '" + MySqlHelper.EscapeString(Replace(Session("usercd"), "'", "")) + "' " & _
                 "   and (ifnull(a.wddcode,0) = 0 or (ifnull(a.wddcode,0) <> 0 and s.`status` = 'P') ) " + _
                 mSearch +
                 "Order by a.Code desc "
        dt = mBP.GetSQLQuery(strSQL, Session("dbName"))

        Me.gvList.DataSource = dt
        Me.gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Row hover colours are applied only to data rows.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = _
              "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = _
              "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The second rendered column's text is stored under currencyCode, and CurrencyForm is
        ' opened.
        Dim mCode As String = gvList.SelectedRow.Cells(1).Text
        Session("currencyCode") = mCode
        Response.Redirect("CurrencyForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' An empty currencyCode is stored in place of a selected value.
        Session("currencyCode") = ""
        Response.Redirect("CurrencyForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Set the page before rebinding so the requested page is shown.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub

    Sub RedirectToDocument(sender As Object, e As EventArgs)
        Dim dt As New DataTable
        Dim BP As New BasePage
        Dim strSQL As String = ""
        Dim mCallId As String = ""
        Dim mModuleName As String = ""
        ' The argument is split on ";" into id and module name. A sender that is not a LinkButton,
        ' or an argument without ";", makes this line or the next throw.
        Dim mArgs() As String = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")
        mCallId = mArgs(0)
        mModuleName = mArgs(1)
        ' The same id is stored under both transNo and callID.
        Session("transNo") = mCallId
        Session("callID") = mCallId

        ' Only these four module names open a window. Any other name leaves just the session
        ' values set. Every branch uses the key "Popup", so at most one script is registered.
        If mModuleName = "SO Tagging" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../../QPortal/Sales/SalesOrderTaggingListForm.aspx','_blank')", True)
        ElseIf mModuleName = "Service Call" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../../QPortal/Service/ServiceCallForm.aspx','_blank')", True)
        ElseIf mModuleName = "AR Reserve Invoice" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../../QPortal/Sales/ARReserveInvoiceForm.aspx','_blank')", True)
        ElseIf mModuleName = "AR Invoice" Then
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../../QPortal/Sales/ARInvoiceForm.aspx','_blank')", True)
        End If

    End Sub
End Class
