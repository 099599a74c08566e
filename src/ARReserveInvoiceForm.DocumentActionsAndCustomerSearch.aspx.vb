Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore
Imports QCore.QAccess
Imports QCore.QAccess.UserAccess

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posting first requires ValidateFields to pass. The next step depends on lblApprovalStatus.
    ''' If it is blank or "For Edit", the user either gets the approval popup, which
    ''' btnForApproval_Click handles, or the document posts at once. "Pending" and "Rejected" only
    ''' show a message. "Approved" posts. Any other status text does nothing.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() = True Then
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QObjModules.ARReserveInvoice, Session("dbName")) = True Then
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

    ''' <summary>
    ''' Chooses the draft number sent with the approval request. When Session("stat") is not
    ''' "Draft", a new number comes from GenerateNewDraftNo. Otherwise the current txtTransNo is
    ''' reused. The draft is saved before the notification is sent.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim draftDocNo As String = ""
        If Session("stat") <> "Draft" Then
            draftDocNo = GenerateNewDraftNo()
        Else
            draftDocNo = txtTransNo.Text
        End If
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        SaveDraftDocument()

        ' A nonzero result from SendNotification means failure. On success, Edit is hidden and the
        ' status becomes "Pending", so a later Post is refused until approval.
        If QUserAccess.SendNotification(Session("usercd"), QObjModules.ARReserveInvoice, draftDocNo, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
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
    ''' Runs the checks in order and stops at the first failure. Each failure shows one popup and
    ''' returns False. An enabled btnApplyChanges means the line list is still in edit mode, so
    ''' header data is not checked until changes are applied.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff on the date parts is negative only when the date is after today, so today's
        ' date passes. CDate is safe here because IsDate was checked just above.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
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

        ' A non-numeric total is reported as "no item", because the total is derived from the
        ' lines.
        If Not IsNumeric(txtTotalPaymentDue.Text) Then
            ShowPopupMessage("Please enter an item.", "No Item")
            Return False
        End If

        If CDbl(txtTotalPaymentDue.Text) = 0 Then
            ShowPopupMessage("Total amount due cannot be zero.", "Amount due is zero.")
            Return False
        End If


        Dim dTable As New DataTable
        Dim sSQLCommand As String = ""
        Dim oDB As New BasePage

        ' An empty Session("transNo") means an unsaved document. Its lines are invoicel rows with
        ' an empty transno, limited to this branch and user. A saved document's lines are matched
        ' by transNo alone. Zero rows fails validation.
        If Session("transNo") = "" Then
            sSQLCommand = "select p.serNo," & _
                      "        p.itemcd," & _
                      "        p.itemnm," & _
                      "        p.qty," & _
                      "        i.manageItemBy" & _
                      " From invoicel  p" & _
                      " Left Join Item I on p.itemcd = I.itmcode" & _
                      " where transno=''" & _
                      "        and brcode='" & Session("brcode") & "'" & _
                      "       and usercd='" & Session("usercd") & "'"

        Else
            sSQLCommand = "select p.serNo," & _
                            "        p.itemcd," & _
                            "        p.itemnm," & _
                            "        p.qty," & _
                            "        i.manageItemBy" & _
                            " From invoicel  p" & _
                            " Left Join Item I on p.itemcd = I.itmcode" & _
                            " where transno='" & Session("transNo") & "' "
        End If

        dTable = oDB.GetSQLQuery(sSQLCommand, Session("dbName"))
        If dTable.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Takes the last six characters of every invoiceh transNo in the current branch, casts them to
    ''' unsigned and adds one to the maximum. For example, a maximum of 41 gives "AR-" &amp; brcode
    ''' &amp; "-000042". An empty table gives ifnull 0, so the result ends in 000001.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim oTable As New DataTable
        Dim sSQLCommand As String = ""
        Dim lngMaxNo As Long = 0
        Dim oDB As New BasePage

        sSQLCommand = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
                                             " FROM invoiceh where brcode='" & Session("brcode") & "' "

        oTable = oDB.GetSQLQuery(sSQLCommand, Session("dbName"))

        ' The aggregate query returns a single row, so only the first row is read.
        For Each dr As Object In oTable.Rows
            lngMaxNo = dr("MaxTrans")
            Exit For
        Next

        Return "AR-" & Session("brcode") & "-" & (lngMaxNo + 1).ToString.PadLeft(6, "0"c)
    End Function
    ''' <summary>
    ''' Same numbering scheme, but over DraftNo across all branches, with a "DRAFT-AR-" prefix and
    ''' no branch code.
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim oTable As New DataTable
        Dim sSQLCommand As String = ""
        Dim lngMaxNo As Long = 0
        Dim oDB As New BasePage

        sSQLCommand = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans" & _
                                             " FROM invoiceh"

        oTable = oDB.GetSQLQuery(sSQLCommand, Session("dbName"))

        For Each dr As Object In oTable.Rows
            lngMaxNo = dr("MaxTrans")
            Exit For
        Next

        Return "DRAFT-AR-" & (lngMaxNo + 1).ToString.PadLeft(6, "0"c)
    End Function
    ''' <summary>
    ''' Same scheme, limited to invoiceh rows whose invType is 'Downpayment' in the current branch,
    ''' with an "APDP-" prefix.
    ''' </summary>
    Public Function GenerateDPTransNo() As String
        Dim oTable As New DataTable
        Dim sSQLCommand As String = ""
        Dim lngMaxNo As Long = 0
        Dim oDB As New BasePage

        sSQLCommand = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
                      " FROM invoiceh where brcode='" & Session("brcode") & "' " & _
                      "   and invType ='Downpayment' "

        oTable = oDB.GetSQLQuery(sSQLCommand, Session("dbName"))

        For Each dr As Object In oTable.Rows
            lngMaxNo = dr("MaxTrans")
            Exit For
        Next

        Return "APDP-" & Session("brcode") & "-" & (lngMaxNo + 1).ToString.PadLeft(6, "0"c)
    End Function

    ''' <summary>
    ''' Same scheme over outgoingpaymenth in the current branch, with an "OutPay-" prefix.
    ''' </summary>
    Public Function GenerateOutgoingPaymentTransNo() As String
        Dim oTable As New DataTable
        Dim sSQLCommand As String = ""
        Dim lngMaxNo As Long = 0
        Dim oDB As New BasePage

        sSQLCommand = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" & _
                                             " FROM outgoingpaymenth where brcode='" & Session("brcode") & "' "

        oTable = oDB.GetSQLQuery(sSQLCommand, Session("dbName"))

        For Each dr As Object In oTable.Rows
            lngMaxNo = dr("MaxTrans")
            Exit For
        Next

        Return "OutPay-" & Session("brcode") & "-" & (lngMaxNo + 1).ToString.PadLeft(6, "0"c)
    End Function

    ''' <summary>
    ''' Unless the document is a draft, unsaved lines are removed and the header session values are
    ''' cleared before returning to the list page.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If Not lblStatus.Text = "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If

        Response.Redirect("ARReserveInvoiceListForm.aspx")
    End Sub

    ''' <summary>
    ''' CommandArgument carries "invlID;flag;bomID". When the flag is "FG" and bomID is above zero,
    ''' every line sharing that bomID is deleted together. Otherwise only the one invlID line is
    ''' deleted. bomID must parse as a number for the comparison. Both deletes are limited to the
    ''' current transNo and user.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As System.EventArgs)
        Dim sSQLCommand As String = ""
        Dim oDB As New BasePage

        Dim commandArgs As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(New Char() {";"c})
        Dim lngInvlID As String = commandArgs(0)
        Dim isFG As String = commandArgs(1)
        Dim bomID As String = commandArgs(2)

        If isFG = "FG" And bomID > 0 Then
            sSQLCommand = "Delete From invoicel Where bomID='" & MySqlHelper.EscapeString(Trim(bomID)) & "'" & _
                                  "       and transno='" & Session("transNo") & "'" & _
                                  "      and usercd = '" & Session("usercd") & "' "

            oDB.RunSQL(sSQLCommand, Session("dbName"))
        Else
            sSQLCommand = "Delete From invoicel Where invlID='" & MySqlHelper.EscapeString(Trim(lngInvlID)) & "'" & _
                                 "       and transno='" & Session("transNo") & "'" & _
                                 "      and usercd = '" & Session("usercd") & "' "

            oDB.RunSQL(sSQLCommand, Session("dbName"))
        End If

        ' The header is stored in session before the redirect, because the redirect loses the
        ' posted field values and GetSession restores them from session.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Message and heading are placed inside single-quoted JavaScript literals without escaping, so
    ''' they must not contain an apostrophe.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page),
                                                "Alert",
                                                "AlertMessage('" & message & "', '" & messageHeading & "');",
                                                True)
    End Sub

    ''' <summary>
    ''' Starts a blank document. Session keys are cleared before the grids are repopulated, so
    ''' PopulateDP takes its no-transNo branch. PopulateSchedule binds nothing while transNo is
    ''' empty.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Session("transNo") = ""
        Session("cftransno") = ""
        Session("linediscount") = 0
        InitializeSession()
        Call PopulateItems(Nothing)
        Call PopulateSchedule()
        Call PopulateDP()
        ClearFields()
        Call EnableFields(True)

        ' All three dates default to today. GenerateNewTransNo reads the current branch maximum,
        ' so the number is only computed here and not stored until saved.
        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")

        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"



        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        ' lblStatus was just set to "New", so this test always disables printing in this handler.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnEdit.Visible = False
        ' The customer can be chosen only on a new document. btnEdit_Click hides this link.
        lnkSearchCustomer.Style("display") = "inline"

        'Turns on Edit Mode
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)

        Session("EditMode") = "True"

    End Sub

    ''' <summary>
    ''' Reopens an existing document for editing with the same button layout as a new one. A draft's
    ''' cancel button is relabelled, and the customer stays fixed.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click

        Session("EditMode") = "True"
        EnableFields(True)
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        If lblStatus.Text = "Draft" Then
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
        lnkSearchCustomer.Style("display") = "none"

        'Turns on Edit Mode
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)



    End Sub

    ''' <summary>
    ''' Blanks the header values kept between requests. With DeliveryDate blank, GetSession returns
    ''' without restoring anything. childBP is not among the keys cleared here.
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
    ''' Restores header fields saved by SaveSession. It runs only when Session("DeliveryDate")
    ''' parses as a date.
    ''' </summary>
    Public Sub GetSession()
        If Not IsDate(Session("DeliveryDate")) = True Then Exit Sub

        txtDeliveryDate.Text = CStr(Session("DeliveryDate"))
        txtDocumentDate.Text = CStr(Session("DocumentDate"))
        txtCustomerCode.Text = CStr(Session("CustomerCode"))
        txtCustomerName.Text = CStr(Session("CustomerName"))
        cboPaymentTerms.SelectedValue = CStr(Session("paymentTerms"))
        txtCustomerRefNo.Text = CStr(Session("CustomerRefNo"))
        cboDocType.SelectedValue = CStr(Session("docType"))
        txtDiscount.Text = CStr(Session("Discount"))
        txtFreight.Text = CStr(Session("Freight"))
        txtTax.Text = CStr(Session("Tax"))
        txtRemarks.Text = CStr(Session("Remarks"))
        cboCurrency.SelectedValue = CStr(Session("currencyCode"))
        txtExchangeRate.Text = CStr(Session("exchangeRate"))
        cboWarehouse.SelectedValue = CStr(Session("warehouseCode"))
        ' txtCustomerRefNo is written twice. SaveSession stores the same textbox under both keys,
        ' so both hold the same text.
        txtCustomerRefNo.Text = CStr(Session("custrefNo"))
        ' The child list is filled first so the saved childBP value exists among its items when it
        ' is selected.
        Call PopulateChildBP()
        cboChildBP.SelectedValue = CStr(Session("childBP"))

        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        For Each dr As Object In dt.Rows


            With dr
                ' User-defined fields are restored by control name, "txtU_" or "cboU_" plus
                ' aliasID. Type "N" text boxes get their session value back. Type "V" dropdowns
                ' are reset to empty.
                Select Case (dr("validationType"))

                    Case "N"

                        Dim t As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                        t.Text = CStr(Session("txtU_" & dr("aliasID")))

                    Case "V"

                        Dim t As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                        t.Text = ""

                End Select

            End With
        Next

    End Sub

    ''' <summary>
    ''' Copies the header controls into session under the keys GetSession reads. Text fields are
    ''' trimmed, except exchange rate and custrefNo.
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
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("warehouseCode") = cboWarehouse.SelectedValue
        Session("custrefNo") = txtCustomerRefNo.Text
        Session("childBP") = cboChildBP.SelectedValue

    End Sub

    ''' <summary>
    ''' Lists customers whose name contains the search text. Blank text lists all customers. A null
    ''' payment term becomes '' and a null currency becomes 'PHP'. The backslash is doubled before
    ''' EscapeString so that a typed backslash matches literally in LIKE.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dTable As New DataTable
        Dim oDB As New BasePage

        Dim sSQLCommand As String = ""
        sSQLCommand = "select customerName as customerName," & _
                        "        code," & _
                        "        ifnull(paymentTerms,'') as paymentTerms," & _
                        "        ifnull(currencyCode,'PHP') as currencyCode From customer " & _
                        " where customerName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%'" & _
                        " Order by customerName "

        dTable = oDB.GetSQLQuery(sSQLCommand, Session("dbName"))
        gvCustomerList.DataSource = dTable
        gvCustomerList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page),
                                                "Popup",
                                                "ShowSearchCustomer();",
                                                True)

    End Sub

    ''' <summary>
    ''' Reads code, name, payment terms and currency from cells 0 to 3 by position, so the grid's
    ''' column order must stay in that sequence. HtmlDecode undoes the encoding of bound cell text.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim custcode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim custDesc As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim paymentTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        Dim currencyCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(3).Text).Trim()

        txtCustomerCode.Text = custcode
        txtCustomerName.Text = custDesc
        cboPaymentTerms.SelectedValue = paymentTerms
        cboCurrency.SelectedValue = currencyCode

        ' The exchange rate is reset to 1 on every selection. It stays editable only for a
        ' non-"PHP" currency while Post is visible.
        If currencyCode <> "PHP" And (btnPost.Visible = True) Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        PopulateDates(paymentTerms)

        ' Copy-from is offered only when a customer code is present and the line grid is still
        ' empty.
        If Trim(custcode) <> "" Then
            If gvList.Rows.Count > 0 Then
                btnCopyFrom.Enabled = False
            Else
                btnCopyFrom.Enabled = True
            End If
        Else
            btnCopyFrom.Enabled = False
        End If

        PopulateChildBP()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page),
                                                "Pop",
                                                "HideSearchCustomer();",
                                                True)
    End Sub

End Class
