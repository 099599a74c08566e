Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VBDBHelper
Imports System.Web.Services
Imports System.Data
Imports System.Web
Imports System.Web.Script.Serialization
Imports QCore.QAccess
Imports MySql.Data.MySqlClient

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page


#Region "DO NOT MODIFY"
    ''' <summary>
    ''' Posting depends on the approval status label. A blank or "For Edit" status checks the
    ''' approval setting and either opens the approval dialog or posts at once. "Pending" and
    ''' "Rejected" refuse with a popup, and "Approved" posts. Any other status, or a failed
    ''' validation, falls through to hiding the loader.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As System.EventArgs) Handles btnPost.Click
        Dim bs As New BasePage
        If ValidateFields() Then
            Dim strStatus = lblApprovalStatus.Text
            If strStatus = "" Or strStatus = "For Edit" Then
                '--checking of doc approval settings
                Dim needsApproval As Boolean
                ' The answer depends on the current user, the purchase order module and the
                ' session database, so two users can get different paths for the same document.
                needsApproval = QUserAccess.CheckIfNeedsApproval(Session("usercd"), UserAccess.QObjModules.PurchaseOrder, Session("dbName"), "")
                If needsApproval = True Then
                    txtApprovalRemarks.Focus()
                    ' Posting stops here for this request. The client script opens the remarks
                    ' dialog, and its submit is handled by btnForApproval_Click, which saves a
                    ' draft and sends the request instead of posting.
                    ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Popup", "ShowForApproval();", True)
                Else
                    'post directly if no req for approval is needed
                    PostDocument(txtTransNo.Text)
                End If
            ElseIf strStatus = "Pending" Then
                'if document was for approval and request was already sent..
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf strStatus = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf strStatus = "Approved" Then
                '--post document if status is approved
                PostDocument(txtTransNo.Text)
            End If
        End If
        ' Runs on every path, including failed validation. It uses the same type and key "Popup"
        ' as the ShowForApproval block, and ScriptManager registers only the first block for a
        ' given type and key in one request.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Popup", "HideLoader();", True)
    End Sub

    ''' <summary>
    ''' The document number sent with the approval request is chosen before the draft is saved. A
    ''' document whose Session("stat") is not "Draft" gets a fresh draft number, and a draft keeps
    ''' the number already in txtTransNo.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim docNo As String = ""
        '--check if status is for edit
        If (Session("stat") <> "Draft") Then
            '--for editing of posted document: get new draft no.
            docNo = GenerateNewDraftNo()
        Else
            '--use draft no of the current draft
            docNo = txtTransNo.Text
        End If

        ' The dialog is closed before saving, so it is hidden whether or not the notification
        ' later succeeds.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Popup", "HideForApproval();", True)
        ' The draft is stored before the notification goes out, so the request points at a saved
        ' record.
        Call SaveDraftDocument()
        Dim result As Integer

        result = QUserAccess.SendNotification(Session("usercd"), UserAccess.QObjModules.PurchaseOrder, docNo, txtApprovalRemarks.Text, Session("dbName"))
        ' Any non-zero result counts as failure, and the form stays unchanged so the user can try
        ' again.
        If result <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            ' Hiding Edit and showing "Pending" makes a later btnPost_Click refuse to post until
            ' the status changes.
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub

    ''' <summary>
    ''' Drafts pass the same checks as posting, including the item check and the pending-approval
    ''' check.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As System.EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() Then
            Call SaveDraftDocument()
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure shows its popup and returns False, so
    ''' only one message appears per attempt. Each date is parsed, reformatted as MM/dd/yyyy and
    ''' parsed again. Unparseable text becomes Nothing, but that value is only compared after IsDate
    ''' has passed.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        Dim dtmTransdate As Date = If(IsDate(txtTransDate.Text), CDate(Format(CDate(txtTransDate.Text), "MM/dd/yyyy")), Nothing)
        Dim dtmDocumentDate As Date = If(IsDate(txtDocumentDate.Text), CDate(Format(CDate(txtDocumentDate.Text), "MM/dd/yyyy")), Nothing)

        ' While Apply Changes is enabled, edits to the item list are not yet committed, so the
        ' document cannot be validated.
        If btnApplyChanges.Enabled Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        If IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        Else
            'Check if Transdate is above the current date
            If DateDiff(DateInterval.DayOfYear, dtmTransdate.Date, Now.Date) < 0 Then
                ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
                Return False
            End If
        End If

        If IsDate(txtDeliveryDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If

        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        Else
            'Check if document date is above the current date
            If DateDiff(DateInterval.DayOfYear, dtmDocumentDate.Date, Now.Date) < 0 Then
                ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
                Return False
            End If
        End If

        ' Both the code and the name must be present. They are normally filled together by
        ' OnSelectedCustomerIndexChanged.
        If Trim(txtVendorCode.Text) = "" Then
            ShowPopupMessage("Please select a supplier.", "No Supplier Selected")
            Return False
        End If

        If Trim(txtVendorName.Text) = "" Then
            ShowPopupMessage("Please select a supplier.", "No Supplier Selected")
            Return False
        End If

        Dim dttable As New DataTable
        Dim strQuery As String = ""
        Dim bs As New BasePage

        ' Lines not yet tied to a document have a blank transno. They are scoped by branch and
        ' user so that unsaved lines from other users are not counted.
        If Trim(txtTransNo.Text) = "" Then
            strQuery = "select serNo," _
        & "        itemcd," _
        & "        itemnm," _
        & "        qty" _
        & " From purchaseorderl where transno=''" _
        & "        and brcode='" & Session("brcode") & "'" _
        & "       and usercd='" & Session("usercd") & "'"
        Else
            strQuery = "select serNo," _
            & "        itemcd," _
            & "        itemnm," _
            & "        qty" _
            & " From purchaseorderl where transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
        End If

        dttable = bs.GetSQLQuery(strQuery, Session("dbName"))
        ' At least one detail line must exist before saving or posting.
        If dttable.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        'Check if approval
        If Session("stat") = "Draft" Then
            ' Only drafts are checked. A null approvalStat counts as 0, and a value of 1 on any
            ' header with this draft number blocks the save.
            strQuery = "select ifnull(approvalStat,0) as approvalStat" _
                     & " From purchaseorderh" _
                     & " where draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
            dttable = bs.GetSQLQuery(strQuery, Session("dbName"))

            For Each dtrow In dttable.Rows
                If CDbl(dtrow("approvalStat")) = 1 Then
                    ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' The next number is the highest numeric six-character suffix among this branch's transNo
    ''' values plus one. With branch 01 and a highest suffix of 000041, the result is PO-01-000042.
    ''' With no rows, ifnull gives 0 and the result ends in 000001.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim dtb As New DataTable
        Dim strQuery As String = ""
        Dim bs As New BasePage
        Dim lastNo As Long = 0

        strQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" _
                 & " FROM purchaseorderh" _
                 & " where brcode='" & Session("brcode") & "'"
        dtb = bs.GetSQLQuery(strQuery, Session("dbName"))

        ' The aggregate always returns one row, so the loop reads only that row.
        For Each dtbrow In dtb.Rows
            lastNo = dtbrow("MaxTrans")
            Exit For
        Next
        ' PadLeft only pads. Past 999999 the counter keeps all of its digits, and the result gets
        ' longer.
        Return "PO" & "-" & Session("brcode") & "-" & (lastNo + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Unlike transaction numbers, draft numbers are not filtered by branch, so one counter spans
    ''' the whole table. A highest draft suffix of 7 yields DRAFT-PO-000008.
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim dtb As New DataTable
        Dim strQuery As String = ""
        Dim bs As New BasePage
        Dim lastNo As Long = 0

        'get the latest counter for drafts
        strQuery = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans" _
                 & " FROM purchaseorderh"
        dtb = bs.GetSQLQuery(strQuery, Session("dbName"))

        For Each dtbrow In dtb.Rows
            lastNo = dtbrow("MaxTrans")
            Exit For
        Next
        Return "DRAFT-PO" & "-" & (lastNo + 1).ToString.PadLeft(6, "0")
    End Function


    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Leaving anything other than a draft deletes the lines never tied to a document and clears
    ''' the saved header fields. A draft keeps both.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As System.EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            'Delete all not saved
            RemoveUnSavedLine()
            InitializeSession()
        End If
        Response.Redirect("PurchaseOrderListForm.aspx")
    End Sub

    ''' <summary>
    ''' The item is added duplicateCount times by counting down to 1, so a count of 3 adds it three
    ''' times and 0 or less adds nothing. The text converts implicitly to Integer, so non-numeric
    ''' input throws before any item is added.
    ''' </summary>
    Protected Sub btnDuplicateItem_Click(sender As Object, e As EventArgs) Handles btnDuplicateItem.Click
        If txtPurchaseOrderReference.Enabled Then
            Dim itemCode As String = hiddenItemCode.Text
            Dim counter As Integer = duplicateCount.Text
            For i = counter To 1 Step -1
                AddItem(itemCode)
                'Save Header
                SaveSession()
            Next
            ' Redirecting to the same URL reloads the page with the new lines, and a browser
            ' refresh does not repeat the additions.
            Response.Redirect(Request.Url.AbsoluteUri)
        Else
            ' No redirect happens on this branch, so the duplicate modal is closed explicitly.
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Pop", "hideModalDuplicate();", True)
            ShowPopupMessage("Please Click Edit Button to Proceed", "Note!")
        End If
    End Sub
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim c As String = ""
        Dim bs As New BasePage
        Dim arrData() As String = (TryCast(sender, LinkButton)).CommandArgument.ToString.Split(";")
        Dim polID As String = arrData(0)
        Dim itemType As String = arrData(1)
        Dim bomID As String = arrData(2)
        If itemType = "FG" And bomID > 0 Then
            c = "Delete From purchaseorderl Where bomID='" & MySqlHelper.EscapeString(Trim(bomID)) & "' " _
            & "      and transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' " _
            & "     and usercd = '" & Session("usercd") & "' "
            bs.RunSQL(c, Session("dbName"))
        Else
            ' For lines not yet tied to a document, the delete is limited to this branch and user,
            ' just as in the ValidateFields query.
            If Trim(txtTransNo.Text) = "" Then
                c = "Delete From purchaseorderl Where polID='" & MySqlHelper.EscapeString(Trim(polID)) & "' " _
                & "      and transno='' " _
                & "      and brcode='" & Session("brcode") & "' " _
                & "     and usercd = '" & Session("usercd") & "' "
            Else
                c = "Delete From purchaseorderl Where polID='" & MySqlHelper.EscapeString(Trim(polID)) & "' " _
                & "      and transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
            End If
            bs.RunSQL(c, Session("dbName"))
        End If

        'Save Header
        SaveSession()
        ' The header is saved to the session before the redirect because the redirect ends the
        ' response, and GetSession restores the fields after the reload.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
    ''' <summary>
    ''' The heading and message are put inside single-quoted JavaScript arguments to AlertMessage.
    ''' The fixed key "Alert" means only the first popup registered in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    ''' <summary>
    ''' The form is reset for a new order. The session header, the item grid and the fields are
    ''' cleared before today's date is filled into all three date boxes.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        txtTransNo.Text = ""
        Session("stat") = ""
        InitializeSession()
        PopulateItems(Nothing)
        ClearFields()
        EnableFields(True)

        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = ""
        lblStatus.Text = "New"
        ' btnAddNew is looked up inside ActionPanel and is hidden only if it is found there.
        Dim button As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(button) Then
            button.Visible = False
        End If
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        ' lblStatus was just set to "New", so this test always disables printing here.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnEdit.Visible = False
        ' The vendor search link is shown for new orders. btnEdit_Click hides it, so existing
        ' orders keep their vendor.
        lnkSearchCustomer.Style("display") = "inline"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
        ' Session("EditMode") records that the form is editable.
        Session("EditMode") = "True"
    End Sub
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        ' Open orders get only the three dates and Post. Every other status gets the full edit
        ' layout.
        If lblStatus.Text = "Open" Then
            txtTransDate.Enabled = True
            txtDocumentDate.Enabled = True
            txtDeliveryDate.Enabled = True
            btnPost.Visible = True
        Else
            Session("EditMode") = "True"
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            ' Only drafts get a visible cancel button, relabelled as "Cancel Draft".
            If lblStatus.Text = "Draft" Then
                btnCancel.Text = "Cancel Draft"
                btnCancel.Visible = True
            End If
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            btnCopyFrom.Enabled = False
            Dim button As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(button) Then
                button.Visible = False
            End If
            btnEdit.Visible = False
            lnkSearchCustomer.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)


        End If
    End Sub
