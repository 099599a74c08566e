' Lists uncancelled deposited cheques for the signed-in user's branch, filtered by deposit date
' range, customer and cheque number, and passes a chosen row to a cancellation page through the
' session. At init, users without a usercd session value are redirected and the master page labels
' are filled. On first load the date boxes default to today, the customer list is filled and the
' grid is bound. Filter clicks and page changes rebuild the query from the current control values
' and rebind. Selecting a row copies its cell texts into session keys and redirects.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ChequeCancellationForm
    Inherits System.Web.UI.Page

    Private Sub ChequeCancellationForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Cheque Cancellation List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response, so the label code below runs only for a signed-in
        ' session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim objLabel As New Label

        ' The master page must hold labels with these IDs; if one is missing, FindControl returns
        ' Nothing and the Text assignment throws.
        objLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        objLabel.Text = Session("usernm")

        objLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        objLabel.Text = Session("brnme")

        objLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        objLabel.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Both boxes hold today, so the first listing covers only the current day.
            txtFrom.Text = VB.Format(VB.Now, "MM/dd/yyyy")
            txtTo.Text = VB.Format(VB.Now, "MM/dd/yyyy")
            PopulateCustomer()
            PopulateList()
            ' Cleared so no earlier transaction number stays in the session.
            Session("transNo") = ""
        End If
    End Sub

    Public Sub PopulateCustomer()
        Dim objBSDBDao As New BasePage
        Dim moDataTable As New DataTable
        Dim strQuery As String = ""

        ' The union adds a blank entry, and because an empty name sorts first it becomes the
        ' default selection. PopulateList reads its blank code as "all customers".
        strQuery = "(select '' as customerCode, '' as customerName) Union " &
                    "(select code as customerCode, customerName from Customer " &
                    "where isActive=1) Order by customerName "

        moDataTable = objBSDBDao.GetSQLQuery(strQuery, Session("dbName"))

        cboCustomer.Items.Clear()

        For Each row In moDataTable.Rows
            cboCustomer.Items.Add(New ListItem(row("customerName"), row("customerCode")))
        Next
    End Sub

    Public Sub PopulateList()
        Dim objBSDBDao As New BasePage
        Dim moDataTable As New DataTable
        Dim strQuery As String = ""
        Dim strWHERE As String = ""

        ' The date filter applies only when both boxes parse. The upper bound gets 23:59:59 so the
        ' end day is fully included: equal From and To give the range from midnight to 23:59:59 of
        ' that day.
        If IsDate(txtFrom.Text) And IsDate(txtTo.Text) Then
            strWHERE = strWHERE & " and h.depositDate between '" & Format(CDate(txtFrom.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtTo.Text), "yyyy-MM-dd") & " 23:59:59' "
        End If
        If Trim(cboCustomer.SelectedItem.Value) <> "" Then
            strWHERE = strWHERE & " and h.customerCode = '" & MySqlHelper.EscapeString(cboCustomer.SelectedItem.Value) & "'"
        End If
        If Trim(txtChequeNo.Text) <> "" Then
            strWHERE = strWHERE & " and chequeNo = '" & MySqlHelper.EscapeString(Trim(txtChequeNo.Text)) & "'"
        End If

        ' The query shows only lines whose stat is null or 0, in the session branch. The WHERE
        ' clause on h.brcode drops lines with no matching header, even though the join is a left
        ' join. The amount comes back as text with two decimals.
        strQuery = "select date_format(h.depositDate,'%m/%d/%Y') as depositDate ," &
                   "        date_format(l.duedate,'%m/%d/%Y') as dtCheck ," &
                   "        ifnull(l.customer,'') as customer," &
                   "        ifnull(l.bank,'') as bankname," &
                   "        ifnull(l.branch,'') as branch," &
                   "        ifnull(l.accountNo,'') as accountNo," &
                   "        ifnull(l.chequeNo,'') as chequeNo," &
                   "        format(l.amount,2) as payamnt " &
                   "From depositl l Left Join deposith h on l.transNo = h.transNo " &
                   "Where h.brcode='" & Session("brcode") & "' and ifnull(l.stat,0)=0 " &
                    strWHERE &
                   "Order by l.duedate, l.bank, l.accountNo "

        moDataTable = objBSDBDao.GetSQLQuery(strQuery, Session("dbName"))
        gvList.DataSource = moDataTable
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Header and footer rows get no hover colouring.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gvList.SelectedIndexChanged
        ' Cells are read by position, so the grid's column order must match these indexes. Cell
        ' Text is rendered text, so an empty value can arrive as &nbsp;.
        Dim mDepositDate As String = gvList.SelectedRow.Cells(0).Text
        Dim mTransNo As String = gvList.SelectedRow.Cells(1).Text
        Dim mCustomer As String = gvList.SelectedRow.Cells(2).Text
        Dim mBank As String = gvList.SelectedRow.Cells(3).Text
        Dim mBranch As String = gvList.SelectedRow.Cells(4).Text
        Dim mAccountNo As String = gvList.SelectedRow.Cells(5).Text
        Dim mChequeNo As String = gvList.SelectedRow.Cells(6).Text
        Dim mAmount As String = gvList.SelectedRow.Cells(7).Text

        Session("transNo") = ""
        Session("dtDeposit") = mDepositDate
        Session("dtCheck") = mTransNo
        Session("customer") = mCustomer
        Session("bank") = mBank
        Session("branch") = mBranch
        Session("accountNo") = mAccountNo
        Session("chequeNo") = mChequeNo
        Session("amount") = mAmount

        ' No query string is sent; the row's values travel only through the session keys set
        ' above.
        Response.Redirect("ChequeCancellForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The grid's data is not kept between requests, so changing the page requeries with the
        ' current filters.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnFilter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFilter.Click
        PopulateList()
    End Sub
End Class
