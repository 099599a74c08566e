Imports VBDBHelper.CommandExecute.CommandType
Imports VBDBHelper.Sort.Direction
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.Sql
Imports System.Data.Sqlclient
Imports System.Web.Hosting
Imports QCore.QAccess
Imports MySql.Data.MySqlClient

Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

#Region "Button Events"

    ''' <summary>
    ''' Posting runs only after ValidateFields passes, and then the approval label decides what
    ''' happens. A blank label or "For Edit" leads to the approval check. "Pending" and "Rejected"
    ''' stop with a message, and "Approved" posts straight away. Any other label value neither posts
    ''' nor shows a message.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() Then
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                'Check if there is need for approval
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), UserAccess.QObjModules.SalesOrder, Session("dbName"), txtTransNo.Text) = True Then
                    ' The remarks box gets focus so the user can type the request reason into the
                    ' approval popup that ShowForApproval opens on the client.
                    txtApprovalRemarks.Focus()

                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    'Post as is since there is no approval
                    PostDocument(txtTransNo.Text)

                End If
            ElseIf lblApprovalStatus.Text = "Pending" Then
                ' The post is refused while an approval request is still open, so the user must
                ' wait for it to be approved or rejected.
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then
                'Post as is
                PostDocument(txtTransNo.Text)
            End If
        End If

        ' This uses the same type and the key "Popup" as the ShowForApproval registration above.
        ' ScriptManager keeps only the first block for a given type and key, so on the approval
        ' path HideLoader is not emitted in this response. On every other path, including a failed
        ' validation, it dismisses the client loader.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideLoader();", True)
    End Sub

    ''' <summary>
    ''' Files an approval request. It saves the current entries as a draft and then sends a
    ''' notification under the draft number, so the document waits as Pending instead of being
    ''' posted.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim lsNewTransNo As String = ""

        ' A document that is not yet a Draft gets a new draft number here, before
        ' SaveDraftDocument runs. A Draft reuses the number already shown in the transaction box.
        If Trim(lblStatus.Text) <> "Draft" Then
            lsNewTransNo = GenerateNewDraftNo()
        Else
            lsNewTransNo = txtTransNo.Text
        End If

        ' The approval popup is closed before saving, so any message shown below appears without
        ' the popup still open.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)

        ' The draft is saved before the notification is sent, so it stays saved even if sending
        ' fails below.
        SaveDraftDocument()

        ' Any non-zero result from SendNotification counts as failure. In that case the label
        ' stays unchanged and the Edit button stays visible.
        If QUserAccess.SendNotification(Session("usercd"), UserAccess.QObjModules.SalesOrder, lsNewTransNo, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
            Exit Sub
        Else
            ' On success the label becomes "Pending", so btnPost_Click refuses to post this record
            ' until the status changes.
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub

    ''' <summary>
    ''' A draft must pass the same checks as a post, including the check for items and for a pending
    ''' approval.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() Then
            SaveDraftDocument()
        End If
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order, and only the first failure produces a popup before False is
    ''' returned. The two database queries run only after all the cheap field checks have passed.
    ''' </summary>
    Function ValidateFields() As Boolean
        ' btnAddNew_Click and btnEdit_Click both enable Apply Changes, so while it is still
        ' enabled the item list has not been finalized.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        If IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff returns the second date minus the first, in days. A transaction date of
        ' tomorrow gives today minus tomorrow, which is -1, and is rejected. Today gives 0 and
        ' passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        ' The delivery date is only checked for being a valid date, so a future delivery date is
        ' accepted.
        If IsDate(txtDeliveryDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If

        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        End If

        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        ' Both the customer code and the customer name must be non-blank. A code typed without
        ' being picked from the search usually leaves the name empty.
        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If

        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No Customer Selected")
            Return False
        End If

        ' A blank or non-numeric total is treated the same as having no items.
        If IsNumeric(txtTotalPaymentDue.Text) = False Then
            ShowPopupMessage("Please enter an item.", "No Item")
            Return False
        End If

        ' A zero total is rejected only when this session flag is exactly "N". Any other value,
        ' including an unset flag, allows a zero-amount document.
        If Session("Q_SOAllowZeroDoc") = "N" Then
            If CDbl(txtTotalPaymentDue.Text) = 0 Then
                ShowPopupMessage("Total amount due cannot be zero.", "Amount due is zero.")
                Return False
            End If
        End If

        ' The item check and the draft check below both load through oData into this same table
        ' variable.
        Dim dataTableDetails As DataTable = New DataTable()
        Dim SQL As String = ""
        Dim oData As New BasePage

        'DETAIL: CHECK IF NO DETAILS
        If Trim(txtTransNo.Text) = "" Then
            ' A document without a number only has lines staged under an empty transno. Those
            ' lines are narrowed to the current branch and user so that other users' staged lines
            ' are not counted.
            SQL = "select serNo," &
                  "        itemcd," &
                  "        itemnm," &
                  "        qty " &
                  "From salesorderl where transno=''" &
                  "        and brcode='" & EscapeSql(Session("brcode")) & "'" &
                  "       and usercd='" & EscapeSql(Session("usercd")) & "'"
        Else
            ' A numbered document counts its lines by transaction number alone, with no branch or
            ' user filter.
            SQL = "select serNo," & _
                  "        itemcd," & _
                  "        itemnm," & _
                  "        qty " & _
                  "From salesorderl where transno='" & EscapeSql(Trim(txtTransNo.Text)) & "' "
        End If

        dataTableDetails = oData.GetSQLQuery(SQL, Session("dbName"))
        If dataTableDetails.Rows.Count = 0 Then
            ShowPopupMessage("Please enter an item.", "No Item")
            Return False
        End If

        'If posting from draft - Check if there is still active/pending approval
        If Trim(lblStatus.Text) = "Draft" Then
            ' A missing approvalStat reads as 0 through ifnull. Any row with this draft number
            ' whose status is 1 blocks the post.
            SQL = "select ifnull(approvalStat,0) as approvalStat From salesorderh where draftno='" & EscapeSql(Trim(txtTransNo.Text)) & "' "

            dataTableDetails = oData.GetSQLQuery(SQL, Session("dbName"))
            For Each row In dataTableDetails.Rows
                If CDbl(row("approvalStat")) = 1 Then
                    ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' The number is built from the last six characters of each transNo in this branch, cast to
    ''' unsigned. It takes the largest, adds one and zero-pads the result to six digits. For
    ''' example, branch "01" with a highest number of SO-01-000123 gives SO-01-000124, and an empty
    ''' table gives SO-01-000001.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dataTable As DataTable = New DataTable()
        Dim SQL As String = ""
        Dim lastTransNo As Long = 0

        Dim oData As New BasePage
        SQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
              " FROM salesorderh where brcode='" & EscapeSql(Session("brcode")) & "'"

        dataTable = oData.GetSQLQuery(SQL, Session("dbName"))

        ' The aggregate query always returns a single row, so only the first row is read.
        For Each row In dataTable.Rows
            lastTransNo = row("MaxTrans")
            Exit For
        Next

        ' PadLeft never truncates, so a counter above 999999 produces seven digits.
        Return "SO-" & Session("brcode") & "-" & (lastTransNo + 1).ToString.PadLeft(6, CChar("0"))
    End Function

    ''' <summary>
    ''' Draft numbers share one counter across all branches because this query has no branch filter.
    ''' With no drafts, the result is DRAFT-SO-000001.
    ''' </summary>
    Function GenerateNewDraftNo() As String
        Dim dataTable As DataTable = New DataTable()
        Dim SQL As String = ""
        Dim lastTransNo As Long = 0

        Dim oData As New BasePage
        SQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans" & _
              " FROM salesorderh"

        dataTable = oData.GetSQLQuery(SQL, Session("dbName"))

        For Each row In dataTable.Rows
            lastTransNo = row("MaxTrans")
            Exit For
        Next

        Return "DRAFT-SO-" & (lastTransNo + 1).ToString.PadLeft(6, CChar("0"))
    End Function

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' When leaving a non-draft document, its unsaved lines are removed and the cached header
    ''' values are cleared. A Draft keeps both, because its data is already stored.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            'Remove un-saved lines
            RemoveUnSavedLine()

            InitializeSession()
        End If

        Response.Redirect("SalesOrderListForm.aspx")
    End Sub

    Protected Sub DeleteRecord(sender As Object, e As System.EventArgs)
        Dim SQL As String = ""
        Dim ouData As New BasePage

        ' The CommandArgument must hold three parts separated by semicolons: the line id, the item
        ' type and the BOM id. Fewer than three parts makes the indexing below throw.
        Dim value() As String = TryCast(sender, LinkButton).CommandArgument.ToString().Split(New Char() {";"c})

        'Delete the item specified on this row from list
        Dim lsSOLID As String = value(0)
        Dim lsType As String = value(1)
        Dim lsBOMID As String = value(2)

        ' A finished-goods line with a BOM id deletes every line that shares that bomID in this
        ' transaction for this user. All other lines are deleted one at a time by their solid.
        If lsType = "FG" And lsBOMID > 0 Then
            SQL = "Delete From salesorderl Where bomID='" & EscapeSql(Trim(lsBOMID)) & "' " & _
                  "      and transno='" & EscapeSql(Trim(txtTransNo.Text)) & "'" & _
                  "      and usercd = '" & EscapeSql(Session("usercd")) & "' "
            ouData.RunSQL(SQL, Session("dbName"))
        Else
            SQL = "Delete From salesorderl Where solid='" & EscapeSql(Trim(lsSOLID)) & "' "
            ouData.RunSQL(SQL, Session("dbName"))
        End If

        'Repopulate Item List after deletion
        PopulateItems(Nothing)
    End Sub

    ''' <summary>
    ''' The message and the heading are placed unchanged inside single-quoted JavaScript strings.
    ''' Callers therefore pass text without apostrophes or backslashes. Because of the fixed "Alert"
    ''' key, only the first popup registered in a request is shown.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" + message + "', '" + messageHeading + "');", True)
    End Sub

    ''' <summary>
    ''' A null session value becomes an empty string, because CStr(Nothing) is Nothing and If() then
    ''' falls back to "". The escaped result is only suitable inside a quoted SQL string literal.
    ''' </summary>
    Private Function EscapeSql(value As Object) As String
        Return MySqlHelper.EscapeString(If(CStr(value), ""))
    End Function

    ''' <summary>
    ''' The transaction number and status are cleared before InitializeSession and PopulateItems
    ''' run, so both of them see a blank, new transaction.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        txtTransNo.Text = ""
        lblStatus.Text = ""

        InitializeSession()

        PopulateItems(Nothing)

        ClearFields()
        ' The three dates are set to today after ClearFields has run, so the clearing does not
        ' wipe them.
        EnableFields(True)

        'Set default date to Now
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

        'New transaction-  create transaction no.
        txtTransNo.Text = GenerateNewTransNo()

        '------------------------
        'CREATE NEW TRANSACTION
        '------------------------
        lblStatus.Text = "New"

        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True

        btnCancel.Visible = True

        ' lblStatus was just set to "New", so this branch always disables printing here.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False

        btnCopyFrom.Enabled = False

        btnEdit.Visible = False

        ' The customer search link is shown for a new document, while btnEdit_Click hides it, so
        ' an existing document keeps its customer.
        lnkSearchCustomer.Style("display") = "inline"

        'Enable Apply changes button
        btnApplyChanges.Enabled = True
        ' Edit List and Apply Changes are toggled against each other, and ValidateFields blocks
        ' saving while Apply Changes is enabled.
        btnEditList.Enabled = False

        EnableDisableGvList(True)

    End Sub

    ''' <summary>
    ''' An Open document can be edited only when no downstream document refers to it. Any other
    ''' status is unlocked directly.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        If lblStatus.Text = "Open" Then
            Dim SQL As String = ""
            Dim dataTable As DataTable = New DataTable()

            Dim oData As New BasePage

            Dim lsTransNo As String = EscapeSql(Trim(txtTransNo.Text))

            ' This union matches three kinds of link: delivery lines and invoice lines based on
            ' this order whose header is not Cancelled, and picklist lines for this order. A
            ' picklist line counts when its picklist is Closed and has a delivery, or when it has
            ' no delivery and is not Closed. A single row is enough to block editing.
            SQL = "SELECT A.transNo FROM deliveryl A LEFT JOIN deliveryh B ON A.transNo = B.transNo WHERE A.basedTransNo = '" & lsTransNo & "' AND B.status <> 'Cancelled' UNION ALL SELECT A.transNo FROM invoicel A LEFT JOIN invoiceh B ON A.transNo = B.transNo WHERE A.basedTransNo = '" & lsTransNo & "' AND B.status <> 'Cancelled' UNION ALL SELECT A.transNo FROM picklistl A LEFT JOIN deliveryh B ON A.parentID = B.pickID LEFT JOIN picklisth C ON A.parentID = C.id WHERE (A.transNo = '" & lsTransNo & "' AND B.delID IS NOT NULL AND C.stat = 'Closed') OR (A.transNo = '" & lsTransNo & "' AND B.delID Is NULL And C.stat <> 'Closed') "

            dataTable = oData.GetSQLQuery(SQL, Session("dbName"))

            If dataTable.Rows.Count > 0 Then
                ShowPopupMessage("Document can Not be edit. This Sales order has already relation to other document.", "Document already linked.")
                Exit Sub
            Else
                ' An Open document gets back its dates and the Post button, but Save as Draft and
                ' Cancel are not shown.
                txtTransDate.Enabled = True
                txtDocumentDate.Enabled = True
                txtDeliveryDate.Enabled = True
                btnPost.Visible = True

                EnableDisableGvList(True)
                'Enable Apply changes button
                btnApplyChanges.Enabled = True

                EnableFields(True)
            End If
        Else

            EnableFields(True)
            btnPost.Visible = True

            btnSaveAsDraft.Visible = True
            If lblStatus.Text = "Draft" Then
                ' Only a Draft renames Cancel to "Cancel Draft". Every other status keeps the
                ' current text.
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

            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = False
            End If

            btnEdit.Visible = False

            ' The customer search link stays hidden here, so editing cannot change the customer of
            ' an existing document.
            lnkSearchCustomer.Style("display") = "none"

            'Enable Apply changes button
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False

            EnableDisableGvList(True)

        End If
    End Sub

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Only these header keys are blanked. shipToAddress, billToAddress, childBP and the txtU_
    ''' custom-field keys keep their earlier values.
    ''' </summary>
    Sub InitializeSession()
        'Initialize Session data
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
    ''' The values are restored only when the session holds a valid DeliveryDate. After
    ''' InitializeSession that value is "", so nothing is restored. ASP.NET session keys are
    ''' case-insensitive, so "doctype" here reads the same entry as "docType".
    ''' </summary>
    Sub GetSession()
        'This covers cases where the user presses the back button and the user inputted values are reflected back
        If IsDate(Session("DeliveryDate")) = True Then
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

            'Call populate customer address functions
            PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = Session("shipToAddress")
            PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = Session("billToAddress")
            'call populate childbp function
            PopulateChildBP()
            cboChildBP.SelectedValue = Session("childBP")

            Dim dtCustomFields As New DataTable
            dtCustomFields = CustomFields(g_TableName)

            ' A text custom field ("N") is refilled from its session key "txtU_" plus the aliasID.
            ' A list custom field ("V") is set to blank.
            For Each row In dtCustomFields.Rows
                Select Case row("validationType")
                    Case "N"
                        Dim txtU_Field As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                        txtU_Field.Text = Session("txtU_" & row("aliasID"))
                        Exit Select
                    Case "V"
                        Dim cboU_Field As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                        cboU_Field.Text = ""
                        Exit Select
                End Select
            Next

        End If
    End Sub

    ''' <summary>
    ''' This stores the header state that GetSession reads back. It saves the ship-to, bill-to and
    ''' child BP selections, but no custom-field values.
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
        Session("salesPerson") = cboSalesPerson.SelectedValue
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("warehouseCode") = cboWarehouse.SelectedValue
        Session("shipToAddress") = cboShipTo.SelectedValue
        Session("billToAddress") = cboBillTo.SelectedValue
        Session("childBP") = cboChildBP.SelectedValue
    End Sub

    ''' <summary>
    ''' This is a page method called from client script with the session enabled. Because it is
    ''' Shared, it writes to HttpContext.Current.Session and cannot touch the page's controls. It
    ''' stores only a subset of the keys, leaving out document type, currency, exchange rate,
    ''' warehouse and addresses, and it always returns "Saved".
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(DeliveryDate As String, DocumentDate As String, CustomerCode As String, CustomerName As String,
                                          paymentTerms As String, CustomerRefNo As String, Discount As String,
                                          Freight As String, Tax As String, salesPerson As String, Remarks As String) As String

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
        Dim dataTableCust As DataTable = New DataTable()

        Dim oData As New BasePage

        Dim SQL As String = ""

        ' Each backslash is doubled before EscapeString doubles it again. A typed backslash
        ' therefore becomes four, which the MySQL string literal reduces to two, and LIKE then
        ' reads those as one literal backslash. A typed % or _ still works as a wildcard. At most
        ' 20 active customers are returned, sorted by name, and a missing currency defaults to
        ' PHP.
        SQL = "select customerName as customerName," & _
              "        code," & _
              "        ifnull(paymentTerms,'') as paymentTerms," & _
              "        ifnull(currencyCode,'PHP') as currencyCode," & _
              "        ifnull(groupCode,'') as groupCode " & _
              "From customer  where (customerName like '%" & EscapeSql(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' OR `code` LIKE '%" & EscapeSql(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%') " & _
              "   And isActive = 1 Order by customerName Limit 20 "

        dataTableCust = oData.GetSQLQuery(SQL, Session("dbName"))

        gvCustomerList.DataSource = dataTableCust
        gvCustomerList.DataBind()

        ' The popup script is registered after the grid is bound, so the search dialog opens
        ' already showing the results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub
#End Region

End Class
