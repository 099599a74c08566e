Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

#Region "Objects"
#End Region


#Region "Procedure"
    ''' <summary>
    ''' ViewData loads one invoice header into the form. It builds a column list of the custom
    ''' fields and picks the lookup column from the session status. It then copies the first
    ''' returned row into the header controls and the custom-field controls. If no row matches,
    ''' every control keeps its current value.
    ''' </summary>
    Sub ViewData()
        Dim objDB As New BasePage
        Dim dR As New DataTable
        Dim strQuery As String = ""
        Dim strFields As String = ""
        Dim mDt As New DataTable

        ' Each custom field becomes "ifnull(U_alias,'') as U_alias," with a trailing comma, so the
        ' list can sit just before wtaxamount in the select. For aliases Color and Size it gives
        ' "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as U_Size,". With no custom fields the
        ' string stays empty and the select goes straight from tax to wtaxamount.
        mDt = CustomFields(g_TableName)
        For Each drow In mDt.Rows
            If Trim(strFields) = "" Then
                strFields = "ifnull(U_" & drow("aliasID") & ",'') as U_" & drow("aliasID") & ","
            Else
                strFields = strFields & "ifnull(U_" & drow("aliasID") & ",'') as U_" & drow("aliasID") & ","
            End If
        Next

        ' Backslashes and single quotes are doubled before the number is put inside the quoted SQL
        ' literal. For example, O'N\1 becomes O''N\\1.
        Dim strTransNo As String = Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''")

        ' UCase makes the test ignore case, so "draft" or "Draft" also match. A draft is looked up
        ' by draftNo and any other status by transno. The two queries differ only in that WHERE
        ' column.
        If UCase(Session("stat")) = "DRAFT" Then

            ' The ifnull defaults mean a missing currency shows as PHP, a missing exchange rate as
            ' 1 and a missing downpayment as 0. approvalStat codes 1 to 4 become Pending,
            ' Approved, Rejected and For Edit. Any other code shows as empty text.
            strQuery = "select " &
                   "   transno, " &
                   "   brcode, " &
                   "   status, " &
                   "   transDate, " &
                   "   remarks, " &
                   "   deliveryDate, " &
                   "   documentDate, " &
                   "   customercode, " &
                   "   ifnull(v.customerName,'') as supplier, " &
                   "   ifnull(p.docType,'') as docType, " &
                   "   ifnull(p.downpayment,'0') as downpayment, " &
                   "   ifnull(p.currencyCode,'PHP') as currencyCode, " &
                   "   ifnull(p.exchangeRate,'1') as exchangeRate, " &
                   "   p.paymentTerms, " &
                   "   ifnull(p.docType,'') as docType, " &
                   "   customerRefNo, " &
                   "   totalBeforeDiscount, " &
                   "   discount, " &
                   "   IFNULL(freight, 0) AS freight, " &
                   "   tax, " &
                   "" & strFields & "" &
                       "   ifnull(wtaxamount,0) as wtaxamount, " &
                   "   /*buyer,*/ " &
                   "   totalPaymentDue, " &
                   "   amountBalance, " &
                   "   p.dtAdded, " &
                   "   p.addedByuser, " &
                   "   ifNUll((Case p.approvalStat " &
                           "           when 1 then 'Pending' " &
                           "           when 2 then 'Approved' " &
                           "           when 3 then 'Rejected' when 4 then 'For Edit' " &
                           "           Else '' " &
                           "           End),'') as approvalStat, " &
                           "   IFNULL(p.childBP, '') AS childBP " &
                    "From invoiceh p " &
                           "Left Join customer V on p.customercode = V.code " &
                    "Where p.draftNo='" & strTransNo & "'"

        Else
            strQuery = "select " &
                  "   transno, " &
                  "   brcode, " &
                  "   status, " &
                  "   transDate, " &
                  "   remarks, " &
                  "   deliveryDate, " &
                  "   documentDate, " &
                  "   customercode, " &
                  "   ifnull(v.customerName,'') as supplier, " &
                  "   ifnull(p.docType,'') as docType, " &
                  "   ifnull(p.downpayment,'0') as downpayment, " &
                  "   ifnull(p.currencyCode,'PHP') as currencyCode, " &
                  "   ifnull(p.exchangeRate,'1') as exchangeRate, " &
                  "   p.paymentTerms, " &
                  "   ifnull(p.docType,'') as docType, " &
                  "   customerRefNo, " &
                  "   totalBeforeDiscount, " &
                  "   discount, " &
                  "   IFNULL(freight, 0) AS freight, " &
                  "   tax, " &
                  "" & strFields & "" &
                      "   ifnull(wtaxamount,0) as wtaxamount, " &
                  "   /*buyer,*/ " &
                  "   totalPaymentDue, " &
                  "   amountBalance, " &
                  "   p.dtAdded, " &
                  "   p.addedByuser, " &
                  "   ifNUll((Case p.approvalStat " &
                          "           when 1 then 'Pending' " &
                          "           when 2 then 'Approved' " &
                          "           when 3 then 'Rejected' when 4 then 'For Edit' " &
                          "           Else '' " &
                          "           End),'') as approvalStat, " &
                          "   IFNULL(p.childBP, '') AS childBP " &
                   "From invoiceh p " &
                          "Left Join customer V on p.customercode = V.code " &
                   "Where p.transno='" & strTransNo & "'"
        End If


        ' The query runs against the database named in Session("dbName").
        dR = objDB.GetSQLQuery(strQuery, Session("dbName"))
        For Each drow In dR.Rows
            lblStatus.Text = drow("status")
            ' transDate, deliveryDate and documentDate go through CDate with no IsDate test, so
            ' these columns must hold dates. Only dtAdded below falls back to empty text.
            txtTransDate.Text = Format(CDate(drow("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The audit text holds an HTML line break. Quotes are stripped from the user name so
            ' it fits in the attribute. The date shows day, short month, year, weekday and 12-hour
            ' time.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(drow("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(drow("dtAdded")), Format(CDate(drow("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtRemarks.Text = drow("remarks")
            txtDeliveryDate.Text = Format(CDate(drow("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(drow("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = drow("customercode")
            txtCustomerName.Text = drow("supplier")
            ' Each SelectedValue assigned from the row must already be an item of that dropdown's
            ' list.
            cboPaymentTerms.SelectedValue = drow("paymentTerms")
            txtCustomerRefNo.Text = drow("customerRefNo")
            ' FormatNumber with 2 gives two decimals and digit grouping, so 1234.5 shows as
            ' 1,234.50. Freight, tax and wtaxamount below are assigned as returned, without this
            ' formatting.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(drow("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(drow("discount")), 2)
            txtFreight.Text = drow("freight")
            txtTax.Text = drow("tax")
            txtWtaxAmount.Text = drow("wtaxamount")
            txtDownPayment.Text = FormatNumber(CDbl(drow("downpayment")), 2)
            txtTotalPaymentDue.Text = FormatNumber(CDbl(drow("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(drow("amountBalance")), 2)
            cboDocType.SelectedValue = drow("docType")
            cboCurrency.SelectedValue = drow("currencyCode")
            ' The exchange rate is also cut to two decimals here, so 56.1234 shows as 56.12.
            txtExchangeRate.Text = FormatNumber(CDbl(drow("exchangeRate")), 2)
            lblApprovalStatus.Text = drow("approvalStat")
            lblAddedByUser.Text = drow("addedByuser")
            cboChildBP.SelectedValue = drow("childBP")

            ' Each custom field's control is found in pnlUDF by name: txtU_alias for
            ' validationType N and cboU_alias for V. Numeric text fields go through DisplayPrice.
            ' Any other dataType or validationType is left untouched. A missing control makes
            ' FindControl return Nothing.
            For Each drow1 In mDt.Rows
                If Trim(strFields) = "" Then
                    strFields = "ifnull(U_" & drow1("aliasID") & ",'') as U_" & drow1("aliasID") & ","
                Else
                    strFields = strFields & "ifnull(U_" & drow1("aliasID") & ",'') as U_" & drow1("aliasID") & ","
                End If

                Select Case drow1("dataType")
                    Case "A"
                        Select Case drow1("validationType")
                            Case "N"
                                Dim mText As TextBox = pnlUDF.FindControl("txtU_" & drow1("aliasID"))
                                mText.Text = drow("U_" & drow1("aliasID"))
                            Case "V"
                                Dim mCbo As DropDownList = pnlUDF.FindControl("cboU_" & drow1("aliasID"))
                                mCbo.SelectedValue = drow("U_" & drow1("aliasID"))
                        End Select
                    Case "N"
                        Select Case drow1("validationType")
                            Case "N"
                                Dim mText As TextBox = pnlUDF.FindControl("txtU_" & drow1("aliasID"))
                                mText.Text = DisplayPrice(drow("U_" & drow1("aliasID")))
                            Case "V"
                                Dim mCbo As DropDownList = pnlUDF.FindControl("cboU_" & drow1("aliasID"))
                                mCbo.SelectedValue = drow("U_" & drow1("aliasID"))
                        End Select
                End Select

            Next
            ' Only the first returned row fills the form.
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' ClearFields resets the header for a new entry. Amount boxes go to "0", while balance and
    ''' wtax amount go to empty text. SelectedIndex -1 clears the payment-term selection, and the
    ''' warehouse goes back to its first item. Doc type, currency, exchange rate, child BP and the
    ''' VAT-inclusive choice are not reset here.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""


        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        cboPaymentTerms.SelectedIndex = -1
        txtCustomerRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtDownPayment.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtRemarks.Text = ""
        txtBalance.Text = ""
        cboWarehouse.SelectedIndex = 0
        txtWtaxAmount.Text = ""

        Dim mDt As New DataTable

        mDt = CustomFields(g_TableName)

        ' Unlike ViewData, the reset checks only validationType and not dataType. Custom text
        ' boxes are emptied and custom dropdowns return to their first item.
        For Each drow1 In mDt.Rows
            Select Case drow1("validationType")
                Case "N"
                    Dim mText As TextBox = pnlUDF.FindControl("txtU_" & drow1("aliasID"))
                    mText.Text = ""
                Case "V"
                    Dim mCbo As DropDownList = pnlUDF.FindControl("cboU_" & drow1("aliasID"))
                    mCbo.SelectedIndex = 0
            End Select
        Next
    End Sub
    ''' <summary>
    ''' EnableFields switches the user-editable header inputs and every custom-field control on or
    ''' off together. Computed totals, balance, down payment, wtax amount, customer code and name,
    ''' transaction number, currency and exchange rate are not changed by it.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboDefVatInc.Enabled = mEnable
        cboChildBP.Enabled = mEnable

        Dim mDt As New DataTable

        ' The custom-field list is fetched again on every call, so the controls toggled always
        ' follow the current definitions for g_TableName.
        mDt = CustomFields(g_TableName)

        For Each drow1 In mDt.Rows
            Select Case drow1("validationType")
                Case "N"
                    Dim mText As TextBox = pnlUDF.FindControl("txtU_" & drow1("aliasID"))
                    mText.Enabled = mEnable
                Case "V"
                    Dim mCbo As DropDownList = pnlUDF.FindControl("cboU_" & drow1("aliasID"))
                    mCbo.Enabled = mEnable
            End Select
        Next
    End Sub
#End Region

End Class
