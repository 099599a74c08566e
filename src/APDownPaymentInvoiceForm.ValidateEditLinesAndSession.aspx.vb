Imports System.Data
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class APDownPaymentInvoiceForm
    Inherits System.Web.UI.Page

    Public Function ValidateFields() As Boolean
        ' The checks run in a fixed order and stop at the first failure, which shows one popup and
        ' returns False. True is returned only after every field check passes and at least one
        ' line row is found for the current list. An enabled Apply Changes button means list edits
        ' have not been applied yet; btnAddNew_Click turns it on.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        If Not IsNumeric(txtDownPaymentPercent.Text) Then
            ShowPopupMessage("Kindly enter a valid numeric value for DPM %.", "Invalid Entry!")
            Return False
        End If

        ' lblDPM holds the percentage that was last applied. A non-numeric label is reset to "0"
        ' so the CDbl below cannot throw. For example, an entry of "10" with a blank label becomes
        ' 10 against 0, so the user is asked to apply first.
        If IsNumeric(lblDPM.Text) = False Then
            lblDPM.Text = "0"
        End If

        ' Posting is allowed only when the typed percentage equals the applied one.
        ' txtDownPaymentPercent was already confirmed numeric above.
        If Not CDbl(txtDownPaymentPercent.Text) = CDbl(lblDPM.Text) Then
            ShowPopupMessage("Kindly click the Apply beside DPM %. before posting.", "DPM % not Applied!")
            Return False
        End If

        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        ' IsDate ran first, so CDate cannot throw here. DateDiff counts the days from the
        ' transaction date to today, so a negative result means a future date. Tomorrow gives -1
        ' and is rejected, while today gives 0 and passes.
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

        ' This is the same future-date rule as above, applied to the document date. The delivery
        ' date is only checked for validity, so it may be in the future.
        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        ' A vendor needs both a non-blank code and a non-blank name. Either one missing gives the
        ' same message.
        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No Vendor Selected")
            Return False
        End If

        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No vendor Selected")
            Return False
        End If

        Dim ds As New DataTable
        Dim Sql As String = ""
        Dim bp As New BasePage
        ' A blank transNo means the lines are an unsaved draft. Draft lines are stored with an
        ' empty transno and found by branch and user. A saved transaction finds its lines by
        ' transNo alone.
        If Session("transNo") = "" Then
            Sql = "select p.serNo," &
                  "        p.itemcd," &
                  "        p.itemnm," &
                  "        p.qty," &
                  "        i.manageItemBy" &
                  " From apdownpaymentinvoicel  p" &
                  " Left Join Item I on p.itemcd = I.itmcode" &
                  " where transno=''" &
                  "        and brcode='" & Session("brcode") & "'" &
                  "       and usercd='" & Session("usercd") & "'"
        Else
            Sql = "select p.serNo," &
                  "        p.itemcd," &
                  "        p.itemnm," &
                  "        p.qty," &
                  "        i.manageItemBy" &
                  " From apdownpaymentinvoicel  p" &
                  " Left Join Item I on p.itemcd = I.itmcode" &
                  " where transno='" & Session("transNo") & "' "

        End If


        ds = bp.GetSQLQuery(Sql, Session("dbName"))
        ' No rows here means the list has no items, so posting is refused.
        If ds.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Looks up one code in osri, left-joined to item, and fills the line-entry fields. Quantity
    ''' defaults to 1 even when nothing is found. In that case the description and UoM are cleared.
    ''' </summary>
    Public Sub GetItem(ByVal mItemCode As String)

        Dim ds As New DataTable
        Dim Sql As String = ""
        Dim bp As New BasePage

        Sql = "SELECT  o.itemcode," &
        "         i.itmnme," &
        "         i.onhold," &
        "         i.salesUom," &
        "         o.`status`," &
        "         i.invntitem," &
        "         i.itmsgrpcod," &
        "         i.itmsgrpnam," &
        "         i.firmname" &
        " FROM osri o " &
        "Left Join item i on i.itmcode=o.itemcode" &
        " where o.itemcode='" & Replace(Trim(mItemCode), "'", "''") & "' "
        ds = bp.GetSQLQuery(Sql, Session("dbName"))
        If ds.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
            txtUoM.Text = ""
        Else
            ' Only the first matching row is used. Exit For stops after it and puts the cursor in
            ' the quantity box.
            For Each DtRow As Object In ds.Rows
                txtQty.Text = 1
                txtDescription.Text = DtRow("itmnme")
                txtUoM.Text = DtRow("salesUom")
                txtQty.Focus()
                Exit For
            Next

        End If

    End Sub

    ''' <summary>
    ''' Runs the same query as GetItem, matching the given serial against osri.itemcode. It fills
    ''' the same fields but does not move focus.
    ''' </summary>
    Public Sub GetItemBySerial(ByVal serialNo As String)
        Dim dsItm As New DataTable
        Dim SqlItm As String = ""
        Dim bpItm As New BasePage

        SqlItm = "SELECT  o.itemcode," &
        "         i.itmnme," &
        "         i.onhold," &
        "         i.salesUom," &
        "         o.`status`," &
        "         i.invntitem," &
        "         i.itmsgrpcod," &
        "         i.itmsgrpnam," &
        "         i.firmname" &
        " FROM osri o " &
        "Left Join item i on i.itmcode=o.itemcode" &
        " where o.itemcode='" & Replace(Trim(serialNo), "'", "''") & "' "
        dsItm = bpItm.GetSQLQuery(SqlItm, Session("dbName"))
        If dsItm.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
            txtUoM.Text = ""
        Else
            For Each DtRow As Object In dsItm.Rows
                txtQty.Text = 1
                txtDescription.Text = DtRow("itmnme")
                txtUoM.Text = DtRow("salesUom")
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the last six characters of every header transNo in the branch as an unsigned number
    ''' and takes the highest. The result is that number plus one, padded to six digits. For
    ''' example, a highest value of APDP-BR1-000041 gives 41, and the method returns
    ''' APDP-BR1-000042. With no headers, ifnull gives 0, so the result ends in 000001. The number
    ''' is only computed here; nothing in this method stores or reserves it.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim ds As New DataTable
        Dim Sql As String = ""
        Dim bp As New BasePage
        Dim maxTrans As Long = 0
        Sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" &
              " FROM apdownpaymentinvoiceh" &
              " where brcode='" & Session("brcode") & "' "

        ds = bp.GetSQLQuery(Sql, Session("dbName"))
        For Each DtRow As Object In ds.Rows
            ' Only the single aggregate row is read. Exit For leaves the loop after it.
            maxTrans = DtRow("MaxTrans")
            Exit For

        Next

        Return "APDP-" & Session("brcode") & "-" & ((maxTrans) + 1).ToString.PadLeft(6, "0"c)

    End Function
    ''' <summary>
    ''' Works like GenerateNewTransNo but counts only headers whose invType is 'Downpayment'. It
    ''' uses the same APDP- prefix.
    ''' </summary>
    Public Function GenerateDPTransNo() As String
        Dim ds As New DataTable
        Dim Sql As String = ""
        Dim bp As New BasePage
        Dim maxTrans As Long = 0
        Sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" &
              " FROM apdownpaymentinvoiceh" &
              " where brcode='" & Session("brcode") & "' " &
              "   and invType ='Downpayment' "

        ds = bp.GetSQLQuery(Sql, Session("dbName"))
        For Each DtRow As Object In ds.Rows
            maxTrans = DtRow("MaxTrans")
            Exit For

        Next

        Return "APDP-" & Session("brcode") & "-" & ((maxTrans) + 1).ToString.PadLeft(6, "0"c)

    End Function

    ''' <summary>
    ''' Uses the same numbering scheme against outgoingpaymenth with an OutPay- prefix. For example,
    ''' a highest value of 7 yields OutPay-BR1-000008.
    ''' </summary>
    Public Function GenerateOutgoingPaymentTransNo() As String
        Dim ds As New DataTable
        Dim Sql As String = ""
        Dim bp As New BasePage
        Dim maxTrans As Long = 0
        Sql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans" &
              " FROM outgoingpaymenth" &
              " where brcode='" & Session("brcode") & "' "
        ds = bp.GetSQLQuery(Sql, Session("dbName"))
        For Each DtRow As Object In ds.Rows
            maxTrans = DtRow("MaxTrans")
            Exit For

        Next

        Return "OutPay-" & Session("brcode") & "-" & ((maxTrans) + 1).ToString.PadLeft(6, "0"c)

    End Function

    ''' <summary>
    ''' Adds or updates a line: it first looks for a line with the same item code in the current
    ''' list. The list is either the draft for this branch and user (blank transNo) or the saved
    ''' transaction. No match inserts a new line; a match overwrites only its price and quantity.
    ''' This keeps one line per item code in a list. CDbl throws if the price or quantity is not
    ''' numeric.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        Dim Sql As String = ""
        Dim bp As New BasePage
        Dim ds As New DataTable
        If Trim(Session("transNo")) = "" Then
            Sql = "Select * from apdownpaymentinvoicel" &
                  " where transno=''" &
                  "        and brcode='" & Session("brcode") & "' " &
                  "       and usercd='" & Session("usercd") & "' " &
                  "       and itemcd='" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "' "
        Else
            Sql = "Select * from apdownpaymentinvoicel" &
                  " where transno='" & Trim(Session("transNo")) & "'" &
                  "       and itemcd='" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "' "
        End If
        ds = bp.GetSQLQuery(Sql, Session("dbName"))
        If ds.Rows.Count = 0 Then
            ' The item code is written into both serno and itemcd. openqty starts equal to qty,
            ' lnstatus is blank and dtAdded is the server time.
            Sql = "Insert Into apdownpaymentinvoicel ( " &
                "transno, " &
                " brcode, " &
                " usercd, " &
                " serno, " &
                " itemcd, " &
                " itemnm, " &
                " uomcode, " &
                " unitprice, " &
                " qty, " &
                " openqty, " &
                " lnstatus, " &
                " wrhse, " &
                " dtAdded " &
                " ) Values ( " &
                " '', " &
                " '" & Session("brcode") & "', " &
                " '" & Session("usercd") & "', " &
                " '" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "', " &
                " '" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "', " &
                " '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "', " &
                " '" & MySqlHelper.EscapeString(Trim(txtUoM.Text)) & "', " &
                " '" & CDbl(txtPrice.Text) & "', " &
                " '" & CDbl(txtQty.Text) & "', " &
                " '" & CDbl(txtQty.Text) & "', " &
                " '', " &
                " '" & Session("fgWarehouseCode") & "', " &
                " now() " &
                " ) "
            bp.RunSQL(Sql, Session("dbName"))
        Else
            If Trim(Session("transNo")) = "" Then
                ' A draft line is matched by empty transno, item code and user.
                Sql = "Update apdownpaymentinvoicel" &
                      " Set " &
                      "   unitprice = '" & CDbl(txtPrice.Text) & "', " &
                      "   qty = '" & CDbl(txtQty.Text) & "' " &
                      " Where transno = ''" &
                      "        and itemcd = '" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "'" &
                      "        and usercd = '" & Session("usercd") & "' "
            Else
                Sql = "Update apdownpaymentinvoicel" &
                     " Set " &
                     "   unitprice = '" & CDbl(txtPrice.Text) & "', " &
                     "   qty = '" & CDbl(txtQty.Text) & "' " &
                     " Where transno = '" & Trim(Session("transNo")) & "' " &
                     "       and itemcd = '" & MySqlHelper.EscapeString(Trim(txtItemCode.Text)) & "' "
            End If


            bp.RunSQL(Sql, Session("dbName"))
        End If

        ' Fields are cleared and session values saved before redirecting. The redirect reloads the
        ' page with a fresh GET, so a browser refresh does not resubmit the save.
        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Leaving a document whose status is not Draft removes its unsaved lines and blanks the header
    ''' session values first. A Draft keeps both.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        'Return to AP DP List screen
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If

        Response.Redirect("APDownpaymentInvoiceListForm.aspx")
    End Sub

    ''' <summary>
    ''' The CommandArgument holds "itemcode;itemType;bomID". An FG line with a bomID above zero
    ''' deletes every line sharing that bomID in this list. Any other line is deleted by item code.
    ''' For example, "A1;FG;12" removes all lines with bomID 12, while "A1;RM;0" removes the A1
    ''' line. VB's And evaluates both sides, so bomID must be numeric for every line, not just FG
    ''' ones.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)

        Dim Sql As String = ""
        Dim bp As New BasePage
        Dim arg() As String

        arg = TryCast(sender, LinkButton).CommandArgument.ToString().Split(New Char() {";"c})

        Dim LineID As String
        Dim itemType As String
        Dim bomID As String

        LineID = arg(0)
        itemType = arg(1)
        bomID = arg(2)
        If itemType = "FG" And CDbl(bomID) > 0 Then
            Sql = "Delete From apdownpaymentinvoicel" &
                  " Where bomID='" & MySqlHelper.EscapeString(Trim(bomID)) & "' " &
                  "      and transno='" & Session("transNo") & "'" &
                  "      and usercd = '" & Session("usercd") & "' "
            bp.RunSQL(Sql, Session("dbName"))
        Else
            Sql = "Delete From apdownpaymentinvoicel" &
                  " Where itemcd='" & MySqlHelper.EscapeString(Trim(LineID)) & "' " &
                  "      and transno='" & Session("transNo") & "'" &
                  "      and usercd = '" & Session("usercd") & "' "
            bp.RunSQL(Sql, Session("dbName"))
        End If

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' The CommandArgument is split on ";". The first piece is the item code, and the last three
    ''' are quantity, price and UoM. Everything in between is joined back with ";" so a description
    ''' containing semicolons survives. For example, "A1;Bolt;M8;5;12.5;PCS" has 6 pieces and gives
    ''' description "Bolt;M8", quantity 5.000000, price 12.50 and UoM PCS.
    ''' </summary>
    Protected Sub EditRecord(sender As Object, e As EventArgs)
        Dim Sql As String = ""
        Dim bp As New BasePage
        Dim arg As String()

        arg = TryCast(sender, LinkButton).CommandArgument.ToString().Split(New Char() {";"c})

        txtItemCode.Text = arg(0)
        txtDescription.Text = String.Join(";", arg, 1, arg.Length - 4)
        txtQty.Text = (FormatNumber(CDbl(arg(arg.Length - 3)), 6))
        txtPrice.Text = (FormatNumber(CDbl(arg(arg.Length - 2)), 2))
        txtUoM.Text = arg(arg.Length - 1)

        ' Opens the edit popup on the client after the fields are filled. btnSaveEdit_Click later
        ' saves what the user changes there.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "ShowEditPop", "ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' Registers a client call to AlertMessage with the text placed inside single quotes. ASP.NET
    ''' registers a script block only once per type and key. So only the first "Alert" block in a
    ''' request takes effect, which suits ValidateFields returning at its first failure.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)

    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' A blank transNo switches line queries to the draft keyed by branch and user.
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
        ' The number shown is computed from existing headers and is not saved here.
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = False


        ' Status was set to "New" just above, so this takes the Else branch and printing starts
        ' disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False
        btnAddNew.Visible = False

        lnkSearchCustomer.Style("display") = "inline"
        ' Enabling Apply Changes makes ValidateFields refuse to post until the list is applied.
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)


    End Sub

    ''' <summary>
    ''' Blanks the header values kept in session. DeliveryDate becomes "" rather than Nothing, so a
    ''' later GetSession still runs and copies the empty values into the fields.
    ''' </summary>
    Public Sub InitializeSession()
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
    End Sub

    ''' <summary>
    ''' Copies the header values from session back into the controls. It runs only once the
    ''' DeliveryDate key exists, using it as a sign that the others were set. salesPerson and
    ''' EnableEdit are cleared by InitializeSession but are not restored here.
    ''' </summary>
    Public Sub GetSession()
        If Not IsNothing(Session("DeliveryDate")) Then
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
        End If


    End Sub
End Class
