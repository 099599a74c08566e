' Loads, clears, locks and posts the header of a purchase request on this page. ViewData reads one
' header row by the transaction number in txtTransNo, along with the user-defined columns listed
' by CustomFields(g_TableName). It then fills the fixed controls and the dynamically named UDF
' controls in pnlUDF. ClearFields and EnableFields walk the same UDF list, so every listed txtU_
' or cboU_ control must already exist in pnlUDF, or TryCast yields Nothing and the property access
' throws. btnPost_Click picks the posting routine by checking for attachment rows.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    Public Sub ViewData()
        Dim ObjData As New BasePage
        Dim dt As New DataTable
        Dim SQL As String = ""
        Dim Additional As String = ""
        Dim dtUDF As New DataTable
        ' Each UDF row supplies aliasID, dataType and validationType, which decide both the
        ' selected column name and the control that shows it.
        dtUDF = CustomFields(g_TableName)


        ' Builds one "ifnull(U_alias,'') as U_alias," fragment per UDF, so null values come back
        ' as empty strings. Aliases A1 and B2 give "ifnull(U_A1,'') as U_A1,ifnull(U_B2,'') as
        ' U_B2,". The trailing comma is absorbed because the text is spliced in before p.discount.
        ' With no UDFs the string stays empty and the select list is unchanged.
        For Each Row In dtUDF.Rows
            If Trim(Additional) = "" Then
                Additional = "ifnull(U_" & Row("aliasID") & ",'') as U_" & Row("aliasID") & ","
            Else
                Additional = Additional & "ifnull(U_" & Row("aliasID") & ",'') as U_" & Row("aliasID") & ","
            End If
        Next
        '==========================================================================================
        SQL = "select " & _
              "   p.transno, " & _
              "   p.brcode, " & _
              "   p.status, " & _
              "   p.transDate, " & _
              "   p.remarks, " & _
              "   p.validUntilDate, " & _
              "   p.documentDate, " & _
              "   p.userCode, " & _
              "   ifnull(u.usernm,'') as userName, " & _
              "   ifnull(p.doctype,'') as doctype, " & _
              "   ifnull(p.department,'') as department, " & _
              "   ifnull(p.currencyCode,'PHP') as currencyCode, " & _
              "   p.RefNo, " & _
              "   p.totalBeforeDiscount, " & _
                  Additional & _
              "   p.discount, " & _
              "   p.freight, " & _
              "   p.tax, " & _
              "   p.buyer, " & _
              "   p.totalPaymentDue " & _
              "From purchaseRequesth p " & _
              "Left Join Users U on p.usercode = u.usercd " & _
              "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

        ' The transaction number is trimmed and escaped before being quoted into the filter. If no
        ' header matches, the loop below never runs and every control keeps its previous content.
        dt = ObjData.GetSQLQuery(SQL, Session("dbName"))
        For Each Row In dt.Rows
            lblStatus.Text = Row("status")
            ' Dates are shown as MM/dd/yyyy, so 2024-03-05 becomes 03/05/2024.
            txtTransDate.Text = Format(CDate(Row("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = Row("remarks")
            txtValidUntil.Text = Format(CDate(Row("validUntildate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(Row("documentDate")), "MM/dd/yyyy")
            txtUserCode.Text = Row("usercode")
            txtUserName.Text = Row("userName")
            cboDepartment.SelectedValue = Row("department")
            txtRefNo.Text = Row("RefNo")
            ' Amounts are shown with two decimals, e.g. 1500 becomes 1,500.00 under default
            ' grouping. Tax is copied as stored, without this formatting.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(Row("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(Row("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(Row("freight")), 2)
            txtTax.Text = Row("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(Row("totalPaymentDue")), 2)
            txtBuyer.Text = Row("buyer")
            cboDocType.SelectedValue = Row("doctype")
            cboCurrency.SelectedValue = Row("currencyCode")

            ' Fills each UDF control from the matching U_alias column of the header row.
            ' validationType "N" means a TextBox named txtU_alias. "V" means a DropDownList named
            ' cboU_alias. The dataType branch only changes how the text is formatted.
            For Each Row1 In dtUDF.Rows
                '--------------------------------------------------------------------------
                If Trim(Additional) = "" Then
                    Additional = "ifnull(U_" & Row1("aliasID") & ",'') as U_" & Row1("aliasID") & ","
                Else
                    Additional = Additional & "ifnull(U_" & Row1("aliasID") & ",'') as U_" & Row1("aliasID") & ","
                End If
                If Row1("dataType") = "A" Then
                    Select Case Row1("validationType")
                        Case "N"
                            Dim txtUDF1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Row1("aliasID")), TextBox)
                            txtUDF1.Text = Row("U_" & Row1("aliasID"))
                        Case "V"
                            Dim cboUDF1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Row1("aliasID")), DropDownList)
                            cboUDF1.SelectedValue = Row("U_" & Row1("aliasID"))
                    End Select
                ElseIf Row1("dataType") = "N" Then
                    Select Case Row1("validationType")
                        Case "N"
                            Dim txtUDF1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Row1("aliasID")), TextBox)
                            ' Numeric UDFs that come back empty, including nulls turned into '' by
                            ' ifnull, stay blank. Any other value is converted to Double and shown
                            ' through DisplayPrice.
                            txtUDF1.Text = If(Trim(Convert.ToString(Row("U_" & Row1("aliasID")))) = "", "", DisplayPrice(CDbl(Row("U_" & Row1("aliasID")))))
                        Case "V"
                            Dim cboUDF1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Row1("aliasID")), DropDownList)
                            cboUDF1.SelectedValue = Row("U_" & Row1("aliasID"))
                    End Select
                End If
                '--------------------------------------------------------------------------
            Next
            ' Only the first returned header row is displayed.
            Exit For
        Next
        '==========================================================================================

    End Sub
    ''' <summary>
    ''' Resets the form for a new entry. Amounts become "0", the exchange rate becomes "1", and
    ''' every dropdown returns to its first item.
    ''' </summary>
    Public Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtValidUntil.Text = ""
        txtDocumentDate.Text = ""
        txtUserCode.Text = ""
        txtUserName.Text = ""
        cboDocType.SelectedIndex = 0
        txtRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtBuyer.Text = ""
        txtRemarks.Text = ""
        cboDepartment.SelectedIndex = 0
        cboCurrency.SelectedIndex = 0
        txtExchangeRate.Text = "1"
        ' This runs after cboCurrency is reset, so the document currency shows the value of the
        ' first currency item.
        txtDocCurrency.Text = cboCurrency.SelectedValue
        Dim dtUDF As New DataTable
        dtUDF = CustomFields(g_TableName)
        ' UDF controls are reset by validationType alone, whatever their dataType. Rows with any
        ' other validation type are skipped.
        For Each Row In dtUDF.Rows
            Select Case Row("validationType")
                Case "N"
                    Dim txtUDF1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Row("aliasID")), TextBox)
                    txtUDF1.Text = ""
                Case "V"
                    Dim cboUDF1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Row("aliasID")), DropDownList)
                    cboUDF1.SelectedIndex = 0
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Toggles the editable inputs together. txtTransNo, cboCurrency, txtTotalBeforeDiscount and
    ''' txtTotalPaymentDue are not touched here, so they keep whatever Enabled state they already
    ''' have.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtValidUntil.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        txtBuyer.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboDepartment.Enabled = mEnable
        txtExchangeRate.Enabled = mEnable

        '==========================================================================================
        Dim dtUDF As New DataTable
        dtUDF = CustomFields(g_TableName)
        ' Uses the same "N"/"V" mapping as ClearFields, so a UDF is locked or unlocked exactly
        ' when it can be cleared.
        For Each Row In dtUDF.Rows
            Select Case Row("validationType")
                Case "N"
                    Dim txtUDF1 As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Row("aliasID")), TextBox)
                    txtUDF1.Enabled = mEnable
                Case "V"
                    Dim cboUDF1 As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Row("aliasID")), DropDownList)
                    cboUDF1.Enabled = mEnable
            End Select
        Next
        '==========================================================================================

    End Sub

    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim ObjData As New BasePage
        Dim dt As New DataTable
        Dim SQL As String = ""

        ' Looks only at attachments whose parentModule is 'PurchaseRequestForm', so attachments
        ' with the same transNo under other modules do not count. Finding even one row is enough
        ' to choose the full post.
        SQL = "Select id From fileattachment Where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' And parentModule = 'PurchaseRequestForm' "
        dt = ObjData.GetSQLQuery(SQL, Session("dbName"))
        '== If i entered Here it means that this Item has Attachment Attached to it so Post As Document ==
        If dt.Rows.Count > 0 Then
            PostThis()
        Else
            '== If i entered Here it means that this Item has NO Attachment Attached to it so Post As Draft ==
            PostThisAsDraft()
        End If

    End Sub

End Class
