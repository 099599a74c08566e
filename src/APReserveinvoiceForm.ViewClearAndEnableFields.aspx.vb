' Loads one AP invoice header into the page's controls, resets those controls, and switches which
' of them can be edited. All three methods read the same custom-field metadata from
' CustomFields(g_TableName). Each method finds a field's control inside pnlUDF by the prefix
' "txtU_" or "cboU_" plus its aliasID, choosing the prefix by validationType ("N" for a textbox,
' "V" for a dropdown). ViewData builds extra query columns from that metadata, looks up the
' invoice whose number is in txtTransNo, and fills the controls from the first row returned. The
' matching custom controls must already exist in pnlUDF, or TryCast yields Nothing and the
' following property access throws.
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Resources
Imports System.Web.Configuration
Imports System.Web.UI.WebControls

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

#Region "Methods"

    ''' <summary>
    ''' Reads the invoice number from txtTransNo, so that box must be set first; if no row matches,
    ''' every control keeps its current value.
    ''' </summary>
    Sub ViewData()
        Dim lVB As New BasePage
        Dim lDTData As DataTable = New DataTable
        Dim mSQL As String = ""
        Dim mField As String = ""
        Dim lDT As DataTable = New DataTable

        ' Builds a comma-terminated column list, e.g. aliasIDs "Ref" and "Color" give
        ' "ifnull(U_Ref,'') as U_Ref,ifnull(U_Color,'') as U_Color,". The trailing comma is needed
        ' because the list is spliced in just before totalPaymentDue.
        lDT = CustomFields(g_TableName)
        For Each lDR As Object In lDT.Rows
            If Trim(mField) = "" Then
                mField = "ifnull(U_" & lDR("aliasID") & ",'') as " & "U_" & lDR("aliasID") & ","
            Else
                mField = mField & "ifnull(U_" & lDR("aliasID") & ",'') as " & "U_" & lDR("aliasID") & ","
            End If
        Next

        ' The left join keeps the invoice even without a matching vendor, in which case supplier
        ' comes back as ''. A null currency defaults to 'PHP' and a null exchange rate to '1'.
        mSQL = "select " & _
               "   transno, " & _
               "   brcode, " & _
               "   status, " & _
               "   transDate, " & _
               "   remarks, " & _
               "   deliveryDate, " & _
               "   documentDate, " & _
               "   vendorcode, " & _
               "   ifnull(v.vendorName,'') as supplier, " & _
               "   ifnull(p.docType,'') as docType, " & _
               "   ifnull(p.currencyCode,'PHP') as currencyCode, " & _
               "   ifnull(p.exchangeRate,'1') as exchangeRate, " & _
               "   p.paymentTerms, " & _
               "   vendorRefNo, " & _
               "   totalBeforeDiscount, " & _
               "   discount, " & _
               "   freight, " & _
               "   tax, " & _
               mField & _
               "   /*buyer,*/ " & _
               "   totalPaymentDue, " & _
               "   amountBalance From apinvoiceh p " & _
               "Left Join vendor V on p.vendorcode = V.code " & _
               "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

        ' Session("dbName") selects which database the query runs against.
        lDTData = lVB.GetSQLQuery(mSQL, Session("dbName"))
        For Each lDR As Object In lDTData.Rows
            lblStatus.Text = lDR("status")
            ' Dates are shown as MM/dd/yyyy, the same pattern used for the delivery and document
            ' dates below.
            txtTransDate.Text = Format(CDate(lDR("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = lDR("remarks")
            txtDeliveryDate.Text = Format(CDate(lDR("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(lDR("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = lDR("vendorCode")
            txtCustomerName.Text = lDR("supplier")
            ' Setting SelectedValue requires the value to match an item already bound to the
            ' dropdown; the same applies to docType and currency.
            cboPaymentTerms.SelectedValue = lDR("paymentTerms")
            txtCustomerRefNo.Text = lDR("vendorRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(lDR("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(lDR("discount")), 2)
            txtFreight.Text = 0
            txtTax.Text = lDR("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(lDR("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(lDR("amountBalance")), 2)
            cboDocType.SelectedValue = lDR("docType")
            cboCurrency.SelectedValue = lDR("currencyCode")
            ' Shown with two decimals, so a stored rate of 56.1234 displays as 56.12.
            txtExchangeRate.Text = FormatNumber(CDbl(lDR("exchangeRate")), 2)

            For Each lDRow As Object In lDT.Rows
                If Trim(mField) = "" Then
                    mField = "ifnull(U_" & lDRow("aliasID") & ",'') as " & "U_" & lDRow("aliasID") & ","
                Else
                    mField = mField & "ifnull(U_" & lDRow("aliasID") & ",'') as " & "U_" & lDRow("aliasID") & ","
                End If

                ' Alphanumeric ("A") values are copied as-is, while numeric ("N") textbox values
                ' pass through DisplayPrice. Dropdowns receive the raw value for both data types.
                If lDRow("dataType") = "A" Then
                    Select Case lDRow("validationType")
                        Case "N"
                            Dim lTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & lDRow("aliasID")), TextBox)
                            lTextBox.Text = lDR("U_" & lDRow("aliasID"))
                        Case "V"
                            Dim lComboBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & lDRow("aliasID")), DropDownList)
                            lComboBox.SelectedValue = lDR("U_" & lDRow("aliasID"))
                    End Select
                ElseIf lDRow("dataType") = "N" Then
                    Select Case lDRow("validationType")
                        Case "N"
                            Dim lTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & lDRow("aliasID")), TextBox)
                            lTextBox.Text = DisplayPrice(lDR("U_" & lDRow("aliasID")))
                        Case "V"
                            Dim lComboBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & lDRow("aliasID")), DropDownList)
                            lComboBox.SelectedValue = lDR("U_" & lDRow("aliasID"))
                    End Select
                End If
            Next

            ' Only the first returned row is applied to the form.
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Amount totals reset to "0", but the balance is set to empty text.
    ''' </summary>
    Public Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        txtItemCode.Text = ""
        txtDescription.Text = ""
        txtQty.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""

        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        ' An index of -1 clears the selection rather than picking the first term.
        cboPaymentTerms.SelectedIndex = -1
        txtCustomerRefNo.Text = ""

        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtRemarks.Text = ""
        txtBalance.Text = ""

        Dim lDTCustom As DataTable = New DataTable
        lDTCustom = CustomFields(g_TableName)
        For Each lDR As Object In lDTCustom.Rows
            Select Case lDR("validationType")
                Case "N"
                    Dim lTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & lDR("aliasID")), TextBox)
                    lTextBox.Text = ""
                Case "V"
                    Dim lCombobox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & lDR("aliasID")), DropDownList)
                    ' Custom dropdowns go to their first item, so each list needs at least one
                    ' item.
                    lCombobox.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The transaction number, customer code and name, and the totals other than discount, freight
    ''' and tax are left untouched, so they keep their current Enabled state.
    ''' </summary>
    Public Sub EnableFields(mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        txtRemarks.Enabled = mEnable

        Dim lDT As DataTable = New DataTable
        lDT = CustomFields(g_TableName)
        For Each lDR As Object In lDT.Rows
            ' Custom fields whose validationType is neither "N" nor "V" are skipped here, as they
            ' are in ClearFields.
            Select Case lDR("validationType")
                Case "N"
                    Dim lTextBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & lDR("aliasID")), TextBox)
                    lTextBox.Enabled = mEnable
                Case "V"
                    Dim lDropDownList As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & lDR("aliasID")), DropDownList)
                    lDropDownList.Enabled = mEnable
            End Select
        Next

    End Sub

#End Region

End Class
