' Loads one goods receipt header into the page's controls, keeps the money fields formatted and
' their total consistent, and switches the form between read-only and edit states. ViewData fills
' the controls that ClearFields resets and that ComputeTotalPaymentDue reads back. EnableFields
' toggles only the editable header inputs, and btnEdit_Click calls it with True while swapping
' button visibility and recording edit mode in the session.
Imports QCore
Imports VBDBHelper
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI.WebControls

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' True only when the trimmed class is exactly "FG" and the ID is positive; for example " FG "
    ''' with 5 gives True, while "FG" with 0 gives False.
    ''' </summary>
    Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Each of the four inputs is rewritten to two decimals, or to "0.00" if it is not numeric, so
    ''' the CDbl calls in the final sum always receive numeric text.
    ''' </summary>
    Sub ComputeTotalPaymentDue()
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtTax.Text) Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 2)
        Else
            txtTax.Text = "0.00"
        End If

        ' Discount is subtracted and nothing caps it, so the result can be negative. For example,
        ' 1,000.00 before discount, 50.00 freight, 12.50 tax and 100.00 discount give 962.50.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 2)
    End Sub
    Sub ViewData()
        Dim appCls As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        If UCase(Session("stat")) = "DRAFT" Then
            ' A session "stat" of DRAFT in any letter case looks the record up by draftno. Any
            ' other value looks it up by transno. Both queries return the same columns, and
            ' approval codes 1 to 4 become labels, with any other code or null becoming an empty
            ' string.
            sql = "select " & _
                 "   transno, " & _
                 "   brcode, " & _
                 "   status, " & _
                 "   transDate, " & _
                 "   remarks, " & _
                 "   deliveryDate, " & _
                 "   documentDate, " & _
                 "   vendorcode, " & _
                 "   ifnull(v.vendorName,'') as supplier, " & _
                 "   ifnull(doctype,'') as doctype, " & _
                 "   ifnull(PurchaseRequisition,'') as PurchaseRequisition, " & _
                 "   ifnull(PurchaseOrderReference,'') as PurchaseOrderReference, " & _
                 "   ifnull(receivingSlip,'') as receivingSlip, " & _
                 "   ifnull(p.paymentTerms,'') as paymentTerms, " & _
                 "   vendorContactPerson, " & _
                 "   vendorRefNo, " & _
                 "   totalBeforeDiscount, " & _
                 "   discount, " & _
                 "   freight, " & _
                 "   tax, " & _
                 "   buyer, " & _
                 "   totalPaymentDue, " & _
                 "   p.addedByuser, " & _
                 "   p.dtAdded, " & _
                 "   ifNUll((Case p.approvalStat " & _
                 "           when 1 then 'Pending' " & _
                 "           when 2 then 'Approved' " & _
                 "           when 3 then 'Rejected' when 4 then 'For Edit' " & _
                 "           Else '' " & _
                 "           End),'') as approvalStat " & _
                 "From grpoh p " & _
                 "Left Join vendor V on p.vendorcode = V.code " & _
                 "Where p.draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        Else

            sql = "select " & _
                  "   transno, " & _
                  "   brcode, " & _
                  "   status, " & _
                  "   transDate, " & _
                  "   remarks, " & _
                  "   deliveryDate, " & _
                  "   documentDate, " & _
                  "   vendorcode, " & _
                  "   ifnull(v.vendorName,'') as supplier, " & _
                  "   ifnull(doctype,'') as doctype, " & _
                  "   ifnull(PurchaseRequisition,'') as PurchaseRequisition, " & _
                  "   ifnull(PurchaseOrderReference,'') as PurchaseOrderReference, " & _
                  "   ifnull(receivingSlip,'') as receivingSlip, " & _
                  "   ifnull(p.paymentTerms,'') as paymentTerms, " & _
                  "   vendorContactPerson, " & _
                  "   vendorRefNo, " & _
                  "   totalBeforeDiscount, " & _
                  "   discount, " & _
                  "   freight, " & _
                  "   tax, " & _
                  "   buyer, " & _
                  "   totalPaymentDue, " & _
                  "   p.addedByuser, " & _
                  "   p.dtAdded, " & _
                  "   ifNUll((Case p.approvalStat " & _
                  "           when 1 then 'Pending' " & _
                  "           when 2 then 'Approved' " & _
                  "           when 3 then 'Rejected' when 4 then 'For Edit' " & _
                  "           Else '' " & _
                  "           End),'') as approvalStat " & _
                  "From grpoh p " & _
                  "Left Join vendor V on p.vendorcode = V.code " & _
                  "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

        End If

        ' Runs against the database named in the session.
        dt = appCls.GetSQLQuery(sql, Session("dbName"))
        ' Only the first row is used because of the Exit For. If no row matches, every control
        ' keeps its previous value.
        For Each r In dt.Rows
            lblStatus.Text = r("status")
            ' The three date columns are not wrapped in ifnull, so each must hold a non-null date
            ' for CDate to succeed.
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' This builds the audit popover text, with "</br>" separating the two lines. Single
            ' quotes are stripped from the user name. The added date appears only when dtAdded
            ' parses as a date and is blank otherwise.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(r("addedByUser"), "'", "") & "</br>" & _
                                                   "Date Added: " & If(IsDate(r("dtAdded")), Format(CDate(r("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")

            txtRemarks.Text = r("remarks")
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = r("vendorcode")
            txtVendorName.Text = r("supplier")
            cboDocType.SelectedValue = r("doctype")
            txtVendorRefNo.Text = r("vendorRefNo")

            ' Stored amounts are shown with two decimals, the same format ComputeTotalPaymentDue
            ' produces.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
            txtTax.Text = FormatNumber(CDbl(r("tax")), 2)
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            txtBuyer.Text = r("buyer")
            txtPurchaseRequisition.Text = r("PurchaseRequisition")
            txtPurchaseOrderReference.Text = r("PurchaseOrderReference")
            txtReceivingSlip.Text = r("receivingSlip")
            cboPaymentTerms.SelectedValue = r("paymentTerms")

            lblApprovalStatus.Text = r("approvalStat")
            lblAddedByUser.Text = r("addedByuser")

            Exit For
        Next

    End Sub
    ''' <summary>
    ''' Resets header, item-entry and vendor fields. The totals become "0" rather than "0.00" until
    ''' ComputeTotalPaymentDue reformats them. Doc type is left with no selection, while payment
    ''' terms falls back to the first list entry.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""

        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""

        txtItemCode.Text = ""
        txtDescription.Text = ""
        txtQty.Text = ""
        txtPrice.Text = ""
        txtUom.Text = ""

        txtVendorCode.Text = ""
        txtVendorName.Text = ""

        cboDocType.SelectedIndex = -1
        txtVendorRefNo.Text = ""

        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtBuyer.Text = ""
        txtRemarks.Text = ""
        txtPurchaseOrderReference.Text = ""
        txtPurchaseRequisition.Text = ""
        txtReceivingSlip.Text = ""
        cboPaymentTerms.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' The transaction number, vendor code and name, item-entry fields, total before discount and
    ''' total payment due are not toggled here, so their enabled state comes from elsewhere.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtVendorRefNo.Enabled = mEnable

        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        txtBuyer.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtPurchaseOrderReference.Enabled = mEnable
        txtPurchaseRequisition.Enabled = mEnable
        txtReceivingSlip.Enabled = mEnable

        cboPaymentTerms.Enabled = mEnable
    End Sub
    Protected Sub btnEdit_Click(sender As Object, e As System.EventArgs) Handles btnEdit.Click
        ' Edit mode is stored in the session as the string "True", not a Boolean.
        Session("EditMode") = "True"
        EnableFields(True)

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        ' lblStatus holds the status column loaded by ViewData, and the comparison must match
        ' "Draft" exactly. For example, a stored value of "DRAFT" would not show the cancel
        ' button.
        If lblStatus.Text = "Draft" Then
            btnCancel.Text = "Cancel Draft"
            btnCancel.Visible = True
        End If
        ' Printing stays available only for the Draft, Closed and Open statuses. Any other status
        ' disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        ' The add-new button is looked up inside ActionPanel and hidden only if it is found as a
        ' Button.
        Dim objadd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(objadd) Then
            objadd.Visible = False
        End If
        btnEdit.Visible = False

        ' The search link is hidden through CSS display rather than the Visible property, so it is
        ' still rendered to the page.
        lnkSearchCustomer.Style("display") = "none"

        ' Apply-changes becomes usable and the edit-list action is disabled while the grid is
        ' switched on for editing.
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)

    End Sub
End Class
