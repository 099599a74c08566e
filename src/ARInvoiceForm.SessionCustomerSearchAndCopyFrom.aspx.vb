Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore
Imports Newtonsoft.Json
Imports System.Web.UI.HtmlControls

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the next outgoing-payment number for the session's branch. It takes the largest
    ''' numeric value of the last six characters of transNo among that branch's outgoingpaymenth
    ''' rows and adds one. For example, branch B1 with a highest suffix of 41 gives
    ''' "OutPay-B1-000042".
    ''' </summary>
    Public Function GenerateOutgoingPaymentTransNo() As String
        Dim t As New DataTable
        Dim sqlStr As String = ""
        Dim maxTrans As Int64 = 0
        Dim s As New BasePage
        ' ifnull turns the empty-branch case into 0, so a branch's first number ends in 000001.
        sqlStr = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM outgoingpaymenth where brcode='" & Session("brcode") & "' "
        t = s.GetSQLQuery(sqlStr, Session("dbName"))
        ' The aggregate query returns a single row, so the loop reads it once and stops. If no row
        ' came back, maxTrans would stay 0.
        For Each dr As DataRow In t.Rows
            maxTrans = CLng(dr.Item("MaxTrans"))
            Exit For
        Next
        ' PadLeft only pads up to six digits. A value of 1,000,000 or more is written in full with
        ' seven digits.
        Return "OutPay-" & Session("brcode") & "-" & (maxTrans + 1).ToString.PadLeft(6, "0"c)
    End Function

    ''' <summary>
    ''' Drafts go back to the list with their session values untouched. Any other status first runs
    ''' RemoveUnSavedLine and blanks the header session keys through InitializeSession.
    ''' </summary>
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If
        Response.Redirect("InvoiceListForm.aspx")
    End Sub

    ''' <summary>
    ''' The sender's CommandArgument must hold three semicolon-separated parts: line id, item type
    ''' and bomID. Because VB's And does not short-circuit, CDbl(mBomID) is evaluated for every item
    ''' type, so the third part must be numeric even for non-FG lines.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lStrSQL As String = ""
        Dim lBasePage As New BasePage
        Dim ldt As DataTable
        Dim arg As String() = (CType(sender, LinkButton)).CommandArgument.ToString().Split(";"c)
        Dim mLid As String = arg(0)
        Dim itemType As String = arg(1)
        Dim mBomID As String = arg(2)

        ' An FG line with a positive bomID removes the whole bill of materials. Every invoicel row
        ' sharing that bomID loses its serials, and then those lines are deleted.
        If itemType = "FG" And CDbl(mBomID) > 0 Then
            ldt = New DataTable
            lStrSQL = "Select itemcd, invlID " _
                                & "From invoicel " _
                                & "Where bomID = '" & Replace(Replace(Trim(mBomID), "\", "\\"), "'", "''") & "' "
            ' The component lines are read before any delete runs. Deleting invoicel first would
            ' leave nothing to find, and their serialtrans rows would remain.
            ldt = lBasePage.GetSQLQuery(lStrSQL, Session("dbName"))

            For Each dr As DataRow In ldt.Rows
                lStrSQL = "Delete From serialtrans " _
                    & "Where itemcode='" & Replace(Trim(dr("itemcd")), "'", "''") & "'       " _
                    & "and fromModule='ARI'      " _
                    & "and LID='" & dr("invlID") & "'"

                lBasePage.RunSQL(lStrSQL, Session("dbName"))
            Next

            ' The line delete is limited to the session's transNo and user, while the serial
            ' deletes above match item code and line id only.
            lStrSQL = "Delete From invoicel " _
                & "Where bomID='" & Replace(Replace(Trim(mBomID), "\", "\\"), "'", "''") & "'       " _
                & "and transno='" & Session("transNo") & "'" _
                & "      and usercd = '" & Session("usercd") & "' "
            lBasePage.RunSQL(lStrSQL, Session("dbName"))
        Else
            ' Any other line is deleted by its invlID within the current transaction and user. Its
            ' serialtrans rows, matched by line id, module ARI and transNo, are deleted next.
            lStrSQL = "Delete From invoicel " _
               & "Where invlID='" & Replace(Replace(Trim(mLid), "\", "\\"), "'", "''") & "'       " _
               & "and transno='" & Session("transNo") & "'" _
               & "      and usercd = '" & Session("usercd") & "' "
            lBasePage.RunSQL(lStrSQL, Session("dbName"))

            lStrSQL = "Delete From serialtrans " _
                & "Where LID='" & Replace(Replace(Trim(mLid), "\", "\\"), "'", "''") & "'       " _
                & "and fromModule='ARI'      " _
                & "and transno='" & Session("transNo") & "'"

            lBasePage.RunSQL(lStrSQL, Session("dbName"))
        End If

        ' Header values are copied to the session before the line grid is rebuilt.
        SaveSession()
        PopulateItems(Nothing)
    End Sub

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' The message and heading go between single quotes in the generated script exactly as
        ' given. The block is registered under the key "Alert", so a second call in the same
        ' request with that key is ignored by ScriptManager.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Starts a blank invoice. transNo is cleared in the session before the item, schedule and
    ''' down-payment grids are repopulated. Then the fields are cleared, the three dates are set to
    ''' today as MM/dd/yyyy, and a new number is assigned.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        InitializeSession()
        PopulateItems(Nothing)
        PopulateSchedule()
        PopulateDP()
        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        Dim lbl As Button = CType(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(lbl) Then lbl.Visible = False

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True

        btnCancel.Visible = True

        ' lblStatus was just set to "New", so this branch always disables printing here.
        If lblStatus.Text = "Draft" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnCopyFromSO.Enabled = False
        btnEdit.Visible = False
        ' The customer search link is shown only for new invoices; btnEdit_Click hides it.
        lnkSearchCustomer.Style("display") = "inline"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
        EnableDisableWTList(True)
        ' EditMode is stored as the string "True", not as a Boolean.
        Session("EditMode") = "True"
    End Sub

    ''' <summary>
    ''' Puts the loaded invoice into edit mode while keeping its data. For drafts the cancel button
    ''' is relabelled "Cancel Draft". The customer search link is hidden and, unlike
    ''' btnAddNew_Click, EnableDisableWTList is not called.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
        Session("EditMode") = "True"
        EnableFields(True)

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        If lblStatus.Text = "Draft" Then
            btnCancel.Text = "Cancel Draft"
        End If
        btnCancel.Visible = True

        If lblStatus.Text = "Draft" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnCopyFromSO.Enabled = False

        Dim lbl As Button = CType(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(lbl) Then lbl.Visible = False

        btnEdit.Visible = False
        lnkSearchCustomer.Style("display") = "none"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)

    End Sub

    ''' <summary>
    ''' Blanks the header keys that SaveSession writes, except shipToAddress, billToAddress and
    ''' childBP, which keep their last values. An empty DeliveryDate is enough to make GetSession
    ''' skip its restore.
    ''' </summary>
    Public Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("CustomerCode") = ""
        Session("CustomerName") = ""
        Session("paymentTerms") = ""
        Session("CustomerRefNo") = ""
        Session("docType") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
        Session("warehouseCode") = ""
        Session("custrefNo") = ""
    End Sub

    ''' <summary>
    ''' Restores the header only when the saved DeliveryDate parses as a date, which is normally
    ''' after a SaveSession on a form with a valid date.
    ''' </summary>
    Public Sub GetSession()
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtCustomerCode.Text = Session("CustomerCode")
            txtCustomerName.Text = Session("CustomerName")
            ' Setting SelectedValue requires that value to exist among the drop-down's items.
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtCustomerRefNo.Text = Session("CustomerRefNo")
            cboDocType.SelectedValue = Session("docType")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            cbosalesPerson.SelectedValue = Session("salesPerson")
            txtRemarks.Text = Session("Remarks")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("warehouseCode")
            ' This overwrites the value set from CustomerRefNo a few lines above. SaveSession
            ' stores both keys from the same text box, so they normally agree.
            txtCustomerRefNo.Text = Session("custrefNo")

            ' Each address and child-BP list is filled for the customer before its saved value is
            ' selected, because the selection needs the item to be present.
            PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = Session("shipToAddress")
            PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = Session("billToAddress")
            PopulateChildBP()
            cboChildBP.SelectedValue = Session("childBP")


            Dim dt As DataTable = New DataTable
            dt = CustomFields(g_TableName)

            ' Custom fields with validation type N get their text back from the session key
            ' "txtU_" plus the alias. Type V drop-downs are set to empty text rather than
            ' restored.
            For Each dr As DataRow In dt.Rows
                Dim sValidationType = dr("validationType")
                If (sValidationType = "N") Then
                    Dim txtU As TextBox = CType(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtU.Text = Session("txtU_" & dr("aliasID"))
                ElseIf (sValidationType = "V") Then
                    Dim cboU As DropDownList = CType(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboU.Text = ""
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the header controls into the session. Most text values are trimmed, but
    ''' exchangeRate and custrefNo are stored as typed, and docType is written twice with the same
    ''' value.
    ''' </summary>
    Public Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("CustomerCode") = Trim(txtCustomerCode.Text)
        Session("CustomerName") = Trim(txtCustomerName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("CustomerRefNo") = Trim(txtCustomerRefNo.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("salesPerson") = cbosalesPerson.SelectedValue
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("warehouseCode") = cboWarehouse.SelectedValue
        Session("custrefNo") = txtCustomerRefNo.Text
        Session("shipToAddress") = cboShipTo.SelectedValue
        Session("billToAddress") = cboBillTo.SelectedValue
        Session("childBP") = cboChildBP.SelectedValue
    End Sub

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim lDt As New DataTable
        Dim lBase As New BasePage
        Dim lStr As String = ""

        ' The search text is matched against name or code with LIKE. Backslashes are quadrupled
        ' because the string literal halves them and LIKE halves them again, so one typed
        ' backslash matches one literal backslash. Results are ordered by name and capped at 20
        ' rows.
        lStr = "select customerName as customerName," &
                "       code," &
                "       ifnull(paymentTerms,'') as paymentTerms," &
                "       ifnull(currencyCode,'PHP') as currencyCode " &
                "From customer " &
                " where customerName like '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' " &
                "OR `code` LIKE '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' " &
                "Order by customerName " &
                "Limit 20 "
        lDt = lBase.GetSQLQuery(lStr, Session("dbName"))
        gvCustomerList.DataSource = lDt
        gvCustomerList.DataBind()
        ' The popup is opened by client script after the grid is bound, so it shows the new
        ' results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ' Cells 0 to 3 are read as code, name, terms and currency, so the grid's column order must
        ' stay in that sequence. HtmlDecode undoes the cell encoding, for example turning "&amp;"
        ' back into "&".
        Dim customerCode As String = Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim customerName As String = Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim paymentTerms As String = Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        Dim currencyCode As String = Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(3).Text).Trim()
        txtCustomerCode.Text = customerCode
        txtCustomerName.Text = customerName
        cboPaymentTerms.SelectedValue = paymentTerms
        cboCurrency.SelectedValue = currencyCode

        ' The exchange rate is always reset to 1. It becomes editable only for a non-PHP currency
        ' while btnPost is visible, that is, while the form is being edited.
        If currencyCode <> "PHP" And btnPost.Visible Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        ' The due date is recalculated from the new terms. The address lists are filled here so
        ' that the customer's defaults can be selected below.
        PopulateDates(paymentTerms)
        PopulateShipToAddress(customerCode)
        PopulateBillToAddress(customerCode)
        PopulateDP()

        Dim lDt As New DataTable
        Dim lBase As New BasePage
        Dim lStr As String = ""
        ' This parameterised query reads the customer's default ship-to and bill-to addresses.
        ' Only the first row is used, and with no row the selections stay as the Populate calls
        ' left them.
        lStr = "select IFNULL(U_ShipToAddress, '') AS ShipToAddress," &
                "       IFNULL(U_BillToAddress, '') AS BillToAddress " &
                "From customer " &
                " where code = @code "

        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(lStr, lBase.GetConnection(Session("dbName")))
        cmd.Parameters.AddWithValue("@code", Trim(customerCode))
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
        da.Fill(lDt)
        da.Dispose()
        cmd.Dispose()

        For Each r As DataRow In lDt.Rows
            cboShipTo.SelectedValue = r("ShipToAddress")
            cboBillTo.SelectedValue = r("BillToAddress")
            Exit For
        Next

        ' Copy-from is offered only when a customer is chosen and the line grid is still empty.
        If Trim(customerCode) <> "" Then
            If gvList.Rows.Count > 0 Then
                btnCopyFrom.Enabled = False
                btnCopyFromSO.Enabled = False
            Else
                btnCopyFrom.Enabled = True
                btnCopyFromSO.Enabled = True
            End If
        Else
            btnCopyFrom.Enabled = False
            btnCopyFromSO.Enabled = False
        End If

        PopulateChildBP()

        ' The client script closes the customer popup once the header has been filled in.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Derives txtDeliveryDate from the payment terms. Invalid dates are replaced with today first,
    ''' because the CDate calls below need valid ones. Months are added first and days are added on
    ''' top of the result. For example, a base date on the 10th with StartMonths 1 and StartDays 5
    ''' gives the 15th of the following month.
    ''' </summary>
    Public Sub PopulateDates(ByVal sPaymentTerms As Object)
        Dim lDt As New DataTable
        Dim lBase As New BasePage
        Dim lStr As String = ""

        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If
        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If
        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        lStr = "select DueDateBasedOn," &
                "       StartMonths," &
                "       StartDays " &
                "From paymentterms i" &
                " where paymentTypeCode = '" & Replace(Replace(Trim(CType(sPaymentTerms, String)), "\", "\\"), "'", "''") & "' "
        lDt = lBase.GetSQLQuery(lStr, Session("dbName"))

        ' Only the first matching term is used. With no row, an unknown DueDateBasedOn value, or
        ' zero months and zero days, the delivery date is left unchanged.
        For Each r As DataRow In lDt.Rows
            Select Case r("DueDateBasedOn")
                Case "Document Date"
                    If CDbl(r("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(r("StartMonths")), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(r("StartDays")) > 0 Then
                        ' When no months were added, days count from the document date itself
                        ' rather than from the delivery date.
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(r("StartDays")), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If
                Case "Posting Date"
                    If CDbl(r("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(r("StartMonths")), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(r("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(r("StartDays")), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If
                Case "System Date"
                    If CDbl(r("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, CDbl(r("StartMonths")), Now), "MM/dd/yyyy")
                    End If
                    If CDbl(r("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, CDbl(r("StartDays")), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                    End If
            End Select
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' The search button and the initial Copy From button both filter by txtFindTransNo and open
    ''' the same popup.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Opening the sales-order popup filters by txtFindTransNo, while its own search button at
    ''' btnSearchSOTransNo_Click uses txtSearchSO.
    ''' </summary>
    Protected Sub btnCopyFromSO_Click(sender As Object, e As EventArgs) Handles btnCopyFromSO.Click
        SearchOpenTransSO(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFromSO();", True)
    End Sub

    Protected Sub btnSearchSOTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchSOTransNo.Click
        SearchOpenTransSO(Trim(txtSearchSO.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFromSO();", True)
    End Sub

    ''' <summary>
    ''' Lists the open sales orders of the customer on the form whose transNo contains the filter
    ''' text. An empty filter becomes "%%" and matches every order. The customer name is passed as a
    ''' parameter only so each row can display it.
    ''' </summary>
    Public Sub SearchOpenTransSO(ByVal mTransNo As String)
        Dim lDt As New DataTable
        Dim lBase As New BasePage
        Dim lStr As String = ""

        ' Rows are sorted newest date first, and transNo breaks ties in descending order.
        lStr = "select transNo," &
            "       ifnull(customerRefNo, '') as refno," &
            "       date_format(transdate,'%m/%d/%Y') as transdate," &
            "       @customerName as customerName " &
            "From salesorderh " &
            " where customerCode = @customerCode " &
            "   and transNo like '%" & Replace(Replace(Trim(mTransNo), "\", "\\\\"), "'", "''") & "%' " &
            "   and `status` = 'Open' " &
            "Order by salesorderh.transDate desc, transNo desc"

        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(lStr, lBase.GetConnection(Session("dbName")))
        cmd.Parameters.AddWithValue("@customerName", txtCustomerName.Text)
        cmd.Parameters.AddWithValue("@customerCode", txtCustomerCode.Text)
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
        da.Fill(lDt)
        da.Dispose()
        cmd.Dispose()
        gvCopyFromSO.DataSource = lDt
        gvCopyFromSO.DataBind()

    End Sub

End Class
