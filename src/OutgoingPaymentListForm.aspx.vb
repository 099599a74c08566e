' The page shows up to 100 outgoing payments for the session's branch in a grid, newest first,
' optionally filtered by search text. Init sends users without a session user code to the login
' page and fills the master page labels. Load clears the session transaction keys and binds the
' grid only on the first request. Selecting a row or clicking the new button passes a transaction
' number, or an empty one, to the payment form through Session("transNo").
Imports System.Web.UI.WebControls
Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Public Class OutgoingPaymentListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Non-numeric input yields an empty string. Otherwise the value is formatted with the pattern
    ''' stored in Session("Q_FormatQty"), as the price and percent helpers below do with their own
    ''' session patterns.
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function
    Public Function DisplayPrice(iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function
    Public Function DisplayPercent(iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function

    Private Sub outgoingPaymentListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Outgoing Payment List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect with only a URL ends the response, so the label code below does not
        ' run for a user who has not signed in.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mLabel As Label = New Label()
        mLabel = CType(Page.Master.FindControl("lblName"), Label)
        mLabel.Text = Session("usernm")

        mLabel = CType(Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = Session("brnme")

        mLabel = CType(Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This runs on every request, including postbacks, before the click and selection
        ' handlers, which set their own value afterwards.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub

    ''' <summary>
    ''' Nothing and DBNull become an empty string. Other values are escaped with MySqlHelper before
    ''' being put into the SQL text.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(CStr(value))
    End Function

    Public Sub PopulateList()
        Dim _HtmlTable As New BasePage
        Dim dt As New DataTable
        Dim mQuery As String = ""
        Dim mWhere As String = ""
        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are doubled before escaping because LIKE treats a backslash as its own
            ' escape character, so a typed backslash matches itself. % and _ are not escaped and
            ' act as wildcards. The same text is matched against the transaction number, vendor
            ' code and vendor name.
            mWhere = "    (p.transNo like '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
                    "       or       p.vendorcode like '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
                    "       or       c.vendorname like '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" &
                    "      ) "
        End If
        ' The left join keeps payments with no matching vendor and shows their vendor name as
        ' empty. The date is returned as mm/dd/yyyy text, and with Limit 100 the grid pages only
        ' through those rows.
        mQuery = "select p.transno, " & _
                       "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
                       "       ifnull(C.vendorName,'') as vendorName, " & _
                       "       P.amntPaid as totalPaymentDue " & _
                       "From outgoingpaymenth p " & _
                       "Left Join vendor C on p.vendorcode = C.code " & _
                       "Where p.brcode='" & EscapeSql(Session("brcode")) & "'" & _
                           IIf(Trim(txtSearch.Text) = "", "", " and " & mWhere & " ") &
                       "Order by p.transDate desc, p.TransNo desc " & _
                       "Limit 100 "

        dt = _HtmlTable.GetSQLQuery(mQuery, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound

        If (e.Row.RowType = DataControlRowType.DataRow) Then

            ' Only data rows get the hover colouring. Header and footer rows keep their style.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If

    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

        ' The transaction number is read from the cell at index 1, so the grid's column order must
        ' keep it there.
        Dim mTransNo As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = mTransNo
        Response.Redirect("outgoingPaymentForm.aspx")

    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Response.Redirect("outgoingPaymentForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The grid data is not kept across postbacks, so the query is run again with the current
        ' search text after the page index changes.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()

    End Sub
End Class
