' Loads one delivery header record into the page's controls, resets those controls, and switches
' whether they can be edited. ViewData builds a query whose column list includes every
' user-defined field returned by CustomFields(g_TableName). It looks the record up by draft number
' or transaction number, depending on Session("stat"), and copies the first row into text boxes,
' drop-downs and the UDF controls in pnlUDF. ClearFields and EnableFields walk the same field
' table and find each UDF control by "txtU_" or "cboU_" plus its alias. Every such control must
' already exist in pnlUDF, because each FindControl result is used directly.
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    Sub ViewData()
        Dim Base As New BeldeTix.BasePage
        Dim SQL As String
        Dim oDtl As New DataTable
        Dim SQLDtl As String = ""
        Dim UDF As String = ""

        Dim UDFDtl As New DataTable
        ' Each row describes one user-defined field; this code reads its aliasID, dataType and
        ' validationType.
        UDFDtl = CustomFields(g_TableName)
        ' Builds a comma-terminated column list, so it can sit directly before the next column.
        ' For aliases A1 and B2 it yields "ifnull(U_A1,'') as U_A1,ifnull(U_B2,'') as U_B2,". If
        ' there are no rows, UDF stays empty and the query selects no U_ columns.
        For Each r In UDFDtl.Rows
            If Trim(UDF) = "" Then
                UDF = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            Else
                UDF += "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next
        ' Drafts are matched on p.draftno and all other records on p.transno; both take the value
        ' from txtTransNo.
        If UCase(Session("stat")) = "DRAFT" Then
            ' Before it is embedded in the literal, the trimmed number has its backslashes doubled
            ' and then its single quotes doubled. approvalStat codes 1 to 4 become labels, and any
            ' other code or null becomes an empty string.
            SQL = "select" & _
                  "    transno," & _
                  "    brcode," & _
                  "    status," & _
                  "    transDate," & _
                  "    remarks," & _
                  "    deliveryDate," & _
                  "    documentDate," & _
                  "    customercode," & _
                  "    ifnull(v.customerName,'') as supplier," & _
                  "    p.paymentTerms," & _
                  "    customerRefNo," & _
                  "    totalBeforeDiscount," & _
                  "    discount," & _
                  "    freight," & _
                  "    tax, " & UDF & _
                  "   salesPerson," & _
                  "    totalPaymentDue," & _
                  "    ifnull(p.drNo,'') as drno," & _
                  "    p.dtadded," & _
                  "    p.addedByuser," & _
                  "    ifNUll((Case p.approvalStat" & _
                  "            when 1 then 'Pending'" & _
                  "            when 2 then 'Approved'" & _
                  "            when 3 then 'Rejected' when 4 then 'For Edit'" & _
                  "            Else ''" & _
                  "            End),'') as approvalStat," & _
                  "    shipToAddress,    billToAddress,    childBP From deliveryh p Left Join customer V on p.customercode = V.code Where p.draftno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"
        Else
            ' The column list matches the draft query except that the UDF columns come after
            ' deliveryDate. Their position does not matter, because columns are later read by
            ' name.
            SQL = "select" & _
                  "    transno," & _
                  "    brcode," & _
                  "    status," & _
                  "    transDate," & _
                  "    remarks," & _
                  "    deliveryDate, " & UDF & _
                  "   documentDate," & _
                  "    customercode," & _
                  "    ifnull(v.customerName,'') as supplier," & _
                  "    p.paymentTerms," & _
                  "    customerRefNo," & _
                  "    totalBeforeDiscount," & _
                  "    discount," & _
                  "    freight," & _
                  "    tax," & _
                  "    salesPerson," & _
                  "    totalPaymentDue," & _
                  "    ifnull(p.drNo,'') as drno," & _
                  "    p.dtAdded," & _
                  "    p.addedByuser," & _
                  "    ifNUll((Case p.approvalStat" & _
                  "            when 1 then 'Pending'" & _
                  "            when 2 then 'Approved'" & _
                  "            when 3 then 'Rejected' when 4 then 'For Edit'" & _
                  "            Else ''" & _
                  "            End),'') as approvalStat," & _
                  "    shipToAddress,    billToAddress,    childBP From deliveryh p Left Join customer V on p.customercode = V.code Where p.transno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"
        End If

        ' Runs against the database named in Session("dbName"); an unmatched number leaves every
        ' control unchanged.
        oDtl = Base.GetSQLQuery(SQL, Session("dbName"))
        If oDtl.Rows.Count > 0 Then
            ' Only a status of exactly "Closed" disables editing; any other status enables it.
            If oDtl.Rows(0)("status") = "Closed" Then
                btnEdit.Enabled = False
            Else
                btnEdit.Enabled = True
            End If
            ' Only the first row is used, because Exit For ends the loop after one pass.
            For Each r In oDtl.Rows
                lblStatus.Text = r("status")
                txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
                lblStatus.Attributes("title") = "Audit Trail"
                ' The popover content is HTML with a "</br>" break. Single quotes are stripped
                ' from the user name, and a dtAdded value that is not a date leaves the date part
                ' empty.
                lblStatus.Attributes("data-content") = "Added By: " & Replace(r("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(r("dtAdded")), Format(CDate(r("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
                txtRemarks.Text = r("remarks")
                txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
                txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
                txtCustomerCode.Text = r("customercode")
                txtCustomerName.Text = r("supplier")
                cboPaymentTerms.SelectedValue = r("paymentTerms")
                txtCustomerRefNo.Text = r("customerRefNo")
                ' FormatNumber with two decimals turns 1234.5 into "1,234.50", with grouping per
                ' the current culture; tax is copied unformatted.
                txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
                txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
                txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
                txtTax.Text = r("tax")
                txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
                cbosalesPerson.SelectedValue = r("salesPerson")
                lblApprovalStatus.Text = r("approvalStat")
                lblAddedByUser.Text = r("addedByuser")
                txtDRNo.Text = r("drNo")
                ' Each list is refilled for the loaded customer before its value is selected, so
                ' the stored address or child BP is among the items when SelectedValue is set.
                PopulateShipToAddress(Me.txtCustomerCode.Text)
                cboShipTo.SelectedValue = r("shipToAddress")
                PopulateBillToAddress(Me.txtCustomerCode.Text)
                cboBillTo.SelectedValue = r("billToAddress")
                PopulateChildBP()
                cboChildBP.SelectedValue = r("childBP")

                For Each rr In UDFDtl.Rows
                    If Trim(UDF) = "" Then
                        UDF = "ifnull(U_" & rr("aliasID") & ",'') as U_" & rr("aliasID") & ","
                    Else
                        UDF += "ifnull(U_" & rr("aliasID") & ",'') as U_" & rr("aliasID") & ","
                    End If
                    ' Text-type fields ("A") are shown as stored and numeric fields ("N") go
                    ' through DisplayPrice. A validationType of "V" selects the stored value in
                    ' the drop-down instead. Any other combination leaves the control untouched.
                    If rr("dataType") = "A" Then
                        Select Case rr("validationType")
                            Case "N"
                                Dim txt As TextBox
                                txt = pnlUDF.FindControl("txtU_" & rr("aliasID"))
                                txt.Text = r("U_" & rr("aliasID"))
                            Case "V"
                                Dim cbo As DropDownList
                                cbo = pnlUDF.FindControl("cboU_" & rr("aliasID"))
                                cbo.SelectedValue = r("U_" & rr("aliasID"))
                        End Select
                    ElseIf rr("dataType") = "N" Then
                        Select Case rr("validationType")
                            Case "N"
                                Dim txt As TextBox
                                txt = pnlUDF.FindControl("txtU_" & rr("aliasID"))
                                txt.Text = DisplayPrice(r("U_" & rr("aliasID")))
                            Case "V"
                                Dim cbo As DropDownList
                                cbo = pnlUDF.FindControl("cboU_" & rr("aliasID"))
                                cbo.SelectedValue = r("U_" & rr("aliasID"))
                        End Select
                    End If
                Next
                ' Stops after the first matching record, even if the query returns several.
                Exit For
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the form to an empty state, including the transaction number and item-entry fields.
    ''' Totals become "0", payment terms and sales person lose their selection, and the ship-to and
    ''' bill-to lists are emptied rather than just deselected. cboChildBP and cboDocType are not
    ''' touched.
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
        cbosalesPerson.SelectedIndex = -1
        txtRemarks.Text = ""
        txtDRNo.Text = ""
        cboShipTo.Items.Clear()
        cboBillTo.Items.Clear()

        Dim UDFDtl As New DataTable
        UDFDtl = CustomFields(g_TableName)
        For Each r In UDFDtl.Rows
            ' dataType is not checked here: every "N" field's text box is blanked and every "V"
            ' field's drop-down goes to its first item. A drop-down with no items at that point
            ' would not accept index 0.
            Select Case r("validationType")
                Case "N"
                    Dim txt As TextBox
                    txt = pnlUDF.FindControl("txtU_" & r("aliasID"))
                    txt.Text = ""
                Case "V"
                    Dim cbo As DropDownList
                    cbo = pnlUDF.FindControl("cboU_" & r("aliasID"))
                    cbo.SelectedIndex = 0
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Turns editing on or off for the header fields and the add-item button. The transaction
    ''' number, customer code and name, total before discount and total payment due are left in
    ''' whatever state they already have.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        txtDRNo.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        cbosalesPerson.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboDocType.Enabled = mEnable
        cboShipTo.Enabled = mEnable
        cboBillTo.Enabled = mEnable
        cboChildBP.Enabled = mEnable
        btnAddItem.Enabled = mEnable

        Dim UDFDtl As New DataTable
        UDFDtl = CustomFields(g_TableName)
        ' UDF controls follow the same switch, found by validationType exactly as in ClearFields;
        ' fields with other validation types are not changed.
        For Each r In UDFDtl.Rows
            Select Case r("validationType")
                Case "N"
                    Dim txt As TextBox
                    txt = pnlUDF.FindControl("txtU_" & r("aliasID"))
                    txt.Enabled = mEnable
                Case "V"
                    Dim cbo As DropDownList
                    cbo = pnlUDF.FindControl("cboU_" & r("aliasID"))
                    cbo.Enabled = mEnable
            End Select
        Next
    End Sub
End Class
