' Backs the vendor search, due-date calculation and copy-from lookup of a down payment invoice
' form, and saves header fields to the session. A vendor search fills a popup grid, and choosing a
' row copies its code, name and payment terms into the header. That choice also recomputes the
' delivery date through PopulateDates and enables Copy From, which then lists that vendor's open
' purchase orders using the code just written into txtCustomerCode. SaveSession and the
' SaveSessionWeb page method write under the same session keys, so the later call wins; only the
' web method also stores salesPerson.
Imports VBDBHelper
Imports System.Web
Imports System.Web.UI
Imports MySql.Data.MySqlClient

Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Stores trimmed header values from the server controls; payment terms come from the
    ''' dropdown's selected value rather than its text.
    ''' </summary>
    Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)

        Session("CustomerCode") = Trim(txtCustomerCode.Text)
        Session("CustomerName") = Trim(txtCustomerName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("CustomerRefNo") = Trim(txtCustomerRefNo.Text)

        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)

        Session("Remarks") = Trim(txtRemarks.Text)

    End Sub

    ''' <summary>
    ''' Page method callable from client script. A Shared method has no page instance, so
    ''' EnableSession lets it reach the session through HttpContext.Current. It returns Saved
    ''' whatever values it receives.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal DeliveryDate As String, ByVal DocumentDate As String, ByVal CustomerCode As String, ByVal CustomerName As String, ByVal paymentTerms As String, ByVal CustomerRefNo As String, ByVal Discount As String, ByVal Freight As String, ByVal Tax As String, ByVal salesPerson As String, ByVal Remarks As String) As String
        Dim currentSession = System.Web.HttpContext.Current.Session
        currentSession.Item("DeliveryDate") = Trim(DeliveryDate)
        currentSession.Item("DocumentDate") = Trim(DocumentDate)
        currentSession.Item("CustomerCode") = Trim(CustomerCode)
        currentSession.Item("CustomerName") = Trim(CustomerName)
        currentSession.Item("paymentTerms") = Trim(paymentTerms)
        currentSession.Item("CustomerRefNo") = Trim(CustomerRefNo)
        currentSession.Item("Discount") = Trim(Discount)
        currentSession.Item("Freight") = Trim(Freight)
        currentSession.Item("Tax") = Trim(Tax)
        currentSession.Item("salesPerson") = Trim(salesPerson)
        currentSession.Item("Remarks") = Trim(Remarks)
        Return "Saved"
    End Function

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim mList As New DataTable
        Dim SQL As String
        Dim bp As New BasePage

        SQL = ""
        ' Matches the search text anywhere in either the vendor name or the code, so an empty
        ' search box lists every vendor. Null payment terms become an empty string so the grid
        ' cell and the later dropdown selection get a value.
        SQL = "select VendorName as VendorName, " & _
        "       code, " & _
        "       ifnull(paymentTerms,'') as paymentTerms " & _
        "From Vendor  where VendorName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
        "OR `code` LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " & _
        "Order by VendorName "
        ' The database name is read from the session, so the query runs against whichever database
        ' the session names.
        mList = bp.GetSQLQuery(SQL, Session("dbName"))

        gvCustomerList.DataSource = mList
        gvCustomerList.DataBind()

        ' Registers a client call to ShowSearchCustomer after the postback so the search popup is
        ' shown again with the refreshed grid.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)

    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim mPaymentTerms As String
        mPaymentTerms = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        ' GridView renders an empty cell as &nbsp;, which HtmlDecode turns into a non-breaking
        ' space (ChrW 160). That is mapped back to empty so no payment term is selected.
        If mPaymentTerms = ChrW(160) Then mPaymentTerms = ""
        cboPaymentTerms.SelectedValue = mPaymentTerms

        PopulateDates(mPaymentTerms)
        txtCustomerCode.Text = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        txtCustomerName.Text = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)

        ' Copy From is enabled only when the selected row's first cell has text, because
        ' SearchOpenTrans filters by the code placed in txtCustomerCode.
        If Trim(gvCustomerList.SelectedRow.Cells(0).Text) <> "" Then
            btnCopyFrom.Enabled = True
        Else
            btnCopyFrom.Enabled = False
        End If
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Fills any unparsable date box with today's date in MM/dd/yyyy. It then sets the delivery
    ''' date from the term's base date plus StartMonths and StartDays. If the term is not found, or
    ''' both offsets are zero or less, the delivery date keeps its previous or defaulted value.
    ''' </summary>
    Public Sub PopulateDates(ByVal sPaymentTerms)
        Dim mList As New DataTable
        Dim SQL As String
        Dim bp As New BasePage

        SQL = ""

        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        SQL = "select DueDateBasedOn, " & _
        "       StartMonths, " & _
        "       StartDays From paymentterms i where paymentTypeCode = '" & MySqlHelper.EscapeString(Trim(CStr(sPaymentTerms))) & "' "

        mList = bp.GetSQLQuery(SQL, Session("dbName"))

        ' Only the first matching row is used because of the Exit For, and an unknown
        ' DueDateBasedOn value changes nothing. Example: Posting Date with StartMonths 2 and
        ' StartDays 0 gives the posting date two months on. DateAdd clamps that result to the
        ' month's last day when the target month is shorter.
        For Each r In mList.Rows
            If r("DueDateBasedOn") = "Document Date" Then
                If CDbl(r("StartMonths")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                End If
                ' A positive StartDays is added onto the StartMonths result. E.g. months 1, days 30,
                ' document date 01/15/2024: 02/15/2024 plus 30 days gives 03/16/2024.
                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                End If
            ElseIf r("DueDateBasedOn") = "Posting Date" Then
                If CDbl(r("StartMonths")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                End If
                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                End If
            ElseIf r("DueDateBasedOn") = "System Date" Then
                If CDbl(r("StartMonths")) > 0 Then
                    ' System Date counts from the current server time, not from any date box.
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), Now), "MM/dd/yyyy")
                End If
                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                End If
            End If

            Exit For

        Next


    End Sub


    ''' <summary>
    ''' This button and btnCopyFrom run the same search and reopen the copy-from popup. The
    ''' transaction number is a substring match, so an empty box shows every open order for the
    ''' vendor.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub


    Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim mList As New DataTable
        Dim SQL As String
        Dim bp As New BasePage

        SQL = ""

        ' The vendor name is not read from the table but echoed from the form as a constant
        ' column, so every row shows the header's name. Only Open orders for the header vendor
        ' code are returned, newest first, with transNo breaking ties.
        SQL = "select transNo, " & _
        "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
        "       '" & MySqlHelper.EscapeString(txtCustomerName.Text) & "' as vendorname " & _
        "From purchaseOrderh  where vendorcode = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "'  " & _
        "  and `status` = 'Open'  " & _
        "  and transNo like '%" & MySqlHelper.EscapeString(Trim(mTransNo).Replace("\", "\\")) & "%' " & _
        "Order by purchaseOrderh.transDate desc, transNo desc"

        mList = bp.GetSQLQuery(SQL, Session("dbName"))

        gvCopyFrom.DataSource = mList
        gvCopyFrom.DataBind()
    End Sub


End Class
