' Supports a purchase request page. Helpers turn quantities, prices and percentages into text
' using format strings held in session. On first load the department, currency and warehouse lists
' are filled before LoadData runs. Cancel discards unnumbered draft lines for the current branch
' and user, then returns to the list page.
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports System.Security.Cryptography
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports MySql.Data.MySqlClient

Partial Public Class PurchaseRequestForm
   Inherits System.Web.UI.Page

#Region "Declaration"

   'Button 
#End Region


   ''' <summary>
   ''' Non-numeric input gives an empty string; otherwise "12" with a session format such as
   ''' "{0:N2}" gives "12.00".
   ''' </summary>
   Public Function DisplayQty(ByVal iValue As String) As String
      Dim vRet As String = ""
      If IsNumeric(iValue) Then
         vRet = String.Format(Session("Q_FormatQty"), CDbl(iValue))
      End If
      Return vRet
   End Function

   ''' <summary>
   ''' Formats with the session price format string, returning an empty string if the numeric check
   ''' fails.
   ''' </summary>
   Public Function DisplayPrice(ByVal iValue As Double) As String
      Dim vRet As String = ""
      If IsNumeric(iValue) Then
         vRet = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
      End If
      Return vRet
   End Function

   Public Function DisplayPercent(ByVal iValue As Double) As String
      Dim vRet As String = ""
      If IsNumeric(iValue) Then
         vRet = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
      End If
      Return vRet
   End Function

   Private Sub PurchaseRequestForm_Init(sender As Object, e As EventArgs) Handles Me.Init
      ' Put user code to initialize the page here
      InitiatePageDisplay("Purchase Request Details")
   End Sub





   Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

      ' Set on every request, postbacks included, so the session holds "PR" while this page is
      ' processed.
      Session("transType") = "PR"

      ' Lists are filled only on the first request, and postbacks keep their items through view
      ' state. LoadData runs after the lists exist.
      If Not Page.IsPostBack Then
         PopulateDepartment()
         PopulateCurrency()
         PopulateWarehouse()
         LoadData()
      End If

      ' Focus moves to the serial number box only when a user code is entered and the box is
      ' enabled.
      If Trim(txtUserCode.Text) <> "" And txtItemSerialNo.Enabled Then txtItemSerialNo.Focus()


      ' Remarks containing "based" in any letter case, for example "Based on...", disable the user
      ' search link.
      If Not txtRemarks.Text.ToUpper.IndexOf("BASED") = -1 Then
         lnkSearchUser.Disabled = True
      End If
   End Sub

   Sub PopulateWarehouse()
      Dim vData As New DataTable
      Dim zData As New BasePage
      Dim vSeries As String = "", vSQL As String = ""

      ' Active warehouses whose names do not contain "variance", with the main warehouse listed
      ' first and the rest in code order.
      vSQL = "select warehouseCode, warehouseName from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
      vData = zData.GetSQLQuery(vSQL, Session("dbName"))

      cboWarehouse.Items.Clear()
      For Each r In vData.Rows
         cboWarehouse.Items.Add(New ListItem(r("warehouseName"), r("warehouseCode")))
      Next
   End Sub

   Sub PopulateCurrency()
      Dim vData As New DataTable
      Dim zData As New BasePage
      Dim vSeries As String = "", vSQL As String = "", vCurr As String = ""

      ' The default currency falls back to 'PHP' when null, and only the first row is read.
      vSQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
      vData = zData.GetSQLQuery(vSQL, Session("dbName"))

      For Each r In vData.Rows
         vCurr = r("currencyCode")
         Exit For
      Next

      vSQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
      vData = zData.GetSQLQuery(vSQL, Session("dbName"))

      cboCurrency.Items.Clear()
      cboCurrency.Items.Add(New ListItem("Select Currency", ""))
      For Each r In vData.Rows
         cboCurrency.Items.Add(New ListItem(r("currencyCode"), r("currencyCode")))
      Next

      ' The default is selected only if it is an active currency; otherwise the placeholder stays
      ' selected.
      If Not IsNothing(cboCurrency.Items.FindByValue(vCurr)) Then cboCurrency.SelectedValue = vCurr
   End Sub

   Sub PopulateDepartment()
      Dim vData As New DataTable
      Dim zData As New BasePage
      Dim vSeries As String = "", vSQL As String = ""

      vSQL = "select departmentCode, departmentName  from department where isactive=1 Order by departmentName "
      vData = zData.GetSQLQuery(vSQL, Session("dbName"))

      cboDepartment.Items.Clear()
      cboDepartment.Items.Add(New ListItem("", ""))
      For Each r In vData.Rows
         cboDepartment.Items.Add(New ListItem(r("departmentName"), r("departmentCode")))
      Next
   End Sub

   Protected Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
      Dim vSQL As String = ""
      Dim xSave As New BasePage

      ' Only lines with an empty transaction number for this branch and user are deleted.
      ' Appending "" turns a null session value into an empty string before escaping.
      vSQL = "Delete from purchaseRequestl Where transNo=''        and brCode = '" & MySqlHelper.EscapeString(Session("brcode") & "") & "'" _
           & "       and usercd = '" & MySqlHelper.EscapeString(Session("usercd") & "") & "'"
      xSave.RunSQL(vSQL, Session("dbName"))
      Response.Redirect("purchaseRequestListForm.aspx")
   End Sub

End Class
