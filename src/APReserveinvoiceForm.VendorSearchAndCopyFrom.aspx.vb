' Handles vendor lookup and copy-from for the page, plus a page method that keeps header fields in
' session. A search postback matches vendors by name or code and binds them to gvCustomerList.
' Picking a row fills the vendor code, name and payment terms, recomputes the delivery date from
' those terms, and enables the copy-from button. Copy-from then lists open purchase orders for the
' vendor code now on the form, so a vendor must be chosen first. Every query runs against the
' database named by Session("dbName"), and each postback handler ends by registering a client
' script call.
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI
Imports Newtonsoft.Json
Imports System.Web
Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared page method callable from client script with session access; it trims each argument
    ''' and stores it under a fixed session key, overwriting any earlier value, then returns the
    ''' constant "Saved" as an acknowledgement.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal DeliveryDate As String, ByVal DocumentDate As String,
                                     ByVal CustomerCode As String, ByVal CustomerName As String,
                                     ByVal paymentTerms As String, ByVal CustomerRefNo As String,
                                     ByVal Discount As String, ByVal Freight As String,
                                     ByVal Tax As String, ByVal salesPerson As String,
                                     ByVal Remarks As String) As String

        HttpContext.Current.Session("DeliveryDate") = Trim(DeliveryDate)
        HttpContext.Current.Session("DocumentDate") = Trim(DocumentDate)
        HttpContext.Current.Session("CustomerCode") = Trim(CustomerCode)
        HttpContext.Current.Session("CustomerName") = Trim(CustomerName)
        HttpContext.Current.Session("paymentTerms") = Trim(paymentTerms)
        HttpContext.Current.Session("CustomerRefNo") = Trim(CustomerRefNo)
        HttpContext.Current.Session("Discount") = Trim(Discount)
        HttpContext.Current.Session("Freight") = Trim(Freight)
        HttpContext.Current.Session("Tax") = Trim(Tax)
        HttpContext.Current.Session("salesPerson") = Trim(salesPerson)
        HttpContext.Current.Session("Remarks") = Trim(Remarks)

        Return "Saved"
    End Function

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim dm As New BasePage

        Dim sql As String = ""

        ' Backslashes are escaped for the SQL string and again for LIKE, and single quotes are
        ' doubled, to match them literally. The same term is matched against both the name and the
        ' code.
        sql = "select VendorName as VendorName,        code,        ifnull(paymentTerms,'') as paymentTerms " &
        "From Vendor  where VendorName like '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' OR `code` LIKE '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' " & "Order by VendorName "

        ' The database is chosen per user session, so the same query can hit different databases.
        dt = dm.GetSQLQuery(sql, Session("dbName"))

        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ' Cells are read by position (0 code, 1 name, 2 terms), so these indexes must follow the
        ' grid's column order. Cell text is HTML-encoded, which is why it is decoded. An empty
        ' cell decodes to a non-breaking space, which String.Trim removes.
        Dim sCustomerCode As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim sCustomerName As String = gvCustomerList.SelectedRow.Cells(1).Text
        Dim sPaymentTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text).Trim()

        ' The decoded terms must match an item in cboPaymentTerms, because a ListControl rejects a
        ' selected value that is not among its items.
        cboPaymentTerms.SelectedValue = sPaymentTerms

        'Populate Delivery Date And Document Date Based On Payment Terms
        PopulateDates(sPaymentTerms)

        txtCustomerCode.Text = HttpUtility.HtmlDecode(sCustomerCode)
        txtCustomerName.Text = HttpUtility.HtmlDecode(sCustomerName)

        ' Copy-from filters purchase orders by txtCustomerCode, so it stays disabled until a
        ' vendor code is present.
        If Trim(sCustomerCode) <> "" Then
            btnCopyFrom.Enabled = True
        Else
            btnCopyFrom.Enabled = False
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' First replaces any unparseable delivery, posting or document date with today. It then reads
    ''' the term's base date and month and day offsets and writes the result to txtDeliveryDate. If
    ''' no term row exists, or its base matches no case, the delivery date keeps its defaulted
    ''' value.
    ''' </summary>
    Sub PopulateDates(sPaymentTerms)
        Dim dt As New DataTable
        Dim dm As New BasePage
        Dim sql As String = ""

        If IsDate(txtDeliveryDate.Text) = False Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If IsDate(txtTransDate.Text) = False Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If IsDate(txtDocumentDate.Text) = False Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If


        ' This is an equality test rather than LIKE, so backslashes are doubled only once here.
        sql = "select DueDateBasedOn,        StartMonths,        StartDays " &
            "From paymentterms i where paymentTypeCode = '" & Replace(Replace(Trim(sPaymentTerms), "\", "\\"), "'", "''") & "' "

        dt = dm.GetSQLQuery(sql, Session("dbName"))

        For Each dr In dt.Rows
            Select Case dr("DueDateBasedOn")
                Case "Document Date"
                    ' When both StartMonths and StartDays are above zero, the day offset is added
                    ' to the month result. For example, document date 01/15/2024 with 1 month
                    ' and 30 days gives 03/16/2024.
                    If CDbl(dr("StartMonths")) > 0 Then
                        ' DateAdd clamps to the month's last day; for example, 01/31/2024 plus 1
                        ' month gives 02/29/2024.
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(dr("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(CDbl(dr("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If
                ' Uses the posting date in txtTransDate as the base; for example, 02/10/2024 with
                ' 0 months and 15 days gives 02/25/2024.
                Case "Posting Date"
                    If CDbl(dr("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(dr("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(CDbl(dr("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If
                ' Uses the current server time as the base, so the result does not depend on any
                ' date typed on the form.
                Case "System Date"
                    If CDbl(dr("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), Now), "MM/dd/yyyy")
                    End If
                    If CDbl(dr("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(CDbl(dr("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                    End If
            End Select

            ' Only the first returned row is used, even if several terms share the code.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' An empty search box yields LIKE '%%', which lists every open order for the vendor.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click

        SearchOpenTrans(Trim(txtFindTransNo.Text))

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)

    End Sub


    ''' <summary>
    ''' Runs the same search as btnSearchTransNo_Click, using whatever term is already in
    ''' txtFindTransNo.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Lists Open purchase orders for the vendor code on the form whose transNo contains the term,
    ''' newest first by date and then by transNo. Dates are formatted by MySQL as MM/DD/YYYY.
    ''' </summary>
    Sub SearchOpenTrans(mTransNo As String)
        Dim dt As New DataTable
        Dim dm As New BasePage
        Dim sql As String

        sql = ""
        ' The vendorname column is the form's txtCustomerName echoed as a literal, not read from
        ' purchaseOrderh, so every row shows the same name.
        sql = "select transNo,        date_format(transdate,'%m/%d/%Y') as transdate,        '" & Replace(Replace(txtCustomerName.Text, "\", "\\"), "'", "''") & "' as vendorname " &
        "From purchaseOrderh " &
        " where vendorcode = '" & Replace(Replace(txtCustomerCode.Text, "\", "\\"), "'", "''") & "' " &
        "   and `status` = 'Open' " &
        "   and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%' " &
        "Order by purchaseOrderh.transDate desc, transNo desc"

        dt = dm.GetSQLQuery(sql, Session("dbName"))

        gvCopyFrom.DataSource = dt
        gvCopyFrom.DataBind()
    End Sub

End Class
