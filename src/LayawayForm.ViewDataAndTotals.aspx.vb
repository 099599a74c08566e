' Loads one layaway header from invoiceh, joined to customer, into the page's controls, normalizes
' the amount boxes and recomputes the payment due, and clears or locks the form. Custom fields
' come from CustomFields(g_TableName). Each row's aliasID names both a U_ column in the query and
' a txtU_ or cboU_ control in pnlUDF, so those controls must already exist in pnlUDF before
' ViewData, ClearFields or EnableFields runs. ViewData chooses its lookup key from Session("stat")
' and queries the database named by Session("dbName").
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every amount box is first rewritten to two decimals, and any non-numeric or empty text
    ''' becomes "0.00", so the CDbl calls in the final sum never see blank input.
    ''' </summary>
    Sub ComputeTotalPaymentDue()
        If IsNumeric(txtTotalBeforeDiscount.Text) = True Then
            ' FormatNumber can add group separators, such as 1234.5 becoming "1,234.50", and that
            ' formatted text is what the final sum converts back with CDbl.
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

        ' Due is before-discount plus freight plus tax, minus discount, down payment and
        ' withholding tax. For example 1,000.00 + 50.00 + 120.00 - 100.00 - 200.00 - 10.00 gives
        ' 860.00. Nothing stops the result from going below zero.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text) _
                                              - CDbl(txtDownPayment.Text) - CDbl(txtWtaxAmount.Text), 2)

    End Sub
    ''' <summary>
    ''' Builds one header query, runs it, and copies the first returned row into the header controls
    ''' and the custom field controls.
    ''' </summary>
    Sub ViewData()
        Dim mdbQuery As New BasePage()
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mFieldNames As String = ""

        Dim mDtColumn As New DataTable
        mDtColumn = CustomFields(g_TableName)
        ' Each custom field adds "ifnull(U_alias,'') as U_alias," to the select list. The trailing
        ' comma is absorbed because the wtaxamount column always follows mFieldNames in the SQL.
        ' With no custom fields the string stays empty and the query still parses.
        For Each dr In mDtColumn.Rows

            If Trim(mFieldNames) = "" Then
                mFieldNames = "ifnull(U_" & dr("aliasID") & ",'')" & " as U_" & dr("aliasID") & ","
            Else
                mFieldNames = mFieldNames & "ifnull(U_" & dr("aliasID") & ",'')" & " as U_" & dr("aliasID") & ","
            End If

        Next
        ' A draft is looked up by draftNo and anything else by transno. The two queries are
        ' otherwise identical, and in both the typed number is trimmed and passed through
        ' MySqlHelper.EscapeString before being embedded.
        If UCase(Session("stat")) = "DRAFT" Then
            mSQL = "select " _
                & "   transno, " _
                & "   brcode, " _
                & "   status, " _
                & "   transDate, " _
                & "   remarks, " _
                & "   deliveryDate, " _
                & "   documentDate, " _
                & "   customercode, " _
                & "   ifnull(v.customerName,'') as supplier, " _
                & "   ifnull(p.docType,'') as docType, " _
                & "   ifnull(p.downpayment,'0') as downpayment, " _
                & "   ifnull(p.currencyCode,'PHP') as currencyCode, " _
                & "   ifnull(p.exchangeRate,'1') as exchangeRate, " _
                & "   p.paymentTerms, " _
                & "   ifnull(p.docType,'') as docType, " _
                & "   customerRefNo, " _
                & "   totalBeforeDiscount, " _
                & "   discount, " _
                & "   freight, " _
                & "   tax, " _
                & mFieldNames _
                & "   ifnull(wtaxamount,0) as wtaxamount, " _
                & "   /*buyer,*/ " _
                & "   totalPaymentDue, " _
                & "   amountBalance, " _
                & "   p.dtAdded, " _
                & "   p.addedByuser, " _
                & "   ifNUll((Case p.approvalStat " _
           & "           when 1 then 'Pending'" _
           & "            when 2 then 'Approved'" _
           & "            when 3 then 'Rejected'" _
           & " when 4 then 'For Edit'" _
           & "            Else ''" _
           & "            End),'') as approvalStat" _
                & " From invoiceh p" _
                & " Left Join customer V on p.customercode = V.code" _
                & " Where p.draftNo='" & MySqlHelper.EscapeString(Trim(Me.txtTransNo.Text)) & "'"
        Else
            mSQL = "select " _
             & "   transno, " _
             & "   brcode, " _
             & "   status, " _
             & "   transDate, " _
             & "   remarks, " _
             & "   deliveryDate, " _
             & "   documentDate, " _
             & "   customercode, " _
             & "   ifnull(v.customerName,'') as supplier, " _
             & "   ifnull(p.docType,'') as docType, " _
             & "   ifnull(p.downpayment,'0') as downpayment, " _
             & "   ifnull(p.currencyCode,'PHP') as currencyCode, " _
             & "   ifnull(p.exchangeRate,'1') as exchangeRate, " _
             & "   p.paymentTerms, " _
             & "   ifnull(p.docType,'') as docType, " _
             & "   customerRefNo, " _
             & "   totalBeforeDiscount, " _
             & "   discount, " _
             & "   freight, " _
             & "   tax, " _
             & mFieldNames _
             & "   ifnull(wtaxamount,0) as wtaxamount, " _
             & "   /*buyer,*/ " _
             & "   totalPaymentDue, " _
             & "   amountBalance, " _
             & "   p.dtAdded, " _
             & "   p.addedByuser, " _
             & "   ifNUll((Case p.approvalStat " _
           & "           when 1 then 'Pending'" _
           & "            when 2 then 'Approved'" _
           & "            when 3 then 'Rejected'" _
           & " when 4 then 'For Edit'" _
           & "            Else ''" _
           & "            End),'') as approvalStat" _
             & " From invoiceh p" _
             & " Left Join customer V on p.customercode = V.code" _
             & " Where p.transno='" & MySqlHelper.EscapeString(Trim(Me.txtTransNo.Text)) & "'"
        End If
        ' The query runs through a BasePage instance against the database named in the session.
        mTable = mdbQuery.GetSQLQuery(mSQL, Session("dbName"))
        ' Only the first row is used, because of the Exit For at the end of the loop. If no row
        ' matches, every control keeps its current value.
        For Each dr In mTable.Rows
            lblStatus.Text = dr("status")
            Me.txtTransDate.Text = Format(CDate(dr("transDate")), "MM/dd/yyyy")
            Me.lblStatus.Attributes("title") = "Audit Trail"
            ' The popover text is HTML with a line break. Single quotes are stripped from the user
            ' name, and the added date is shown only when dtAdded parses as a date.
            Me.lblStatus.Attributes("data-content") = "Added By: " & Replace(dr("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(dr("dtAdded")) = True, Format(CDate(dr("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtRemarks.Text = dr("remarks")
            ' The transaction, delivery and document dates go through CDate directly, unlike
            ' freight, which gets a DBNull check below.
            Me.txtDeliveryDate.Text = Format(CDate(dr("deliveryDate")), "MM/dd/yyyy")
            Me.txtDocumentDate.Text = Format(CDate(dr("documentDate")), "MM/dd/yyyy")
            Me.txtCustomerCode.Text = dr("customercode")
            Me.txtCustomerName.Text = dr("supplier")
            ' Assigning SelectedValue needs the list already bound with the stored value among its
            ' items. The same holds for the document type and currency lists below.
            Me.cboPaymentTerms.SelectedValue = dr("paymentTerms")
            Me.txtCustomerRefNo.Text = dr("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr("discount")), 2)
            txtFreight.Text = FormatNumber(If(IsDBNull(dr("freight")), 0, CDbl(dr("freight"))), 2)
            ' Tax and withholding tax are copied as raw text, unlike the other amounts.
            ' ComputeTotalPaymentDue later rewrites them to two decimals.
            txtTax.Text = dr("tax")
            txtWtaxAmount.Text = dr("wtaxamount")
            txtDownPayment.Text = FormatNumber(CDbl(dr("downpayment")), 2)

            ' The due and balance come from the stored row rather than from
            ' ComputeTotalPaymentDue, so they show what was saved.
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(dr("amountBalance")), 2)
            cboDocType.SelectedValue = dr("docType")

            cboCurrency.SelectedValue = dr("currencyCode")

            ' The exchange rate is displayed rounded to two decimals.
            txtExchangeRate.Text = FormatNumber(CDbl(dr("exchangeRate")), 2)
            lblApprovalStatus.Text = dr("approvalStat")
            Me.lblAddedByUser.Text = dr("addedByuser")
            ' Each custom field is filled according to its dataType (A or N) and validationType. N
            ' writes to a TextBox named txtU_alias, and V selects a value in a DropDownList named
            ' cboU_alias. Other combinations are left untouched.
            For Each drUdf In mDtColumn.Rows
                If Trim(mFieldNames) = "" Then
                    mFieldNames = "ifnull(U_" & drUdf("aliasID") & ",'')" & " as U_" & drUdf("aliasID") & ","
                Else
                    mFieldNames = mFieldNames & "ifnull(U_" & drUdf("aliasID") & ",'')" & " as U_" & drUdf("aliasID") & ","
                End If
                If drUdf("dataType") = "A" Then
                    Select Case drUdf("validationType")
                        Case "N"
                            ' TryCast yields Nothing if the control is missing or of another type,
                            ' so the matching control must exist in pnlUDF.
                            Dim txtTextField As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUdf("aliasID")), TextBox)
                            txtTextField.Text = dr("U_" & drUdf("aliasID"))

                        Case "V"
                            Dim cboField As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUdf("aliasID")), DropDownList)
                            cboField.SelectedValue = dr("U_" & drUdf("aliasID"))

                    End Select
                ElseIf drUdf("dataType") = "N" Then
                    Select Case drUdf("validationType")
                        Case "N"
                            Dim txtTextField As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUdf("aliasID")), TextBox)
                            ' Numeric free-entry fields are shown through DisplayPrice instead of
                            ' being copied as raw text.
                            txtTextField.Text = DisplayPrice(dr("U_" & drUdf("aliasID")))

                        Case "V"
                            Dim cboField As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUdf("aliasID")), DropDownList)
                            cboField.SelectedValue = dr("U_" & drUdf("aliasID"))

                    End Select
                End If
            Next
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Resets the header for a new entry. Most amounts become "0", while the balance and
    ''' withholding tax are left blank, and ComputeTotalPaymentDue turns the blank withholding tax
    ''' into "0.00".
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
        ' An index of -1 clears the payment terms selection. The warehouse list, by contrast, is
        ' set to its first item, so it needs at least one item.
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

        Dim mDtColumn As New DataTable
        mDtColumn = CustomFields(g_TableName)
        For Each dr In mDtColumn.Rows
            ' Custom field controls are reset by validationType alone, whatever their dataType:
            ' text boxes are emptied and drop-downs go back to their first item.
            Select Case dr("validationType")
                Case "N"
                    Dim txtTextField As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtTextField.Text = ""
                Case "V"
                    Dim cboField As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboField.SelectedIndex = 0
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Switches editability of the user-entered header fields and of every custom field control.
    ''' Customer code and name, currency, before-discount total, down payment, withholding tax and
    ''' the computed totals are not changed here.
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
        Dim mDtColumn As New DataTable
        mDtColumn = CustomFields(g_TableName)
        ' The custom field loop follows ClearFields: controls are found by the same names and
        ' matched by validationType only.
        For Each dr In mDtColumn.Rows
            Select Case dr("validationType")
                Case "N"
                    Dim txtTextField As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtTextField.Enabled = mEnable
                Case "V"
                    Dim cboField As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboField.Enabled = mEnable
            End Select
        Next
    End Sub
End Class
