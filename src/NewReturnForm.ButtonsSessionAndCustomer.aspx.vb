Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Partial Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the next return number for the session's branch. It takes the largest value of the
    ''' last six characters of transNo among that branch's returnh rows, adds one and zero-pads it
    ''' to six digits. For example, branch "01" with a highest suffix of 41 gives "RET-01-000042".
    ''' With no rows yet, ifnull yields 0, so the first number is "RET-01-000001".
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim numDocNo As Long = 0
        Dim ven As New BasePage

        ' Casting to unsigned makes max compare numbers rather than text, so "000100" ranks above
        ' "000099". Any prefix before the last six characters is ignored.
        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM returnh where brcode='" & Session("brcode") & "'"

        dt = ven.GetSQLQuery(strSQL, Session("dbName"))

        ' The aggregate returns a single row, so only the first row is read.
        For Each row As Object In dt.Rows
            numDocNo = row("MaxTrans")
            Exit For
        Next

        GenerateNewTransNo = "RET-" & Session("brcode") & "-" & (numDocNo + 1).ToString.PadLeft(6, "0")


    End Function

    ''' <summary>
    ''' Same scheme as GenerateNewTransNo, but the maximum is taken over every returnh row, with no
    ''' branch filter. A highest DraftNo suffix of 9 yields "DRAFT-RET-000010".
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim numDocNo As Long = 0
        Dim ven As New BasePage

        strSQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM returnh"

        dt = ven.GetSQLQuery(strSQL, Session("dbName"))

        For Each row As Object In dt.Rows
            numDocNo = row("MaxTrans")
            Exit For
        Next

        GenerateNewDraftNo = "DRAFT-RET-" & (numDocNo + 1).ToString.PadLeft(6, "0")


    End Function

    ''' <summary>
    ''' Non-draft returns have RemoveUnSavedLine and InitializeSession run before leaving, so header
    ''' values in the session are blanked. A draft keeps its session values. The redirect comes last
    ''' because Response.Redirect ends the request, and nothing placed after it would run.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If

        Response.Redirect("newreturnlistForm.aspx")

    End Sub

    ''' <summary>
    ''' CommandArgument is expected to hold "itemcode;transType;bomID" in that order; fewer than
    ''' three parts would leave s(1) or s(2) out of range. Every delete is limited to the session's
    ''' transNo and user, and the grid is rebound afterwards.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)

        Dim strSQL As String = ""
        Dim ven As New BasePage
        Dim s As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")

        Dim itemcode As String = s(0)
        Dim transType As String = s(1)
        Dim bomID As String = s(2)

        ' bomID is a string, and the comparison with 0 converts it to a number. So an FG line with
        ' bomID "12" removes its whole BOM group, while bomID "0" goes to the single-item branch.
        ' VB's And evaluates both sides.
        If transType = "FG" And bomID > 0 Then
            Dim dt As New DataTable

            ' Collects the item codes of the lines carrying this BOM id, so that each one's serial
            ' records can be removed. The list is read before the lines themselves are deleted
            ' below; deleting the lines first would leave nothing to read.
            strSQL = "Select itemcd From returnl Where bomID = '" & MySqlHelper.EscapeString(Trim(bomID)) & "' "

            dt = ven.GetSQLQuery(strSQL, Session("dbName"))

            For Each row As Object In dt.Rows

                strSQL = "Delete From serialtrans Where itemcode='" & MySqlHelper.EscapeString(Trim(row("itemcd"))) & "'       and fromModule='RETURN'      and transno='" & Session("transNo") & "'" & "      and addedByUser = '" & Session("usercd") & "' "
                ven.RunSQL(strSQL, Session("dbName"))

            Next

            strSQL = "Delete From returnl Where bomID='" & MySqlHelper.EscapeString(Trim(bomID)) & "'       and transno='" & Session("transNo") & "'" & "      and usercd = '" & Session("usercd") & "' "
            ven.RunSQL(strSQL, Session("dbName"))

        Else
            ' Single-item case: the line is removed along with the serial records the same user
            ' added for it under the RETURN module.
            strSQL = "Delete From returnl Where itemcd='" & MySqlHelper.EscapeString(Trim(itemcode)) & "'       and transno='" & Session("transNo") & "'" & "      and usercd = '" & Session("usercd") & "' "
            ven.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete From serialtrans Where itemcode='" & MySqlHelper.EscapeString(Trim(itemcode)) & "'       and fromModule='RETURN'      and transno='" & Session("transNo") & "'" & "      and addedByUser = '" & Session("usercd") & "' "
            ven.RunSQL(strSQL, Session("dbName"))

        End If

        PopulateItems()

    End Sub

    Protected Sub EditRecord(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Emits a call to the client-side AlertMessage function, with the message and heading inside
    ''' single quotes. The fixed key "Alert" means a second call in the same request with the same
    ''' type and key is not registered again.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" + message + "', '" + messageHeading + "');", True)
    End Sub

    ''' <summary>
    ''' Starts a fresh return. It clears transNo first so that PopulateItems and later saves work
    ''' against an empty number. It then resets header session values, sets all three dates to today
    ''' and assigns a new number from GenerateNewTransNo. The buttons are switched to the entry
    ''' state, and EditMode is set in the session.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ClearFields()
        EnableFields(True)

        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")

        txtTransNo.Text = GenerateNewTransNo()


        lblStatus.Text = "New"

        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)

        If Not IsNothing(btn) Then
            btn.Visible = False
        End If

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True

        ' Status was set to "New" just above, so this check disables printing here.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If


        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnEdit.Visible = False


        ' The customer search link is shown for a new return; btnEdit_Click hides it when an
        ' existing return is edited.
        lnkSearchCustomer.Style("display") = "inline"

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)

        Session("EditMode") = "True"

    End Sub

    ''' <summary>
    ''' Puts an already loaded return into edit mode. It keeps its number and customer, unlike
    ''' btnAddNew_Click, which resets both.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click

        Session("EditMode") = "True"
        EnableFields(True)
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True

        ' For a draft, the cancel button is relabelled so that it reads as cancelling the draft
        ' itself.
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

        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)

        If Not IsNothing(btn) Then
            btn.Visible = False
        End If


        btnEdit.Visible = False

        lnkSearchCustomer.Style("display") = "none"

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)

    End Sub

    ''' <summary>
    ''' Blanks the header keys that GetSession reads back. It does not touch transNo or the "txtU_"
    ''' custom-field keys; callers such as btnAddNew_Click clear transNo themselves.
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
        Session("shownBomID") = ""
        Session("shownRowIndex") = ""
        Session("docType") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
        Session("EnableEdit") = ""
        Session("cboWarehouse") = ""
    End Sub

    ''' <summary>
    ''' Copies header values from the session back into the controls. The guard only checks that
    ''' DeliveryDate exists, so after InitializeSession the fields are restored as empty strings.
    ''' Values assigned to SelectedValue must be present among the list's items.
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
            cbosalesPerson.SelectedValue = Session("salesPerson")
            txtRemarks.Text = Session("Remarks")
            cboDocType.SelectedValue = Session("docType")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("cboWarehouse")

            'udf
            Dim dt As New DataTable
            ' Custom fields: "N" text boxes get the session value stored under "txtU_" plus the
            ' alias id, and "V" dropdowns are cleared. The matching controls are looked up in
            ' pnlUDF by that naming pattern, so they must already exist there.
            dt = CustomFields(g_TableName)
            For Each row As Object In dt.Rows
                Select Case row("validationType")
                    Case "N"
                        Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                        txt.Text = Session("txtU_" & row("aliasID"))
                        Exit Select
                    Case "V"
                        Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                        cbo.Text = ""
                        Exit Select
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of GetSession, storing the same header keys so they survive a postback or
    ''' redirect. Text boxes are trimmed, except the exchange rate; dropdown values are stored as
    ''' selected.
    ''' </summary>
    Public Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("CustomerCode") = Trim(txtCustomerCode.Text)
        Session("CustomerName") = Trim(txtCustomerName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("CustomerRefNo") = Trim(txtCustomerRefNo.Text)
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("salesPerson") = cbosalesPerson.SelectedValue
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("cboWarehouse") = cboWarehouse.SelectedValue
    End Sub

    ''' <summary>
    ''' Page method for client script to store header values without a full postback. EnableSession
    ''' is what makes HttpContext.Current.Session available in this shared method. It writes eleven
    ''' of the keys; docType, currency, exchange rate and warehouse keep whatever was stored before.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(DeliveryDate As String,
                                           DocumentDate As String,
                                           CustomerCode As String,
                                           CustomerName As String,
                                           paymentTerms As String,
                                           CustomerRefNo As String,
                                           Discount As String,
                                           Freight As String,
                                           Tax As String,
                                           salesPerson As String,
                                           Remarks As String
                                           ) As String

        HttpContext.Current.Session("DeliveryDate") = Trim(DeliveryDate)
        HttpContext.Current.Session("DocumentDate") = Trim(DocumentDate)
        HttpContext.Current.Session("CustomerCode") = Trim(CustomerCode)
        HttpContext.Current.Session("CustomerName") = Trim(CustomerName)
        HttpContext.Current.Session("paymentTerms") = Trim(paymentTerms)
        HttpContext.Current.Session("CustomerRefNo") = Trim(CustomerRefNo)
        HttpContext.Current.Session("Discount") = Trim(Discount)
        HttpContext.Current.Session("Freight") = Trim(Freight)
        HttpContext.Current.Session("Tax") = Trim(Tax)
        HttpContext.Current.Session("salesPerson") = Trim(salesPerson)
        HttpContext.Current.Session("Remarks") = Trim(Remarks)
        Return "Saved"
    End Function

    ''' <summary>
    ''' Lists customers whose name or code contains the search text, then reopens the search popup.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim ven As New BasePage

        Dim strSQL As String = ""

        ' Missing payment terms become empty and a missing currency defaults to "PHP", so the
        ' selection handler always receives a currency value.
        strSQL = "select customerName as customerName," & _
                "        code," & _
                "        ifnull(paymentTerms,'') as paymentTerms," & _
                "        ifnull(currencyCode,'PHP') as currencyCode" & _
                " From customer " & _
                " where customerName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%'" & _
                " OR `code` LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%'" & _
                " Order by customerName "


        dt = ven.GetSQLQuery(strSQL, Session("dbName"))
        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()


        ' The popup has to be reopened after the postback, otherwise the rebound grid would not be
        ' visible.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)

    End Sub

    ''' <summary>
    ''' Fills the header from the chosen customer row. Cells 0 to 3 are read as code, name, terms
    ''' and currency, so the grid's column order must match. HtmlDecode undoes the encoding the grid
    ''' applies to cell text.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged

        Dim CustomerCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim CustomerName As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim paymentTerms As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(2).Text)
        Dim currencyCode As String = HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(3).Text).Trim()

        txtCustomerCode.Text = CustomerCode
        txtCustomerName.Text = HttpUtility.HtmlDecode(CustomerName)
        cboPaymentTerms.SelectedValue = paymentTerms
        cboCurrency.SelectedValue = currencyCode
        ' A non-PHP currency lets the user type a rate, but only while posting is possible
        ' (btnPost is visible). In every case the rate is reset to 1, so a switch from USD to PHP
        ' leaves the rate at 1 and locked.
        If currencyCode <> "PHP" And btnPost.Visible Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        ' The delivery date is recalculated from the newly selected payment terms.
        PopulateDates(paymentTerms)

        ' Copy-from is only enabled once a customer code is set.
        If Trim(CustomerCode) <> "" Then
            btnCopyFrom.Enabled = True
        Else
            btnCopyFrom.Enabled = False
        End If


        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)

    End Sub

    ''' <summary>
    ''' Derives the delivery date from the payment term. Any date box that does not parse is first
    ''' set to today. The term's base date then has StartMonths added, and StartDays added on top of
    ''' that result. An unknown term returns no rows and leaves the delivery date unchanged; only
    ''' the first row is used.
    ''' </summary>
    Public Sub PopulateDates(ByVal sPaymentTerms)
        Dim dt As New DataTable
        Dim ven As New BasePage

        Dim strSQL As String = ""

        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        strSQL = "select DueDateBasedOn," & _
                "        StartMonths," & _
                "        StartDays" & _
                " From paymentterms i" & _
                " where paymentTypeCode = '" & MySqlHelper.EscapeString(Trim(sPaymentTerms)) & "' "

        dt = ven.GetSQLQuery(strSQL, Session("dbName"))

        For Each row As Object In dt.Rows
            Select Case row("DueDateBasedOn")

                Case "Document Date"
                    ' Example for "Document Date" with document date 03/15/2024, 1 month and 10
                    ' days: the month step gives 04/15/2024 and the day step gives 04/25/2024.
                    ' With 0 months, the days are added to the document date itself. DateAdd
                    ' clamps to month end, so 01/31 plus one month gives the last day of February.
                    If CDbl(row("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, row("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(row("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, row("StartDays"), If(CDbl(row("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If

                ' Same arithmetic as above, but based on the transaction date.
                Case "Posting Date"
                    If CDbl(row("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, row("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(row("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, row("StartDays"), If(CDbl(row("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If

                ' Same arithmetic, based on the current server time.
                Case "System Date"
                    If CDbl(row("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, row("StartMonths"), Now()), "MM/dd/yyyy")
                    End If
                    If CDbl(row("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, row("StartDays"), If(CDbl(row("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now())), "MM/dd/yyyy")
                    End If

            End Select
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Runs the open-transaction search on the find box text and keeps the copy-from popup open
    ''' across the postback.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)

    End Sub

    ''' <summary>
    ''' Opens the copy-from popup by running the same search, using whatever text is already in the
    ''' find box.
    ''' </summary>
    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub


End Class
