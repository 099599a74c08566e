Imports System.Data
Imports MySql.Data.MySqlClient
Imports QCore
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes the largest numeric value in the last six characters of DraftNo across all headers of
    ''' every branch, adds one and pads to six digits. Example: a highest draft of DRAFT-APCM-000041
    ''' yields DRAFT-APCM-000042. With no headers, ifnull gives 0 and the result ends in 000001.
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mValue As Long = 0
        Dim X As New BasePage

        mSQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans " & _
               "FROM apcreditmemoh"
        mTable = X.GetSQLQuery(mSQL, Session("dbName"))

        ' The aggregate returns one row, so only the first is read.
        For Each r As Object In mTable.Rows
            mValue = r("MaxTrans")
            Exit For
        Next
        mValue = mValue + 1

        GenerateNewDraftNo = "DRAFT-APCM-" & mValue.ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Numbers downpayments per branch. Only headers of the current branch with invType
    ''' 'Downpayment' are scanned, so each branch counts from 000001 on its own, in the form
    ''' APDP-&lt;brcode&gt;-000001.
    ''' </summary>
    Public Function GenerateDPTransNo() As String
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mValue As Long = 0
        Dim X As New BasePage

        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
               "FROM apcreditmemoh where brcode='" & Session("brcode") & "' " & _
               "   and invType ='Downpayment' "
        mTable = X.GetSQLQuery(mSQL, Session("dbName"))

        For Each r As Object In mTable.Rows
            mValue = r("MaxTrans")
            Exit For
        Next
        mValue = mValue + 1

        GenerateDPTransNo = "APDP-" & Session("brcode") & "-" & mValue.ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Same scheme as the downpayment number, but it scans outgoingpaymenth for the current branch
    ''' and uses the OutPay prefix.
    ''' </summary>
    Public Function GenerateOutgoingPaymentTransNo() As String
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mValue As Long = 0
        Dim X As New BasePage

        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
               "FROM outgoingpaymenth where brcode='" & Session("brcode") & "' "
        mTable = X.GetSQLQuery(mSQL, Session("dbName"))

        For Each r As Object In mTable.Rows
            mValue = r("MaxTrans")
            Exit For
        Next
        mValue = mValue + 1

        GenerateOutgoingPaymentTransNo = "OutPay-" & Session("brcode") & "-" & mValue.ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Leaving a memo whose status is not Draft drops its unsaved lines and blanks the session
    ''' header values. A Draft keeps both. The list page is shown in either case.
    ''' </summary>
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click

        '--REMOVE unused DraftNo
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If


        Response.Redirect("apcreditMemoListForm.aspx")

    End Sub

    ''' <summary>
    ''' Removes a line chosen in the grid along with its serialtrans rows. The button's
    ''' CommandArgument must hold at least three semicolon-separated parts: line id, non-stock group
    ''' and reserved id. FG lines with a positive reserved id are removed as a group, meaning every
    ''' line sharing that bomID. All other lines are removed by their own id. Line deletes are
    ''' limited to the session's transNo and user.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mSQL As String = ""
        Dim X As New BasePage


        '--- Parse ItemId and NonStockGroup and BOMID---
        Dim lb As LinkButton
        Dim commandArg() As String
        Dim itemid As String
        Dim nonstkgrp As String
        Dim reservedID As String
        Dim getDT As DataTable
        Dim Eachrow As Object

        lb = CType(sender, LinkButton)
        commandArg = lb.CommandArgument.ToString.Split(";")
        itemid = commandArg(0)
        nonstkgrp = commandArg(1)
        reservedID = commandArg(2)


        ' VB's And evaluates both sides, so reservedID is converted to a number on every call, and
        ' the third part must be numeric even for non-FG lines.
        If nonstkgrp = "FG" And reservedID > 0 Then


            '---Delete Serial Line---
            getDT = New DataTable
            ' The grouped lines are read first because their ids are needed as the LID for the
            ' serial deletes, and those ids are gone once the lines are deleted.
            mSQL = "Select itemcd, id From apcreditmemol Where bomID = '" & MySqlHelper.EscapeString(Trim(reservedID)) & "' "
            getDT = X.GetSQLQuery(mSQL, Session("dbName"))
            For Each Eachrow In getDT.Rows
                ' itemcd comes from the database, so its quotes are doubled instead of being
                ' passed through EscapeSqlText.
                mSQL = "Delete From serialtrans " &
                       "Where itemcode='" & Replace(Trim(Eachrow("itemcd")), "'", "''") & "' " &
                       "      and fromModule='APCM' " &
                       "     and LID='" & Eachrow("id") & "'"
                X.RunSQL(mSQL, Session("dbName"))
            Next


            mSQL = "Delete From apcreditmemol " &
                   "Where bomID='" & MySqlHelper.EscapeString(Trim(reservedID)) & "' " &
                   "      and transno='" & Session("transNo") & "'" &
                   "      and usercd = '" & Session("usercd") & "' "
            X.RunSQL(mSQL, Session("dbName"))
        Else

            mSQL = "Delete From apcreditmemol " &
                           "Where ID='" & MySqlHelper.EscapeString(Trim(itemid)) & "' " &
                           "      and transno='" & Session("transNo") & "'" &
                           "      and usercd = '" & Session("usercd") & "' "
            X.RunSQL(mSQL, Session("dbName"))


            'Delete in serialtrans
            mSQL = "Delete From serialtrans " &
                    "Where fromModule='APCM' " &
                    "     and LID='" & MySqlHelper.EscapeString(itemid) & "'"
            X.RunSQL(mSQL, Session("dbName"))

        End If


        ' The header fields are written to the session before the redirect so GetSession can
        ' restore them on the reloaded page.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' The message and heading are placed inside single-quoted JavaScript literals, so callers must
    ''' pass text without single quotes.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Starts a blank memo. It clears the session transaction number and header values, reloads the
    ''' items, sets all three dates to today and assigns a new transaction number. EditMode is set
    ''' so the page stays editable after postbacks.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim btn As Button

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

        ' btnAddNew is reached through ActionPanel.FindControl, so a missing button is skipped
        ' instead of throwing.
        btn = CType(Me.ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True

        ' lblStatus was set to "New" just above, so this always takes the Else branch and printing
        ' is disabled for a new memo.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False

        btnCopyFrom.Enabled = False
        btnCopyFromReturn.Enabled = False
        btnEdit.Visible = False
        lnkSearchVendor.Style("display") = "inline"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)
        Session("EditMode") = "True"
    End Sub

    ''' <summary>
    ''' Puts an existing memo into edit mode with the same button layout as a new one. Printing
    ''' follows the current status, and the vendor search link is hidden, so the vendor cannot be
    ''' changed while editing.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        Dim btn As Button

        Session("EditMode") = "True"

        EnableFields(True)

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True

        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False
        btnCopyFrom.Enabled = False
        btnCopyFromReturn.Enabled = False
        btn = CType(Me.ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If

        btnEdit.Visible = False
        lnkSearchVendor.Style("display") = "none"
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Blanks every header key. Because GetSession restores only when DeliveryDate is a date, this
    ''' also turns restoring off. salesPerson and EnableEdit are cleared here, but SaveSession and
    ''' GetSession never write or read them.
    ''' </summary>
    Public Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("VendorCode") = ""
        Session("VendorName") = ""
        Session("paymentTerms") = ""
        Session("VendorRefNo") = ""
        Session("docType") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("EnableEdit") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
        Session("warehouseCode") = ""
        Session("custrefNo") = ""
    End Sub

    ''' <summary>
    ''' The dropdown values must exist in their lists when this runs. txtVendorRefNo is set twice
    ''' and custrefNo wins, though SaveSession fills both keys from that same textbox.
    ''' </summary>
    Public Sub GetSession()
        If IsDate(Session("DeliveryDate")) Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtVendorCode.Text = Session("VendorCode")
            txtVendorName.Text = Session("VendorName")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtVendorRefNo.Text = Session("VendorRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            cboDocType.SelectedValue = Session("docType")
            txtRemarks.Text = Session("Remarks")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")
            cboWarehouse.SelectedValue = Session("warehouseCode")
            txtVendorRefNo.Text = Session("custrefNo")
        End If
    End Sub

    ''' <summary>
    ''' Mirrors GetSession key for key. Text fields are trimmed, but the exchange rate and custrefNo
    ''' are stored as typed.
    ''' </summary>
    Public Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("VendorCode") = Trim(txtVendorCode.Text)
        Session("VendorName") = Trim(txtVendorName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("VendorRefNo") = Trim(txtVendorRefNo.Text)
        Session("docType") = cboDocType.SelectedValue
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text
        Session("warehouseCode") = cboWarehouse.SelectedValue
        Session("custrefNo") = txtVendorRefNo.Text
    End Sub

    ''' <summary>
    ''' Uses the same backslash doubling as the item search so the typed text matches literally in
    ''' LIKE. Unlike the item search, the result has no row limit.
    ''' </summary>
    Protected Sub btnSearchVendor_Click(sender As Object, e As EventArgs) Handles btnSearchVendor.Click
        Dim mTable As New DataTable
        Dim X As New BasePage
        Dim mSQL As String = ""
        Dim searchText As String = MySqlHelper.EscapeString(Trim(txtSearchVendor.Text).Replace("\", "\\"))

        mSQL = "select vendorName as vendorName, " & _
               "       code, " & _
               "       ifnull(paymentTerms,'') as paymentTerms, " & _
               "       ifnull(currencyCode,'') as currencyCode " & _
               "From vendor " & _
               " where vendorName like '%" & searchText & "%' OR `code` LIKE '%" & searchText & "%' " & _
               "Order by vendorName "

        mTable = X.GetSQLQuery(mSQL, Session("dbName"))

        gvVendorList.DataSource = mTable
        gvVendorList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchVendor();", True)
    End Sub

    Protected Sub OnSelectedVendorIndexChanged(sender As Object, e As EventArgs) Handles gvVendorList.SelectedIndexChanged
        ' Cells are read by position as code, name, payment terms and currency, so the grid's
        ' column order must stay that way. GridView cell text is HTML-encoded and is decoded here.
        Dim VendCode As String = HttpUtility.HtmlDecode(gvVendorList.SelectedRow.Cells(0).Text)
        Dim VendName As String = HttpUtility.HtmlDecode(gvVendorList.SelectedRow.Cells(1).Text)
        Dim PayTerms As String = HttpUtility.HtmlDecode(gvVendorList.SelectedRow.Cells(2).Text).Trim()
        Dim cCode As String = HttpUtility.HtmlDecode(gvVendorList.SelectedRow.Cells(3).Text).Trim()

        txtVendorCode.Text = VendCode
        txtVendorName.Text = HttpUtility.HtmlDecode(VendName)
        cboPaymentTerms.SelectedValue = PayTerms
        cboCurrency.SelectedValue = cCode

        ' The rate is reset to 1 in both branches. It is editable only for a non-PHP currency
        ' while the memo is being edited, which is when btnPost is visible.
        If cCode <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        PopulateDates(PayTerms)
        ' Copying is offered only when a vendor is set and the grid is empty, so copied lines
        ' never mix with lines already entered.
        If Trim(VendCode) <> "" Then
            If gvList.Rows.Count > 0 Then
                btnCopyFrom.Enabled = False
                btnCopyFromReturn.Enabled = False
            Else
                btnCopyFrom.Enabled = True
                btnCopyFromReturn.Enabled = True
            End If
        Else
            btnCopyFrom.Enabled = False
            btnCopyFromReturn.Enabled = False
        End If

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchVendor();", True)
    End Sub

    ''' <summary>
    ''' Defaults any non-date date field to today. It then recomputes txtDeliveryDate from the first
    ''' matching payment-terms row: StartMonths are added first, and StartDays go onto that result,
    ''' or onto the base date when StartMonths is 0. Example: terms based on Document Date with 1
    ''' month and 15 days give the document date plus one month plus 15 days. With no matching row,
    ''' an unknown basis, or both values 0, the field is left as it was.
    ''' </summary>
    Public Sub PopulateDates(sPaymentTerms)
        Dim mTable As New DataTable
        Dim X As New BasePage
        Dim mSQL As String = ""

        If Not IsDate(txtDeliveryDate.Text) Then
            txtDeliveryDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        If Not IsDate(txtTransDate.Text) Then
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
        End If

        mSQL = "select DueDateBasedOn, " &
               "       StartMonths, " &
               "       StartDays " &
               "From paymentterms i " &
               "where paymentTypeCode = '" & Trim(sPaymentTerms) & "' "
        mTable = X.GetSQLQuery(mSQL, Session("dbName"))

        For Each dr As Object In mTable.Rows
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
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, dr("StartMonths"), Now()), "MM/dd/yyyy")
                    End If

                    If dr("StartDays") > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, dr("StartDays"), If(dr("StartMonths") > 0, CDate(txtDeliveryDate.Text), Now())), "MM/dd/yyyy")
                    End If

            End Select
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Both this button and Copy From run the same open-invoice search with the current filter
    ''' text.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(sender As Object, e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFrom_Click(sender As Object, e As EventArgs) Handles btnCopyFrom.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFromReturn_Click(sender As Object, e As EventArgs) Handles btnCopyFromReturn.Click
        SearchOpenReturnTrans(Trim(txtFindTransNoReturn.Text))

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFromReturn();", True)
    End Sub

    ''' <summary>
    ''' Lists open AP invoices of the current vendor whose transaction number contains the typed
    ''' text, newest first. The vendor name is echoed from the textbox as a constant column instead
    ''' of being joined from the vendor table.
    ''' </summary>
    Public Sub SearchOpenTrans(ByVal mTransNo As String)
        Dim mTable As New DataTable
        Dim X As New BasePage
        Dim mSQL As String = ""

        mSQL = "select transNo, " & _
               "       ifnull(vendorRefNo, '') as refno, " & _
               "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
               "       '" & MySqlHelper.EscapeString(txtVendorName.Text) & "' as vendorname " & _
               "From apinvoiceh " & _
               " where vendorcode = '" & MySqlHelper.EscapeString(txtVendorCode.Text) & "' " & _
               "   and `status` = 'Open' " & _
               "   and transNo like '%" & MySqlHelper.EscapeString(Trim(mTransNo).Replace("\", "\\")) & "%' " & _
               "Order by apinvoiceh.transDate desc, transNo desc"
        mTable = X.GetSQLQuery(mSQL, Session("dbName"))

        gvCopyFrom.DataSource = mTable
        gvCopyFrom.DataBind()
    End Sub

    ''' <summary>
    ''' Same search as SearchOpenTrans, but over open goods returns, and it binds gvCopyFromReturn.
    ''' </summary>
    Public Sub SearchOpenReturnTrans(ByVal mTransNo As String)
        Dim mTable As New DataTable
        Dim X As New BasePage
        Dim mSQL As String = ""

        mSQL = "select transNo, " & _
               "       ifnull(vendorRefNo, '') as refno, " & _
               "       date_format(transdate,'%m/%d/%Y') as transdate, " & _
               "       '" & MySqlHelper.EscapeString(txtVendorName.Text) & "' as vendorname " & _
               "From goodsreturnh " & _
               " where vendorcode = '" & MySqlHelper.EscapeString(txtVendorCode.Text) & "' " & _
               "   and `status` = 'Open' " & _
               "   and transNo like '%" & MySqlHelper.EscapeString(Trim(mTransNo).Replace("\", "\\")) & "%' " & _
               "Order by goodsreturnh.transDate desc, transNo desc"

        mTable = X.GetSQLQuery(mSQL, Session("dbName"))

        gvCopyFromReturn.DataSource = mTable
        gvCopyFromReturn.DataBind()
    End Sub
End Class
