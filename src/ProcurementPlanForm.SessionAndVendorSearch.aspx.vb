' Keeps the procurement plan's header fields in session state between requests and runs the vendor
' and item search popups. InitializeSession blanks every header key, SaveSession copies the header
' controls into those keys, and GetSession copies them back only when the stored delivery date
' parses as a date. Choosing a vendor from the search grid fills the vendor, payment-terms and
' currency fields, then PopulateDates works out the delivery date from the matching payment-term
' row. Changing the payment terms reruns that calculation. Closing stamps the plan header as
' Closed and redirects to the list page.
Imports System.Web
Imports System.Web.UI
Imports QCore
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Math


Partial Public Class ProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Sets all seventeen header keys to an empty string. An empty string is not a date, so a
    ''' GetSession call that follows leaves the controls as they are.
    ''' </summary>
    Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("VendorCode") = ""
        Session("VendorName") = ""
        Session("VendorContact") = ""
        Session("VendorRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("paymentTerms") = ""
        Session("Buyer") = ""
        Session("Remarks") = ""
        Session("department") = ""
        Session("budgetYear") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
        Session("cboWarehouse") = ""
    End Sub

    Sub GetSession()
        ' The delivery date marks whether a header was saved. Only that key is checked before all
        ' the others are copied back into the controls.
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtVendorCode.Text = Session("VendorCode")
            txtVendorName.Text = Session("VendorName")
            ' The document type combo is kept under the VendorContact key, and SaveSession writes
            ' it under the same key, so the pair stays consistent.
            cboDocType.SelectedValue = Session("VendorContact")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtVendorRefNo.Text = Session("VendorRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtBuyer.Text = Session("Buyer")
            txtRemarks.Text = Session("Remarks")
            cboDepartment.SelectedValue = Session("department")
            cboBudgetYear.SelectedValue = Session("budgetYear")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("cboWarehouse")
        End If
    End Sub

    ''' <summary>
    ''' Most text fields are trimmed, but Buyer and the exchange rate are stored exactly as typed.
    ''' Combos store their selected value.
    ''' </summary>
    Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("VendorCode") = Trim(txtVendorCode.Text)
        Session("VendorName") = Trim(txtVendorName.Text)
        Session("VendorContact") = cboDocType.SelectedValue
        Session("VendorRefNo") = Trim(txtVendorRefNo.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("Buyer") = txtBuyer.Text
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("department") = cboDepartment.SelectedValue
        Session("budgetYear") = cboBudgetYear.SelectedValue
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("cboWarehouse") = cboWarehouse.SelectedValue
    End Sub

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dtCustomer As New DataTable
        Dim dbHandler As New BasePage
        Dim sSQLCommand As String = ""

        ' Backslashes are doubled before escaping so that LIKE matches them literally. A null
        ' payment term becomes an empty string and a null currency becomes PHP, so a selected row
        ' always carries a currency.
        sSQLCommand = "select vendorname as customerName, " & _
                       "       code, " & _
                       "       ifnull(paymentTerms,'') as paymentTerms, " & _
                      " 	     ifnull(currencyCode,'PHP') as currencyCode " & _
                       "From vendor  " & _
                       "where vendorname like '%" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
                       "Order by vendorname "

        dtCustomer = dbHandler.GetSQLQuery(sSQLCommand, Session("dbName"))

        gvCustomerList.DataSource = dtCustomer
        gvCustomerList.DataBind()
        ' The script is registered under the key Popup, which the item search also uses. The
        ' selection handler hides the popup under its own key.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)

    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ' Cells are read by position, so the grid must show code, name, payment terms and currency
        ' in cells 0 to 3, in that order.
        Dim VendorCode As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim VendorName As String = gvCustomerList.SelectedRow.Cells(1).Text
        ' An empty GridView cell renders as &nbsp;. Decoding it gives a non-breaking space, which
        ' Trim removes, so a vendor with no terms yields an empty string.
        Dim PaymentTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text).Trim()
        Dim CurrencyCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(3).Text).Trim()

        txtVendorCode.Text = VendorCode
        ' GridView cells hold HTML-encoded text, so the name is decoded before it is shown, as are
        ' the payment terms and currency above. The code is used as it is.
        txtVendorName.Text = HttpUtility.HtmlDecode(VendorName)
        cboPaymentTerms.SelectedValue = PaymentTerms
        cboCurrency.SelectedValue = CurrencyCode

        ' Both branches reset the rate to 1. The user can edit it only for a non-PHP currency
        ' while the Post button is visible.
        If CurrencyCode <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True

        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        ' The delivery date is recalculated from the new vendor's terms, using the current
        ' document and posting dates.
        PopulateDates(PaymentTerms)

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    Sub PopulateDates(sPaymentTerms)
        Dim dtPayTerms As New DataTable
        Dim dbHandler As New BasePage
        Dim sSQLCommand As String = ""

        ' Blank or invalid dates are first set to today in MM/dd/yyyy, so the CDate calls below
        ' always have a valid base.
        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If
        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If
        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        ' If no payment-term row matches, the three dates keep only the defaults set above.
        sSQLCommand = "select DueDateBasedOn, " & _
                        "       StartMonths, " & _
                        "       StartDays " & _
                        "From paymentterms i " & _
                        "where paymentTypeCode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(sPaymentTerms)) & "' "

        dtPayTerms = dbHandler.GetSQLQuery(sSQLCommand, Session("dbName"))

        For Each rowPayTerm In dtPayTerms.Rows
            'check what date to base deliverydate from
            If rowPayTerm("DueDateBasedOn") = "Document Date" Then
                'check what interval and apply  
                If CDbl(rowPayTerm("StartMonths")) > 0 Then
                    ' DateAdd by months clamps to the last day of a shorter month, so the 31st
                    ' plus one month lands on the last day of the next month. When StartMonths and
                    ' StartDays are both zero, the delivery date is not recalculated.
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, rowPayTerm("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                End If
                ' Days are added onto the months result, so with StartMonths 1 and StartDays 10
                ' the delivery date is the base date plus one month and 10 days.
                If CDbl(rowPayTerm("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, rowPayTerm("StartDays"), If(CDbl(rowPayTerm("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                End If
            ElseIf rowPayTerm("DueDateBasedOn") = "Posting Date" Then
                'check what interval and apply  
                If CDbl(rowPayTerm("StartMonths")) > 0 Then
                    ' Posting-date terms use the transaction date as their base instead of the
                    ' document date.
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, rowPayTerm("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                End If
                If CDbl(rowPayTerm("StartDays")) > 0 Then
                    ' With StartMonths 0 and StartDays 30, the result is the transaction date plus
                    ' 30 days.
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, rowPayTerm("StartDays"), If(CDbl(rowPayTerm("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                End If
            ElseIf rowPayTerm("DueDateBasedOn") = "System Date" Then
                'check what interval and apply  
                If CDbl(rowPayTerm("StartMonths")) > 0 Then
                    ' System-date terms count from the current server time, not from any field on
                    ' the form.
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, rowPayTerm("StartMonths"), Now), "MM/dd/yyyy")
                End If
                If CDbl(rowPayTerm("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, rowPayTerm("StartDays"), If(CDbl(rowPayTerm("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                End If
            End If

            ' Only the first returned row is applied. A DueDateBasedOn value other than the three
            ' handled leaves the delivery date unchanged.
            Exit For
        Next
    End Sub

    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dtRep As New DataTable
        Dim dbHandler As New BasePage
        Dim sSQLCommand As String = ""
        ' A row matches when its name contains the text or its code equals it exactly. The exact
        ' match needs no backslash doubling because = does not treat backslash as a LIKE escape.
        ' Results are limited to purchase items of type Items, at most 25 rows.
        sSQLCommand = "select itmnme, " & _
                       "       itmcode " & _
                       "From Item i " & _
                       "where (itmnme like '%" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                       "        or itmcode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearchItem.Text)) & "') " & _
                       "   and ( (i.purchaseItem = 1 and i.itemType = 'Items') ) " & _
                       "Order by itmnme Limit 25 "
        dtRep = dbHandler.GetSQLQuery(sSQLCommand, Session("dbName"))
        gvItemList.DataSource = dtRep
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim sSql As String = ""
        Dim dbHandler As New BasePage

        ' Only header columns are set. The line join does not change which plan is closed, which
        ' is picked by its number: the transNo of a posted plan or the draftNo of a draft.
        sSql = "Update Procurementh h Left Join Procurementl l on h.transNo = l.transNo " &
                "SET    h.`status` = 'Closed', " &
                "   h.`dtClosed` = now(), " &
                "   h.`closedByUser` = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "', " &
                "   h.`closedFromModule` = 'Purchase Order' " &
                "Where (h.transNo='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' or h.draftNo='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "') "
        ' The closing user comes from the usercd session key and the time from the database clock.
        dbHandler.RunSQL(sSql, Session("dbName"))
        ' Redirect ends the current response, so the page does not render again after closing.
        Response.Redirect("ProcurementPlanlistForm.aspx")
    End Sub

    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        ' The existing dates are kept, so the new terms are applied to the current document and
        ' posting dates.
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

    Protected Sub EditRecord(ByVal sender As Object, ByVal e As EventArgs)
    End Sub


End Class
