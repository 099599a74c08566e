' Loads, recalculates, clears and locks the header fields of an AP invoice page, including its
' user-defined fields. ViewData builds a MySQL query on apinvoiceh joined to Vendor. It picks the
' key column from the session "stat" value and adds one column for each row returned by
' CustomFields(g_TableName). It then copies the first matching row into the header controls and
' into the txtU_/cboU_ controls inside pnlUDF. ComputeTotalPaymentDue normalises every amount box
' to two decimals before recomputing the amount due. ClearFields and EnableFields walk the same
' custom-field list, so each listed field needs its matching control in pnlUDF whenever these run.
Imports System.Data.SqlClient
Imports QCore
Imports BeldeTix.clsUDF
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Partial Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each amount box is checked with IsNumeric first, and blank or non-numeric text becomes
    ''' "0.00". This guarantees that every CDbl in the final sum gets a parseable value.
    ''' </summary>
    Sub ComputeTotalPaymentDue()

        If IsNumeric(txtTotalBeforeDiscount.Text) = True Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) = True Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) = True Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtTax.Text) = True Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 2)
        Else
            txtTax.Text = "0.00"
        End If

        If IsNumeric(txtWtaxAmount.Text) = True Then
            txtWtaxAmount.Text = FormatNumber(CDbl(txtWtaxAmount.Text), 2)
        Else
            txtWtaxAmount.Text = "0.00"
        End If

        If IsNumeric(txtDownPayment.Text) = True Then
            txtDownPayment.Text = FormatNumber(CDbl(txtDownPayment.Text), 2)
        Else
            txtDownPayment.Text = "0.00"
        End If

        ' Freight and tax are added, while discount, down payment and withholding tax are
        ' subtracted. Example: 1,000.00 + 50.00 + 120.00 - 100.00 - 200.00 - 10.00 gives 860.00.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text) - CDbl(txtDownPayment.Text) - CDbl(txtWtaxAmount.Text), 2)
    End Sub

    Sub ViewData()
        Dim MyTransaction As New BasePage
        Dim dt_Master As New DataTable
        Dim mQuery As String = ""
        Dim strAlias As String = ""
        Dim dt As DataTable = New DataTable

        ' Each custom-field row adds "ifnull(U_<aliasID>,'') as U_<aliasID>," with its own
        ' trailing comma, which is why the query inserts strAlias directly before the wtaxamount
        ' column. Example: aliasIDs A and B give "ifnull(U_A,'') as U_A,ifnull(U_B,'') as U_B,".
        ' With no custom fields the string stays empty and the select list is still valid.
        dt = CustomFields(g_TableName)
        For Each dr In dt.Rows
            If Trim(strAlias) = "" Then
                strAlias = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            Else
                strAlias = strAlias & "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If
        Next

        ' UCase makes the "DRAFT" comparison case-insensitive. Drafts are matched on draftNo and
        ' every other status on transno. Both use the trimmed txtTransNo text passed through
        ' MySqlHelper.EscapeString.
        If UCase(Session("stat")) = "DRAFT" Then
            mQuery = "select" & _
                   "    transno," & _
                   "    brcode," & _
                   "    status," & _
                   "    transDate," & _
                   "    remarks," & _
                   "    deliveryDate," & _
                   "    documentDate," & _
                   "    Vendorcode," & _
                   "    ifnull(v.VendorName,'') as supplier," & _
                   "    ifnull(p.docType,'') as docType," & _
                   "    ifnull(p.downpayment,'0') as downpayment," & _
                   "    ifnull(p.currencyCode,'PHP') as currencyCode," & _
                   "    ifnull(p.exchangeRate,'1') as exchangeRate," & _
                   "    p.paymentTerms," & _
                   "    ifnull(p.docType,'') as docType," & _
                   "    VendorRefNo," & _
                   "    totalBeforeDiscount," & _
                   "    discount," & _
                   "    freight," & _
                   "    tax," & _
                   " " & strAlias & "" & _
                   "   ifnull(wtaxamount,0) as wtaxamount," & _
                   "    /*buyer,*/" & _
                   "    totalPaymentDue," & _
                   "    amountBalance," & _
                   "    p.dtAdded," & _
                   "    p.addedByuser," & _
                   "    ifNUll((Case p.approvalStat " & _
                   "           when 1 then 'Pending' " & _
                   "           when 2 then 'Approved' " & _
                   "           when 3 then 'Rejected' when 4 then 'For Edit' " & _
                   "           Else '' " & _
                   "           End),'') as approvalStat From apinvoiceh p Left Join Vendor V on p.Vendorcode = V.code Where p.draftNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        Else
            ' This select list is the same as the draft one except for the WHERE column. Null
            ' downpayment, currencyCode and exchangeRate default to '0', 'PHP' and '1'.
            ' approvalStat codes 1 to 4 map to Pending, Approved, Rejected and For Edit, and any
            ' other value becomes an empty string.
            mQuery = "select" & _
                     "    transno," & _
                     "    brcode," & _
                     "    status," & _
                     "    transDate," & _
                     "    remarks," & _
                     "    deliveryDate," & _
                      "    documentDate," & _
                     "    Vendorcode," & _
                     "    ifnull(v.VendorName,'') as supplier," & _
                     "    ifnull(p.docType,'') as docType," & _
                   "    ifnull(p.downpayment,'0') as downpayment," & _
                   "    ifnull(p.currencyCode,'PHP') as currencyCode," & _
                   "    ifnull(p.exchangeRate,'1') as exchangeRate," & _
                     "    p.paymentTerms," & _
                      "    ifnull(p.docType,'') as docType," & _
                     "    VendorRefNo," & _
                     "    totalBeforeDiscount," & _
                     "    discount," & _
                     "    freight," & _
                     "    tax," & _
                     " " & strAlias & "" & _
                     "   ifnull(wtaxamount,0) as wtaxamount," & _
                     "    /*buyer,*/" & _
                     "    totalPaymentDue," & _
                     "    amountBalance," & _
                     "    p.dtAdded," & _
                     "    p.addedByuser," & _
                     "    ifNUll((Case p.approvalStat " & _
                     "           when 1 then 'Pending' " & _
                     "           when 2 then 'Approved' " & _
                     "           when 3 then 'Rejected' when 4 then 'For Edit' " & _
                     "           Else '' " & _
                     "           End),'') as approvalStat From apinvoiceh p Left Join Vendor V on p.Vendorcode = V.code Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        End If

        ' The query runs against the database named in Session("dbName"). When no row matches, the
        ' loop body never runs and every control keeps whatever it already held.
        dt_Master = MyTransaction.GetSQLQuery(mQuery, Session("dbName"))
        For Each dr In dt_Master.Rows
            lblStatus.Text = dr("status")
            txtTransDate.Text = Format(CDate(dr("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The popover text is HTML with a "</br>" break between the user and the date. Single
            ' quotes are removed from the user name, and the date part is left empty when dtAdded
            ' is not a valid date.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(dr("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(dr("dtAdded")), Format(CDate(dr("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtRemarks.Text = dr("remarks")
            txtDeliveryDate.Text = Format(CDate(dr("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dr("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = dr("Vendorcode")
            txtVendorName.Text = dr("supplier")
            cboPaymentTerms.SelectedValue = dr("paymentTerms")
            txtVendorRefNo.Text = dr("VendorRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr("discount")), 2)
            ' Freight is the only amount checked for DBNull here, and a null shows as 0.00; the
            ' other amounts go straight to CDbl. Tax and wtaxamount are copied as returned,
            ' without FormatNumber.
            txtFreight.Text = FormatNumber(If(IsDBNull(dr("freight")), 0, CDbl(dr("freight"))), 2)
            txtTax.Text = dr("tax")
            txtWtaxAmount.Text = dr("wtaxamount")
            txtDownPayment.Text = FormatNumber(CDbl(dr("downpayment")), 2)
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(dr("amountBalance")), 2)
            cboDocType.SelectedValue = dr("docType")
            cboCurrency.SelectedValue = dr("currencyCode")
            ' The exchange rate is shown rounded to two decimals; a null rate arrives as 1 because
            ' of the query's ifnull.
            txtExchangeRate.Text = FormatNumber(CDbl(dr("exchangeRate")), 2)
            lblApprovalStatus.Text = dr("approvalStat")
            lblAddedByUser.Text = dr("addedByuser")

            ' Each custom field's control is found by the prefix txtU_ (validationType "N") or
            ' cboU_ (validationType "V") plus its aliasID. The control receives the matching U_
            ' column from this row.
            For Each row In dt.Rows
                If Trim(strAlias) = "" Then
                    strAlias = "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
                Else
                    strAlias = strAlias & "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
                End If

                ' Fields of dataType "A" get the column value as-is, whether the control is a text
                ' box or a dropdown.
                If row("dataType") = "A" Then
                    Select Case row("validationType")
                        Case "N"
                            Dim txtName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                            txtName.Text = dr("U_" & row("aliasID"))
                        Case "V"
                            Dim cboName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                            cboName.SelectedValue = dr("U_" & row("aliasID"))
                    End Select
                ElseIf row("dataType") = "N" Then
                    Select Case row("validationType")
                        Case "N"
                            Dim txtName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                            ' A numeric text field goes through DisplayPrice only when its value
                            ' is non-empty. The query turns nulls into '', so an empty field
                            ' leaves the text box unchanged.
                            If dr("U_" & row("aliasID")) <> "" Then
                                txtName.Text = DisplayPrice(dr("U_" & row("aliasID")))
                            End If
                        Case "V"
                            Dim cboName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                            cboName.SelectedValue = dr("U_" & row("aliasID"))
                    End Select
                End If
            Next
            ' Exit For stops after the first row, so only one header record is loaded even if the
            ' query returns several.
            Exit For
        Next dr

    End Sub

    ''' <summary>
    ''' Amount boxes reset to "0" rather than "0.00". txtBalance and txtWtaxAmount become empty, and
    ''' ComputeTotalPaymentDue would turn an empty withholding box into "0.00". cboPaymentTerms is
    ''' set to -1 to clear its selection, while cboWarehouse goes back to its first item.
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
        cboWarehouse.SelectedIndex = 0
        txtWtaxAmount.Text = ""
      
        Dim dt As DataTable = New DataTable
        dt = CustomFields(g_TableName)
        ' Custom text boxes are emptied and custom dropdowns are set to their first item. Rows
        ' whose validationType is neither "N" nor "V" are skipped.
        For Each dr In dt.Rows
            If dr("validationType") = "N" Then
                Dim txtName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                txtName.Text = ""
            ElseIf dr("validationType") = "V" Then
                Dim cboName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                cboName.SelectedIndex = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Switches editing on or off for the header inputs and for every "N" or "V" custom-field
    ''' control together. The transaction number, vendor code and name, total before discount,
    ''' withholding tax, down payment and the computed totals are not touched, so their Enabled
    ''' state stays as it was.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtVendorRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboDefVatInc.Enabled = mEnable

        Dim dt As DataTable = New DataTable
        dt = CustomFields(g_TableName)
        ' This uses the same control lookup as ClearFields. A listed field whose control is
        ' missing from pnlUDF makes TryCast return Nothing, and setting Enabled on it then raises
        ' an exception.
        For Each dr In dt.Rows
            If dr("validationType") = "N" Then
                Dim txtName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                txtName.Enabled = mEnable
            ElseIf dr("validationType") = "V" Then
                Dim cboName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                cboName.Enabled = mEnable
            End If
        Next
    End Sub

End Class
