''' <summary>
''' Lists exchange records for the signed-in user's branch in a paged grid and hands the chosen
''' transaction number to ExchangeForm.aspx through session. Init checks for a logged-in user, then
''' fills the master page's labels and menu links. Load clears Session("transNo") and
''' Session("transType") on every request and binds the grid only on the first load. Selecting a row
''' stores that row's number in Session("transNo"); the new button leaves it empty before the same
''' redirect.
''' </summary>
Public Class ExchangeListForm
  Inherits System.Web.UI.Page
  ''' <summary>
  ''' Non-numeric text gives an empty string; numeric text is converted with CDbl and formatted with
  ''' the pattern held in Session("Q_FormatQty").
  ''' </summary>
  Public Function DisplayQty(ByVal iValue As String) As String
    Dim stemp As String = ""
    If IsNumeric(iValue) Then
      stemp = String.Format(Session("Q_FormatQty"), CDbl(iValue))
    End If
    Return stemp
  End Function
  Public Function DisplayPrice(ByVal iValue As Double) As String
    Dim stemp As String = ""
    If IsNumeric(iValue) Then
      stemp = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
    End If
    Return stemp
  End Function
  Public Function DisplayPercent(ByVal iValue As Double) As String
    Dim stemp As String = ""
    If IsNumeric(iValue) Then
      stemp = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
    End If
    Return stemp
  End Function
  Private Sub ExchangeListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
    InitiatePageDisplay("Exchange List")
  End Sub
  Public Sub InitiatePageDisplay(ByVal mTitle As String)
    ' Response.Redirect with one argument ends the response, so the label code below runs only
    ' when a user code is in session.
    If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

    Dim lbl As New Label
    lbl = Page.Master.FindControl("lblName")
    lbl.Text = Session("usernm")
    lbl = Page.Master.FindControl("lblBranch")
    lbl.Text = Session("brnme")
    lbl = Page.Master.FindControl("lblDepartment")
    lbl.Text = Session("departmentName")
    lbl = Page.Master.FindControl("lblModule")
    lbl.Text = mTitle
    Dim mnuLink As New LinkButton
    ' An empty title shows the change-password and logout links and hides the main-menu link; any
    ' other title, such as "Exchange List" here, does the reverse.
    If mTitle = "" Then
      mnuLink = Page.Master.FindControl("MainMenuLink")
      mnuLink.Visible = False
      mnuLink = Page.Master.FindControl("ChangePasswordLink")
      mnuLink.Visible = True
      mnuLink = Page.Master.FindControl("LogoutLink")
      mnuLink.Visible = True
    Else
      mnuLink = Page.Master.FindControl("MainMenuLink")
      mnuLink.Visible = True
      mnuLink = Page.Master.FindControl("ChangePasswordLink")
      mnuLink.Visible = False
      mnuLink = Page.Master.FindControl("LogoutLink")
      mnuLink.Visible = False
    End If
  End Sub
  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' These are cleared on postbacks too; row selection and the new button set transNo after Load,
    ' just before they redirect.
    Session("transNo") = ""
    Session("transType") = ""
    If Not Page.IsPostBack Then
      PopulateList()
    End If
  End Sub
  Sub PopulateList()
    Dim mdt As New DataTable
    Dim mBase As New BasePage
    Dim SQLstring As String = ""
    ' Appending "" turns a missing branch code into an empty string, and escaping it keeps the
    ' quoted SQL literal intact.
    Dim mBrCode As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(CStr(Session("brcode")) & "")
    SQLstring = "select transno," &
      "        transDate," &
      "        hitemcd," &
      "        rcustname " &
      "From exch " &
      "Where brcode='" & mBrCode & "'" &
      "Order by TransNo "
    mdt = mBase.GetSQLQuery(SQLstring, Session("dbName"))
    gvList.DataSource = mdt
    gvList.DataBind()
  End Sub
  Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
    If e.Row.RowType = DataControlRowType.DataRow Then
      ' Only data rows get the hover colour, so header and pager rows are unaffected.
      e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
      e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
    End If
  End Sub
  Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
    ' The second cell's rendered text becomes transNo, so reordering the grid's columns changes
    ' what gets passed on.
    Dim mSelectedDocumentNo As String = gvList.SelectedRow.Cells(1).Text
    Session("transNo") = mSelectedDocumentNo
    Response.Redirect("ExchangeForm.aspx")
  End Sub
  Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
    Session("transNo") = ""
    Response.Redirect("ExchangeForm.aspx")
  End Sub
  Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
    ' The data source is not kept across postbacks, so the new page index is set and the query is
    ' run again before binding.
    gvList.PageIndex = e.NewPageIndex
    PopulateList()
  End Sub
End Class
