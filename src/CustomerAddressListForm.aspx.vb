Imports System.Web.UI.WebControls
''' <summary>
''' Shows the addresses of the customer kept in Session("code") in the grid gvList, filtered by the
''' address type picked in cboAdresType and by optional search text. At Init, the page sends the
''' user to the login page or the customer list when the session lacks a user or a customer, then
''' fills the master page labels. Load, search and paging each call PopulateList again, so the grid
''' always comes from a fresh query. Picking a row or pressing New puts an address value in Session
''' and redirects to CustomerAddressForm.aspx.
''' </summary>
Public Class CustomerAddressListForm
    Inherits System.Web.UI.Page

    Private Sub CustomerAddressListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Runs at Init, so the session checks and redirects happen before Load queries the
        ' database.
        InitiatePageDisplay("Customer List")
    End Sub
    Public Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect with one argument ends the request, so later lines run only when both
        ' session values are set.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        If Session("code") = Nothing Then
            Response.Redirect("~/CustomerListForm.aspx")
        End If

        Dim mLbl As Label = New Label
        ' The new Label is replaced at once; if FindControl finds no such control it returns
        ' Nothing, and setting Text would throw.
        mLbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        mLbl.Text = CStr(Session("usernm"))

        mLbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        mLbl.Text = CStr(Session("brnme"))

        mLbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        mLbl.Text = CStr(Session("departmentName"))

        mLbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        mLbl.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This runs on every request, postbacks included, so the type is reset from
        ' Session("AdresType") before the grid is filled.
        cboAdresType.SelectedValue = CStr(Session("AdresType"))
        PopulateList()
    End Sub
    Public Sub PopulateList()
        Dim _base As New BasePage
        Dim _dtTable As New DataTable
        Dim _sql As String = ""
        Dim _criteria As String = ""

        ' Single quotes in the search text are doubled, so O'Neil becomes O''Neil; the % wildcards
        ' on both sides match the text anywhere in the address.
        If Trim(txtSearch.Text) <> "" Then
            _criteria = " and address like '%" & Replace(Replace(Trim(txtSearch.Text), "\", "\\\\"), "'", "''") & "%'"
        End If

        ' ifnull turns null columns into empty strings, so every grid cell gets text.
        _sql = " select ifnull(Address,'') Address,ifnull(Street,'') Street,ifnull(Block,'') Block,ifnull(ZipCode,'') ZipCode,   ifnull(City,'') City ,ifnull(Country,'') Country,ifnull(State,'') State,ifnull(AdresType,'') AdresType from customeraddress where cardcode = '" & Replace(Replace(CStr(Session("code")), "\", "\\"), "'", "''") & "' and adrestype ='" & Replace(Replace(cboAdresType.SelectedValue, "\", "\\"), "'", "''") & "'" & _criteria

        _dtTable = _base.GetSQLQuery(_sql, CStr(Session("dbName")))
        gvList.DataSource = _dtTable
        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound

        ' Only data rows get the hover colour; header and footer rows are skipped.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Cells(1) is the second column of the selected row.
        Dim address As String = gvList.SelectedRow.Cells(1).Text
        Session("address") = address
        Response.Redirect("CustomerAddressForm.aspx")
    End Sub

    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNew.Click
        Session("AddressType") = cboAdresType.SelectedValue
        ' An empty address marks a new entry for the next page.
        Session("address") = ""
        Response.Redirect("CustomerAddressForm.aspx")
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("CustomerForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' After the page index is set, the grid is rebound from a new query.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
