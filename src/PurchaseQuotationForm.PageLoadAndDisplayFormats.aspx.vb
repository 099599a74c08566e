' Sets up the purchase quotation page and formats its numbers. On Init the page display is set up
' with its title. On every Load the session gets the finished-goods warehouse and the transaction
' type "PQ". On the first request only, the payment term, currency and warehouse lists are filled
' before LoadData runs. The vendor search link is hidden whenever the remarks contain "BASED". The
' Display functions format values with format strings held in session.
Imports VB = Microsoft.VisualBasic

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Text that is not numeric gives an empty string. Numeric text is converted to Double and
    ''' formatted with the session "Q_FormatQty" composite format; with "{0:N2}", "1234.5" becomes
    ''' "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim cTemp As String = ""
        If IsNumeric(iValue) Then
            cTemp = String.Format(session("Q_FormatQty"), CDbl(iValue))
        End If
        Return cTemp
    End Function
    ''' <summary>
    ''' The argument is already a Double, so the IsNumeric check passes and the session
    ''' "Q_FormatPrice" string alone decides the output.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim cTemp As String = ""
        If IsNumeric(iValue) Then
            cTemp = String.Format(session("Q_FormatPrice"), iValue)
        End If
        Return cTemp
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim cTemp As String = ""
        If IsNumeric(iValue) Then
            cTemp = String.Format(session("Q_FormatPercent"), iValue)
        End If
        Return cTemp
    End Function
    Private Sub PurchaseQuotationForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Purchase Quotation Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These session values are written again on every request, postbacks included.
        Session("fgWarehouseCode") = "003"
        Session("fgWarehouseName") = "FG Warehouse"
        Session("transType") = "PQ"
        ' Lists are filled only on the first request, so postbacks do not clear the user's
        ' selections.
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            LoadData()
        End If
        ' ToUpper makes the match ignore case. The check runs on postbacks too.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            Me.lnkSearchvendor.Style("display") = "none"
        End If
    End Sub
    Public Sub PopulateCurrency()
        Dim lvDataTable As New Data.DataTable
        Dim lvBase As New BasePage
        Dim lvSQL As String = ""
        Dim lvDefault As String = ""
        ' Only the first row is read, and a null currency code falls back to 'PHP'.
        lvSQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        lvDataTable = lvBase.GetSQLQuery(lvSQL, Session("dbName"))
        For Each lvDR As Object In lvDataTable.Rows
            lvDefault = lvDR("currencyCode")
            Exit For
        Next
        lvSQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        lvDataTable = lvBase.GetSQLQuery(lvSQL, Session("dbName"))
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each lvDR As Object In lvDataTable.Rows
            cboCurrency.Items.Add(New ListItem(lvDR("currencyCode"), lvDR("currencyCode")))
        Next
        ' The default is selected only when it is an active currency, because a SelectedValue
        ' missing from the list throws. Otherwise, or if generalsettings has no rows, the "Select
        ' Currency" entry is chosen.
        If Not IsNothing(cboCurrency.Items.FindByValue(lvDefault)) Then cboCurrency.SelectedValue = lvDefault
    End Sub
    Public Sub PopulateWarehouse()
        Dim lvDataTable As New Data.DataTable
        Dim lvBase As New BasePage
        Dim lvSQL As String = ""
        ' Names containing "variance" are left out. Main warehouses come first, then the rest by
        ' code, and with no placeholder entry the first one is selected.
        lvSQL = "select warehouseCode, warehouseName from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
        lvDataTable = lvBase.GetSQLQuery(lvSQL, Session("dbName"))
        cboWarehouse.Items.Clear()
        For Each lvDR As Object In lvDataTable.Rows
            cboWarehouse.Items.Add(New ListItem(lvDR("warehouseName"), lvDR("warehouseCode")))
        Next
    End Sub
End Class
