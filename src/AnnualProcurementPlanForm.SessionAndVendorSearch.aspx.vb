' Keeps the procurement plan's header fields in the user's session and restores them onto the
' form. It also handles the vendor and item search popups, the delivery dates derived from payment
' terms, and the Close and Approve actions. SaveSession copies the controls into session keys, and
' GetSession copies them back. SaveSessionWeb lets client script store part of the same keys
' without a full postback. Picking a vendor fills its code, name, terms and currency, then calls
' PopulateDates. Queries run through BasePage against the database named in Session("dbName"), and
' popups are opened or hidden by registering client script.
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Partial Public Class AnnualProcurementPlanForm
    Inherits System.Web.UI.Page

    Public Sub GetSession()
        ' A valid DeliveryDate is the sign that a saved header exists. If it is missing or does
        ' not parse as a date, no field is restored and the form keeps its current values.
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtTransDate.Text = Session("transdate")
            txtVendorCode.Text = Session("VendorCode")
            txtVendorName.Text = Session("VendorName")
            ' The document type dropdown is kept under the VendorContact key, and SaveSession
            ' writes it to the same key.
            cboDocType.SelectedValue = Session("VendorContact")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtVendorRefNo.Text = Session("VendorRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtBuyer.Text = Session("Buyer")
            txtRemarks.Text = Session("Remarks")
            cboBudgetYear.SelectedValue = Session("budgetYear")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
        End If
    End Sub
    Public Sub SaveSession()
        ' Most values are trimmed before storing, but Buyer and exchangeRate are stored as typed.
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("transDate") = Trim(txtTransDate.Text)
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
        Session("budgetYear") = cboBudgetYear.SelectedValue
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
    End Sub

    ''' <summary>
    ''' EnableSession is needed so this Shared method can reach HttpContext.Current.Session. Only
    ''' eleven keys are written, so transDate, paymentTerms, budgetYear, currencyCode and
    ''' exchangeRate keep whatever values they already had. The method always returns "Saved".
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(DeliveryDate As String, DocumentDate As String, VendorCode As String, VendorName As String, VendorContact As String, VendorRefNo As String, Discount As String, Freight As String, Tax As String, Buyer As String, Remarks As String) As String
        HttpContext.Current.Session("DeliveryDate") = Trim(DeliveryDate)
        HttpContext.Current.Session("DocumentDate") = Trim(DocumentDate)
        HttpContext.Current.Session("VendorCode") = Trim(VendorCode)
        HttpContext.Current.Session("VendorName") = Trim(VendorName)
        HttpContext.Current.Session("VendorContact") = Trim(VendorContact)
        HttpContext.Current.Session("VendorRefNo") = Trim(VendorRefNo)
        HttpContext.Current.Session("Discount") = Trim(Discount)
        HttpContext.Current.Session("Freight") = Trim(Freight)
        HttpContext.Current.Session("Tax") = Trim(Tax)
        HttpContext.Current.Session("Buyer") = Trim(Buyer)
        HttpContext.Current.Session("Remarks") = Trim(Remarks)
        Return "Saved"
    End Function

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        ' The column is aliased customerName for the grid. Null terms become an empty string and a
        ' null currency becomes PHP, so every cell that the selection handler reads has a value.
        ' Backslashes are doubled after escaping because LIKE treats a backslash as its own escape
        ' character. An empty search produces '%%', which lists every vendor.
        strSQL = "select vendorname as customerName, " _
                & "       code, " _
                & "       ifnull(paymentTerms,'') as paymentTerms, " _
                & "       ifnull(currencyCode,'PHP') as currencyCode " _
                & "From vendor " _
                & " where vendorname like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " _
                & "Order by vendorname "
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()
        ' A postback hides the popup, so this script reopens it to show the results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim strCustomerCode As String
        Dim strCustomerName As String
        Dim strPaymentTerms As String
        Dim strCurrencyCode As String
        ' Cells are read by position, so the grid's columns must stay in this order: code, name,
        ' payment terms, currency.
        strCustomerCode = gvCustomerList.SelectedRow.Cells(0).Text
        strCustomerName = gvCustomerList.SelectedRow.Cells(1).Text
        ' A GridView renders an empty cell as &nbsp;. HtmlDecode turns it into a non-breaking
        ' space, and Trim removes that, so a vendor without terms yields an empty string.
        strPaymentTerms = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text).Trim()
        strCurrencyCode = gvCustomerList.SelectedRow.Cells(3).Text
        txtVendorCode.Text = strCustomerCode
        txtVendorName.Text = HttpUtility.HtmlDecode(strCustomerName)
        cboPaymentTerms.SelectedValue = strPaymentTerms
        cboCurrency.SelectedValue = strCurrencyCode
        ' For a non-PHP currency, the rate can be edited only while btnPost is visible. In every
        ' case the rate is reset to 1.
        If strCurrencyCode <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If
        PopulateDates(strPaymentTerms)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub
    ''' <summary>
    ''' Gives any blank or invalid date a default of today, then looks up the payment term and moves
    ''' the delivery date forward from the base chosen by DueDateBasedOn. Months are added first and
    ''' days after. For example, with StartMonths 2 and StartDays 0, the delivery date is the base
    ''' plus two months. If both offsets are zero or negative, the delivery date is left as it was.
    ''' If the term matches no row, only the defaults are applied.
    ''' </summary>
    Sub PopulateDates(sPaymentTerms)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        ' These defaults must come before the loop, because the Document Date and Posting Date
        ' cases call CDate on these textboxes.
        If IsDate(txtDeliveryDate.Text) = False Then
            txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        End If
        If IsDate(txtTransDate.Text) = False Then
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        End If
        If IsDate(txtDocumentDate.Text) = False Then
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
        End If
        strSQL = "select DueDateBasedOn, " _
               & "       StartMonths, " _
               & "       StartDays " _
               & "From paymentterms i " _
               & "where paymentTypeCode = '" & MySqlHelper.EscapeString(Trim(sPaymentTerms)) & "' "
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        ' Only the first matching row is used; Exit For stops the loop after it.
        For Each dr As Object In dt.Rows
            Select Case dr("DueDateBasedOn")
                Case "Document Date"
                    If CDbl(dr("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    ' When both offsets are positive, this day offset is added onto the month
                    ' result. StartMonths 1 with StartDays 15 gives the base date plus one month
                    ' and 15 days.
                    If CDbl(dr("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(CDbl(dr("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If
                Case "Posting Date"
                    If CDbl(dr("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(dr("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(CDbl(dr("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If
                ' Now() includes the time of day, but Format keeps only the date part.
                Case "System Date"
                    If CDbl(dr("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), Now()), "MM/dd/yyyy")
                    End If
                    If CDbl(dr("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(CDbl(dr("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now())), "MM/dd/yyyy")
                    End If
            End Select
            Exit For
        Next
    End Sub

    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        ' Matches items whose name contains the search text or whose code equals it exactly. The
        ' exact match uses =, which is not a LIKE pattern, so backslashes are not doubled there.
        ' Results are limited to purchase items of type 'Items'.
        strSQL = "select itmnme, " _
                & "       itmcode " _
                & "From Item i " _
                & "where (itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " _
                & "        or itmcode = '" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text)) & "') " _
                & "   and ( (i.purchaseItem = 1 and i.itemType = 'Items') ) " _
                & "Order by itmnme "
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim strSQL As String = ""
        Dim bp As New BasePage
        ' The Left Join lets the header close even when it has no lines. Every line of the plan
        ' has its open quantity set to 0. The closing user is taken from Session("usercd").
        strSQL = "Update AProcurementh h " _
               & "Left Join AProcurementl l on h.transNo = l.transNo " _
               & "SET " _
               & "   h.`status` = 'Closed', " _
               & "   h.`dtClosed` = now(), " _
               & "   h.`closedByUser` = '" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "', " _
               & "   h.`closedFromModule` = 'APP', " _
               & "   l.`openqty` = '0' " _
               & "Where h.transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
        bp.RunSQL(strSQL, Session("dbName"))
        ' The redirect ends the request, so nothing after this line runs.
        Response.Redirect("AnnualProcurementPlanlistForm.aspx")
    End Sub
    Protected Sub btnApproved_Click(sender As Object, e As EventArgs) Handles btnApproved.Click
        Dim strSQL As String = ""
        Dim bp As New BasePage
        'approve AP
        strSQL = "Update AProcurementh  " _
               & "SET " _
               & "   `status` = 'Approved' " _
               & "Where transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
        bp.RunSQL(strSQL, Session("dbName"))
        'close PR
        strSQL = "Update Procurementh h " _
               & "Join  Procurementl l on h.transNo=l.transNo " _
               & "Join  AProcurementl a on a.basedFrom=l.lineID " _
               & "SET    h.`status` = 'Closed' " _
               & "Where a.transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
        bp.RunSQL(strSQL, Session("dbName"))
        Response.Redirect("AnnualProcurementPlanlistForm.aspx")
    End Sub

    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        ' When the terms change, the delivery date is worked out again, and the other dates are
        ' filled with today if they are still blank.
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub
    Protected Sub EditRecord(sender As Object, e As EventArgs)
    End Sub
End Class
