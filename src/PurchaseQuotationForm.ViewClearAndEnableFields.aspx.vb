' Loads one purchase quotation header into the form, resets the form to blank defaults, and
' switches its editable fields on or off. ViewData builds a MySQL query from the fixed header
' columns plus one column per custom field returned by CustomFields(g_TableName), runs it against
' the session's database through BasePage, and copies the result into the controls. All three
' methods walk that same custom-field table and find each field's control in pnlUDF by name:
' "txtU_" or "cboU_" plus aliasID, picked by validationType. Those controls must already exist in
' pnlUDF before any of these methods run.
Imports System.Web.UI.WebControls
Imports QCore.Web

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

#Region "Other Functions"
    Sub ViewData()
        Dim basePage As New BasePage
        Dim QueryResult As DataTable = New DataTable
        Dim strSQL As String = ""
        Dim strUDF As String = ""
        Dim mTable As DataTable = New DataTable
        mTable = CustomFields(g_TableName)
        ' Each custom field adds an expression ending in a comma, for example aliases A1 and B2
        ' give "ifnull(U_A1,'') as U_A1,ifnull(U_B2,'') as U_B2,". The trailing comma is valid
        ' because the text is spliced in just before "buyer". With no custom fields the string
        ' stays empty, and the list runs straight from tax to buyer.
        For Each udfRow In mTable.Rows
            If Trim(strUDF) = "" Then
                strUDF = "ifnull(U_" & udfRow("aliasID") & ",'') as U_" & udfRow("aliasID") & ","
            Else
                strUDF = strUDF & "ifnull(U_" & udfRow("aliasID") & ",'') as U_" & udfRow("aliasID") & ","
            End If
        Next
        ' The trimmed transaction number is escaped with MySqlHelper.EscapeString before it is
        ' quoted into the WHERE clause. A null currency comes back as PHP, and a missing vendor
        ' row gives an empty supplier name.
        strSQL = "select " & _
                 "   transno, " & _
                 "   brcode, " & _
                 "   status, " & _
                 "   transDate, " & _
                 "   remarks, " & _
                 "   deliveryDate, " & _
                 "   documentDate, " & _
                 "   vendorcode, " & _
                 "   ifnull(v.vendorName,'') as supplier, " & _
                 "   ifnull(doctype,'') as doctype, " & _
                 "   p.paymentTerms, " & _
                 "   ifnull(p.currencyCode,'PHP') as currencyCode, " & _
                 "   vendorRefNo, " & _
                 "   totalBeforeDiscount, " & _
                 "   discount, " & _
                 "   freight, " & _
                 "   tax, " & strUDF & _
                 "   buyer, " & _
                 "   totalPaymentDue " & _
                 "From PurchaseQuotationh p " & _
                 "Left Join vendor V on p.vendorcode = V.code " & _
                 "Where p.transno='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        QueryResult = basePage.GetSQLQuery(strSQL, Session("dbName"))
        ' Only the first row is read because of the Exit For below. If no row matches, every
        ' control keeps its current value.
        For Each dRow In QueryResult.Rows
            lblStatus.Text = dRow("status")
            txtTransDate.Text = Format(CDate(dRow("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = dRow("remarks")
            txtDeliveryDate.Text = Format(CDate(dRow("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dRow("documentDate")), "MM/dd/yyyy")
            txtvendorCode.Text = dRow("vendorcode")
            txtvendorName.Text = dRow("supplier")
            ' The stored doc type, payment terms and currency must match items already loaded in
            ' these lists.
            cboDocType.SelectedValue = dRow("doctype")
            cboPaymentTerms.SelectedValue = dRow("paymentTerms")
            txtvendorRefNo.Text = dRow("vendorRefNo")
            ' Amounts are shown with two decimals, so 1234.5 becomes "1,234.50" under a culture
            ' that groups digits with commas. Tax is the exception and is copied as stored.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dRow("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dRow("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(dRow("freight")), 2)
            txtTax.Text = dRow("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dRow("totalPaymentDue")), 2)
            txtBuyer.Text = dRow("buyer")
            cboPaymentTerms.SelectedValue = dRow("paymentTerms")
            cboCurrency.SelectedValue = dRow("currencyCode")
            For Each udfRow In mTable.Rows
                If Trim(strUDF) = "" Then
                    strUDF = "ifnull(U_" & udfRow("aliasID") & ",'') as U_" & udfRow("aliasID") & ","
                Else
                    strUDF = strUDF & "ifnull(U_" & udfRow("aliasID") & ",'') as U_" & udfRow("aliasID") & ","
                End If
                ' Text fields ("A") are copied as they are, and numeric fields ("N") in text boxes
                ' pass through DisplayPrice. Drop-down lists select the stored value. Fields with
                ' any other dataType are left untouched.
                If udfRow("dataType") = "A" Then
                    Select Case udfRow("validationType")
                        Case "N"
                            Dim tb As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & udfRow("aliasID")), TextBox)
                            tb.Text = dRow("U_" & udfRow("aliasID"))
                        Case "V"
                            Dim cb As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & udfRow("aliasID")), DropDownList)
                            cb.SelectedValue = dRow("U_" & udfRow("aliasID"))
                    End Select
                Else
                    If udfRow("dataType") = "N" Then
                        Select Case udfRow("validationType")
                            Case "N"
                                Dim tb As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & udfRow("aliasID")), TextBox)
                                tb.Text = DisplayPrice(dRow("U_" & udfRow("aliasID")))
                            Case "V"
                                Dim cb As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & udfRow("aliasID")), DropDownList)
                                cb.SelectedValue = dRow("U_" & udfRow("aliasID"))
                        End Select
                    End If
                End If
            Next
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Puts the form back to its new-document state: text cleared, totals set to "0", every list on
    ''' its first item and the exchange rate set to "1".
    ''' </summary>
    Sub ClearFields()
        'basic information
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""

        'item
        txtItemCode.Text = ""
        txtDescription.Text = ""
        txtQty.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""

        'partner
        txtvendorCode.Text = ""
        txtvendorName.Text = ""
        cboDocType.SelectedIndex = 0
        txtvendorRefNo.Text = ""

        'financial
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"

        'others
        txtBuyer.Text = ""
        txtRemarks.Text = ""
        cboPaymentTerms.SelectedIndex = 0
        cboCurrency.SelectedIndex = 0
        txtExchangeRate.Text = "1"
        ' This must come after the currency reset so the document currency copies the first
        ' currency item, not the previous selection.
        txtDocCurrency.Text = cboCurrency.SelectedValue

        Dim mTable As DataTable = New DataTable
        mTable = CustomFields(g_TableName)
        ' Unlike ViewData, this loop ignores dataType and resets each custom field by
        ' validationType alone.
        For Each udfRow In mTable.Rows
            Select Case udfRow("validationType")
                Case "N"
                    Dim tb As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & udfRow("aliasID")), TextBox)
                    tb.Text = ""
                Case "V"
                    Dim cb As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & udfRow("aliasID")), DropDownList)
                    cb.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Only the fields listed here change. The transaction number, vendor code and name, item
    ''' fields, currency list and computed totals keep whatever Enabled state they had.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtvendorRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        txtBuyer.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtExchangeRate.Enabled = mEnable

        Dim mTable As DataTable = New DataTable
        mTable = CustomFields(g_TableName)
        ' The custom fields follow the same name-based lookup as ClearFields, so a field that has
        ' a validationType of "N" or "V" but no matching control in pnlUDF leaves a null reference
        ' here.
        For Each udfRow In mTable.Rows
            Select Case udfRow("validationType")
                Case "N"
                    Dim tb As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & udfRow("aliasID")), TextBox)
                    tb.Enabled = mEnable
                Case "V"
                    Dim cb As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & udfRow("aliasID")), DropDownList)
                    cb.Enabled = mEnable
            End Select
        Next
    End Sub

#End Region
End Class
