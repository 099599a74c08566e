Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BeldeTix.QueryModule


Partial Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    ' START: Process Validation Codes
    Function ValidateFields() As Boolean

        ' Checks run in a fixed order and the first failure shows its popup and returns False, so
        ' only one message appears per attempt. The list must be finalized first: while Apply
        ' Changes is still enabled, posting is refused.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff counts from the entered date to today, so a negative result means the date lies
        ' after today. For example, tomorrow gives -1 and is rejected, while today gives 0 and
        ' passes.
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

        ' Both the vendor code and the vendor name must be filled in; either one blank stops
        ' posting.
        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No Vendor Selected")
            Return False
        End If

        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No vendor Selected")
            Return False
        End If
        Dim tbl As New DataTable
        Dim sql As String = ""
        Dim data As New BasePage
        ' With no transaction number in the session, the lines belong to an unsaved document,
        ' found by empty transno plus the session's branch and user. Otherwise they are found by
        ' the saved transNo alone.
        If Session("transNo") = "" Then
            sql = "select p.serNo, " & _
                       "       p.itemcd, " & _
                       "       p.itemnm, " & _
                       "       p.qty, " & _
                       "       i.manageItemBy From apinvoicel  p" & _
                       " Left Join Item I on p.itemcd = I.itmcode" & _
                       " where transno=''" & _
                       "        and brcode='" & Session("brcode") & "'" & _
                       "       and usercd='" & Session("usercd") & "'"
        Else
            sql = "select p.serNo, " & _
            "       p.itemcd, " & _
            "       p.itemnm, " & _
            "       p.qty, " & _
            "       i.manageItemBy From apinvoicel  p" & _
            " Left Join Item I on p.itemcd = I.itmcode" & _
            " where transno='" & Session("transNo") & "' "

        End If
        tbl = data.GetSQLQuery(sql, Session("dbName"))
        ' A document with no lines at all cannot be posted.
        If tbl.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        Return True
    End Function
    ' STOP: Process Validation Codes

    Sub GetItem(ByVal mItemCode As String)
        Dim tbl As New DataTable
        Dim sql As String = ""
        Dim data As New BasePage


        ' Looks the code up in osri joined to item and fills the edit fields from the first row
        ' only. Qty is reset to 1 whether or not a row is found, and with no match the description
        ' and UoM are blanked.
        sql = "SELECT " & _
                    " o.itemcode, " & _
                    "        i.itmnme, " & _
                    "        i.onhold, " & _
                    "        i.salesUom, " & _
                    "        o.`status`, " & _
                    "        i.invntitem, " & _
                    "        i.itmsgrpcod, " & _
                    "        i.itmsgrpnam, " & _
                    "        i.firmname " & _
                    "FROM osri o " & _
                    "Left Join item i " & _
                    "on i.itmcode=o.itemcode where o.itemcode='" & Replace(Trim(mItemCode), "'", "''") & "' "


        tbl = data.GetSQLQuery(sql, Session("dbName"))
        If tbl.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
            txtUoM.Text = ""
        Else
            For Each r As DataRow In tbl.Rows
                txtQty.Text = 1
                txtDescription.Text = r("itmnme")
                txtUoM.Text = r("salesUom")
                ' Focus moves to qty so the user can type the amount right after the item is
                ' picked.
                txtQty.Focus()
                Exit Sub
            Next
        End If

    End Sub

    Sub GetItemBySerial(ByVal serialNo As String)
        Dim tbl As New DataTable
        Dim sql As String = ""
        Dim data As New BasePage


        ' Matches the passed value against osri.itemcode, the same lookup as GetItem, but leaves
        ' focus where it is.
        sql = "SELECT " & _
                    " o.itemcode, " & _
                    "        i.itmnme, " & _
                    "        i.onhold, " & _
                    "        i.salesUom, " & _
                    "        o.`status`, " & _
                    "        i.invntitem, " & _
                    "        i.itmsgrpcod, " & _
                    "        i.itmsgrpnam, " & _
                    "        i.firmname " & _
                    "FROM osri o " & _
                    "Left Join item i " & _
                    "on i.itmcode=o.itemcode where o.itemcode='" & Replace(Trim(serialNo), "'", "''") & "' "


        tbl = data.GetSQLQuery(sql, Session("dbName"))
        If tbl.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
            txtUoM.Text = ""
        Else
            For Each r As DataRow In tbl.Rows
                txtQty.Text = 1
                txtDescription.Text = r("itmnme")
                txtUoM.Text = r("salesUom")
                Exit Sub
            Next
        End If

    End Sub

    Public Function GenerateNewTransNo() As String

        Dim tbl As New DataTable
        Dim sql As String = ""
        Dim data As New BasePage
        Dim maxTrans As Long = 0
        ' Reads the last six characters of every transNo in the branch as a number and takes the
        ' largest. All of the branch's apinvoiceh rows share this sequence, including
        ' downpayments.
        sql = "SELECT " & _
            " ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
            "FROM apinvoiceh where brcode='" & Session("brcode") & "' "
        tbl = data.GetSQLQuery(sql, Session("dbName"))

        For Each r As DataRow In tbl.Rows
            maxTrans = r("MaxTrans")
            Exit For
        Next

        ' For example, a highest suffix of 41 gives "AP-" plus the branch plus "-000042". An empty
        ' table yields 0 through ifnull, so the first number ends in 000001.
        Return "AP-" & Session("brcode") & "-" & (maxTrans + 1).ToString.PadLeft(6, "0"c)
    End Function

    Public Function GenerateDPTransNo() As String

        Dim tbl As New DataTable
        Dim sql As String = ""
        Dim data As New BasePage
        Dim maxTrans As Long = 0
        ' Restricting to invType 'Downpayment' gives the APDP prefix its own sequence, counted
        ' only over downpayment headers of the branch.
        sql = "SELECT " & _
            " ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
            "FROM apinvoiceh where brcode='" & Session("brcode") & "' " & _
            "   and invType ='Downpayment' "
        tbl = data.GetSQLQuery(sql, Session("dbName"))

        For Each r As DataRow In tbl.Rows
            maxTrans = r("MaxTrans")
            Exit For
        Next

        Return "APDP-" & Session("brcode") & "-" & (maxTrans + 1).ToString.PadLeft(6, "0"c)
    End Function

    Public Function GenerateOutgoingPaymentTransNo() As String
        Dim tbl As New DataTable
        Dim sql As String = ""
        Dim data As New BasePage
        Dim maxTrans As Long = 0
        ' The same max-plus-one scheme, read from outgoingpaymenth, so outgoing payment numbers
        ' run separately from invoice numbers.
        sql = "SELECT " & _
            " ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
            "FROM outgoingpaymenth where brcode='" & Session("brcode") & "' "
        tbl = data.GetSQLQuery(sql, Session("dbName"))

        For Each r As DataRow In tbl.Rows
            maxTrans = r("MaxTrans")
            Exit For
        Next

        Return "OutPay-" & Session("brcode") & "-" & (maxTrans + 1).ToString.PadLeft(6, "0"c)
    End Function

    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click

        Dim sql As String = ""
        Dim data As New BasePage

        Dim tbl As New DataTable
        ' An item appears at most once per document, so the existing line is looked up by item
        ' code in the same scope ValidateFields uses: unsaved lines by branch and user, saved
        ' lines by transNo.
        If Trim(Session("transNo")) = "" Then
            sql = "Select * from apinvoicel where transno=''" & _
               "        and brcode='" & Session("brcode") & "' " & _
               "       and usercd='" & Session("usercd") & "' " & _
               "       and itemcd='" & SqlText(Trim(txtItemCode.Text)) & "' "
        Else
            sql = "Select * from apinvoicel where transno='" & Trim(Session("transNo")) & "'" & _
               "       and itemcd='" & SqlText(Trim(txtItemCode.Text)) & "' "
        End If

        tbl = data.GetSQLQuery(sql, Session("dbName"))
        If tbl.Rows.Count = 0 Then
            ' A new line is written with an empty transno and the session's branch, user and
            ' finished-goods warehouse. serno takes the item code, and openqty starts equal to
            ' qty.
            sql = "Insert Into apinvoicel ( " & _
                                       "transno, " & _
                                       " brcode, " & _
                                       " usercd, " & _
                                       " serno, " & _
                                       " itemcd, " & _
                                       " itemnm, " & _
                                       " uomcode, " & _
                                       " unitprice, " & _
                                       " qty, " & _
                                        " openqty, " & _
                                        " lnstatus, " & _
                                       " wrhse, " & _
                                       " dtAdded " & _
                                       " ) Values ( " & _
                                       " '', " & _
                                       " '" & Session("brcode") & "', " & _
                                       " '" & Session("usercd") & "', " & _
                                       " '" & SqlText(Trim(txtItemCode.Text)) & "', " & _
                                       " '" & SqlText(Trim(txtItemCode.Text)) & "', " & _
                                       " '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                                       " '" & SqlText(Trim(txtUoM.Text)) & "', " & _
                                       " '" & CDbl(txtPrice.Text) & "', " & _
                                       " '" & CDbl(txtQty.Text) & "', " & _
                                       " '" & CDbl(txtQty.Text) & "', " & _
                                       " '', " & _
                                       " '" & Session("fgWarehouseCode") & "', " & _
                                       " now() " & _
                                       " ) "

            data.RunSQL(sql, Session("dbName"))
        Else
            ' Saving an item that already has a line overwrites its price and qty rather than
            ' adding to them. For example, qty 5 saved again as 3 becomes 3, not 8. openqty is not
            ' changed here.
            If Trim(Session("transNo")) = "" Then
                sql = "Update apinvoicel Set " & _
                "   unitprice = '" & CDbl(txtPrice.Text) & "', " & _
                "   qty = '" & CDbl(txtQty.Text) & "' " & _
                " Where transno = ''" & _
                "       and itemcd = '" & SqlText(Trim(txtItemCode.Text)) & "'" & _
                "       and usercd = '" & Session("usercd") & "' "
            Else
                sql = "Update apinvoicel Set " & _
                "   unitprice = '" & CDbl(txtPrice.Text) & "', " & _
                "   qty = '" & CDbl(txtQty.Text) & "' " & _
                " Where transno = '" & Trim(Session("transNo")) & "'" & _
                "       and itemcd = '" & SqlText(Trim(txtItemCode.Text)) & "' "

            End If
            data.RunSQL(sql, Session("dbName"))
        End If

        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""

        ' The header fields are stored in the session before the redirect, because reloading the
        ' page by its URL would otherwise lose what was typed. The redirect also reloads the
        ' lines.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ' For any status other than Draft, RemoveUnSavedLine and InitializeSession run before
        ' returning to the list. A Draft keeps its session values.
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If

        Response.Redirect("APReserveInvoiceListForm.aspx")
    End Sub

    Protected Sub DeleteRecord(sender As Object, e As EventArgs)

        Dim sql As String = ""
        Dim data As New BasePage
        ' The CommandArgument is expected as itemcode;category;bomID. CDbl(bomID) is evaluated
        ' even when the category is not FG, because And does not short-circuit, so every row needs
        ' a numeric bomID.
        Dim s As String() = (CType(sender, LinkButton)).CommandArgument.ToString().Split(New Char() {";"c})
        Dim itemCode As String = s(0)
        Dim itemCategory As String = s(1)
        Dim bomID As String = s(2)

        ' For a finished-goods line that belongs to a BOM, every line with that bomID is removed
        ' together. For example, "X1;FG;12" deletes all lines of BOM 12. Any other line is removed
        ' by item code alone.
        If itemCategory = "FG" And CDbl(bomID) > 0 Then
            sql = "Delete From apinvoicel" & _
                " Where bomID='" & Trim(bomID) & "' " & _
                "      and transno='" & Session("transNo") & "'" & _
                "      and usercd = '" & Session("usercd") & "' "
            data.RunSQL(sql, Session("dbName"))
        Else
            sql = "Delete From apinvoicel" & _
                 " Where itemcd='" & Replace(Trim(itemCode), "'", "''") & "' " & _
                 "      and transno='" & Session("transNo") & "'" & _
                 "      and usercd = '" & Session("usercd") & "' "
            data.RunSQL(sql, Session("dbName"))
        End If
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub EditRecord(sender As Object, e As EventArgs)

        Dim sql As String = ""
        Dim data As New BasePage

        ' The argument is laid out as code;description;qty;price;uom. The description may itself
        ' contain semicolons, so it is rejoined from everything between the first part and the
        ' last three. For example, "A1;Bolt; nut;5;2.5;PC" splits into 6 parts, giving description
        ' "Bolt; nut", qty 5, price 2.5 and UoM PC.
        Dim s As String() = (CType(sender, LinkButton)).CommandArgument.ToString().Split(New Char() {";"c})
        txtItemCode.Text = s(0)
        txtDescription.Text = String.Join(";", s, 1, s.Length - 4)
        txtQty.Text = FormatNumber(CDbl(s(s.Length - 3)), 6)
        txtPrice.Text = FormatNumber(CDbl(s(s.Length - 2)), 2)
        txtUoM.Text = s(s.Length - 1)

        ' The edit popup is reopened from the server, since the postback does not keep it open on
        ' the client.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "ShowEditPop", "ShowEditPop();", True)
    End Sub

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' The message and heading are placed inside single-quoted script literals, so callers pass
        ' text without single quotes. The fixed "Alert" key means only the first message
        ' registered in a request is emitted.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' An empty transNo switches the line queries to the unsaved scope for this branch and
        ' user.
        Session("transNo") = ""
        Session("EnableEdit") = "True"

        InitializeSession()
        ClearFields()
        EnableFields(True)
        PopulateItems()
        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
        ' The number is computed now for display, from the highest number already saved in the
        ' branch.
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = False
        ' The status was set to "New" just above, so this test takes the Else branch and printing
        ' stays disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        btnAddNew.Visible = False
        btnCopyFrom.Enabled = False
        lnkSearchCustomer.Style("display") = "inline"
        ' Apply Changes starts disabled, which lets a new document pass the first check in
        ' ValidateFields.
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False

        EnableDisableGvList(True)

    End Sub
    ''' <summary>
    ''' Header keys are set to empty strings rather than removed. GetSession therefore still copies
    ''' the blanks into the controls, because it skips only when DeliveryDate is Nothing.
    ''' </summary>
    Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("CustomerCode") = ""
        Session("CustomerName") = ""
        Session("paymentTerms") = ""
        Session("CustomerRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("EnableEdit") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""

    End Sub

    Sub GetSession()
        ' Until SaveSession or InitializeSession has set DeliveryDate, the session holds no
        ' header, and the controls keep their current values.
        If IsNothing(Session("DeliveryDate")) Then
        Else
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtCustomerCode.Text = Session("CustomerCode")
            txtCustomerName.Text = Session("CustomerName")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtCustomerRefNo.Text = Session("CustomerRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtRemarks.Text = Session("Remarks")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
        End If
    End Sub

    ''' <summary>
    ''' Mirrors GetSession key for key, so both must change together when a header field is added.
    ''' Text values are trimmed, except the exchange rate.
    ''' </summary>
    Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("CustomerCode") = Trim(txtCustomerCode.Text)
        Session("CustomerName") = Trim(txtCustomerName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("CustomerRefNo") = Trim(txtCustomerRefNo.Text)
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
    End Sub
End Class
