' Loads one AP credit memo header into the page controls, resets those controls to defaults, and
' switches their editing on or off. All three methods read the same custom-field definitions from
' CustomFields(g_TableName). Each finds the matching user-defined control in pnlUDF by the prefix
' "txtU_" or "cboU_" plus its aliasID, so those controls must already exist in the panel. ViewData
' picks its lookup column from Session("stat") and reads the number from txtTransNo, so both must
' be set before it runs; ClearFields blanks txtTransNo along with everything else.
Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the text label for the approval code (Pending, Approved, Rejected, For Edit or empty)
    ''' that ViewData reads, and is blanked by ClearFields.
    ''' </summary>
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Receives the raw addedByuser value, unlike the audit popover text, which has its apostrophes
    ''' removed.
    ''' </summary>
    Protected WithEvents lblAddedByUser As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Builds one SELECT over apcreditmemoh left-joined to vendor, runs it against the database
    ''' named in Session("dbName"), and copies the first returned row into the header and
    ''' custom-field controls; if no row comes back, every control keeps its current value.
    ''' </summary>
    Sub ViewData()
        Dim objData As New BeldeTix.BasePage()
        Dim tbl As New DataTable
        Dim strquery As String = ""
        Dim strUDF As String = ""
        Dim strUDFC As String = ""
        Dim CustomFldTable As New DataTable

        ' Each custom field adds a column wrapped in ifnull(...,'') so empty values arrive as
        ' empty strings; for aliasIDs PO and Ref this gives "ifnull(U_PO,'') as
        ' U_PO,ifnull(U_Ref,'') as U_Ref,". The trailing comma lets the list sit directly before
        ' "tax,", and with no custom fields the string stays empty.
        CustomFldTable = CustomFields(g_TableName)
        For Each dr As DataRow In CustomFldTable.Rows
            If Trim(strUDFC) = "" Then
                strUDFC = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            Else
                strUDFC = strUDFC & "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If
        Next

        ' A value of DRAFT in any letter case looks the record up by draftno; every other value
        ' looks it up by transno.
        Select Case UCase(Session("stat"))
            Case "DRAFT"
                ' The CASE turns approvalStat codes 1 to 4 into labels and anything else into '';
                ' a missing currency defaults to PHP and a missing exchange rate to 1. The trimmed
                ' number from txtTransNo passes through MySqlHelper.EscapeString before it is
                ' placed inside the quotes.
                strquery = "select " & _
                              "transno, " & _
                              "brcode, " & _
                              "status, " & _
                              "transDate, " & _
                              "remarks, " & _
                              "deliveryDate, " & _
                              "documentDate, " & _
                              "vendorcode, " & _
                              "ifnull(v.vendorName,'') as supplier, " & _
                              "ifnull(p.docType,'') as docType, " & _
                              "ifnull(p.currencyCode,'PHP') as currencyCode, " & _
                              "ifnull(p.exchangeRate,'1') as exchangeRate, " & _
                              "p.paymentTerms, " & _
                              "vendorRefNo, " & _
                              "totalBeforeDiscount, " & _
                              "discount, " & _
                              "freight, " & _
                               strUDFC & _
                              "tax, " & _
                              "ifnull(wtaxamount,0) as wtaxamount, " & _
                              "/*buyer,*/ " & _
                              "totalPaymentDue, " & _
                              "amountBalance, " & _
                              "p.dtAdded, " & _
                              "p.addedByuser, " & _
                              "ifNUll((Case p.approvalStat " & _
                                      "when 1 then 'Pending' " & _
                                      "when 2 then 'Approved' " & _
                                      "when 3 then 'Rejected'" & _
                                      " when 4 then 'For Edit'" & _
                                      " Else '' " & _
                                      "End),'') as approvalStat " & _
                  "From apcreditmemoh p Left Join vendor V on p.vendorcode = V.code " & _
                  "Where p.draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

            ' Same column list as the draft query; only the WHERE column differs.
            Case Else
                strquery = "select " & _
                              "transno, " & _
                              "brcode, " & _
                              "status, " & _
                              "transDate, " & _
                              "remarks, " & _
                              "deliveryDate, " & _
                              "documentDate, " & _
                              "vendorcode, " & _
                              "ifnull(v.vendorName,'') as supplier, " & _
                              "ifnull(p.docType,'') as docType, " & _
                              "ifnull(p.currencyCode,'PHP') as currencyCode, " & _
                              "ifnull(p.exchangeRate,'1') as exchangeRate, " & _
                              "p.paymentTerms, " & _
                              "vendorRefNo, " & _
                              "totalBeforeDiscount, " & _
                              "discount, " & _
                              "freight, " & _
                               strUDFC & _
                              "tax, " & _
                              "ifnull(wtaxamount,0) as wtaxamount, " & _
                              "/*buyer,*/ " & _
                              "totalPaymentDue, " & _
                              "amountBalance, " & _
                              "p.dtAdded, " & _
                              "p.addedByuser, " & _
                              "ifNUll((Case p.approvalStat " & _
                                      "when 1 then 'Pending' " & _
                                      "when 2 then 'Approved' " & _
                                      "when 3 then 'Rejected'" & _
                                      " when 4 then 'For Edit'" & _
                                      " Else '' " & _
                                      "End),'') as approvalStat " & _
                  "From apcreditmemoh p Left Join vendor V on p.vendorcode = V.code " & _
                  "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        End Select

        tbl = objData.GetSQLQuery(strquery, Session("dbName"))
        ' Only the first row is used, because the loop exits after one pass.
        For Each dr2 As DataRow In tbl.Rows
            lblStatus.Text = dr2("status")
            ' CDate needs real values in transDate, deliveryDate and documentDate; a DBNull there
            ' raises an error. dtAdded is the only date checked with IsDate first.
            txtTransDate.Text = Format(CDate(dr2("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The popover text joins the user name, with apostrophes removed, and the add time
            ' through an HTML line break; the time format shows day, short month, year, weekday
            ' and 12-hour clock.
            lblStatus.Attributes("data-content") = "Added By: " + Replace(dr2("addedByUser"), "'", "") & _
                "</br>Date Added: " & If(IsDate(dr2("dtAdded")), _
                    Format(CDate(dr2("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtRemarks.Text = dr2("remarks")
            txtDeliveryDate.Text = Format(CDate(dr2("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dr2("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = dr2("vendorcode")
            txtVendorName.Text = dr2("supplier")
            ' Setting SelectedValue to a value that is not in the list raises an error, so
            ' paymentTerms, docType and currencyCode must match existing items.
            cboPaymentTerms.SelectedValue = dr2("paymentTerms")
            txtVendorRefNo.Text = dr2("vendorRefNo")
            ' FormatNumber rounds to two decimals with digit grouping, so 1234.5 displays as
            ' 1,234.50; a null freight shows as 0.00.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr2("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr2("discount")), 2)
            txtFreight.Text = FormatNumber(If(IsDBNull(dr2("freight")), 0, CDbl(dr2("freight"))), 2)
            ' Tax and withholding tax are copied as stored, without two-decimal formatting.
            txtTax.Text = dr2("tax")
            txtWtaxAmount.Text = dr2("wtaxamount")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr2("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(dr2("amountBalance")), 2)
            cboDocType.SelectedValue = dr2("docType")
            cboCurrency.SelectedValue = dr2("currencyCode")
            ' The rate is shown to two decimals, so 56.1234 appears as 56.12.
            txtExchangeRate.Text = FormatNumber(CDbl(dr2("exchangeRate")), 2)
            lblApprovalStatus.Text = dr2("approvalStat")
            lblAddedByUser.Text = dr2("addedByuser")

            ' Custom values go to text boxes when validationType is "N" and to drop-downs when it
            ' is "V". Numeric ("N") text values pass through DisplayPrice. Any other dataType or
            ' validationType leaves its control untouched, and a control missing from pnlUDF makes
            ' FindControl return Nothing, which fails on use.
            For Each dr3 As DataRow In CustomFldTable.Rows
                If Trim(strUDFC) = "" Then
                    strUDFC = "ifnull(U_" & dr3("aliasID") & ",'') as U_" & dr3("aliasID") & ","
                Else
                    strUDFC = strUDFC & "ifnull(U_" & dr3("aliasID") & ",'') as U_" & dr3("aliasID") & ","
                End If
                If dr3("dataType") = "A" Then
                    Select Case dr3("validationType")
                        Case "N"
                            Dim txtBox As TextBox = pnlUDF.FindControl("txtU_" & dr3("aliasID"))
                            txtBox.Text = dr2("U_" & dr3("aliasID"))
                        Case "V"
                            Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & dr3("aliasID"))
                            cbo.SelectedValue = dr2("U_" & dr3("aliasID"))
                    End Select
                ElseIf dr3("dataType") = "N" Then
                    Select Case dr3("validationType")
                        Case "N"
                            Dim txtBox As TextBox = pnlUDF.FindControl("txtU_" & dr3("aliasID"))
                            txtBox.Text = DisplayPrice(dr2("U_" & dr3("aliasID")))
                        Case "V"
                            Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & dr3("aliasID"))
                            cbo.SelectedValue = dr2("U_" & dr3("aliasID"))
                    End Select
                End If
            Next
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Puts the form in its blank state: amount boxes show "0", balance and withholding tax are
    ''' empty, the exchange rate is "1", and each drop-down selects its first item.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        txtVendorCode.Text = ""
        txtVendorName.Text = ""
        cboPaymentTerms.SelectedIndex = -1
        txtVendorRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtRemarks.Text = ""
        txtBalance.Text = ""

        ' Selecting index 0 requires each of these lists to hold at least one item.
        cboPaymentTerms.SelectedIndex = 0
        cboCurrency.SelectedIndex = 0
        txtExchangeRate.Text = "1"

        ' Runs after the currency reset, so txtDocCurrency takes the first currency's value.
        txtDocCurrency.Text = cboCurrency.SelectedValue
        cboWarehouse.SelectedIndex = 0
        txtWtaxAmount.Text = ""

        Dim CustomFldTable As New DataTable
        CustomFldTable = CustomFields(g_TableName)
        ' Custom fields reset by validationType alone, whatever their dataType: text boxes are
        ' emptied and drop-downs return to their first entry.
        For Each dr2 As DataRow In CustomFldTable.Rows
            Select Case dr2("validationType")
                Case "N"
                    Dim txtBox As TextBox = pnlUDF.FindControl("txtU_" & dr2("aliasID"))
                    txtBox.Text = ""
                Case "V"
                    Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & dr2("aliasID"))
                    cbo.SelectedIndex = 0
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Turns editing on or off for the header inputs and every custom-field control. The
    ''' transaction number, vendor code and name, total before discount, total due and balance are
    ''' not changed here and keep their current Enabled state.
    ''' </summary>
    Sub EnableFields(mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtVendorRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboDocType.Enabled = mEnable
        cbosalesPerson.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtExchangeRate.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboDefVatInc.Enabled = mEnable

        Dim CustomFldTable As New DataTable
        CustomFldTable = CustomFields(g_TableName)
        ' Uses the same validationType split as ClearFields, so each custom control found there is
        ' toggled here too.
        For Each dr2 As DataRow In CustomFldTable.Rows
            Select Case dr2("validationType")
                Case "N"
                    Dim txtBox As TextBox = pnlUDF.FindControl("txtU_" & dr2("aliasID"))
                    txtBox.Enabled = mEnable
                Case "V"
                    Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & dr2("aliasID"))
                    cbo.Enabled = mEnable
            End Select
        Next
    End Sub

End Class
