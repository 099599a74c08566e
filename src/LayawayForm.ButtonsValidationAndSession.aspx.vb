' Handles the toolbar and grid actions of the layaway entry page: it validates and posts or routes
' documents for approval, saves drafts, issues document numbers and keeps header fields in session
' between requests. ValidateFields gates Post and Save as Draft, and the posting branch is chosen
' from the approval status label. The Generate functions derive the next number from the highest
' six-digit suffix already stored. Lines of an unsaved document are keyed by an empty transaction
' number plus branch and user. SaveSession and GetSession carry the header across the redirects
' that DeleteRecord performs.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.HttpUtility
Imports MySql.Data.MySqlClient


Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Nothing is posted unless validation passes first; each failed check has already shown its
    ''' own popup.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click

        If ValidateFields() = True Then
            ' A blank or "For Edit" status means no approval has been requested yet, so the user's
            ' approval rule for the layaway module decides between the approval popup and direct
            ' posting.
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.SALES_LAYAWAY, Session("dbName"), "") = True Then
                    txtApprovalRemarks.Focus()
                    ' The document is not posted here; posting waits for the remarks popup, whose
                    ' submit raises btnForApproval_Click.
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    PostDocument(txtTransNo.Text)
                End If
            Else
                If lblApprovalStatus.Text = "Pending" Then
                    ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
                Else
                    If lblApprovalStatus.Text = "Rejected" Then
                        ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
                    Else
                        ' Any status other than the four handled here leaves the click with no
                        ' effect.
                        If lblApprovalStatus.Text = "Approved" Then
                            PostDocument(txtTransNo.Text)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click

        Dim docNo As String = ""

        ' A document not yet in Draft state gets a fresh draft number for the notification; a
        ' draft keeps the number shown in the form.
        If Session("stat") <> "Draft" Then
            docNo = GenerateNewDraftNo()
        Else
            docNo = txtTransNo.Text
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)

        'added 11-17-2021
        SaveDraftDocument()

        ' SendNotification returning 0 counts as success; the status becomes "Pending" and the
        ' Edit button is hidden, which blocks further posting until the status changes.
        If QUserAccess.SendNotification(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.SALES_LAYAWAY, docNo, txtApprovalRemarks.Text, Session("dbName")) = 0 Then
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        Else
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
            Exit Sub
        End If
    End Sub

    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() = True Then
            SaveDraftDocument()
        End If
    End Sub
    'Fix the validation on Save & Post 12/2/2022
    Public Function ValidateFields() As Boolean
        ' Apply Changes stays enabled while the item list is in edit mode, so an enabled button
        ' means grid edits have not been committed.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        ' Checks run in order and stop at the first failure, so the user sees one message at a
        ' time.
        If IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff counts days from the entered date to today, so a negative result means a future
        ' date: tomorrow gives -1 and is rejected, while today gives 0 and passes.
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

        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No customer Selected")
            Return False
        End If
        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No customer Selected")
            Return False
        End If

        ' A non-numeric total is treated as an empty item list, so the message asks for an item
        ' rather than a number.
        If IsNumeric(txtTotalPaymentDue.Text) = False Then
            ShowPopupMessage("Please enter an item.", "No Item")
            Return False
        End If

        ' A total of exactly zero is rejected even when lines exist.
        If CDbl(txtTotalPaymentDue.Text) = 0 Then
            ShowPopupMessage("Total amount due cannot be zero.", "Amount due is zero.")
            Return False
        End If

        Dim dt As New DataTable
        Dim strSQL As String = ""

        Dim oSQL As New BasePage

        ' Lines of an unsaved document have an empty transno, so they are narrowed by branch and
        ' user to keep other users' unsaved lines out of the count.
        If Session("transNo") = "" Then
            strSQL = "select p.serNo,        p.itemcd,        p.itemnm,        p.qty,        i.manageItemBy From invoicel  p Left Join Item I on p.itemcd = I.itmcode where transno=''        and brcode='" & EscapeSqlValue(Session("brcode")) & "'" & "       and usercd='" & EscapeSqlValue(Session("usercd")) & "'"
        Else
            strSQL = "select p.serNo,        p.itemcd,        p.itemnm,        p.qty,        i.manageItemBy From invoicel  p Left Join Item I on p.itemcd = I.itmcode where transno='" & EscapeSqlValue(Session("transNo")) & "' "
        End If

        dt = oSQL.GetSQLQuery(strSQL, Session("dbName"))

        ' The query is only used to confirm that at least one line exists; the returned columns
        ' are not inspected.
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        Return True
    End Function

    Public Function GenerateNewTransNo() As String
        Dim retSTR As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim transNo As Long = 0

        Dim oSQL As New BasePage
        ' The counter is the largest numeric value of the last six characters of any transNo in
        ' this branch, across every invoice type; with a largest suffix of 41 in branch "01" the
        ' result is "LA-01-000042", and with no rows ifnull gives 0, so the first number ends in
        ' 000001.
        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM invoiceh where brcode='" & EscapeSqlValue(Session("brcode")) & "' "
        dt = oSQL.GetSQLQuery(strSQL, Session("dbName"))
        ' The aggregate query returns a single row, so only its first row is read.
        For Each row As Object In dt.Rows
            transNo = row("MaxTrans")
            Exit For
        Next

        retSTR = "LA-" & Session("brcode") & "-" & (transNo + 1).ToString.PadLeft(6, "0")
        Return retSTR
    End Function

    Public Function GenerateNewDraftNo() As String
        Dim retSTR As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim transNo As Long = 0

        Dim oSQL As New BasePage
        ' The draft number carries no branch code, so drafts are counted across all branches; a
        ' highest draft of 7 gives "DRAFT-LA-000008".
        strSQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM invoiceh"
        dt = oSQL.GetSQLQuery(strSQL, Session("dbName"))
        For Each row As Object In dt.Rows
            transNo = row("MaxTrans")
            Exit For
        Next

        retSTR = "DRAFT-LA-" & (transNo + 1).ToString.PadLeft(6, "0")
        Return retSTR
    End Function

    Public Function GenerateDPTransNo() As String
        Dim retSTR As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim transNo As Long = 0

        Dim oSQL As New BasePage
        ' Unlike GenerateNewTransNo, only Downpayment invoices of the branch feed this counter, so
        ' downpayment numbers run in their own sequence.
        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM invoiceh where brcode='" & EscapeSqlValue(Session("brcode")) & "' " & "   and invType ='Downpayment' "
        dt = oSQL.GetSQLQuery(strSQL, Session("dbName"))
        For Each row As Object In dt.Rows
            transNo = row("MaxTrans")
            Exit For
        Next

        retSTR = "APDP-" & Session("brcode") & "-" & (transNo + 1).ToString.PadLeft(6, "0")
        Return retSTR
    End Function

    Public Function GenerateOutgoingPaymentTransNo() As String
        Dim retSTR As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim transNo As Long = 0

        Dim oSQL As New BasePage
        ' Outgoing payments are numbered from their own header table, per branch.
        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM outgoingpaymenth where brcode='" & EscapeSqlValue(Session("brcode")) & "' "
        dt = oSQL.GetSQLQuery(strSQL, Session("dbName"))
        For Each row As Object In dt.Rows
            transNo = row("MaxTrans")
            Exit For
        Next

        retSTR = "OutPay-" & Session("brcode") & "-" & (transNo + 1).ToString.PadLeft(6, "0")
        Return retSTR
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("LayawayListForm.aspx")
    End Sub

    ''' <summary>
    ''' The command argument is expected as "id;type;bomID"; fewer than three parts would fail when
    ''' indexing args_parts.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As System.EventArgs)
        Dim strSQL As String = ""
        Dim oSQL As New BasePage

        Dim args As String = CType(sender, LinkButton).CommandArgument.ToString()
        Dim args_parts() As String = args.Split(";")
        Dim deleteID As String = args_parts(0)
        Dim itemType As String = args_parts(1)
        Dim bomID As String = args_parts(2)

        ' A finished good with a BOM id removes every line sharing that bomID, so a bundle is
        ' deleted as a whole; any other line is removed alone by its invlID.
        If itemType = "FG" And bomID > 0 Then

            ' Deletes are limited to the session's transaction number and current user.
            strSQL = "Delete From invoicel Where bomID='" & EscapeSqlValue(Trim(bomID)) & "'       and transno='" & EscapeSqlValue(Session("transNo")) & "'" & "      and usercd = '" & EscapeSqlValue(Session("usercd")) & "' "
            oSQL.RunSQL(strSQL, Session("dbName"))
        Else
            strSQL = "Delete From invoicel Where invlID='" & EscapeSqlValue(Trim(deleteID)) & "'       and transno='" & EscapeSqlValue(Session("transNo")) & "'" & "      and usercd = '" & EscapeSqlValue(Session("usercd")) & "' "
            oSQL.RunSQL(strSQL, Session("dbName"))
        End If

        ' Header fields are saved to session before the redirect because the redirect reloads the
        ' page as a fresh request and the unsaved form values would otherwise be lost.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Private Function EscapeSqlValue(ByVal value As Object) As String
        ' Concatenating with an empty string turns a missing session value into an empty string
        ' before MySqlHelper escapes it for use inside quoted SQL literals.
        Return MySqlHelper.EscapeString(CStr(value) & "")
    End Function

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' Every call registers under the same "Alert" key, and ASP.NET keeps only the first script
        ' registered under a given type and key in a request, so one popup shows per postback.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As System.EventArgs)
        ' Clearing transNo makes new lines and validation use the empty-transno, branch and user
        ' key.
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
        ' The number shown here is derived from the current maximum when the form opens; other
        ' documents saved afterwards can reach the same number.
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        ' The Add New button sits inside ActionPanel, so it is found by id and hidden only when
        ' present.
        Dim btnAddNew As Button = TryCast((ActionPanel.FindControl("btnAddNew")), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        btnPrints.Disabled = True
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnEdit.Visible = False

        ' Customer search is shown for a new document; btnEdit_Click hides it, so an existing
        ' document keeps its customer.
        lnkSearchCustomer.Style("display") = "inline"

        ' Enabling Apply Changes puts the item grid in edit mode; ValidateFields refuses to post
        ' or save until it is clicked.
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
        Session("EditMode") = "True"
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Session("EditMode") = "True"  'to avoid post view state error
        EnableFields(True)

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        btnPrints.Disabled = True
        btnClose.Visible = False
        btnCopyFrom.Enabled = False

        Dim btnAddNew As Button = TryCast((ActionPanel.FindControl("btnAddNew")), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If

        btnEdit.Visible = False
        ' Apart from hiding the customer search, this mirrors the toolbar state set by
        ' btnAddNew_Click.
        lnkSearchCustomer.Style("display") = "none"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Blanks the keys that GetSession restores; an empty DeliveryDate makes GetSession skip
    ''' restoring entirely.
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

    Public Sub GetSession()
        ' DeliveryDate acts as the marker that a header was saved, and when it is not a valid date
        ' no field is touched.
        If IsDate(Session("DeliveryDate")) = True Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtCustomerCode.Text = Session("CustomerCode")
            txtCustomerName.Text = Session("CustomerName")
            ' Assigning SelectedValue raises an error in ASP.NET if the value is not an item in
            ' the list, so the saved values must still exist in these dropdowns.
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtCustomerRefNo.Text = Session("CustomerRefNo")
            cboDocType.SelectedValue = Session("docType")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtRemarks.Text = Session("Remarks")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("warehouseCode")
            ' This overwrites the value restored from CustomerRefNo two lines above; SaveSession
            ' fills both keys from the same textbox, one trimmed and one untrimmed.
            txtCustomerRefNo.Text = Session("custrefNo")
        End If
    End Sub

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
        Session("Remarks") = Trim(txtRemarks.Text)
        ' docType is written a second time with the same value.
        Session("docType") = cboDocType.SelectedValue
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("warehouseCode") = cboWarehouse.SelectedValue
        Session("custrefNo") = txtCustomerRefNo.Text
    End Sub

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim oSQL As New BasePage
        Dim strSQL As String = ""

        ' Backslashes are doubled before escaping, which keeps them literal inside the LIKE
        ' pattern; % and _ typed by the user still act as wildcards. Customers without a currency
        ' default to PHP.
        strSQL = "select customerName as customerName,        code,        ifnull(paymentTerms,'') as paymentTerms,        ifnull(currencyCode,'PHP') as currencyCode From customer  where customerName like '%" & EscapeSqlValue(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' Order by customerName "

        dt = oSQL.GetSQLQuery(strSQL, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ' The grid is bound first so the popup opens with results already filled in.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged

        ' Cells are read by position, 0 as code, 1 as name, 2 as payment terms and 3 as currency,
        ' so the grid's column order must match; HtmlDecode reverses the encoding GridView applies
        ' to cell text.
        Dim docNo As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim customerName As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim paymentTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        Dim currency As String = gvCustomerList.SelectedRow.Cells(3).Text

        txtCustomerCode.Text = docNo
        txtCustomerName.Text = customerName
        cboPaymentTerms.SelectedValue = paymentTerms

        cboCurrency.SelectedValue = currency

        ' The rate is reset to 1 for every selection, and it is editable only for a non-PHP
        ' currency while the form is in edit mode (Post visible).
        If currency <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        ' Delivery and due dates are recalculated from the newly selected customer's payment
        ' terms.
        PopulateDates(paymentTerms)

        ' Copy From is offered only when a customer is chosen and the item grid is still empty, so
        ' copied lines cannot mix with existing ones.
        If Trim(docNo) <> "" Then
            If gvList.Rows.Count > 0 Then
                btnCopyFrom.Enabled = False
            Else
                btnCopyFrom.Enabled = True
            End If
        Else
            btnCopyFrom.Enabled = False
        End If

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

End Class
