' Handles the form's server-side steps for editing a line in a popup, starting a new document,
' keeping header fields in session state, finding a customer and listing that customer's open
' sales orders to copy from. btnAddNew_Click resets the session and the form. SaveSession and the
' page method SaveSessionWeb store header values in the session, and GetSession writes them back
' into the controls. Picking a customer from the search grid sets payment terms, addresses and the
' due date through PopulateDates, and it enables Copy From, whose search lists that customer's
' open orders. Handlers open or close popups by queuing client script through ScriptManager, and
' every query runs through BasePage.GetSQLQuery against the database named in Session("dbName").
Imports System.Web
Imports System.Web.Services
Imports QCOM
Imports QCFN
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs from a line's link button: it fills the edit fields from the button's CommandArgument
    ''' and then queues the script that opens the edit popup in the browser.
    ''' </summary>
    Protected Sub EditRecord(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim data As String = ""
        Dim b As New BasePage
        ' CommandArgument holds code;description;qty;price;uom. A ';' inside the description
        ' is kept by reading the last three fields from the end.
        Dim vArgs As String() = TryCast(sender, LinkButton).CommandArgument.ToString().Split(";")

        txtItemCode.Text = vArgs(0)
        ' Example: "A1;Bolt; M6;2;3.5;PCS" splits into six parts, so parts 1 to 2 are joined back
        ' into "Bolt; M6", quantity 2 shows as 2.000000 and price 3.5 as 3.50; at least five
        ' fields are needed for these indexes.
        txtDescription.Text = String.Join(";", vArgs, 1, vArgs.Length - 4)
        txtQty.Text = FormatNumber(CDbl(vArgs(vArgs.Length - 3)), 6)
        txtPrice.Text = FormatNumber(CDbl(vArgs(vArgs.Length - 2)), 2)
        txtUoM.Text = vArgs(vArgs.Length - 1)

        ' The block runs when the response reaches the browser, and the fixed key registers it
        ' only once per request.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "ShowEditPop", "ShowEditPop();", True)
    End Sub
    ''' <summary>
    ''' Queues a call to the client AlertMessage function with the text and heading placed inside
    ''' single-quoted script strings; a second call in the same request with key "Alert" is not
    ''' registered again.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub
    ''' <summary>
    ''' Starts a blank document: the session is cleared first so a later GetSession restores empty
    ''' values, then items are reloaded, inputs cleared and enabled, today's date goes into all
    ''' three date boxes and a new number is taken.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ClearFields()
        EnableFields(True)

        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = True
        ' Status was just set to "New", so this test fails and printing stays disabled for a new
        ' document.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False

        ' The add button is looked up inside ActionPanel and hidden only when found, so a missing
        ' control raises no error.
        Dim addButton As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(addButton) Then addButton.Visible = False

        ' Copy From stays off until OnSelectedCustomerIndexChanged gets a non-empty customer code.
        btnCopyFrom.Enabled = False
        lnkSearchCustomer.Style("display") = "inline"
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Sets header keys to empty strings rather than removing them, so GetSession's Nothing check
    ''' still passes and restores blanks; warehouseCode, shipToAddress, billToAddress and the txtU_
    ''' keys keep whatever was stored last.
    ''' </summary>
    Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("CustomerCode") = ""
        Session("CustomerName") = ""
        Session("paymentTerms") = ""
        Session("CustomerRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("EnableEdit") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
        Session("dpm") = ""
        Session("lbldpm") = ""
    End Sub
    ''' <summary>
    ''' Writes stored header values back into the controls; it does nothing only when DeliveryDate
    ''' has never been put in the session.
    ''' </summary>
    Sub GetSession()
        If Not IsNothing(Session("DeliveryDate")) Then

            txtDeliveryDate.Text = CType(Session("DeliveryDate"), String)
            txtDocumentDate.Text = CType(Session("DocumentDate"), String)
            txtCustomerCode.Text = CType(Session("CustomerCode"), String)
            txtCustomerName.Text = CType(Session("CustomerName"), String)
            cboPaymentTerms.SelectedValue = CType(Session("paymentTerms"), String)
            txtCustomerRefNo.Text = CType(Session("CustomerRefNo"), String)
            txtDiscount.Text = CType(Session("Discount"), String)
            txtFreight.Text = CType(Session("Freight"), String)
            txtTax.Text = CType(Session("Tax"), String)
            cboWarehouse.SelectedValue = CType(Session("warehouseCode"), String)
            txtRemarks.Text = CType(Session("Remarks"), String)
            cboCurrency.SelectedValue = CType(Session("currencyCode"), String)
            txtExchangeRate.Text = CType(Session("exchangeRate"), String)
            txtDownPaymentPercent.Text = CType(session("dpm"), String)
            lblDPM.Text=CType(session("lbldpm"),String)

            ' For each custom field, a text field of type "N" gets its value from the session key
            ' "txtU_" plus its alias, while a list field of type "V" is blanked instead of
            ' restored.
            Dim dt As New Data.DataTable()
            dt = CustomFields(g_TableName)
            For Each dr As DataRow In dt.Rows
                Dim vType As Object = dr("validationType")
                If vType = "N" Then
                    Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtUDF.Text = CType(Session("txtU_" & dr("aliasID")), String)
                ElseIf vType = "V" Then

                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboUDF.Text = ""
                End If
            Next
            ' Each address list is refilled for the restored customer before its saved selection
            ' is applied, so the stored value can be found among the customer's addresses.
            PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = CType(Session("shipToAddress"), String)

            PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = CType(Session("billToAddress"), String)
        End If

    End Sub

    ''' <summary>
    ''' Stores the header fields that GetSession reads back, with text trimmed; sales person and
    ''' custom fields are not stored here.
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
        Session("warehouseCode") = cboWarehouse.SelectedValue
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = CType(txtExchangeRate.Text, String)
        Session("dpm") = txtDownPaymentPercent.Text
        Session("lbldpm") = lblDPM.Text

        Session("shipToAddress") = cboShipTo.SelectedValue
        Session("billToAddress") = cboBillTo.SelectedValue
    End Sub

    ''' <summary>
    ''' Page method callable from client script; EnableSession gives it the session through
    ''' HttpContext.Current because a Shared method has no page instance. It trims and stores the
    ''' values, including salesPerson, which GetSession does not read back, and always returns
    ''' "Saved".
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal DeliveryDate As String, _
                                ByVal DocumentDate As String, _
                                ByVal CustomerCode As String, _
                                ByVal CustomerName As String, _
                                ByVal paymentTerms As String, _
                                ByVal CustomerRefNo As String, _
                                ByVal Discount As String, _
                                ByVal Freight As String, _
                                ByVal Tax As String, _
                                ByVal salesPerson As String, _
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

    ''' <summary>
    ''' Lists customers whose name or code contains the search text, binds them to gvCustomerList
    ''' and opens the search popup.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New Data.DataTable()
        Dim b As New BasePage
        Dim sqlStr As String = ""
        ' Backslashes are escaped for the SQL string and again for LIKE, and
        ' quotes are doubled to keep the value inside the literal. A % or _ typed by the user
        ' still acts as a LIKE wildcard.
        Dim vSearch As String = Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''")
        sqlStr = "select customerName as customerName," & _
        "        code," & _
        "        ifnull(paymentTerms,'') as paymentTerms," & _
        "        ifnull(currencyCode,'') as currencyCode" & _
        " From customer " & _
        " where customerName like '%" & vSearch & "%' OR `code` LIKE '%" & vSearch & "%'" & _
        " Order by customerName "
        ' With an empty search box the pattern becomes '%%', which matches every customer, sorted
        ' by name.
        dt = b.GetSQLQuery(sqlStr, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub
    ''' <summary>
    ''' Applies the picked customer: payment terms, ship-to and bill-to addresses, the due date and
    ''' the customer fields, then closes the search popup.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCustomerList.SelectedIndexChanged

        ' Cells are read by position (0 code, 1 name, 2 payment terms), so the grid's column order
        ' must keep that layout; decoding undoes the HTML encoding of bound cell text, such as
        ' &amp; back to &.
        Dim vCustomerCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim vCustomerName As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim vPayTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        cboPaymentTerms.SelectedValue = vPayTerms

        ' The address lists are filled before the default addresses are selected below, and
        ' payment terms are set before PopulateDates uses them.
        PopulateShipToAddress(vCustomerCode)
        PopulateBillToAddress(vCustomerCode)
        PopulateDates(vPayTerms)

        Dim dt As New Data.DataTable()
        Dim b As New BasePage
        Dim sqlStr As String = ""
        ' Here the code is compared with '=', not LIKE, so backslashes are only doubled once.
        sqlStr = "select IFNULL(U_ShipToAddress, '') AS ShipToAddress," & _
        "        IFNULL(U_BillToAddress, '') AS BillToAddress" & _
        " From customer " & _
        " where code = '" & Replace(Replace(Trim(vCustomerCode), "\", "\\"), "'", "''") & "' "
        dt = b.GetSQLQuery(sqlStr, Session("dbName"))

        ' Only the first matching row is used; if no row matches, the addresses stay as the lists
        ' left them.
        For Each r As DataRow In dt.Rows
            cboShipTo.SelectedValue = CType(r.Item("ShipToAddress"), String)
            cboBillTo.SelectedValue = CType(r.Item("BillToAddress"), String)
            Exit For
        Next
        txtCustomerCode.Text = HttpUtility.HtmlDecode(vCustomerCode)
        txtCustomerName.Text = HttpUtility.HtmlDecode(vCustomerName)
        If Trim(vCustomerCode) <> "" Then
            btnCopyFrom.Enabled = True
        Else
            btnCopyFrom.Enabled = False
        End If
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)

    End Sub

    ''' <summary>
    ''' Fills any empty or invalid date box with today, then sets the delivery date from the payment
    ''' term's base date plus its months and days.
    ''' </summary>
    Sub PopulateDates(ByVal sPaymentTerms)
        Dim dt As New Data.DataTable()
        Dim b As New BasePage
        Dim sqlStr As String = ""

        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        End If


        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        sqlStr = "select DueDateBasedOn," & _
                "        StartMonths," & _
                "        StartDays" & _
                " From paymentterms i" & _
                " where paymentTypeCode = '" & Replace(Replace(Trim(sPaymentTerms), "\", "\\"), "'", "''") & "' "

        dt = b.GetSQLQuery(sqlStr, Session("dbName"))

        ' Only the first matching term is used; with no match, or with months and days both zero,
        ' the delivery date is not changed.
        For Each r As DataRow In dt.Rows
            Dim sBasedOn As Object = r("DueDateBasedOn")
            ' When both months and days are set, the days are added onto the month result:
            ' StartMonths 1 with StartDays 15 gives base plus one month and 15 days.
            If sBasedOn = "Document Date" Then
                If CDbl(r("StartMonths")) > 0 Then
                    ' DateAdd by month clamps to the last valid day, so the 31st plus one month in
                    ' a 30-day month lands on the 30th.
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(r("StartMonths")), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                End If
                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(r("StartDays")), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                End If

            ElseIf sBasedOn = "Posting Date" Then
                If CDbl(r("StartMonths")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(r("StartMonths")), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                End If
                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(r("StartDays")), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                End If
            ElseIf sBasedOn = "System Date" Then
                If CDbl(r("StartMonths")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(r("StartMonths")), Now), "MM/dd/yyyy")
                End If
                If CDbl(r("StartDays")) > 0 Then
                    txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(r("StartDays")), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                End If
            End If

            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Reruns the open-order search with the typed filter and reopens the Copy From popup so the
    ''' new results show.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Opens Copy From with the same search as btnSearchTransNo_Click, using whatever filter text
    ''' is already in the box.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub
    ''' <summary>
    ''' Binds gvCopyFrom to open sales orders of the customer in txtCustomerCode whose number
    ''' contains the filter, newest date first and then highest number.
    ''' </summary>
    Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim dt As New Data.DataTable()
        Dim b As New BasePage
        Dim sqlStr As String = ""
        sqlStr = "select transNo," & _
        "        ifnull(customerRefNo, '') as refno," & _
        "        date_format(transdate,'%m/%d/%Y') as transdate," & _
        "        '" & Replace(Replace(txtCustomerName.Text, "\", "\\"), "'", "''") & "' as customername" & _
        " From salesOrderh " & _
        " where customercode = '" & Replace(Replace(txtCustomerCode.Text, "\", "\\"), "'", "''") & "' " & _
        "   and `status` = 'Open' " & _
        "   and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%'" & _
        " Order by salesOrderh.transDate desc, transNo desc"
        dt = b.GetSQLQuery(sqlStr, Session("dbName"))
        gvCopyFrom.DataSource = dt
        gvCopyFrom.DataBind()
    End Sub

End Class
