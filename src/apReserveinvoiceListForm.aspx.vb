' Lists A/P reserve invoices for the session's branch in a paged, searchable grid and passes the
' chosen transaction number to the detail page through session state. Init fills the master page
' labels and sends users with no session user code to the login page. Load clears the transaction
' keys and binds the grid only on the first request. Search, paging and row selection keep the
' page index, search text and transaction number in session so the list can be restored after a
' visit to the detail page.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class APReserveinvoiceListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Numeric text is formatted with the session quantity format, and anything else, such as a
    ''' blank string, gives an empty result.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim strResult As String = ""

        If IsNumeric(iValue) Then
            strResult = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        DisplayQty = strResult
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim strResult As String = ""

        If IsNumeric(iValue) Then
            strResult = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        DisplayPrice = strResult
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim strResult As String = ""

        If IsNumeric(iValue) Then
            strResult = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        DisplayPercent = strResult
    End Function

    Private Sub APReserveinvoiceListForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("AP Reserve Invoice List")
    End Sub
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A one-argument Response.Redirect ends the response, so the label lookups below run only
        ' for a signed-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These keys are cleared on every load, and the row and button handlers set them again
        ' because postback events run after Load.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub
    Public Sub PopulateList()

        Dim object1 As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim strfilter As String = ""

        ' Reading the index from session brings back the page the user was on, and the search
        ' handler resets it to 0.
        gvList.PageIndex = Session("pagesession")

        ' A search code saved on row selection is restored once and then cleared.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are doubled before escaping so that they match literally in LIKE. For
            ' example, a\b becomes a\\b, then a\\\\b after escaping, which MySQL reads as a\\b and
            ' LIKE matches as a\b.
            strfilter = "    (p.transNo like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'       or       c.vendorname like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'       or       p.vendorrefno like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'      ) "
        End If

        ' With no search text, only Open and Paid rows are returned. With search text, Closed and
        ' Draft rows are added, and the trailing "and filter" clause limits every row to the
        ' search match.
        strSQL = "select p.transno," & _
                "        date_format(p.transdate,'%m/%d/%Y') as transdate," & _
                "        ifnull(C.vendorName,'') as vendorName," & _
                "        format(P.totalPaymentDue,2) as totalPaymentDue," & _
                "        format(P.amountPaid,2) as amountPaid," & _
                "        format(P.amountBalance,2) as amountBalance," & _
                "        p.`status` " & _
                "From apinvoiceh p " & _
                "Left Join vendor C on p.vendorcode = C.code " & _
                "Where p.brcode='" & Session("brcode") & "'" & _
                "   and (p.`status` = 'Open' or p.`status` = 'Paid' " & _
                                       IIf(Trim(txtSearch.Text) = "", ") ", " or ((p.`status`= 'Closed' or p.`status` = 'Paid' or p.`status`= 'Draft') and " & strfilter & ")  )") & _
                                       IIf(Trim(txtSearch.Text) = "", "", " and " & strfilter & " ") & _
                "   and p.`invType` = 'A/P Reserve Invoice'" & _
                "Order by p.TransNo "
        dt = object1.GetSQLQuery(strSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

        'mouseover for gridview color change
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cell 1 is read as the transaction number, so this depends on the grid's column order.
        Dim p As String = gvList.SelectedRow.Cells(1).Text

        Session("transNo") = p
        Session("Searchcode") = txtSearch.Text
        Response.Redirect("apReserveinvoiceForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' Clearing the number stops a previous selection from carrying over to the new record.
        Session("transNo") = ""
        Response.Redirect("apReserveinvoiceForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' The index is saved because PopulateList reads the page from session, not from the grid.
        Session("pagesession") = e.NewPageIndex
        PopulateList()
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search goes back to the first page, since the old index may be past the end of the
        ' smaller result set.
        Session("pagesession") = 0
        PopulateList()
    End Sub
End Class
