' Recomputes the credit memo's payment total, loads a saved header into the form, resets the form
' and switches its editability. ViewData, ClearFields and EnableFields each walk the rows from
' CustomFields(g_TableName) and find user-defined controls in pnlUDF named "txtU_" or "cboU_" plus
' the row's aliasID, so those controls must already exist in the panel before any of these methods
' runs. ComputeTotalPaymentDue reads and rewrites the amount text boxes in place, and a customer
' lookup decides whether tax applies. Session supplies the database name, tax rate and draft
' status.
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each of the four amount boxes is rewritten to two decimals, and any non-numeric text becomes
    ''' "0.00", so the CDbl calls further down cannot fail on these boxes.
    ''' </summary>
    Sub ComputeTotalPaymentDue()
        'Checking
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtWtaxAmount.Text) Then
            txtWtaxAmount.Text = FormatNumber(CDbl(txtWtaxAmount.Text), 2)
        Else
            txtWtaxAmount.Text = "0.00"
        End If

        Dim discountP As Double
        ' With the VAT-inclusive flag set to "Y" and a non-zero discount, the discount is divided
        ' by 1.12 before it is subtracted; for example, 112.00 becomes 100.00.
        If cboDefVatInc.SelectedValue = "Y" And CDbl(txtDiscount.Text) <> 0 Then
            discountP = CDbl(txtDiscount.Text) / 1.12
        Else
            discountP = CDbl(txtDiscount.Text)
        End If

        Dim SQL As String
        Dim boP As New BasePage
        Dim dt As New DataTable
        ' A row comes back only when the customer's ECVatGroup is one of the three listed codes;
        ' the code is escaped with MySqlHelper.EscapeString before being embedded.
        SQL = "select ECVatGroup from customer where `code` = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "' AND ECVatGroup IN ('ONREG','VOX','VOZ') "

        dt = boP.GetSQLQuery(SQL, Session("dbname"))

        ' For a matching customer, tax is zero and the discount goes back to the full entered
        ' amount, undoing the 1.12 division above.
        If dt.Rows.Count > 0 Then
            txtTax.Text = 0
            discountP = CDbl(txtDiscount.Text)
        Else

            ' Otherwise tax is the total before discount times Session("taxrate")/100; for
            ' example, 1,000.00 at rate 12 gives 120.00, and the discount does not reduce the
            ' taxed base.
            txtTax.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) * (Session("taxrate") / 100), 2)

        End If

        ' Worked example: 1,000.00 + 50.00 freight + 120.00 tax - 100.00 discount - 10.00
        ' withholding gives 1,060.00.
        txtTotalPaymentDue.Text = FormatNumber((CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text)) - (discountP) - CDbl(txtWtaxAmount.Text), 2)

    End Sub

    Sub ViewData()
        Dim bo As New BasePage
        Dim dtHeader As New DataTable
        Dim sqlHeader As String = ""
        Dim sqlCustomFields As String = ""

        ' Builds one "ifnull(U_alias,'') as U_alias," fragment per custom field. Each fragment
        ' ends with a comma because the fragments sit between "tax," and "wtaxamount" in the
        ' column list.
        Dim ds As New DataTable
        ds = CustomFields(g_TableName)
        For Each r As Object In ds.Rows
            If Trim(sqlCustomFields) = "" Then
                sqlCustomFields = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            Else
                sqlCustomFields += "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next


        ' UCase makes the "DRAFT" match case-insensitive. Drafts are looked up by draftno and
        ' everything else by transno; both branches select the same columns.
        If UCase(Session("stat")) = "DRAFT" Then
            sqlHeader = "select" & _
                        "    transno,    brcode,    status,    transDate,    remarks,    deliveryDate,    documentDate,    customercode,    ifnull(v.customerName,'') as supplier,    ifnull(p.docType,'') as docType,    ifnull(p.currencyCode,'PHP') as currencyCode,    ifnull(p.exchangeRate,'1') as exchangeRate,    p.paymentTerms,    customerRefNo,    totalBeforeDiscount,    discount,    freight,    tax, " & sqlCustomFields & _
                        "   ifnull(wtaxamount,0) as wtaxamount,    /*buyer,*/    totalPaymentDue,    amountBalance,    p.dtAdded,    p.addedByuser,    " & _
                        "ifNUll((Case p.approvalStat  " & _
                        "          when 1 then 'Pending' " & _
                        "          when 2 then 'Approved' " & _
                        "          when 3 then 'Rejected' when 4 then 'For Edit' " & _
                        "          Else '' " & _
                        "       End),'') as approvalStat " & _
                        "From arcreditmemoh p Left Join customer V on p.customercode = V.code " & _
                        "Where p.draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        Else
            sqlHeader = "select" & _
                        "    transno,    brcode,    status,    transDate,    remarks,    deliveryDate,    documentDate,    customercode,    ifnull(v.customerName,'') as supplier,    ifnull(p.docType,'') as docType,    ifnull(p.currencyCode,'PHP') as currencyCode,    ifnull(p.exchangeRate,'1') as exchangeRate,    p.paymentTerms,    customerRefNo,    totalBeforeDiscount,    discount,    freight,    tax, " & sqlCustomFields & _
                        "   ifnull(wtaxamount,0) as wtaxamount,    /*buyer,*/    totalPaymentDue,    amountBalance,    p.dtAdded,    p.addedByuser,    " & _
                        "ifNUll((Case p.approvalStat  " & _
                        "          when 1 then 'Pending' " & _
                        "          when 2 then 'Approved' " & _
                        "          when 3 then 'Rejected' when 4 then 'For Edit' " & _
                        "          Else '' " & _
                        "       End),'') as approvalStat " & _
                        "From arcreditmemoh p Left Join customer V on p.customercode = V.code " & _
                        "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        End If

        dtHeader = bo.GetSQLQuery(sqlHeader, Session("dbName"))

        ' Only the first row is used because of the Exit For below; when nothing matches, the form
        ' keeps whatever it already showed.
        For Each r As Object In dtHeader.Rows
            lblStatus.Text = r("status")
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The popover text strips apostrophes from the user name and shows the add date only
            ' when dtAdded parses as a date.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(r("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(r("dtAdded")), Format(CDate(r("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtRemarks.Text = r("remarks")
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = r("customercode")
            txtCustomerName.Text = r("supplier")
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            txtCustomerRefNo.Text = r("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            ' A null freight is shown as 0.00; the other amounts go through CDbl unchecked.
            txtFreight.Text = FormatNumber(CDbl(IIf(IsDBNull(r("freight")), 0, r("freight"))), 2)
            ' Tax and withholding are copied as stored, without two-decimal formatting;
            ' ComputeTotalPaymentDue formats withholding when it next runs.
            txtTax.Text = r("tax")
            txtWtaxAmount.Text = r("wtaxamount")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(r("amountBalance")), 2)
            cboDocType.SelectedValue = r("docType")

            cboCurrency.SelectedValue = r("currencyCode")
            txtExchangeRate.Text = FormatNumber(CDbl(r("exchangeRate")), 2)
            lblApprovalStatus.Text = r("approvalStat")
            lblAddedByUser.Text = r("addedByuser")

            'user defined field values
            For Each rCustomFields As Object In ds.Rows
                If Trim(sqlCustomFields) = "" Then
                    sqlCustomFields = "ifnull(U_" & rCustomFields("aliasID") & ",'') as U_" & rCustomFields("aliasID") & ","
                Else
                    sqlCustomFields += "ifnull(U_" & rCustomFields("aliasID") & ",'') as U_" & rCustomFields("aliasID") & ","
                End If

                ' Alphanumeric ("A") values are copied raw into text boxes, while numeric ("N")
                ' values pass through DisplayPrice. For either data type, validation type "V" sets
                ' a dropdown's selected value, and the value must exist in that list.
                If rCustomFields("dataType") = "A" Then
                    Select Case rCustomFields("validationType")
                        Case "N"
                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & rCustomFields("aliasID"))
                            txt.Text = r("U_" & rCustomFields("aliasID"))
                        Case "V"
                            Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & rCustomFields("aliasID"))
                            cbo.SelectedValue = r("U_" & rCustomFields("aliasID"))
                    End Select
                ElseIf rCustomFields("dataType") = "N" Then
                    Select Case rCustomFields("validationType")
                        Case "N"
                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & rCustomFields("aliasID"))
                            txt.Text = DisplayPrice(r("U_" & rCustomFields("aliasID")))
                        Case "V"
                            Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & rCustomFields("aliasID"))
                            cbo.SelectedValue = r("U_" & rCustomFields("aliasID"))
                    End Select
                End If
            Next
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Sets the form to blank values for a new entry; the amount boxes get "0" so later numeric
    ''' parsing succeeds.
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
        txtTotalPaymentDue.Text = "0"
        txtRemarks.Text = ""
        txtBalance.Text = ""

        'Clearing
        cboPaymentTerms.SelectedIndex = 0
        ' txtDocCurrency takes the value of whichever currency is first in the list, and the
        ' exchange rate resets to 1.
        cboCurrency.SelectedIndex = 0
        txtExchangeRate.Text = "1"
        txtDocCurrency.Text = cboCurrency.SelectedValue
        cboWarehouse.SelectedIndex = 0

        ' Withholding is left empty rather than "0"; ComputeTotalPaymentDue turns that into "0.00"
        ' when it next runs.
        txtWtaxAmount.Text = ""

        'user define fields
        Dim ds As New DataTable
        ds = CustomFields(g_TableName)
        For Each r As Object In ds.Rows
            ' Custom text boxes are emptied and custom dropdowns go back to their first item;
            ' validation types other than "N" and "V" are skipped.
            Select Case r("validationType")
                Case "N"
                    Dim txt As TextBox = pnlUDF.FindControl("txtU_" & r("aliasID"))
                    txt.Text = ""
                Case "V"
                    Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & r("aliasID"))
                    cbo.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Enables or disables the editable header inputs together; txtTransNo, the customer code and
    ''' name, and the computed totals are not changed here.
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
        txtRemarks.Enabled = mEnable
        cboDocType.Enabled = mEnable
        cbosalesPerson.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtExchangeRate.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboDefVatInc.Enabled = mEnable

        Dim dt As New DataTable
        dt = CustomFields(g_TableName)
        ' Custom fields follow the same flag through the same "txtU_" and "cboU_" naming used by
        ' ViewData and ClearFields.
        For Each r As Object In dt.Rows
            Select Case r("validationType")
                Case "N"
                    Dim txt As TextBox = pnlUDF.FindControl("txtU_" & r("aliasID"))
                    txt.Enabled = mEnable
                Case "V"
                    Dim cbo As DropDownList = pnlUDF.FindControl("cboU_" & r("aliasID"))
                    cbo.Enabled = mEnable
            End Select
        Next
    End Sub
End Class
