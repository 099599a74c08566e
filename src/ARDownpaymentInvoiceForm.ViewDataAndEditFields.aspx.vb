' Loads one downpayment invoice header from MySQL into the page, clears the form, and switches its
' controls between read-only and editable. These routines include user-defined fields, which come
' from CustomFields(g_TableName) and live in pnlUDF as controls named txtU_ or cboU_ plus the
' aliasID. ViewData, ClearFields and EnableFields all walk that same custom-field list, so each
' listed control must already exist in pnlUDF; otherwise TryCast yields Nothing and the property
' assignment throws. btnEdit_Click puts the form into edit mode by setting Session("EditMode"),
' calling EnableFields(True) and changing which action buttons are shown or enabled.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds one SELECT for the header row whose number is in txtTransNo, runs it against the
    ''' database in Session("dbName"), and copies the first returned row into the page controls.
    ''' Standard fields are copied first, then the user-defined fields.
    ''' </summary>
    Sub ViewData()

        Dim mtd As New BasePage
        Dim rstData As New DataTable
        Dim mTransact As String = ""
        Dim mLineCustomCols As String = ""

        Dim rstCustomCols As New DataTable
        rstCustomCols = CustomFields(g_TableName)
        ' Each custom field adds a NULL-safe column whose alias matches the column name. For
        ' aliasIDs Color and Size the result is "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'')
        ' as U_Size,". The trailing comma is needed because wtaxamount always follows it in the
        ' select list.
        For Each rowCustomCols In rstCustomCols.Rows
            If Trim(mLineCustomCols) = "" Then
                mLineCustomCols = "ifnull(U_" & rowCustomCols("aliasID") & ",'') as U_" & rowCustomCols("aliasID") & ","
            Else
                mLineCustomCols = mLineCustomCols & "ifnull(U_" & rowCustomCols("aliasID") & ",'') as U_" & rowCustomCols("aliasID") & ","
            End If
        Next

        ' The status check ignores case, so "draft" and "Draft" both match. Drafts are looked up
        ' by draftno, and every other status is looked up by transno. The two branches differ only
        ' in that WHERE column, so a change to the column list must be made in both.
        If UCase(Session("stat")) = "DRAFT" Then
            mTransact = "select " & _
                   "   transno, " & _
                   "   brcode, " & _
                   "   status, " & _
                   "   transDate, " & _
                   "   remarks, " & _
                   "   deliveryDate, " & _
                   "   documentDate, " & _
                   "   customercode, " & _
                   "   ifnull(v.customerName,'') as supplier, " & _
                   "   ifnull(p.docType,'') as docType, " & _
                   "   ifnull(p.currencyCode,'PHP') as currencyCode, " & _
                   "   ifnull(p.exchangeRate,'1') as exchangeRate, " & _
                   "   p.paymentTerms, " & _
                   "   customerRefNo, " & _
                   "   totalBeforeDiscount, " & _
                   "   discount, " & _
                   "   freight, " & _
                   "   tax, " & _
                   mLineCustomCols & _
                   "   ifnull(wtaxamount,0) as wtaxamount, " & _
                   "   /*buyer,*/ " & _
                   "   totalPaymentDue, " & _
                   "   amountBalance, " & _
                   "   p.dtAdded, " & _
                   "   p.addedByuser, " & _
                   "   ifnull(dpm,0) as dpm, " & _
                   "   ifnull(withholdingTax,0) as withholdingTax, " & _
                   "   p.dtAdded, " & _
                   "   p.addedByuser, " & _
                   "   ifNUll((Case p.approvalStat " & _
                   "           when 1 then 'Pending' " & _
                   "           when 2 then 'Approved' " & _
                   "           when 3 then 'Rejected' " & _
                   "when 4 then 'For Edit' " & _
                   "           Else '' " & _
                   "           End),'') as approvalStat, " & _
                   "   shipToAddress, " & _
                   "   billToAddress " & _
                   "From ardownpaymentinvoiceh p " & _
                   "Left Join customer V on p.customercode = V.code " & _
                   "Where p.draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        Else
            mTransact = "select " & _
                   "   transno, " & _
                   "   brcode, " & _
                   "   status, " & _
                   "   transDate, " & _
                   "   remarks, " & _
                   "   deliveryDate, " & _
                   "   documentDate, " & _
                   "   customercode, " & _
                   "   ifnull(v.customerName,'') as supplier, " & _
                   "   ifnull(p.docType,'') as docType, " & _
                   "   ifnull(p.currencyCode,'PHP') as currencyCode, " & _
                   "   ifnull(p.exchangeRate,'1') as exchangeRate, " & _
                   "   p.paymentTerms, " & _
                   "   customerRefNo, " & _
                   "   totalBeforeDiscount, " & _
                   "   discount, " & _
                   "   freight, " & _
                   "   tax, " & _
                   mLineCustomCols & _
                   "   ifnull(wtaxamount,0) as wtaxamount, " & _
                   "   /*buyer,*/ " & _
                   "   totalPaymentDue, " & _
                   "   amountBalance, " & _
                   "   p.dtAdded, " & _
                   "   p.addedByuser, " & _
                   "   ifnull(dpm,0) as dpm, " & _
                   "   ifnull(withholdingTax,0) as withholdingTax, " & _
                   "   p.dtAdded, " & _
                   "   p.addedByuser, " & _
                   "   ifNUll((Case p.approvalStat " & _
                   "           when 1 then 'Pending' " & _
                   "           when 2 then 'Approved' " & _
                   "           when 3 then 'Rejected' " & _
                   "when 4 then 'For Edit' " & _
                   "           Else '' " & _
                   "           End),'') as approvalStat, " & _
                   "   shipToAddress, " & _
                   "   billToAddress " & _
                   "From ardownpaymentinvoiceh p " & _
                   "Left Join customer V on p.customercode = V.code " & _
                   "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        End If


        ' At most one row is used because of the Exit For at the end of the loop. If no row
        ' matches, every control keeps whatever it showed before.
        rstData = mtd.GetSQLQuery(mTransact, Session("dbName"))
        For Each row In rstData.Rows
            lblStatus.Text = row("status")
            txtTransDate.Text = Format(CDate(row("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The audit-trail popover text strips single quotes from the user name. It shows the
            ' added date as day, abbreviated month, year, weekday and 12-hour time, or nothing
            ' when dtAdded is not a date.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(row("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(row("dtAdded")), Format(CDate(row("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            lblAddedByUser.Text = row("addedByUser")
            txtTransDate.Text = Format(CDate(row("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = row("remarks")
            txtDeliveryDate.Text = Format(CDate(row("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(row("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = row("customercode")
            txtCustomerName.Text = row("supplier")
            cboPaymentTerms.SelectedValue = row("paymentTerms")
            txtCustomerRefNo.Text = row("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(row("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(row("discount")), 2)
            ' The freight box is always set to 0 here, whatever freight value the row holds.
            txtFreight.Text = 0
            txtTax.Text = row("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(row("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(row("amountBalance")), 2)
            cboDocType.SelectedValue = row("docType")
            cboCurrency.SelectedValue = row("currencyCode")
            ' The query defaults a missing exchange rate to '1', which is displayed as "1.00".
            ' Values are rounded to two decimals, so a rate such as 56.1234 shows as 56.12.
            txtExchangeRate.Text = FormatNumber(CDbl(row("exchangeRate")), 2)
            txtDownPaymentPercent.Text = FormatNumber(CDbl(row("dpm")), 2)
            txtWtaxAmount.Text = FormatNumber(CDbl(row("wtaxamount")), 2)
            ' The ship-to list has to be filled for this customer before SelectedValue is set, so
            ' that the stored address is among its items. The bill-to list below follows the same
            ' order.
            PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = row("shipToAddress")
            PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = row("BillToAddress")

            For Each rowDt In rstCustomCols.Rows
                If Trim(mLineCustomCols) = "" Then
                    mLineCustomCols = "ifnull(U_" & rowDt("aliasID") & ",'') as U_" & rowDt("aliasID") & ","
                Else
                    mLineCustomCols = mLineCustomCols & "ifnull(U_" & rowDt("aliasID") & ",'') as U_" & rowDt("aliasID") & ","
                End If

                ' Each custom value goes into the control whose name and column are both built
                ' from aliasID, e.g. aliasID Color maps column U_Color to txtU_Color or
                ' cboU_Color. Numeric (N) text fields are formatted through DisplayPrice, while
                ' alphanumeric (A) text fields are copied as they are. Any dataType other than A
                ' or N is left untouched.
                If rowDt("dataType") = "A" Then
                    Select Case rowDt("validationType")
                        Case "N"
                            Dim UdfField As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowDt("aliasID")), TextBox)
                            UdfField.Text = row("U_" & rowDt("aliasID"))
                        Case "V"
                            Dim UdfField As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowDt("aliasID")), DropDownList)
                            UdfField.SelectedValue = row("U_" & rowDt("aliasID"))
                    End Select
                ElseIf rowDt("dataType") = "N" Then
                    Select Case rowDt("validationType")
                        Case "N"
                            Dim UdfField As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowDt("aliasID")), TextBox)
                            UdfField.Text = DisplayPrice(row("U_" & rowDt("aliasID")))
                        Case "V"
                            Dim UdfField As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowDt("aliasID")), DropDownList)
                            UdfField.SelectedValue = row("U_" & rowDt("aliasID"))
                    End Select
                End If
            Next

            ' Stops after the first row, even if the lookup returns several.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the header and item-entry controls to blank, or to "0" for the total fields. Balance
    ''' and withholding amount are blanked rather than zeroed. cboWarehouse goes back to its first
    ''' item, so that list must contain at least one entry.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        txtItemCode.Text = ""
        txtDescription.Text = ""
        txtQty.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""
        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        cboPaymentTerms.SelectedIndex = -1
        txtCustomerRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        cboWarehouse.SelectedIndex = 0
        txtRemarks.Text = ""
        txtBalance.Text = ""
        lblAddedByUser.Text = ""
        lblApprovalStatus.Text = ""
        txtWtaxAmount.Text = ""

        Dim rstData As New DataTable
        rstData = CustomFields(g_TableName)
        ' Custom fields are reset by validationType alone, whatever their dataType: text boxes are
        ' emptied and dropdowns return to their first item.
        For Each row In rstData.Rows
            Select Case row("validationType")
                Case "N"
                    Dim UdfField As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    UdfField.Text = ""
                Case "V"
                    Dim UdfField As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    UdfField.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Sets Enabled on the user-editable header controls and custom fields from mEnable. The
    ''' apply-down-payment button is shown or hidden instead of enabled. Customer code, the totals
    ''' and the document type are not touched, so they keep their current state.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtDownPaymentPercent.Enabled = mEnable
        btnApplyDP.Visible = mEnable
        cboDefVatInc.Enabled = mEnable

        Dim rstData As New DataTable
        rstData = CustomFields(g_TableName)
        For Each row In rstData.Rows
            Select Case row("validationType")
                Case "N"
                    Dim UdfField As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    UdfField.Enabled = mEnable
                Case "V"
                    Dim UdfField As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    UdfField.Enabled = mEnable
            End Select
        Next
        cboShipTo.Enabled = mEnable
        cboBillTo.Enabled = mEnable
    End Sub
    '----------------------------------------------------------------------------------------------------
    '   Purpose: form edit mode
    '   Date   : 02/23/2017
    '----------------------------------------------------------------------------------------------------
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        ' Session("EditMode") is stored as the string "True", not as a Boolean.
        Session("EditMode") = "True"
        EnableFields(True)
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        ' The Cancel button is relabelled only for drafts. For other statuses it keeps whatever
        ' text it already had.
        If lblStatus.Text = "Draft" Then btnCancel.Text = "Cancel Draft"
        btnCancel.Visible = True
        ' Printing stays available only for Draft, Closed and Open records. Any other status text,
        ' including an empty one, disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnCopyFrom.Enabled = False

        ' btnAddNew is located through ActionPanel and may not be there, so it is hidden only when
        ' found.
        Dim ctl As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(ctl) Then ctl.Visible = False
        btnEdit.Visible = False
        ' Hiding the customer search link through CSS keeps the customer fixed while the record is
        ' being edited.
        lnkSearchCustomer.Style("display") = "none"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        ' The list grid is switched last with True, after the header controls and buttons are set
        ' for edit mode.
        EnableDisableGvList(True)
    End Sub
End Class
