' Loads one sales order header into the page's controls, resets those controls to defaults, and
' switches their editability. ViewData builds a query from the fixed header columns plus one
' column per custom field returned by CustomFields(g_TableName), then copies the first matching
' row into the controls. All three methods walk the same custom-field rows, so for each one they
' expect a control in pnlUDF named "txtU_" or "cboU_" followed by its aliasID. The populate
' helpers and the currency list must already be loaded before these methods run.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft
Imports Newtonsoft.Json

Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Uses txtTransNo as the key and fills the header controls and custom-field controls from the
    ''' first matching row; if no row matches, every control keeps its previous value.
    ''' </summary>
    Public Sub ViewData()
        Dim _Base As New BasePage
        Dim oDt As New DataTable
        Dim SQL As String = ""
        Dim mField As String = ""
        Dim dt_udf As New DataTable
        ' Each row describes one custom field through its datatype, aliasID and validationType
        ' columns.
        dt_udf = CustomFields(g_TableName)
        For Each r As Object In dt_udf.Rows
            ' Date custom fields are cast to date before the null fallback, so the time part is
            ' dropped. For aliasID "X1" this appends "ifnull(CAST(U_X1 as date),'') as U_X1,".
            If r("datatype") = "D" Then
                mField += "ifnull(CAST(U_" & r("aliasID") & " as date),'') as U_" & r("aliasID") & ","
            Else
                ' Null custom values come back as an empty string, so the later assignments to
                ' Text and SelectedValue receive a string rather than DBNull.
                mField += "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next
        ' mField always ends with a comma, which lets it sit between totalPaymentDue and
        ' addedByuser; with no custom fields it is empty and the column list still joins up.
        ' approvalStat codes 1 to 4 become labels, and any other code or null becomes an empty
        ' string.
        SQL = "select " & _
                    "   transno," & _
                    "    brcode," & _
                    "    status," & _
                    "    transDate," & _
                    "    remarks," & _
                    "    deliveryDate," & _
                    "    p.addedByUser," & _
                    "    p.dtAdded," & _
                    "    documentDate," & _
                    "    customercode," & _
                    "    ifnull(v.customerName,'') as supplier," & _
                    "    ifnull(doctype,'') as doctype," & _
                    "    p.paymentTerms," & _
                    "    ifnull(p.currencyCode,'PHP') as currencyCode," & _
                    "    customerRefNo," & _
                    "    totalBeforeDiscount," & _
                    "    IFNULL(discountPercentage, 0) AS discountPercentage," & _
                    "    discount," & _
                    "    freight," & _
                    "    tax," & _
                    "    salesPerson," & _
                    "    totalPaymentDue, " & _
                    "" + mField + "" & _
                    "   p.addedByuser," & _
                    "    ifNUll((Case p.approvalStat " & _
                    "           when 1 then 'Pending' " & _
                    "           when 2 then 'Approved' " & _
                    "           when 3 then 'Rejected' when 4 then 'For Edit'" & _
                    "            Else '' " & _
                    "           End),'') as approvalStat," & _
                    "    shipToAddress," & _
                    "    billToAddress," & _
                    "    IFNULL(discountPercentage, 0) AS discountPercentage," & _
                    "    IFNULL(childBP, '') AS childBP From salesorderh p " & _
                    "Left Join customer V on p.customercode = V.code "
        ' The trimmed input has backslashes and single quotes doubled before it goes inside the
        ' quoted literal, so O'Brien\1 becomes O''Brien\\1.
        oDt = _Base.GetSQLQuery(SQL & "Where p.transno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "' ", Session("dbName"))
        If oDt.Rows.Count = 0 Then
            ' If no transaction number matches, the same text is tried as a draft number, so a
            ' draft reference opens the same form.
            oDt = _Base.GetSQLQuery(SQL & "Where p.draftno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "' ", Session("dbName"))
        End If
        ' Only the first row is used, because of the Exit For at the end of the loop body.
        For Each r As Object In oDt.Rows
            lblStatus.Text = r("status")
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The popover content is HTML with a line break between the user and the date.
            ' Apostrophes are removed from the user name, and a dtAdded value that is not a date
            ' leaves the date part blank.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(r("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(r("dtAdded")), Format(CDate(r("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtDiscountPercentage.Text = r("discountPercentage")
            txtRemarks.Text = r("remarks")
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = r("customercode")
            txtCustomerName.Text = r("supplier")
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            cboDocType.SelectedValue = r("doctype")
            txtCustomerRefNo.Text = r("customerRefNo")
            ' Amounts are shown with two decimals and grouping, so 1234.5 becomes "1,234.50"; tax
            ' is copied without formatting.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
            txtTax.Text = r("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            cbosalesPerson.SelectedValue = r("salesPerson")
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            cboCurrency.SelectedValue = r("currencyCode")
            lblApprovalStatus.Text = r("approvalStat")
            lblAddedByUser.Text = r("addedByuser")
            ' The address lists are rebuilt for this customer before a value is selected, because
            ' the saved value has to match one of the items loaded here.
            PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = r("shipToAddress")
            PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = r("billToAddress")
            txtDiscountPercentage.Text = r("discountPercentage")
            ' The child BP list is populated before its saved value is selected, for the same
            ' reason as the address lists.
            PopulateChildBP()
            cboChildBP.SelectedValue = r("childBP")

            ' Each custom-field control is filled according to its data type and validation type:
            ' "N" validation uses a textbox and "V" validation uses a dropdown.
            For Each rrr As Object In dt_udf.Rows
                If Trim(mField) = "" Then
                    mField = "ifnull(U_" & rrr("aliasID") & ",'') as U_" & rrr("aliasID") & ","
                Else
                    mField = mField & "ifnull(U_" & rrr("aliasID") & ",'') as U_" & rrr("aliasID") & ","
                End If
                If rrr("dataType") = "A" Then
                    Select Case rrr("validationType")
                        Case "N"
                            Dim txtBox As TextBox = pnlUDF.FindControl("txtU_" & rrr("aliasID"))
                            txtBox.Text = r("U_" & rrr("aliasID"))
                        Case "V"
                            Dim cboBox As DropDownList = pnlUDF.FindControl("cboU_" & rrr("aliasID"))
                            cboBox.SelectedValue = r("U_" & rrr("aliasID"))
                    End Select
                ElseIf rrr("dataType") = "N" Then
                    Select Case rrr("validationType")
                        Case "N"
                            Dim txtBox As TextBox = pnlUDF.FindControl("txtU_" & rrr("aliasID"))
                            ' Numeric text-entry values are formatted through DisplayPrice instead
                            ' of being copied raw.
                            txtBox.Text = DisplayPrice(r("U_" & rrr("aliasID")))
                        Case "V"
                            Dim cboBox As DropDownList = pnlUDF.FindControl("cboU_" & rrr("aliasID"))
                            cboBox.SelectedValue = r("U_" & rrr("aliasID"))
                    End Select
                ElseIf rrr("dataType") = "D" Then
                    ' Date fields are always read into a textbox, whatever their validation type.
                    Dim Box As TextBox = pnlUDF.FindControl("txtU_" & rrr("aliasID"))
                    Box.Text = r("U_" & rrr("aliasID"))
                End If
            Next
            Exit For
        Next

    End Sub
    ''' <summary>
    ''' Sets totals to "0", the exchange rate to "1", and lists to their first item. The salesperson
    ''' is set to -1, which leaves it with no selection. The address lists are emptied because
    ''' ViewData rebuilds them for each customer.
    ''' </summary>
    Public Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        cboDocType.SelectedIndex = 0
        txtCustomerRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtDiscountPercentage.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        cbosalesPerson.SelectedIndex = -1
        txtRemarks.Text = ""
        cboPaymentTerms.SelectedIndex = 0

        cboCurrency.SelectedIndex = 0
        txtExchangeRate.Text = "1"
        ' Has to run after the currency reset, since it copies the value that is now selected.
        txtDocCurrency.Text = cboCurrency.SelectedValue
        cboWarehouse.SelectedIndex = 0

        cboShipTo.Items.Clear()
        cboBillTo.Items.Clear()

        Dim dt_udf As New DataTable
        dt_udf = CustomFields(g_TableName)
        ' Custom fields are reset by validation type only: textboxes are blanked and dropdowns
        ' return to their first item.
        For Each rrr As Object In dt_udf.Rows
            Select Case rrr("validationType")
                Case "N"
                    Dim txtBox As TextBox = pnlUDF.FindControl("txtU_" & rrr("aliasID"))
                    txtBox.Text = ""
                Case "V"
                    Dim cboBox As DropDownList = pnlUDF.FindControl("cboU_" & rrr("aliasID"))
                    cboBox.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Turns on or off the editable header controls and the custom-field controls together. The
    ''' transaction number, customer code and name, and currency are not changed here.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtDiscountPercentage.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        cbosalesPerson.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtExchangeRate.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboShipTo.Enabled = mEnable
        cboBillTo.Enabled = mEnable
        cboDefVatInc.Enabled = mEnable
        cboChildBP.Enabled = mEnable

        Dim dt_udf As New DataTable
        dt_udf = CustomFields(g_TableName)
        ' Uses the same lookup by validation type and control name as ClearFields; date fields are
        ' included only when their validation type is "N" or "V".
        For Each rrr As Object In dt_udf.Rows
            Select Case rrr("validationType")
                Case "N"
                    Dim txtBox As TextBox = pnlUDF.FindControl("txtU_" & rrr("aliasID"))
                    txtBox.Enabled = mEnable
                Case "V"
                    Dim cboBox As DropDownList = pnlUDF.FindControl("cboU_" & rrr("aliasID"))
                    cboBox.Enabled = mEnable
            End Select
        Next
    End Sub

End Class
