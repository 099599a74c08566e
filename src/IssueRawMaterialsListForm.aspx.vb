' Two list pages show the transaction headers for the logged-in user's branch, one for receipts
' from production and one for issues of raw materials. Each page passes a chosen transaction to
' its entry form. On Init a page sends visitors without a user code to the login page and fills
' the master page's header labels. On the first load PopulateList queries the header table and
' binds it to gvList, and paging queries it again. Every load clears Session transNo and
' transType, so only a row selection or the new button sets transNo, just before the redirect.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Public Class ReceiptFromProductionListForm
    Inherits System.Web.UI.Page

    Protected WithEvents gvList As GridView
    Protected WithEvents btnNewBranch As Button

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise the value goes into the session's
    ''' quantity pattern, so if Q_FormatQty were "{0:N2}" in an en-US culture, "1234.5" would become
    ''' "1,234.50".
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' Fills the {0} placeholder of the session's Q_FormatPrice pattern with the value.
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' Same as DisplayPrice but uses the Q_FormatPercent pattern.
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' Runs before Load, so the login check and header labels are in place before any list is
    ''' queried.
    ''' </summary>
    Private Sub ReceiptFromProductionListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Put user code to initialize the page here
        InitiatePageDisplay("Receipt from Production List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a user code the visitor is sent to login; Redirect ends the response here, so
        ' the label code below runs only for signed-in sessions.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim myLabel As Label
        myLabel = New Label()
        ' Each label is found on the master page by ID and filled from session values; the Label
        ' created just above is replaced at once.
        myLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        myLabel.Text = Session("usernm")
        myLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        myLabel.Text = Session("brnme")
        myLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        myLabel.Text = Session("departmentName")
        myLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        myLabel.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Cleared on every request, postbacks included, so a transaction number left from an
        ' earlier visit cannot carry into the entry form.
        Session("transNo") = ""
        Session("transType") = ""
        ' The grid relies on view state to keep its rows across postbacks, so the query runs only
        ' here and on a page change.
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub
    Sub PopulateList()
        Dim myDB As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""
        ' Lists the branch's non-blank transaction numbers, with the date as an mm/dd/yyyy string.
        ' The left join keeps headers that have no matching item, and ifnull turns the missing
        ' product or name into an empty string. The branch code is escaped before it is placed
        ' inside quotes.
        mSQL = "select p.transno, " &
                "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
                "       ifnull(p.productNo,'') as productNo, " &
                "       ifnull(i.itmnme,'') as itmnme " &
                "From receiptfromProductionh p " &
                "Left Join Item i on p.productNo = i.itmcode " &
                "Where p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" &
                "   and p.transno <> '' " &
                "Order by p.TransNo "
        ' The query runs against the database named in the session, and the returned table becomes
        ' the grid's data source.
        dt = myDB.GetSQLQuery(mSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get the hover highlight; header, footer and pager rows keep their own
        ' styling.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim NewTransno As String
        ' Reads the first cell's text, so the grid's first column must be the transaction number.
        NewTransno = gvList.SelectedRow.Cells(0).Text

        Session("transNo") = NewTransno
        Response.Redirect("ReceiptFGForm.aspx")

    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' Clears transNo before the redirect, so the form receives no selected transaction.
        Session("transNo") = ""
        Response.Redirect("ReceiptFGForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new index must be set before rebinding so the bind shows that page; the rebind is
        ' needed because Page_Load fills the grid only on the first request.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class

''' <summary>
''' Follows the same flow as the receipt list above, but reads issuerawmaterialsh and sends
''' selections to issuerawmaterialsForm.aspx.
''' </summary>
Public Class IssueRawMaterialsListForm
    Inherits System.Web.UI.Page
    Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function
    Private Sub IssueRawMaterialsListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Put user code to initialize the page here
        InitiatePageDisplay("Issue for Production List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim myLabel As Label
        myLabel = New Label()
        myLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        myLabel.Text = Session("usernm")
        myLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        myLabel.Text = Session("brnme")
        myLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        myLabel.Text = Session("departmentName")
        myLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        myLabel.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub
    Sub PopulateList()
        Dim myDB As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""
        ' The same query as the receipt list, with the issue header table in place of the receipt
        ' header.
        mSQL = "select p.transno, " &
                "       date_format(p.transdate,'%m/%d/%Y') as transdate, " &
                "       ifnull(p.productNo,'') as productNo, " &
                "       ifnull(i.itmnme,'') as itmnme " &
                "From issuerawmaterialsh p " &
                "Left Join Item i on p.productNo = i.itmcode " &
                "Where p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" &
                "   and p.transno <> '' " &
                "Order by p.TransNo "
        dt = myDB.GetSQLQuery(mSQL, Session("dbName"))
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
        Dim NewTransno As String
        NewTransno = gvList.SelectedRow.Cells(0).Text

        Session("transNo") = NewTransno
        ' The child and parent PO session values are cleared along with the selection, so none
        ' left from an earlier visit reach the form.
        Session("childPO") = ""
        Session("parentPO") = ""
        Response.Redirect("issuerawmaterialsForm.aspx")

    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' A new issue starts with no transaction number and cleared PO values.
        Session("transNo") = ""
        Session("childPO") = ""
        Session("parentPO") = ""
        Response.Redirect("issuerawmaterialsForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Sets the new index and then requeries, as the grid is otherwise filled only on the first
        ' request.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class
