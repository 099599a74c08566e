Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services

Partial Class SalesQuotationForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Handles the quotation page's header actions: posting, sending for approval, saving drafts,
    ''' starting or editing a document, going back, deleting lines and looking up customers. Posting
    ''' and draft saving first pass through ValidateFields, which checks header fields and the
    ''' stored lines. Posting then branches on the approval status label: a blank or "For Edit"
    ''' status either opens the approval popup or calls PostDocument, "Approved" posts, and
    ''' "Pending" or "Rejected" are refused. Header values live in Session between requests:
    ''' SaveSession writes them before a redirect to the same URL, GetSession restores them only
    ''' when a stored delivery date is valid, and InitializeSession blanks them. Feedback reaches
    ''' the browser as client script registered through ScriptManager, such as AlertMessage or popup
    ''' show and hide functions.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() = True Then


            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                Dim isForApproval As Boolean = QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.SalesQuotation, Session("dbName"), "")
                If isForApproval = True Then
                    txtApprovalRemarks.Focus()
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    PostDocument(txtTransNo.Text)
                End If
            ElseIf lblApprovalStatus.Text = "Pending" Then
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then
                PostDocument(txtTransNo.Text)
            End If
        End If
    End Sub


    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim currDocNo As String = ""
        ' Any document not yet in Draft status gets a fresh draft number, while a draft reuses the
        ' number it already has.
        If Trim(lblStatus.Text) <> "Draft" Then
            ' Computed before SaveDraftDocument runs, so it is one past the highest draft number
            ' stored at this moment.
            currDocNo = GenerateNewDraftNo()
        Else
            currDocNo = txtTransNo.Text
        End If
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        SaveDraftDocument()
        ' SendNotification reports success as 0. Any other value shows a failure message and
        ' leaves the approval status unchanged.
        Dim isSuccess As Integer = QUserAccess.SendNotification(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.SalesQuotation, currDocNo, txtApprovalRemarks.Text, Session("dbName"))
        If isSuccess <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            ' Once the request is sent, editing is hidden and the label reads Pending, which
            ' btnPost_Click then refuses to post.
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub

    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() = True Then
            SaveDraftDocument()
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, showing one popup and returning
    ''' False. True means every check passed.
    ''' </summary>
    Function ValidateFields() As Boolean
        ' An enabled Apply Changes button means the line list is still being edited and not
        ' finalized.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        End If
        If Not IsDate(txtDeliveryDate.Text) Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If
        If Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If
        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If
        ' A non-numeric total is treated as having no items, which is why the message asks for an
        ' item.
        If Not IsNumeric(txtTotalPaymentDue.Text) Then
            ShowPopupMessage("Please enter an item.", "No Item")
            Return False
        End If
        ' Zero totals are refused only when this session setting is exactly "N". Any other value,
        ' including an unset one, lets a zero total through.
        If Session("Q_SOAllowZeroDoc") = "N" Then
            If CDbl(txtTotalPaymentDue.Text) = 0 Then
                ShowPopupMessage("Total amount due cannot be zero.", "Amount due is zero.")
                Return False
            End If
        End If


        Dim dtItem As New DataTable
        Dim strSQL As String = ""
        Dim data1 As New BasePage

        ' Lines not yet tied to a document are stored with an empty transno and are told apart by
        ' branch and user. Once a number exists, lines are looked up by that number alone.
        If Trim(txtTransNo.Text) = "" Then
            strSQL = "select serNo,        itemcd,        itemnm,        qty From salesquotationl where transno=''        and brcode='" & Session("brcode") & "'" &
                            "       and usercd='" & Session("usercd") & "'"
        Else
            ' Backslashes are doubled before single quotes are doubled, so the number stays a
            ' single string literal in the MySQL query.
            strSQL = "select serNo,        itemcd,        itemnm,        qty From salesquotationl where transno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "' "
        End If

        dtItem = data1.GetSQLQuery(strSQL, Session("dbName"))
        If dtItem.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        ' For drafts the number in txtTransNo is a draft number, so the header is matched on
        ' draftno. An approvalStat of 1 on any matching row blocks the action, and a null status
        ' counts as 0.
        If Trim(lblStatus.Text) = "Draft" Then
            'Check if there is a pending approval
            strSQL = "select ifnull(approvalStat,0) as approvalStat From salesquotationh where draftno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "' "
            dtItem = data1.GetSQLQuery(strSQL, Session("dbName"))
            For Each dtrow2 In dtItem.Rows
                If CDbl(dtrow2("approvalStat")) = 1 Then
                    ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                    Return False
                End If
            Next
        End If



        Return True
    End Function

    Function GenerateNewTransNo() As String
        Dim dtSource As New DataTable
        Dim strSQL As String = ""
        Dim maxTransNo As Long = 0

        Dim dbConnect As New BasePage

        ' Reads the last six characters of each number in this branch as an unsigned value, takes
        ' the highest, adds one and pads to six digits. If the highest is SQ-<branch>-000042, the
        ' result ends in 000043. A branch with no quotations starts at 000001.
        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM salesquotationh where brcode='" & Session("brcode") & "'"
        dtSource = dbConnect.GetSQLQuery(strSQL, Session("dbName"))
        For Each orow In dtSource.Rows
            maxTransNo = orow("MaxTrans")
            Exit For
        Next

        Return "SQ-" & Session("brcode") & "-" & (maxTransNo + 1).ToString.PadLeft(6, "0")
    End Function

    Function GenerateNewDraftNo() As String
        Dim dtSource As New DataTable
        Dim strSQL As String = ""
        Dim maxTransNo As Long = 0

        Dim dbConnect As New BasePage

        ' Unlike transaction numbers, draft numbers are counted across all branches. If the
        ' highest stored draft ends in 000007, the next one is DRAFT-SQ-000008.
        strSQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM salesquotationh"
        dtSource = dbConnect.GetSQLQuery(strSQL, Session("dbName"))
        For Each orow In dtSource.Rows
            maxTransNo = orow("MaxTrans")
            Exit For
        Next

        Return "DRAFT-SQ-" & (maxTransNo + 1).ToString.PadLeft(6, "0")
    End Function

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Adds the item from the edit popup, clears the popup fields and reloads the page with a GET.
    ''' SaveSession runs first because the redirect drops every posted control value, and only the
    ''' session copy of the header survives.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        AddItem(txtItemCode.Text)
        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""
        cboFreeItem.SelectedIndex = 0
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ' Leaving a non-draft document discards its uncommitted lines and the session header. A
        ' draft keeps both.
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If
        Response.Redirect("SalesQuotationListForm.aspx")
    End Sub

    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim strSQL As String = ""
        Dim _db As New BasePage
        ' CommandArgument is split on semicolons into three parts: line id, item type and BOM id.
        Dim cArg = TryCast(sender, LinkButton).CommandArgument.ToString.Split(";")
        Dim getSer As String = cArg(0)
        Dim [getType] As String = cArg(1)
        Dim getbomID As String = cArg(2)
        ' An FG line with a positive BOM id removes every line of that BOM for this document and
        ' user, so "12;FG;5" deletes all lines with bomID 5. Any other argument, such as "12;X;0",
        ' deletes only the line whose sqlid is 12. getbomID is a string and is converted to a
        ' number for this comparison.
        If [getType] = "FG" And getbomID > 0 Then
            strSQL = "Delete From salesquotationl Where bomID='" & Replace(Replace(Trim(getbomID), "\", "\\"), "'", "''") & "'" &
                      "       and transno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'" &
                      "      and usercd = '" & Session("usercd") & "' "
            _db.RunSQL(strSQL, Session("dbName"))
        Else
            strSQL = "Delete From salesquotationl Where sqlid='" & Replace(Replace(Trim(getSer), "\", "\\"), "'", "''") & "' "
            _db.RunSQL(strSQL, Session("dbName"))
        End If

        ' Rebuilding the grid makes the deleted rows disappear on this same postback.
        PopulateItems(Nothing)
    End Sub

    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ' Every message uses the same script key, and ScriptManager registers a given type and key
        ' only once per request, so only the first alert of a postback is shown.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Starts a fresh quotation. It clears the line grid and session header, sets the three dates
    ''' to today in MM/dd/yyyy, takes the next branch transaction number and switches the buttons
    ''' into editing mode.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        ''initialize
        txtTransNo.Text = ""
        lblStatus.Text = ""
        InitializeSession()
        PopulateItems(Nothing)
        ''end initialize

        ''clear fields
        ClearFields()
        ''end clear fields

        EnableFields(True)
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        ' btnAddNew is looked up inside ActionPanel. The Nothing check skips hiding it when the
        ' panel does not contain it.
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True

        ' lblStatus was set to "New" just above, so this takes the else branch and printing is
        ' disabled for a new document.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnEdit.Visible = False
        lnkSearchCustomer.Style("display") = "inline"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' An Open document may be edited only while no non-cancelled sales order line is based on it.
    ''' Drafts and other statuses are opened for editing with Cancel, Save as Draft and Post shown.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        If lblStatus.Text = "Open" Then
            Dim strSQL As String = ""
            Dim dtSource As New DataTable
            Dim _db As New BasePage

            ' The LEFT JOIN combined with the status filter in WHERE keeps only order lines whose
            ' header exists and is not Cancelled.
            strSQL = "SELECT A.transNo FROM salesorderl A LEFT JOIN salesorderh B ON A.transNo = B.transNo WHERE A.basedTransNo = '" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "' AND B.status <> 'Cancelled' "
            dtSource = _db.GetSQLQuery(strSQL, Session("dbName"))
            If dtSource.Rows.Count > 0 Then
                ShowPopupMessage("Document can Not be edit. This Sales Quotation has already relation to other document.", "Document already linked.")
            Else
                txtTransDate.Enabled = True
                txtDocumentDate.Enabled = True
                txtDeliveryDate.Enabled = True
                btnPost.Visible = True
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                EnableFields(True)
            End If
        Else
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            If lblStatus.Text = "Draft" Then
                ' Only drafts get the "Cancel Draft" label. Other statuses keep the button's
                ' existing text.
                btnCancel.Text = "Cancel Draft"
            End If
            btnCancel.Visible = True

            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            btnCopyFrom.Enabled = False
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If
            btnEdit.Visible = False
            ' The customer search link is hidden, so the customer stays fixed while an existing
            ' document is edited.
            lnkSearchCustomer.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If
    End Sub

    ''' <summary>
    ''' Blanks every header key used by SaveSession and GetSession. The empty DeliveryDate alone is
    ''' enough to make GetSession skip restoring.
    ''' </summary>
    Sub InitializeSession()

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
    End Sub

    ''' <summary>
    ''' Restores header fields only when a valid delivery date is stored, so a blank or initialized
    ''' session leaves the controls as they are. Session keys are case-insensitive, so "doctype"
    ''' here and "docType" in InitializeSession are the same entry.
    ''' </summary>
    Sub GetSession()
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtCustomerCode.Text = Session("CustomerCode")
            txtCustomerName.Text = Session("CustomerName")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtCustomerRefNo.Text = Session("CustomerRefNo")
            cboDocType.SelectedValue = Session("doctype")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            cbosalesPerson.SelectedValue = Session("salesPerson")
            txtRemarks.Text = Session("Remarks")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("warehouseCode")
        End If
    End Sub

    ''' <summary>
    ''' Captures the header controls into session just before a redirect. Text values are trimmed,
    ''' and list values are stored as selected.
    ''' </summary>
    Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("CustomerCode") = Trim(txtCustomerCode.Text)
        Session("CustomerName") = Trim(txtCustomerName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("CustomerRefNo") = Trim(txtCustomerRefNo.Text)
        Session("doctype") = cboDocType.SelectedValue
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("salesPerson") = cbosalesPerson.SelectedValue
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("warehouseCode") = cboWarehouse.SelectedValue
    End Sub

    ''' <summary>
    ''' Page method that client script can call with session access, so header values can be stored
    ''' without a postback. It sets only eleven keys and leaves doc type, currency, exchange rate
    ''' and warehouse as they were in session. The fixed "Saved" reply carries no status.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(DeliveryDate As String, DocumentDate As String, CustomerCode As String, CustomerName As String, paymentTerms As String, CustomerRefNo As String, Discount As String, Freight As String, Tax As String, salesPerson As String, Remarks As String) As String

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
    ''' Finds up to 20 active customers whose name or code contains the search text, sorted by name.
    ''' It binds them to the customer grid and opens the search popup.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dtAccount As New DataTable
        Dim strSQL As String = ""
        Dim data As New BasePage


        ' In a LIKE pattern a backslash is unescaped twice, once by the string literal and once by
        ' LIKE. Each backslash therefore becomes four here, so that it matches one literal
        ' backslash.
        strSQL = "select customerName as customerName," &
            "        code," &
            "        ifnull(paymentTerms,'') as paymentTerms," &
            "        ifnull(currencyCode,'PHP') as currencyCode," &
            "        ifnull(groupCode,'') as groupCode From customer  where (customerName like '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' OR `code` LIKE '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%')" &
            "    And isActive = 1 Order by customerName Limit 20 "
        dtAccount = data.GetSQLQuery(strSQL, Session("dbName"))
        gvCustomerList.DataSource = dtAccount
        gvCustomerList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Fills the header from the chosen customer. Code, name, payment terms and currency come from
    ''' grid cells 0 to 3, and the salesperson, ship-to and bill-to defaults come from a second
    ''' customer lookup.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        ' Grid cell text is HTML-encoded, so it is decoded to recover raw values, such as &
        ' instead of &amp;.
        Dim customerCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim customerName As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim paymentTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        Dim currencyCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(3).Text).Trim()

        txtCustomerCode.Text = customerCode
        txtCustomerName.Text = customerName
        'Populate Payment Terms
        cboPaymentTerms.SelectedValue = paymentTerms

        'Populate Currency
        cboCurrency.SelectedValue = currencyCode
        ' The exchange rate is reset to 1 on every selection. It is editable only for a currency
        ' other than "PHP" while the document is in edit mode, which is shown by a visible Post
        ' button.
        If currencyCode <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        ''Populate payment due
        PopulateDates(paymentTerms)

        'Populate Ship to address
        PopulateShipToAddress(customerCode)

        'Populate Bill to address
        PopulateBillToAddress(customerCode)

        'Populate Customer Info
        Dim dtAccount As New DataTable
        Dim strSQL As String = ""
        Dim data As New BasePage


        strSQL = "select ifnull(SlpCode,'0') as SlpCode," &
            "        ifnull(currencyCode,'PHP') as currencyCode," &
            "        ifnull(groupCode,'') as groupCode," &
            "        ifnull(U_ShipToAddress, '') AS ShipToAddress," &
            "        ifnull(U_BillToAddress, '') AS BillToAddress From customer  where code = '" & Replace(Replace(Trim(customerCode), "\", "\\"), "'", "''") & "' "
        dtAccount = data.GetSQLQuery(strSQL, Session("dbName"))
        ' Only the first row is used. A code with no matching row leaves the salesperson and
        ' addresses unchanged.
        For Each ORow In dtAccount.Rows
            cbosalesPerson.SelectedValue = ORow("SlpCode")
            cboShipTo.SelectedValue = ORow("ShipToAddress")
            cboBillTo.SelectedValue = ORow("BillToAddress")
            Exit For
        Next

        ' Copy From is enabled only when a customer is chosen and the line grid is empty.
        If Trim(customerCode) <> "" Then
            If gvList.Rows.Count > 0 Then
                btnCopyFrom.Enabled = False
            Else
                btnCopyFrom.Enabled = True
            End If
        Else
            btnCopyFrom.Enabled = False
        End If

        ''populate customer staff
        PopulateChildBP()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Replaces any delivery, transaction or document date that is not a valid date with today in
    ''' MM/dd/yyyy. Valid dates are kept.
    ''' </summary>
    Sub PopulateDates(sPaymentTerms As Object)
        Dim dtSource As New DataTable
        Dim stl As New BasePage
        Dim inDays As String = ""


        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If
    End Sub

    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    ''' <summary>
    ''' Opens the copy-from popup listing the current customer's open quotations, filtered by
    ''' whatever text is already in the search box.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub
End Class