#End Region


#Region "SESSIONS"
    ''' <summary>
    ''' Every header key is blanked. A blank DeliveryDate also makes GetSession skip its restore
    ''' until SaveSession or SaveSessionWeb writes a date again.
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
        Session("docType") = ""
        Session("PurchaseRequisition") = ""
        Session("PurchaseOrderReference") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
        Session("cboWarehouse") = ""
    End Sub
    ''' <summary>
    ''' Values are restored only when the session holds a valid delivery date. Each SelectedValue
    ''' assignment needs the stored value to exist in its list.
    ''' </summary>
    Sub GetSession()
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            cboWarehouse.SelectedValue = Session("cboWarehouse")
            txtVendorCode.Text = Session("VendorCode")
            txtVendorName.Text = Session("VendorName")
            cboDocType.SelectedValue = Session("docType")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtVendorRefNo.Text = Session("VendorRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtBuyer.Text = Session("Buyer")
            txtRemarks.Text = Session("Remarks")
            txtPurchaseRequisition.Text = Session("PurchaseRequisition")
            txtPurchaseOrderReference.Text = Session("PurchaseOrderReference")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")

        End If
    End Sub
    ''' <summary>
    ''' Header fields are copied into the session so that GetSession can restore them after a
    ''' redirect. VendorContact is not written here, and some fields are stored untrimmed.
    ''' </summary>
    Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("VendorCode") = Trim(txtVendorCode.Text)
        Session("VendorName") = Trim(txtVendorName.Text)
        Session("doctype") = cboDocType.SelectedValue
        Session("VendorRefNo") = Trim(txtVendorRefNo.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("Buyer") = txtBuyer.Text
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("PurchaseRequisition") = txtPurchaseRequisition.Text
        Session("PurchaseOrderReference") = txtPurchaseOrderReference.Text
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("cboWarehouse") = cboWarehouse.SelectedValue
    End Sub
    ''' <summary>
    ''' Client script calls this page method with session access enabled. It stores only the text
    ''' header fields, leaving warehouse, document type, payment terms and currency untouched, and
    ''' it always returns "Saved".
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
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


#End Region


#Region "SEARCH VENDOR"

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim ds As New DataSet
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strQuery As String = ""
        Dim sqlWhere As String = ""

        'Check for Currency
        If Session("Q_FilterFRGN") = "Y" Then
            'Check User Level
            If Session("U_AllowPoFrgn") = "N" Then
                ' The currency limit applies only when foreign filtering is on and the user may
                ' not raise foreign-currency orders. Matching vendors are then limited to PHP or
                ' no currency.
                sqlWhere += " and (currencyCode = 'PHP' or currencyCode is null) "
            End If
        End If
        db.connection.Open()
        ' The trimmed search text and the extra condition text are passed as the @searchString and
        ' @sqlWhere parameters.
        db.AddParameter("@searchString", Trim(txtSearchCustomer.Text))
        db.AddParameter("@sqlWhere", sqlWhere)

        ds = db.GetDataSet("searchVendor", Data.CommandType.StoredProcedure, ConnectionState.Closed)

        ' If no table comes back, the empty DataTable is bound, so the grid is cleared rather than
        ' keeping old results.
        If ds.Tables.Count > 0 Then
            dt = ds.Tables(0)
        End If

        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Popup", "ShowSearchCustomer();", True)


    End Sub

    ''' <summary>
    ''' Cells 0 to 3 of the selected row are read as code, name, payment terms and currency. The
    ''' text is HTML-decoded because the grid stores cell text encoded.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        'Retrieve the row based on the selected row of the GridView
        Dim customerCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim customerName As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim paymentTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text).Trim()
        Dim curCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(3).Text).Trim()
        txtVendorCode.Text = customerCode
        txtVendorName.Text = customerName
        cboPaymentTerms.SelectedValue = paymentTerms
        cboCurrency.SelectedValue = curCode
        ' The exchange rate always resets to 1. It is editable only for a non-PHP currency while
        ' Post is visible.
        If curCode <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        ' The dates are recalculated from the selected vendor's payment terms.
        PopulateDates(paymentTerms)
        ' Copy From needs a vendor, so it is enabled only when a non-blank code was selected.
        If Trim(customerCode) <> "" Then
            btnCopyFrom.Enabled = True
        Else
            btnCopyFrom.Enabled = False
        End If

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Pop", "HideSearchCustomer();", True)

    End Sub
#End Region

End Class
