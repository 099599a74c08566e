' Formats quantities, prices and percents with format strings kept in session, and sets up the AP
' down payment invoice page. The first request fills payment terms, stores the main warehouse code
' in session, then loads data; every request hides the customer search link when remarks mention
' "based".
Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports System
Imports System.Web
Imports System.Web.UI

Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Non-numeric text, including empty, yields an empty string rather than an exception from
    ''' CDbl.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim rValue As String = ""
        If IsNumeric(iValue) = True Then
            rValue = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
        DisplayQty = rValue
    End Function

    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim rValue As String = ""
        If IsNumeric(iValue) = True Then
            rValue = String.Format(CStr(Session("Q_FormatPrice")), iValue)
        End If
        DisplayPrice = rValue
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim rValue As String = ""
        If IsNumeric(iValue) = True Then
            rValue = String.Format(CStr(Session("Q_FormatPercent")), iValue)
        End If
        DisplayPercent = rValue
    End Function


    Private Sub APDownPaymentInvoiceForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("AP Downpayment Invoice")
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulatePayentTerms()
            GetMainWarehouse()
            LoadData()
        End If

        ' Checked on postbacks too; upper-casing the text makes the match ignore case.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style("display") = "none"
        End If
    End Sub

    Public Sub GetMainWarehouse()
        Dim vdt As New DataTable
        Dim vBase As New BasePage
        Dim strSQL As String = ""
        ' Cleared first so the session holds an empty code when no warehouse is flagged main.
        Session("mainWarehouseCode") = ""

        strSQL = "Select warehouseCode From Warehouse where isMain= '1' "
        vdt = vBase.GetSQLQuery(strSQL, Session("dbName"))
        ' Only the first matching row is kept; Exit For ignores any further warehouses flagged
        ' main.
        For Each dr In vdt.Rows
            Session("mainWarehouseCode") = dr("warehouseCode")
            Exit For
        Next
    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

End Class
