Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports QCore.QAccess
Imports QCore.QAccess.UserAccess
Imports Newtonsoft.Json

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    
    ''' <summary>
    ''' Posting depends on the approval state shown in lblApprovalStatus, checked only after
    ''' ValidateFields passes. An empty label or "For Edit" is handled as a new transaction,
    ''' "Pending" and "Rejected" block posting with a message, and "Approved" posts directly. Any
    ''' other label text does nothing.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPost.Click
        If ValidateFields() = True Then
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then 'FOR NEW TRANSACTION'
                ' When the user's module setup requires approval for AP invoices, posting stops
                ' here. The client approval dialog opens with focus on the remarks box, and
                ' nothing is posted in this request.
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QObjModules.APInvoices, Session("dbName"), "") = True Then
                    txtApprovalRemarks.Focus()
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                    Exit Sub
                Else
                    PostDocument(txtTransNo.Text)
                End If
            ElseIf lblApprovalStatus.Text = "Pending" Then
                ' Reached once btnForApproval_Click has set the label to "Pending", so a record
                ' waiting for approval cannot be posted from this page.
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then 'Proceed with posting
                ' An approved record is posted under the number already shown in txtTransNo, with
                ' no second approval check.
                PostDocument(txtTransNo.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the record for approval. It picks a draft number, hides the approval dialog, saves the
    ''' draft, and then sends a notification carrying the remarks typed in the dialog.
    ''' </summary>
    Protected Sub btnForApproval_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnForApproval.Click
        Dim DraftNo As String = ""

        ' A record whose session status is not "Draft" gets a fresh draft number. An existing
        ' draft reuses the number in txtTransNo.
        If Session("stat") <> "Draft" Then
            DraftNo = GenerateNewDraftNo()
        Else
            DraftNo = txtTransNo.Text
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)

        SaveDraftDocument()

        ' A nonzero return from SendNotification means failure. In that case the label is left
        ' unchanged, so posting remains possible.
        Dim retval As Integer = QUserAccess.SendNotification(Session("usercd"), QObjModules.APInvoices, DraftNo, txtApprovalRemarks.Text, Session("dbName"))
        If retval <> 0 Then

            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")

        Else
            ' Hiding Edit and showing "Pending" makes a later btnPost_Click refuse to post until
            ' the status changes.
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub

    ''' <summary>
    ''' Saving a draft goes through the same ValidateFields checks as posting, so a draft needs
    ''' dates, a vendor, at least one line and balanced withholding tax.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() = True Then SaveDraftDocument()
    End Sub
    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first failure, showing one popup and
    ''' returning False. It returns True only when every check passes. The line and tax checks read
    ''' the database, so lines must already be stored before validating.
    ''' </summary>
    Function ValidateFields() As Boolean
        ' Apply Changes is enabled by btnAddNew_Click and btnEdit_Click while the line grid is
        ' being edited. Validation is refused until the grid has been applied.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If
        If IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If
        ' DateDiff is negative when the entered date is later than today. For example, a
        ' transaction date of tomorrow gives -1 and is rejected, while today gives 0 and passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        End If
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
        If Trim(txtVendorCode.Text) = "" Then
            ShowPopupMessage("Please select a Vendor.", "No Vendor Selected")
            Return False
        End If
        If Trim(txtVendorName.Text) = "" Then
            ShowPopupMessage("Please select a Vendor.", "No Vendor Selected")
            Return False
        End If
        Dim objPOItemOrders As New DataTable
        Dim sql As String = ""
        Dim objBP As New BasePage
        ' With no transaction number the lines are still unsaved. They are stored with an empty
        ' transno and matched by branch and user instead.
        If Session("transNo") = "" Then
            sql = "select p.serNo," & _
                "        p.itemcd," & _
                "        p.itemnm," & _
                "        p.qty," & _
                "        i.manageItemBy From apinvoicel  p " & _
                "Left Join Item I on p.itemcd = I.itmcode " & _
                "where transno=''" & _
                "        and brcode='" & Session("brcode") & "'" & _
                "       and usercd='" & Session("usercd") & "'"
        Else
            sql = "select p.serNo," & _
               "        p.itemcd," & _
               "        p.itemnm," & _
               "        p.qty," & _
               "        i.manageItemBy From apinvoicel  p " & _
               "Left Join Item I on p.itemcd = I.itmcode " & _
               "where transno='" & Session("transNo") & "' "
        End If

        objPOItemOrders = objBP.GetSQLQuery(sql, Session("dbName"))

        ' An invoice with no stored lines is rejected.
        If objPOItemOrders.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        ' Withholding tax rows follow the same rule as the lines: unsaved rows have an empty
        ' transno and are matched by the user who added them.
        If Session("transNo") = "" Then
            sql = "select taxbleAmnt," & _
                "        txblamntSC," & _
                "        txblamntFC," & _
                "        baseType From apInvoiceWTax  p" & _
                " where transno=''" & _
                "        and addedByUser='" & Session("usercd") & "'"

        Else
            sql = "select taxbleAmnt," & _
               "        txblamntSC," & _
               "        txblamntFC," & _
               "        baseType From apInvoiceWTax  p" & _
               " where transno='" & Session("transNo") & "' "
        End If

        objPOItemOrders = objBP.GetSQLQuery(sql, Session("dbName"))

        If objPOItemOrders.Rows.Count = 0 Then
            ' With no withholding tax rows, both liable amounts must be zero. Any nonzero net or
            ' gross amount requires tax rows first.
            If CDbl(txtWTaxLiableGross.Text) <> 0 Or CDbl(txtWTaxLiableNet.Text) <> 0 Then
                ShowPopupMessage("Please enter WithHolding Tax", "No WithHolding Tax found!")
                Return False
            End If
        Else
            ' TotalLiable adds every row's taxable amount, in system currency when the currency is
            ' PHP and in foreign currency otherwise. TotalBase is taken from the net or gross box
            ' according to each row's base type, so the last row decides which box is compared.
            Dim TotalLiable As Decimal = 0D, TotalBase As Decimal = 0D
            For Each objrow In objPOItemOrders.Rows
                If objrow("baseType") = "N" Then
                    TotalBase = CDec(txtWTaxLiableNet.Text)
                ElseIf objrow("baseType") = "G" Then
                    TotalBase = CDec(txtWTaxLiableGross.Text)
                End If
                If cboCurrency.SelectedValue = "PHP" Then
                    TotalLiable = TotalLiable + CDec(objrow("txblamntSC"))
                Else
                    TotalLiable = TotalLiable + CDec(objrow("txblamntFC"))
                End If
            Next
            ' Example: two rows with base type N and taxable amounts of 600 and 400 in PHP, with a
            ' net liable amount of 1000, give 1000 = 1000 and pass. A net amount of 900 would
            ' fail.
            If TotalBase <> TotalLiable Then
                ShowPopupMessage("Total Tax Amount is not equal to the Base Amount.", "WithHolding Tax not equal to Base Amount")
                Return False
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Builds the next invoice number for the session branch. It takes the largest numeric value of
    ''' the last six characters of transNo in apinvoiceh for that branch and adds one.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim objCheck As New DataTable
        Dim sql As String = ""
        Dim retValue As Long = 0
        Dim objBP As New BasePage
        ' ifnull turns an empty result into 0, so a branch with no invoices starts at 000001. Only
        ' the first row is read.
        sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                    "FROM apinvoiceh where brcode='" & Session("brcode") & "' "
        objCheck = objBP.GetSQLQuery(sql, Session("dbName"))
        For Each objRow1 In objCheck.Rows
            retValue = objRow1("MaxTrans")
            Exit For
        Next

        ' Example: branch "01" with a highest stored suffix of 125 gives "AP-01-000126".
        Return "AP-" & Session("brcode") & "-" & (retValue + 1).ToString().PadLeft(6, "0")
    End Function
    ''' <summary>
    ''' Draft numbers are counted across all branches, unlike GenerateNewTransNo. This function only
    ''' computes the number and does not store it.
    ''' </summary>
    Function GenerateNewDraftNo() As String
        Dim objCheck As New DataTable
        Dim sql As String = ""
        Dim retValue As Long = 0
        Dim objBP As New BasePage
        sql = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans " & _
                    "FROM apinvoiceh"
        objCheck = objBP.GetSQLQuery(sql, Session("dbName"))
        For Each objRow1 In objCheck.Rows
            retValue = objRow1("MaxTrans")
            Exit For
        Next
        ' Example: a highest draft suffix of 41 gives "DRAFT-AP-000042".
        Return "DRAFT-AP-" & (retValue + 1).ToString().PadLeft(6, "0")
    End Function
    ''' <summary>
    ''' Same scheme as GenerateNewTransNo, but only apinvoiceh rows with invType 'Downpayment' in
    ''' the branch are counted, and the prefix is "APDP-". For example, branch "01" with a highest
    ''' suffix of 9 gives "APDP-01-000010".
    ''' </summary>
    Function GenerateDPTransNo() As String
        Dim objCheck As New DataTable
        Dim sql As String = ""
        Dim retValue As Long = 0
        Dim objBP As New BasePage
        sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                    "FROM apinvoiceh where brcode='" & Session("brcode") & "' " & _
                    "   and invType ='Downpayment' "
        objCheck = objBP.GetSQLQuery(sql, Session("dbName"))
        For Each objRow1 In objCheck.Rows
            retValue = objRow1("MaxTrans")
            Exit For
        Next

        Return "APDP-" & Session("brcode") & "-" & (retValue + 1).ToString().PadLeft(6, "0")
    End Function
    ''' <summary>
    ''' Same scheme, counted over outgoingpaymenth for the branch. For example, a highest suffix of
    ''' 3 gives "OutPay-01-000004" for branch "01".
    ''' </summary>
    Function GenerateOutgoingPaymentTransNo() As String
        Dim objCheck As New DataTable
        Dim sql As String = ""
        Dim retValue As Long = 0
        Dim objBP As New BasePage
        sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                    "FROM outgoingpaymenth where brcode='" & Session("brcode") & "' "
        objCheck = objBP.GetSQLQuery(sql, Session("dbName"))
        For Each objRow1 In objCheck.Rows
            retValue = objRow1("MaxTrans")
            Exit For
        Next

        Return "OutPay-" & Session("brcode") & "-" & (retValue + 1).ToString().PadLeft(6, "0")
    End Function
    
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        ' Unless the form shows a saved draft, lines added but not saved are removed and the
        ' cached header fields are cleared before returning to the list.
        If lblStatus.Text <> "Draft" Then 'Not new draft remove new unsaved lines
            'Remove those not saved 
            RemoveUnSavedLine()
            InitializeSession()
        End If
        Response.Redirect("APNewInvoiceListForm.aspx")
    End Sub

    ''' <summary>
    ''' Deletes one grid line. The LinkButton's CommandArgument must hold "ID;ItemType;BOMID"; fewer
    ''' than three parts makes the indexing fail.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim SQL As String = ""
        Dim objBP As New BasePage
        Dim argument As String = (TryCast(sender, LinkButton)).CommandArgument.ToString()
        Dim idValues() As String
        idValues = argument.Split(";"c)
        Dim ID, ItemType, BOMID As String
        ID = idValues(0)
        ItemType = idValues(1)
        BOMID = idValues(2)
        ' A finished-good line with a positive BOM id removes every line sharing that BOM id, so a
        ' bundle is deleted together. All other lines are deleted by their own ID. Both deletes
        ' are limited to the current transaction and user.
        If ItemType = "FG" And BOMID > 0 Then
            SQL = "Delete From apinvoicel Where bomID='" & SqlText(Trim(BOMID)) & "'" & _
                  "       and transno='" & SqlText(Session("transNo")) & "'" & _
                  "      and usercd = '" & SqlText(Session("usercd")) & "' "
            objBP.RunSQL(SQL, Session("dbName"))
        Else
            SQL = "Delete From apinvoicel Where ID='" & SqlText(Trim(ID)) & "'" & _
                  "       and transno='" & SqlText(Session("transNo")) & "'" & _
                  "      and usercd = '" & SqlText(Session("usercd")) & "' "
            objBP.RunSQL(SQL, Session("dbName"))
        End If

        ' The header fields are stored in session before the redirect reloads the page, so
        ' GetSession can restore what the user had typed.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("'", "''")
    End Function
