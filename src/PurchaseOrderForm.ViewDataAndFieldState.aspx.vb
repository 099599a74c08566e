' Loads one purchase order header into the form, resets the form, and switches its editability.
' ViewData builds a SELECT whose column list grows with the user-defined fields returned by
' CustomFields(g_TableName). It runs the query through BasePage.GetSQLQuery against
' Session("dbName") and copies the first row into the fixed controls. It then fills the per-field
' controls found in pnlUDF by the names "txtU_" or "cboU_" plus the field's aliasID. ClearFields
' and EnableFields walk the same custom-field list, so the dynamic controls follow the fixed ones.
' All three need pnlUDF to already hold a control of the right type for every custom-field row.
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The key comes from txtTransNo.Text. When no row matches, the loop below never runs and every
    ''' control keeps its current value.
    ''' </summary>
    Sub ViewData()
        Dim strExecute As String = ""
        Dim dtUDF As New DataTable
        dtUDF = CustomFields(g_TableName)
        ' Each custom field adds "ifnull(U_alias,'') as U_alias," including the trailing comma.
        ' That comma works because the fragment is spliced in just before "buyer,". For aliases A1
        ' and B2 the fragment becomes "ifnull(U_A1,'') as U_A1,ifnull(U_B2,'') as U_B2,". With no
        ' custom fields it stays empty and the select list is unchanged.
        For Each drUDF In dtUDF.Rows
            If Trim(strExecute) = "" Then
                strExecute = "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
            Else
                strExecute = strExecute + "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
            End If
        Next

        Dim objbase As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        ' Both queries are identical except for the filter column: draftno when Session("stat") is
        ' DRAFT in any letter case, transno otherwise. The typed key has backslashes doubled and
        ' single quotes doubled before it is placed inside the quoted literal.
        If UCase(Session("stat")) = "DRAFT" Then
            ' The ifnull wrappers turn NULL text columns into empty strings, and a NULL currency
            ' into 'PHP'. approvalStat codes 1 to 4 become labels, and any other code or NULL
            ' becomes ''.
            strSQL = "select " _
                    & "   transno, " _
                    & "   brcode, " _
                    & "   status, " _
                    & "   transDate, " _
                    & "   remarks, " _
                    & "   deliveryDate, " _
                    & "   documentDate, " _
                    & "   vendorcode, " _
                    & "   ifnull(v.vendorname,'') as supplier, " _
                    & "   ifnull(doctype,'') as doctype, " _
                    & "   ifnull(PurchaseRequisition,'') as PurchaseRequisition, " _
                    & "   ifnull(PurchaseOrderReference,'') as PurchaseOrderReference, " _
                    & "   ifnull(p.paymentTerms,'') as paymentTerms, " _
                    & "   ifnull(p.currencyCode,'PHP') as currencyCode, " _
                    & "   vendorContactPerson, " _
                    & "   vendorRefNo, " _
                    & "   totalBeforeDiscount, " _
                    & "   discount, " _
                    & "   freight, " _
                    & "   tax, " _
                    & "" & strExecute & "" _
                    & "   buyer, " _
                    & "   totalPaymentDue, " _
                    & "   p.addedByuser, " _
                    & "   p.dtAdded, " _
                    & "   ifNUll((Case p.approvalStat " _
                    & "           when 1 then 'Pending' " _
                    & "           when 2 then 'Approved' " _
                    & "           when 3 then 'Rejected'" _
                    & " when 4 then 'For Edit' " _
                    & "           Else '' " _
                    & "           End),'') as approvalStat From purchaseorderh p " _
                    & "Left Join vendor V on p.vendorcode = V.code Where p.draftno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"
        Else
            strSQL = "select " _
                    & "   transno, " _
                    & "   brcode, " _
                    & "   status, " _
                    & "   transDate, " _
                    & "   remarks, " _
                    & "   deliveryDate, " _
                    & "   documentDate, " _
                    & "   vendorcode, " _
                    & "   ifnull(v.vendorname,'') as supplier, " _
                    & "   ifnull(doctype,'') as doctype, " _
                    & "   ifnull(PurchaseRequisition,'') as PurchaseRequisition, " _
                    & "   ifnull(PurchaseOrderReference,'') as PurchaseOrderReference, " _
                    & "   ifnull(p.paymentTerms,'') as paymentTerms, " _
                    & "   ifnull(p.currencyCode,'PHP') as currencyCode, " _
                    & "   vendorContactPerson, " _
                    & "   vendorRefNo, " _
                    & "   totalBeforeDiscount, " _
                    & "   discount, " _
                    & "   freight, " _
                    & "   tax, " _
                    & "" & strExecute & "" _
                    & "   buyer, " _
                    & "   totalPaymentDue, " _
                    & "   p.addedByuser, " _
                    & "   p.dtAdded, " _
                    & "   ifNUll((Case p.approvalStat " _
                    & "           when 1 then 'Pending' " _
                    & "           when 2 then 'Approved' " _
                    & "           when 3 then 'Rejected'" _
                    & " when 4 then 'For Edit' " _
                    & "           Else '' " _
                    & "           End),'') as approvalStat From purchaseorderh p " _
                    & "Left Join vendor V on p.vendorcode = V.code Where p.transno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"
        End If

        ' GetSQLQuery receives both the SQL text and the database name held in the session.
        dt = objbase.GetSQLQuery(strSQL, Session("dbName"))

        For Each dr In dt.Rows
            lblStatus.Text = dr("status")

            ' Dates are rewritten as MM/dd/yyyy strings, whatever form the database returned.
            txtTransDate.Text = Format(CDate(dr("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' These attributes feed an "Audit Trail" popover whose content includes a </br> tag.
            ' Apostrophes are removed from the user name. The date part is filled only when
            ' dtAdded parses as a date and is otherwise left blank after "Date Added: ".
            lblStatus.Attributes("data-content") = "Added By: " & Replace(dr("addedByUser"), "'", "") & "</br>Date Added: " & If(IsDate(dr("dtAdded")), Format(CDate(dr("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")

            txtRemarks.Text = dr("remarks")
            txtDeliveryDate.Text = Format(CDate(dr("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dr("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = dr("vendorcode")
            txtVendorName.Text = dr("supplier")
            ' A DropDownList SelectedValue must match one of its items, or ASP.NET throws when the
            ' page renders. This applies to doctype here, and to the payment-terms, currency and
            ' UDF dropdowns below.
            cboDocType.SelectedValue = dr("doctype")
            txtVendorRefNo.Text = dr("vendorRefNo")

            ' Money fields are shown with two decimals, so 1234.5 becomes "1,234.50" with default
            ' digit grouping. Tax is copied as stored, without formatting.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(dr("freight")), 2)
            txtTax.Text = dr("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr("totalPaymentDue")), 2)
            txtBuyer.Text = dr("buyer")
            txtPurchaseRequisition.Text = dr("PurchaseRequisition")
            txtPurchaseOrderReference.Text = dr("PurchaseOrderReference")
            cboPaymentTerms.SelectedValue = dr("paymentTerms")
            cboCurrency.SelectedValue = dr("currencyCode")
            lblApprovalStatus.Text = dr("approvalStat")
            lblAddedByUser.Text = dr("addedByuser")

            ' Each custom field is routed to its control by two codes. dataType "A" copies the
            ' value as-is, and "N" passes it through DisplayPrice when the control is a textbox.
            ' validationType "N" means a textbox named txtU_alias, and "V" means a dropdown named
            ' cboU_alias. Any other code leaves the field untouched.
            For Each drUDF In dtUDF.Rows


                If Trim(strExecute) = "" Then
                    strExecute = "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                Else
                    strExecute = strExecute + "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                End If

                If drUDF("dataType") = "A" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            ' TryCast yields Nothing if the control is missing or of another type,
                            ' so the control must exist for the next line to work.
                            Dim txtUDFName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                            txtUDFName.Text = dr("U_" & drUDF("aliasID"))
                        Case "V"
                            Dim cboUDFName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                            cboUDFName.SelectedValue = dr("U_" & drUDF("aliasID"))
                    End Select
                ElseIf drUDF("dataType") = "N" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            Dim txtUDFName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                            txtUDFName.Text = DisplayPrice(dr("U_" & drUDF("aliasID")))
                        Case "V"
                            Dim cboUDFName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                            cboUDFName.SelectedValue = dr("U_" & drUDF("aliasID"))
                    End Select
                End If

            Next
            ' Only the first returned row is displayed. If several rows share the key, the rest
            ' are ignored.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Text fields become blank, amount fields "0", and the exchange rate "1". Dropdowns go to
    ''' their first item, so each list needs at least one item or setting SelectedIndex throws.
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""

        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""

        txtVendorCode.Text = ""
        txtVendorName.Text = ""
        cboDocType.SelectedIndex = 0
        txtVendorRefNo.Text = ""

        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtBuyer.Text = ""
        txtRemarks.Text = ""
        cboWarehouse.SelectedIndex = 0
        txtPurchaseOrderReference.Text = ""
        txtPurchaseRequisition.Text = ""
        cboPaymentTerms.SelectedIndex = 0

        cboCurrency.SelectedIndex = 0
        txtExchangeRate.Text = "1"
        ' This must follow the currency reset so the document currency mirrors the first currency
        ' item, not the previously selected one.
        txtDocCurrency.Text = cboCurrency.SelectedValue

        Dim dtUDF As New DataTable
        dtUDF = CustomFields(g_TableName)
        ' Unlike ViewData, this loop ignores dataType and resets each field by validationType
        ' alone. Textboxes are blanked and dropdowns go to their first item.
        For Each drUDF In dtUDF.Rows
            Select Case drUDF("validationType")
                Case "N"
                    Dim txtUDFName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                    txtUDFName.Text = ""
                Case "V"
                    Dim cboUDFName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                    cboUDFName.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Switches editing on or off for the editable controls and the custom-field controls. The
    ''' transaction number, vendor code and name, total before discount, total payment due and
    ''' currency selector are not touched here. They keep whatever enabled state is set elsewhere.
    ''' cboDefVatInc and txtDiscPer are toggled here even though ViewData and ClearFields do not
    ''' fill them.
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
        cboWarehouse.Enabled = mEnable

        txtBuyer.Enabled = mEnable
        txtRemarks.Enabled = mEnable

        txtPurchaseOrderReference.Enabled = mEnable
        txtPurchaseRequisition.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtExchangeRate.Enabled = mEnable

        cboDefVatInc.Enabled = mEnable
        txtDiscPer.Enabled = mEnable

        Dim dtUDF As New DataTable
        dtUDF = CustomFields(g_TableName)
        ' Custom-field controls follow the same txtU_/cboU_ naming used by ViewData, so each must
        ' exist in pnlUDF or the Enabled assignment fails on Nothing.
        For Each drUDF In dtUDF.Rows
            Select Case drUDF("validationType")
                Case "N"
                    Dim txtUDFName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                    txtUDFName.Enabled = mEnable
                Case "V"
                    Dim cboUDFName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                    cboUDFName.Enabled = mEnable
            End Select
        Next
    End Sub

End Class
