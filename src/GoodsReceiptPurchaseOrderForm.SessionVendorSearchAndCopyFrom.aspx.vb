Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.Services
Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Fills the description and purchasing unit for an exact item code among active, purchasable
    ''' stock items, and resets quantity to 1. An unknown code clears the description and unit.
    ''' </summary>
    Sub GetItem(mItemCode As String)
        Dim dt As New DataTable
        Dim mSQL As String = ""
        Dim Base As New BasePage
        mSQL = "SELECT " & _
               " i.itmcode, " & _
               "        i.itmnme, " & _
               "        i.onhold, " & _
               "        ifnull(i.lastPurchasedPrice,0) as unitPrice, " & _
               "        i.invntitem, " & _
               "        i.itmsgrpcod, " & _
               "        i.itmsgrpnam, " & _
               "        i.purchasingUoM, " & _
               "        i.firmname " & _
               "FROM item i " & _
               "where i.isActive = 1  " & _
               "  and ( (i.purchaseItem = 1 and i.itemType = 'Items') ) " & _
               "   and  i.itmcode='" & Replace(Replace(Trim(mItemCode), "\", "\\"), "'", "''") & "' "
        dt = Base.GetSQLQuery(mSQL, Session("dbName"))


        If dt.Rows.Count = 0 Then
            txtUom.Text = ""
            txtQty.Text = 1
            txtDescription.Text = ""

        Else
            ' Only the first row is read, then focus moves to quantity.
            For Each dr In dt.Rows
                txtQty.Text = 1
                txtDescription.Text = dr("itmnme")
                txtUom.Text = dr("purchasingUoM")
                txtQty.Focus()
                Exit For
            Next
        End If

    End Sub
    ''' <summary>
    ''' Looks up osri rows whose itemcode equals the argument, joined to item for the name. Quantity
    ''' is set to 1, and the description is cleared when nothing matches.
    ''' </summary>
    Sub GetItemBySerial(serialNo As String)
        Dim dt As New DataTable
        Dim mSQL As String = ""
        Dim Base As New BasePage
        mSQL = "SELECT " & _
              " o.itemcode, " & _
              "        i.itmnme, " & _
              "        i.onhold, " & _
              "        o.`status`, " & _
              "        i.invntitem, " & _
              "        i.itmsgrpcod, " & _
              "        i.itmsgrpnam, " & _
              "        i.firmname " & _
              "FROM osri o Left Join item i on i.itmcode=o.itemcode where o.itemcode='" & Replace(Replace(Trim(serialNo), "\", "\\"), "'", "''") & "' "
        dt = Base.GetSQLQuery(mSQL, Session("dbName"))

        If dt.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""

        Else
            For Each dr In dt.Rows
                txtQty.Text = 1
                txtDescription.Text = dr("itmnme")
                Exit For
            Next
        End If

    End Sub
    ''' <summary>
    ''' Builds the next draft number from the highest numeric six-character suffix of grpoh.DraftNo.
    ''' Example: a highest draft ending in 000041 gives DRAFT-GRPO-000042. With no drafts, ifnull
    ''' yields 0 and the result ends in 000001.
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim dt As New DataTable
        Dim mSQL As String = ""
        Dim mTransNo As Long = 0

        Dim Base As New BasePage
        mSQL = "SELECT " & _
                      " ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans " & _
                      "FROM grpoh"
        dt = Base.GetSQLQuery(mSQL, Session("dbName"))
        For Each dr In dt.Rows
            mTransNo = dr("MaxTrans")
            Exit For
        Next

        Return "DRAFT-GRPO-" & (mTransNo + 1).ToString.PadLeft(6, "0")
    End Function
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
    End Sub
    ''' <summary>
    ''' Leaving a non-draft document removes its unsaved lines and clears the session header before
    ''' returning to the list; a draft keeps both.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If
        Response.Redirect("GoodsReceiptPurchaseOrderListForm.aspx")
    End Sub
    ''' <summary>
    ''' Deletes a grid line and its serial/batch rows using the CommandArgument
    ''' "itemCode;lineType;bomID;lineID". It then saves the header and reloads the page.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim strSQL As String = ""
        Dim Base As New BasePage
        Dim data = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")
        Dim mItemCode = data(0)
        Dim mPLineType = data(1)
        Dim mBomID = data(2)
        Dim mRow = data(3)
        ' And evaluates both sides, so bomID must be numeric on every line, FG or not. A
        ' finished-goods line with a BOM removes its whole BOM group.
        If mPLineType = "FG" And mBomID > 0 Then
            Dim dt2 As New DataTable
            ' The BOM's line IDs are read before grpol is deleted, because the serial rows are
            ' found through them. Reversing the order would leave the serial rows behind.
            strSQL = "Select itemcd, grpolID From grpol Where bomID = '" & Replace(Replace(Trim(mBomID), "\", "\\"), "'", "''") & "' "
            dt2 = Base.GetSQLQuery(strSQL, Session("dbName"))
            For Each dr2 In dt2.Rows
                strSQL = "Delete From serialtrans Where itemcode='" & Replace(Replace(Trim(dr2("itemcd")), "\", "\\"), "'", "''") & "' " &
                         "      and fromModule='GRPO' " &
                         "     and LID='" & Replace(Replace(Trim(dr2("grpolID").ToString()), "\", "\\"), "'", "''") & "'"
                Base.RunSQL(strSQL, Session("dbName"))
            Next
            ' The group delete is limited to this transaction and this user.
            strSQL = "Delete From grpol Where bomID='" & Replace(Replace(Trim(mBomID), "\", "\\"), "'", "''") & "' " &
                    "      and transno='" & Session("grpotransNo") & "'" &
                    "      and usercd = '" & Session("usercd") & "' "
            Base.RunSQL(strSQL, Session("dbName"))
        Else
            ' A single line is removed by its ID, and its serials by item code plus that ID.
            strSQL = "Delete From grpol Where grpolID='" & Replace(Replace(mRow, "\", "\\"), "'", "''") & "' "
            Base.RunSQL(strSQL, Session("dbName"))
            strSQL = "Delete From serialtrans Where itemcode='" & Replace(Replace(Trim(mItemCode), "\", "\\"), "'", "''") & "' " &
                     "      and fromModule='GRPO' " &
                     "     and LID='" & Replace(Replace(mRow, "\", "\\"), "'", "''") & "'"
            Base.RunSQL(strSQL, Session("dbName"))
        End If
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Shows a client alert through AlertMessage. Quotes are stripped from the message because it
    ''' sits in a single-quoted script string; the heading is inserted as given and must not contain
    ''' a quote.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & Replace(message, "'", "") & "');", True)
    End Sub

    ''' <summary>
    ''' Starts a new document. The empty transaction number marks it unsaved, the session header is
    ''' reset, fields are cleared and enabled, and all three dates default to today.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        Session("grpotransNo") = ""
        Call InitializeSession()
        Call PopulateItems()
        Call ClearFields()
        Call EnableFields(True)
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")


        txtTransNo.Text = u.GenerateNumber("GRPO", Session("brcode"), "grpoh", Session("dbname"), Session("usercd"), False)
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = False
        ' Status was set to New just above, so this test falls to the Else branch and printing
        ' stays disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then

            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        ' The action panel's own Add New button is hidden while a new document is open, if the
        ' panel contains one.
        Dim btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), System.Web.UI.WebControls.Button)

        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)

    End Sub

    ''' <summary>
    ''' Resets the header keys to empty strings instead of removing them, so GetSession still runs
    ''' afterwards and blanks the controls. shownBomID, shownRowIndex and EnableEdit are cleared
    ''' here but are not saved by SaveSession.
    ''' </summary>
    Public Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("TransDate") = ""
        Session("VendorCode") = ""
        Session("VendorName") = ""
        Session("VendorContact") = ""
        Session("VendorRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("TotalBeforeDiscount") = ""
        Session("TotalPaymentDue") = ""
        Session("paymentTerms") = ""
        Session("Buyer") = ""
        Session("Remarks") = ""
        Session("PurchaseRequisition") = ""
        Session("PurchaseOrderReference") = ""
        Session("receivingSlip") = ""
        Session("EnableEdit") = ""
        Session("shownBomID") = ""
        Session("shownRowIndex") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
        Session("wrhse") = ""
    End Sub
    ''' <summary>
    ''' Restores the header controls from session. It does nothing until DeliveryDate has been set
    ''' by SaveSession, SaveSessionWeb or InitializeSession. The keys match SaveSession, including
    ''' cboDocType's value stored under VendorContact.
    ''' </summary>
    Public Sub GetSession()
        If Not IsNothing(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtTransDate.Text = Session("TransDate")
            txtVendorCode.Text = Session("VendorCode")
            txtVendorName.Text = Session("VendorName")
            cboDocType.SelectedValue = Session("VendorContact")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtVendorRefNo.Text = Session("VendorRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtTotalBeforeDiscount.Text = Session("TotalBeforeDiscount")
            txtTotalPaymentDue.Text = Session("TotalPaymentDue")
            txtBuyer.Text = Session("Buyer")
            txtRemarks.Text = Session("Remarks")
            txtPurchaseRequisition.Text = Session("PurchaseRequisition")
            txtPurchaseOrderReference.Text = Session("PurchaseOrderReference")
            txtReceivingSlip.Text = Session("receivingSlip")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("wrhse")
        End If

    End Sub
    ''' <summary>
    ''' Stores the header controls in session so they survive the redirects used after line and
    ''' serial changes. Most text fields are trimmed; buyer, requisition, PO reference, receiving
    ''' slip and exchange rate are stored as typed.
    ''' </summary>
    Public Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("TransDate") = Trim(txtTransDate.Text)
        Session("VendorCode") = Trim(txtVendorCode.Text)
        Session("VendorName") = Trim(txtVendorName.Text)
        Session("VendorContact") = cboDocType.SelectedValue
        Session("VendorRefNo") = Trim(txtVendorRefNo.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("TotalBeforeDiscount") = Trim(txtTotalBeforeDiscount.Text)
        Session("TotalPaymentDue") = Trim(txtTotalPaymentDue.Text)
        Session("Buyer") = txtBuyer.Text
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("PurchaseRequisition") = txtPurchaseRequisition.Text
        Session("PurchaseOrderReference") = txtPurchaseOrderReference.Text
        Session("receivingSlip") = txtReceivingSlip.Text
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("wrhse") = cboWarehouse.SelectedValue

    End Sub
    ''' <summary>
    ''' Page method for client script. EnableSession lets it reach the session through HttpContext,
    ''' since a shared member has no page instance. It writes only the listed fields and always
    ''' returns "Saved".
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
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
    ''' <summary>
    ''' Lists every vendor whose name contains the search text, with its payment terms, then reopens
    ''' the search popup. The four-backslash escaping covers both the string literal and the LIKE
    ''' pattern.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim Base As New BasePage
        Dim mSQL As String = ""
        mSQL = "select vendorname as customerName, " &
                "       code, " &
                "       ifnull(paymentTerms,'') as paymentTerms " &
                "From vendor  where vendorname like '%" & Replace(Replace(Trim(txtSearchCustomer.Text), "\", "\\\\"), "'", "''") & "%' " &
                "Order by vendorname "
        dt = Base.GetSQLQuery(mSQL, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub
    ''' <summary>
    ''' Cells are read by position: 0 code, 1 name, 2 payment terms. Setting the terms also
    ''' recomputes the delivery date.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim code = gvCustomerList.SelectedRow.Cells(0).Text
        Dim customerName = gvCustomerList.SelectedRow.Cells(1).Text
        Dim paymentTerms = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text).Trim()

        txtVendorCode.Text = HttpUtility.HtmlDecode(code)
        txtVendorName.Text = HttpUtility.HtmlDecode(customerName)
        cboPaymentTerms.SelectedValue = paymentTerms

        Call PopulateDates(paymentTerms)

        ' Copy-from needs a vendor because SearchOpenTrans filters by txtVendorCode, so both copy
        ' buttons follow whether a code was chosen.
        If HttpUtility.HtmlDecode(code).Trim() <> "" Then
            btnCopyFrom.Enabled = True
            btnCopyFromAPReserve.Enabled = True
        Else
            btnCopyFrom.Enabled = False
            btnCopyFromAPReserve.Enabled = False
        End If
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub
    ''' <summary>
    ''' Sets txtDeliveryDate from the payment term's base date plus StartMonths, then StartDays.
    ''' Invalid date boxes are first reset to today, so the CDate calls below cannot fail.
    ''' </summary>
    Public Sub PopulateDates(sPaymentTerms)
        Dim dt As New DataTable
        Dim Base As New BasePage
        Dim mSQL As String = ""
        If IsDate(txtDeliveryDate.Text) = False Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If
        If IsDate(txtTransDate.Text) = False Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If
        If IsDate(txtDocumentDate.Text) = False Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        mSQL = "select DueDateBasedOn, " &
               "       StartMonths, " &
               "       StartDays " &
               "From paymentterms i where paymentTypeCode = '" & Replace(Replace(Trim(sPaymentTerms), "\", "\\"), "'", "''") & "' "
        dt = Base.GetSQLQuery(mSQL, Session("dbName"))
        For Each dr In dt.Rows
            ' Months are added first, and the days are added to that result. Example: base
            ' Document Date with 1 month and 15 days gives the document date plus one month, then
            ' plus 15 days. With 0 months, only the days are added to the base. An unknown base or
            ' a missing term leaves the delivery date as it was.
            Select Case dr("DueDateBasedOn")
                Case "Document Date"
                    If dr("StartMonths") > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    If dr("StartDays") > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(dr("StartMonths") > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If
                Case "Posting Date"
                    If dr("StartMonths") > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If dr("StartDays") > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(dr("StartMonths") > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If
                Case "System Date"
                    If dr("StartMonths") > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), Now), "MM/dd/yyyy")
                    End If
                    If dr("StartDays") > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(dr("StartMonths") > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                    End If
            End Select
            ' Only the first matching term is used.
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' spanCopy holds the source type chosen by the last copy button, so a repeated search stays on
    ''' the same source.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        Call SearchOpenTrans(Trim(txtFindTransNo.Text), spanCopy.InnerText)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        Call SearchOpenTrans(Trim(txtFindTransNo.Text), "PURCHASE ORDER")
        ' This caption is what btnSearchTransNo_Click passes back later; SearchOpenTrans
        ' upper-cases it to match.
        spanCopy.InnerText = "Purchase Order"
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub
    Protected Sub btnCopyFromAPReserve_Click(sender As Object, e As EventArgs) Handles btnCopyFromAPReserve.Click
        Call SearchOpenTrans(Trim(txtFindTransNo.Text), "A/P RESERVE INVOICE")
        spanCopy.InnerText = "A/P Reserve Invoice"
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

End Class