#End If

    ''' <summary>
    ''' Shows a message through the client AlertMessage function. The message and heading are placed
    ''' unescaped inside single-quoted script arguments, so they must not contain apostrophes. The
    ''' fixed "Alert" key lets only one such block register per request.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal [message] As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & [message] & "', '" & messageHeading & "');", True)
    End Sub
    

    

    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty transNo makes the later line, schedule and down-payment queries work on this
        ' user's unsaved rows.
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
        ' The number is only a preview. It is derived from stored invoices at this moment and is
        ' not saved here.
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        Dim objAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If VB.IsNothing(objAddNew) <> True Then objAddNew.Visible = False
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = False
        ' The status was set to "New" just above, so this test always disables printing here.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnEdit.Visible = False

        ' The vendor search link is shown only for a new document; btnEdit_Click hides it.
        lnkSearchVendor.Style("display") = "inline"

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
        EnableDisableWTList(True)
        ' Marks the page as being in edit mode for code that reads this session value elsewhere.
        Session("EditMode") = "True"

    End Sub
    ''' <summary>
    ''' Puts an existing record into edit mode. It shows Post and Save as Draft, and offers "Cancel
    ''' Draft" only for drafts.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
        Session("EditMode") = "True"
        EnableFields(True)
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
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
        Dim objAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If VB.IsNothing(objAddNew) <> True Then objAddNew.Visible = False
        btnEdit.Visible = False

        ' Once a document exists, the vendor cannot be changed while editing.
        lnkSearchVendor.Style("display") = "none"


        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
    End Sub
    ''' <summary>
    ''' Clears the cached header fields. Because GetSession restores only when DeliveryDate holds a
    ''' date, nothing is restored after this call.
    ''' </summary>
    Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("VendorCode") = ""
        Session("VendorName") = ""
        Session("paymentTerms") = ""
        Session("VendorRefNo") = ""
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
    Sub GetSession()
        ' DeliveryDate doubles as the marker for a saved cache. An empty or invalid value skips
        ' the whole restore.
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtVendorCode.Text = Session("VendorCode")
            txtVendorName.Text = Session("VendorName")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtVendorRefNo.Text = Session("VendorRefNo")
            cboDocType.SelectedValue = Session("docType")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtRemarks.Text = Session("Remarks")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("warehouseCode")
            ' VendorRefNo and custrefNo are both saved from txtVendorRefNo in SaveSession, so this
            ' second assignment restores the same text.
            txtVendorRefNo.Text = Session("custrefNo")
        End If
    End Sub
    ''' <summary>
    ''' Copies the header controls into session, trimming text boxes except the exchange rate.
    ''' GetSession reverses this.
    ''' </summary>
    Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("VendorCode") = Trim(txtVendorCode.Text)
        Session("VendorName") = Trim(txtVendorName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("VendorRefNo") = Trim(txtVendorRefNo.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("warehouseCode") = cboWarehouse.SelectedValue
        Session("custrefNo") = txtVendorRefNo.Text
    End Sub
    Protected Sub btnSearchVendor_Click(sender As Object, e As EventArgs) Handles btnSearchVendor.Click
        Dim objVendor As New DataTable
        Dim sql As String = ""
        Dim objBP As New BasePage
        ' Backslashes become four characters because the text passes through a MySQL string
        ' literal and then a LIKE pattern, ending as one literal backslash. Single quotes are
        ' doubled.
        Dim searchText As String = Trim(txtSearchVendor.Text).Replace("\", "\\\\").Replace("'", "''")

        ' Matches the text anywhere in the vendor name or code; an empty search lists every
        ' vendor. A missing payment term becomes '', and a missing currency defaults to PHP.
        sql = "select VendorName as VendorName," & _
              "        code," & _
              "        ifnull(paymentTerms,'') as paymentTerms," & _
              "        ifnull(currencyCode,'PHP') as currencyCode From Vendor " & _
              " where VendorName like '%" & searchText & "%' OR `code` LIKE '%" & searchText & "%'" & _
              " Order by VendorName "

        objVendor = objBP.GetSQLQuery(sql, Session("dbName"))
        gvVendorList.DataSource = objVendor
        gvVendorList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchVendor();", True)
    End Sub
    ''' <summary>
    ''' Copies the chosen vendor into the header and refreshes dependent data, then closes the
    ''' search popup.
    ''' </summary>
    Protected Sub OnSelectedVendorIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvVendorList.SelectedIndexChanged
        Dim vendorCode, vendorName, vendorTerms, currencyCode As String
        ' Reads cells by position: code, name, terms, currency. The grid's column order must
        ' match. Cells are HTML-decoded because bound cell text is HTML-encoded, and Trim strips
        ' the decoded non-breaking space of an empty cell.
        vendorCode = HttpUtility.HtmlDecode(gvVendorList.SelectedRow.Cells(0).Text)
        vendorName = HttpUtility.HtmlDecode(gvVendorList.SelectedRow.Cells(1).Text)
        vendorTerms = HttpUtility.HtmlDecode(gvVendorList.SelectedRow.Cells(2).Text).Trim()
        currencyCode = HttpUtility.HtmlDecode(gvVendorList.SelectedRow.Cells(3).Text).Trim()

        txtVendorCode.Text = vendorCode
        txtVendorName.Text = HttpUtility.HtmlDecode(vendorName)
        cboPaymentTerms.SelectedValue = vendorTerms
        cboCurrency.SelectedValue = currencyCode
        ' The rate always resets to 1. It is editable only for a non-PHP currency while the form
        ' is in posting mode.
        If currencyCode <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If
        ' Due dates are recalculated from the vendor's payment terms, and the down-payment list is
        ' reloaded for the new vendor code.
        PopulateDates(vendorTerms)

        PopulateDP()

        ' Copy From is offered only when a vendor is set and the line grid is still empty.
        If Not Trim(vendorCode) = "" Then
            If gvList.Rows.Count > 0 Then
                btnCopyFrom.Enabled = False
            Else
                btnCopyFrom.Enabled = True
            End If
        Else
            btnCopyFrom.Enabled = False
        End If
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchVendor();", True)
    End Sub

End Class
