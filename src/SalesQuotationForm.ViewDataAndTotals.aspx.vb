' Fills, resets, locks and totals the header of a sales quotation page. ViewData reads one
' salesquotationh row joined to customer and copies each column into the page controls. The
' user-defined fields come from CustomFields(g_TableName), and their SQL columns and their
' controls are both named from each row's aliasID. ClearFields and EnableFields walk that same
' list to blank or toggle the matching txtU_/cboU_ controls in pnlUDF, so every listed field needs
' a control there. ComputeTotalPaymentDue tidies the amount boxes, then derives tax and the total
' due from them and Session("taxrate").
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports QCore.Formatters
Imports System.Web.UI.WebControls

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    Public Sub ComputeTotalPaymentDue()
        'Total Payment Due = totalbeforeDisc + freight + tax - totalDisc
        If IsNumeric(txtTotalBeforeDiscount.Text) = True Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) = True Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) = True Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If

        Dim mDiscount As Double
        ' When cboDefVatInc is Y and the discount is nonzero, the discount is divided by 1.12, so
        ' 112.00 becomes 100. Otherwise it is used as entered.
        If cboDefVatInc.SelectedValue = "Y" And CDbl(txtDiscount.Text) <> 0 Then
            mDiscount = CDbl(txtDiscount.Text) / 1.12
        Else
            mDiscount = CDbl(txtDiscount.Text)
        End If

        'check if customer's taxcode is ON Reg or VOX
        Dim mSQL As String
        Dim bp As New BasePage
        Dim mTable As New DataTable
        ' Any returned row means the customer's ECVatGroup is ONREG, VOX or VOZ.
        mSQL = "select ECVatGroup from customer where `code` = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "' AND ECVatGroup IN ('ONREG','VOX','VOZ') "
        mTable = bp.GetSQLQuery(mSQL, Session("dbname"))

        ' Customers in those groups get zero tax. Their discount is taken as entered, which undoes
        ' the division above.
        If mTable.Rows.Count > 0 Then
            txtTax.Text = 0
            mDiscount = CDbl(txtDiscount.Text)
        Else
            ' Tax is charged on the total after the discount. With a total of 1,000.00, an
            ' adjusted discount of 100 and taxrate 12, tax is (1000 - 100) * 0.12 = 108.00.
            txtTax.Text = FormatNumber((CDbl(txtTotalBeforeDiscount.Text) - mDiscount) * (Session("taxrate") / 100), 2)
        End If

        ' Continuing the example with no freight, the total is 1000 + 0 + 108 - 100 = 1,008.00.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - mDiscount, 2)
    End Sub
    Public Sub ViewData()
        Dim bp As New BasePage
        Dim mTable As New DataTable
        Dim strSQL As String = ""
        Dim mFlds As String = ""
        '----------------- get udf
        Dim mTableUDF As New DataTable
        ' Each custom field adds "ifnull(U_alias,'') as U_alias," to the select list, so nulls
        ' come back as empty strings.
        mTableUDF = CustomFields(g_TableName)
        For Each r As Object In mTableUDF.Rows
            If Trim(mFlds) = "" Then
                mFlds = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            Else
                mFlds = mFlds & "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next
        ' mFlds ends with a comma, so it sits just before documentDate. With no custom fields it
        ' is empty and the list stays valid.
        strSQL = "select " & _
            "   transno, " & _
            "   brcode, " & _
            "   status, " & _
            "   transDate, " & _
            "   remarks, " & _
            "   deliveryDate, " & _
            "   p.addedByUser, " & _
            "   p.dtAdded, " & mFlds & _
            "   documentDate, " & _
            "   customercode, " & _
            "   ifnull(v.customerName,'') as supplier, " & _
            "   ifnull(doctype,'') as doctype, " & _
            "   p.paymentTerms, " & _
            "   ifnull(p.currencyCode,'PHP') as currencyCode, " & _
            "   customerRefNo, " & _
            "   totalBeforeDiscount, " & _
            "   discount, " & _
            "   freight, " & _
            "   tax, " & _
            "   salesPerson, " & _
            "   totalPaymentDue, " & _
            "   p.addedByuser, " & _
            "   ifNUll((Case p.approvalStat " & _
            "           when 1 then 'Pending' " & _
            "           when 2 then 'Approved' " & _
            "           when 3 then 'Rejected' when 4 then 'For Edit' " & _
            "           Else '' " & _
            "           End),'') as approvalStat, " & _
            "   shipToAddress, " & _
            "   billToAddress, " & _
            "   childBP " & _
            "From salesquotationh p Left Join customer V on p.customercode = V.code "

        ' The number in txtTransNo is looked up as a transno first. If no row is found, it is
        ' tried as a draftno.
        mTable = bp.GetSQLQuery(strSQL & "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' ", Session("dbName"))
        If mTable.Rows.Count = 0 Then
            mTable = bp.GetSQLQuery(strSQL & "Where p.draftno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' ", Session("dbName"))
        End If

        ' Only the first row is used because of the Exit For below. When no row is found, every
        ' control keeps its current value.
        For Each r As Object In mTable.Rows
            lblStatus.Text = r("status")
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' The audit text puts an HTML line break between the user and the date. Single quotes
            ' are removed from the user name. The date part is blank when dtAdded is not a date.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(r("addedByUser"), "'", "") & "</br>Date Added: " &
                If(IsDate(r("dtAdded")), Format(CDate(r("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")
            txtRemarks.Text = r("remarks")
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = r("customercode")
            txtCustomerName.Text = r("supplier")
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            cboDocType.SelectedValue = r("doctype")
            txtCustomerRefNo.Text = r("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
            ' Tax is shown as stored, without the two-decimal formatting used for the other
            ' amounts.
            txtTax.Text = r("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            cbosalesPerson.SelectedValue = r("salesPerson")
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            cboCurrency.SelectedValue = r("currencyCode")
            lblApprovalStatus.Text = r("approvalStat")
            lblAddedByUser.Text = r("addedByuser")

            'Note: Need to populate first the shipto and bill to prior selecting the cbo values from database!
            PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = r("shipToAddress")
            PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = r("billToAddress")
            PopulateChildBP()
            cboChildBP.SelectedValue = r("childBP")
            'set data for UDF
            For Each rUDF As Object In mTableUDF.Rows

                '------ get all fields name with value
                If Trim(mFlds) = "" Then
                    mFlds = "ifnull(U_" & rUDF("aliasID") & ",'') as U_" & rUDF("aliasID") & ","
                Else
                    mFlds = mFlds & "ifnull(U_" & rUDF("aliasID") & ",'') as U_" & rUDF("aliasID") & ","
                End If

                ' Alphanumeric values are copied straight into the text box or drop-down. Numeric
                ' ones go to the next branch.
                If rUDF("dataType") = "A" Then
                    Select Case rUDF("validationType")
                        Case "N"
                            Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rUDF("aliasID")), TextBox)
                            txtUDF.Text = r("U_" & rUDF("aliasID"))
                        Case "V"
                            Dim cbovalid As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rUDF("aliasID")), DropDownList)
                            cbovalid.SelectedValue = r("U_" & rUDF("aliasID"))
                    End Select
                ElseIf rUDF("dataType") = "N" Then
                    Select Case rUDF("validationType")
                        Case "N"
                            Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rUDF("aliasID")), TextBox)
                            ' A blank numeric value stays blank. Any other value is shown through
                            ' DisplayPrice, so CDbl never sees an empty string.
                            txtUDF.Text = If(Trim(Convert.ToString(r("U_" & rUDF("aliasID")))) = "", "", DisplayPrice(CDbl(r("U_" & rUDF("aliasID")))))

                        Case "V"
                            Dim cbovalid As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rUDF("aliasID")), DropDownList)
                            cbovalid.SelectedValue = r("U_" & rUDF("aliasID"))
                    End Select
                End If
            Next
            Exit For
        Next
    End Sub
    Public Sub ClearFields()
        lblStatus.Text = ""

        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""

        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        ' Most drop-downs go back to their first item, while the salesperson list is left with no
        ' selection (index -1).
        cboDocType.SelectedIndex = 0
        txtCustomerRefNo.Text = ""

        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"

        cbosalesPerson.SelectedIndex = -1
        txtRemarks.Text = ""

        cboPaymentTerms.SelectedIndex = 0
        cboCurrency.SelectedIndex = 0
        txtExchangeRate.Text = "1"
        ' The document currency follows whichever currency is first in cboCurrency.
        txtDocCurrency.Text = cboCurrency.SelectedValue
        cboWarehouse.SelectedIndex = 0

        ' The ship-to and bill-to lists are emptied because ViewData fills them again for each
        ' customer before selecting values.
        cboShipTo.Items.Clear()
        cboBillTo.Items.Clear()

        'clear udf
        Dim mTable As New DataTable
        ' Text-box custom fields are blanked and drop-down ones go back to their first item. The
        ' controls are found by the same txtU_/cboU_ names that ViewData uses.
        mTable = CustomFields(g_TableName)
        For Each dr As Object In mTable.Rows
            Select Case dr("validationType")
                Case "N"
                    Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtUDF.Text = ""
                Case "V"
                    Dim cbovalid As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cbovalid.SelectedIndex = 0
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Toggles the header controls a user may edit. The transaction number, customer code and name,
    ''' total before discount and total due are not touched here.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        cbosalesPerson.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtExchangeRate.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboShipTo.Enabled = mEnable
        cboBillTo.Enabled = mEnable
        cboDefVatInc.Enabled = mEnable
        cboChildBP.Enabled = mEnable

        'enable or disable UDF
        Dim mTable As New DataTable
        ' A custom field whose validationType is neither N nor V is left as it is.
        mTable = CustomFields(g_TableName)
        For Each dr As Object In mTable.Rows
            Select Case dr("validationType")
                Case "N"
                    Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtUDF.Enabled = mEnable
                Case "V"
                    Dim cbovalid As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cbovalid.Enabled = mEnable
            End Select
        Next

    End Sub
End Class
