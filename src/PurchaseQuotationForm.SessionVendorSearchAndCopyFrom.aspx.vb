' Code-behind handlers for a purchase quotation page: deleting quotation lines, starting a new
' quotation, keeping header fields in session, searching vendors, and listing open purchase
' requests to copy from. The header fields travel between the form and thirteen session keys:
' InitializeSession blanks them, SaveSession writes them from the controls, GetSession reads them
' back, and the SaveSessionWeb page method lets client script store eleven of them without a
' postback. Picking a vendor fills the vendor fields and calls PopulateDates to recompute the
' delivery date from the vendor's payment terms. Every query is built by string concatenation,
' with user and session text passed through EscapeSqlText first.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click

        Response.Redirect("PurchaseQuotationListForm.aspx")

    End Sub
    ''' <summary>
    ''' CommandArgument must hold at least three semicolon-separated parts in the order line id,
    ''' product code, BOM id, or the array indexing below throws.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim mySQL As String = ""
        Dim conBase As New BasePage() 'call class object
        Dim LnkBtn As LinkButton = TryCast(sender, LinkButton)
        Dim array() As String = LnkBtn.CommandArgument.ToString().Split(New Char() {";"c})
        Dim lineId As String = array(0)
        Dim PCode As String = array(1)
        Dim bomID As String = array(2)

        ' VB's And does not short-circuit, so bomID is compared as a number even when PCode is not
        ' "FG"; it must be numeric text. For an "FG" line with a positive BOM id, every line of
        ' that BOM in this transaction and user is deleted, not just the clicked line.
        If PCode = "FG" And bomID > 0 Then
            mySQL = "Delete From PurchaseQuotationl Where bomID='" & EscapeSqlText(Trim(bomID)) & "'  " & _
                    "     and transno='" & EscapeSqlText(CStr(Session("transNo"))) & "'" & _
                    "      and usercd = '" & EscapeSqlText(CStr(Session("usercd"))) & "' "
            conBase.RunSQL(mySQL, Session("dbName"))

        Else

            mySQL = "Delete From PurchaseQuotationl Where lineID='" & EscapeSqlText(Trim(lineId)) & "' " & _
                    "     and transno='" & EscapeSqlText(CStr(Session("transNo"))) & "'" & _
                    "      and usercd = '" & EscapeSqlText(CStr(Session("usercd"))) & "' "
            conBase.RunSQL(mySQL, Session("dbName"))
        End If
        ' Header edits made before the delete are stored in session so the redirect does not lose
        ' them.
        SaveSession()

        ' Redirecting to the same URL reloads the page as a fresh GET, so a browser refresh does
        ' not repeat the delete postback.
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Backslashes are doubled before quotes are doubled because the queries use MySQL syntax
    ''' (ifnull, date_format, backtick names), where a backslash escapes the next character inside a
    ''' string literal. Example: O'Neil\x becomes O''Neil\\x.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    Private Sub ShowPopupMessage(ByVal [message] As String, ByVal messageHeading As String)

        ' Message and heading are placed as given inside single-quoted script literals. The
        ' "Alert" key means only one such block is registered per request.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & [message] & "', '" & messageHeading & "');", True)

    End Sub

    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddNew.Click

        ' Clearing transNo first means session-keyed line queries, such as those in DeleteRecord,
        ' stop matching the previous transaction.
        Session("transNo") = ""

        InitializeSession()
        PopulateItems()
        ClearFields()

        EnableFields(True)

        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

        txtTransNo.Text = GenerateNewTransNo()

        lblStatus.Text = "New"

        ' A new record shows only Post and Cancel; Print and Close stay hidden until it exists.
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnClose.Visible = False

        btnAddNew.Visible = False
        lnkSearchvendor.Style("display") = "inline"

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)

    End Sub

    ''' <summary>
    ''' Keys are set to empty strings rather than removed, so GetSession's presence check still
    ''' passes and copies blanks into the controls.
    ''' </summary>
    Public Sub InitializeSession()

        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("vendorCode") = ""
        Session("vendorName") = ""
        Session("paymentTerms") = ""
        Session("vendorRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("salesPerson") = ""
        Session("Remarks") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""

    End Sub
    ''' <summary>
    ''' Only DeliveryDate is checked as a marker; the other twelve keys are assumed to be set
    ''' together with it by InitializeSession or SaveSession.
    ''' </summary>
    Public Sub GetSession()

        If IsNothing(Session("DeliveryDate")) = False Then
            txtDeliveryDate.Text = Session("DeliveryDate")
            txtDocumentDate.Text = Session("DocumentDate")
            txtvendorCode.Text = Session("vendorCode")
            txtvendorName.Text = Session("vendorName")
            cboPaymentTerms.SelectedValue = Session("paymentTerms")
            txtvendorRefNo.Text = Session("vendorRefNo")
            txtDiscount.Text = Session("Discount")
            txtFreight.Text = Session("Freight")
            txtTax.Text = Session("Tax")
            txtBuyer.Text = Session("salesPerson")
            txtRemarks.Text = Session("Remarks")
            cboCurrency.SelectedValue = Session("currencyCode")
            txtExchangeRate.Text = Session("exchangeRate")

        End If
    End Sub
    ''' <summary>
    ''' Mirror of GetSession using the same keys; salesPerson and exchangeRate are stored untrimmed.
    ''' </summary>
    Public Sub SaveSession()
        Session("DeliveryDate") = Trim(txtDeliveryDate.Text)
        Session("DocumentDate") = Trim(txtDocumentDate.Text)
        Session("vendorCode") = Trim(txtvendorCode.Text)
        Session("vendorName") = Trim(txtvendorName.Text)
        Session("paymentTerms") = cboPaymentTerms.SelectedValue
        Session("vendorRefNo") = Trim(txtvendorRefNo.Text)
        Session("Discount") = Trim(txtDiscount.Text)
        Session("Freight") = Trim(txtFreight.Text)
        Session("Tax") = Trim(txtTax.Text)
        Session("salesPerson") = txtBuyer.Text
        Session("Remarks") = Trim(txtRemarks.Text)
        Session("currencyCode") = cboCurrency.SelectedValue
        Session("exchangeRate") = txtExchangeRate.Text

    End Sub

    ''' <summary>
    ''' Being Shared, this page method cannot reach the controls, so client script passes the values
    ''' in; EnableSession is needed for HttpContext.Current.Session to be available. currencyCode
    ''' and exchangeRate are not written here.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Shared Function SaveSessionWeb(ByVal DeliveryDate As [String], ByVal DocumentDate As [String], ByVal vendorCode As [String], ByVal vendorName As [String], ByVal paymentTerms As [String], ByVal vendorRefNo As [String], ByVal Discount As [String], _
                                          ByVal Freight As [String], ByVal Tax As [String], ByVal salesPerson As [String], ByVal Remarks As [String]) As String

        HttpContext.Current.Session("DeliveryDate") = Trim(DeliveryDate)
        HttpContext.Current.Session("DocumentDate") = Trim(DocumentDate)
        HttpContext.Current.Session("vendorCode") = Trim(vendorCode)
        HttpContext.Current.Session("vendorName") = Trim(vendorName)
        HttpContext.Current.Session("paymentTerms") = Trim(paymentTerms)
        HttpContext.Current.Session("vendorRefNo") = Trim(vendorRefNo)
        HttpContext.Current.Session("Discount") = Trim(Discount)
        HttpContext.Current.Session("Freight") = Trim(Freight)
        HttpContext.Current.Session("Tax") = Trim(Tax)
        HttpContext.Current.Session("salesPerson") = Trim(salesPerson)
        HttpContext.Current.Session("Remarks") = Trim(Remarks)
        Return "Saved"

    End Function
    Protected Sub btnSearchvendor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchvendor.Click
        Dim lds As New DataTable 'declare a lds
        Dim conBase As New BasePage 'call class object
        Dim mySQL As String = ""  'declare a variable
        ' The search text is matched as a substring of name or code. Backslashes are doubled twice
        ' because MySQL unescapes once when reading the literal and again for LIKE: a\b becomes
        ' a\\\\b in the SQL, then a\\b after parsing, and LIKE matches a literal a\b. Percent and
        ' underscore in the input stay wildcards. Vendors with no currency default to PHP.
        mySQL = "select vendorName as vendorName," & _
                "       code," & _
                "       ifnull(paymentTerms,'') as paymentTerms," & _
                "       ifnull(currencyCode,'PHP') as currencyCode " & _
                "From vendor " & _
                " where vendorName like '%" & EscapeSqlText(Trim(txtSearchvendor.Text).Replace("\", "\\")) & "%' " & _
                "   OR `code` LIKE '%" & EscapeSqlText(Trim(txtSearchvendor.Text).Replace("\", "\\")) & "%'" & _
                " Order by vendorName "
        lds = conBase.GetSQLQuery(mySQL, Session("dbName")) 'execute query
        'load result to gridview
        gvvendorList.DataSource = lds
        gvvendorList.DataBind()
        ' The popup script is registered after binding so the dialog opens already showing the
        ' results.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchvendor();", True)

    End Sub
    Protected Sub OnSelectedvendorIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvvendorList.SelectedIndexChanged
        ' Cells are read by position: 0 code, 1 name, 2 payment terms, 3 currency.
        Dim vendorCodeinList As String = gvvendorList.SelectedRow.Cells(0).Text
        Dim vendorNameinList As String = gvvendorList.SelectedRow.Cells(1).Text
        Dim PaymentTerms As String = HttpUtility.HtmlDecode(gvvendorList.SelectedRow.Cells(2).Text).Trim()
        Dim CurrencyCode As String = gvvendorList.SelectedRow.Cells(3).Text

        ' Bound cell text is HTML-encoded, so code, name and terms are decoded. Currency is used
        ' as the raw cell text.
        txtvendorCode.Text = HttpUtility.HtmlDecode(vendorCodeinList)
        txtvendorName.Text = HttpUtility.HtmlDecode(vendorNameinList)
        cboPaymentTerms.SelectedValue = PaymentTerms
        cboCurrency.SelectedValue = CurrencyCode

        ' The rate is reset to 1 in both branches; it is editable only for a non-PHP currency
        ' while Post is visible, that is, while a quotation is being entered.
        If CurrencyCode <> "PHP" And btnPost.Visible = True Then
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = True
        Else
            txtExchangeRate.Text = "1"
            txtExchangeRate.Enabled = False
        End If

        ' Runs after the terms combo is set so the delivery date follows the newly chosen vendor's
        ' terms.
        PopulateDates(PaymentTerms)

        ' Copy From is enabled only when the selected row's code cell is not blank.
        If Trim(vendorCodeinList) <> "" Then
            btnCopyFrom.Enabled = True
        Else
            btnCopyFrom.Enabled = False
        End If
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchvendor();", True)
    End Sub
    Public Sub PopulateDates(ByVal sPaymentTerms)
        Dim lds As New DataTable 'declare a lds
        Dim conBase As New BasePage 'call class object
        Dim mySQL As String = ""  'declare a variable

        ' Unparseable dates are replaced with today first so the CDate calls below cannot fail on
        ' them.
        If IsDate(txtDeliveryDate.Text) = False Then
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If IsDate(txtTransDate.Text) = False Then
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        If IsDate(txtDocumentDate.Text) = False Then
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        End If

        mySQL = "select DueDateBasedOn," & _
                "       StartMonths," & _
                "       StartDays " & _
                "From paymentterms i " & _
                "where paymentTypeCode = '" & EscapeSqlText(Trim(sPaymentTerms)) & "' "
        lds = conBase.GetSQLQuery(mySQL, Session("dbName")) 'execute query

        ' Only the first matching terms row is used (Exit For). If no row matches, or the base
        ' type is unrecognised, or both offsets are zero or negative, the delivery date is left
        ' unchanged.
        For Each r As Object In lds.Rows()
            Select Case r("DueDateBasedOn")
                Case "Document Date"
                    If CDbl(r("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), CDate(txtDocumentDate.Text)), "MM/dd/yyyy")
                    End If
                    ' StartDays is added onto the month result when both are set. For example,
                    ' 1 month and 15 days gives base date plus 1 month and 15 days.
                    If CDbl(r("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtDocumentDate.Text))), "MM/dd/yyyy")
                    End If
                ' Same rule with the transaction date as base. For example, 0 months and 30 days
                ' gives the transaction date plus 30 days.
                Case "Posting Date"
                    If CDbl(r("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), CDate(txtTransDate.Text)), "MM/dd/yyyy")
                    End If
                    If CDbl(r("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), CDate(txtTransDate.Text))), "MM/dd/yyyy")
                    End If
                ' Uses the current server time as base, ignoring the form's dates.
                Case "System Date"
                    If CDbl(r("StartMonths")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Month, r("StartMonths"), Now), "MM/dd/yyyy")
                    End If
                    If CDbl(r("StartDays")) > 0 Then
                        txtDeliveryDate.Text = Format(DateAdd(DateInterval.Day, r("StartDays"), If(CDbl(r("StartMonths")) > 0, CDate(txtDeliveryDate.Text), Now)), "MM/dd/yyyy")
                    End If
            End Select
            Exit For
        Next

    End Sub
    ''' <summary>
    ''' Search and Copy From run the same lookup with the find box text and then reopen the
    ''' copy-from popup.
    ''' </summary>
    Protected Sub btnSearchTransNo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchTransNo.Click
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub

    Protected Sub btnCopyFrom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCopyFrom.Click
        ' If the find box is empty, the search lists every open request.
        SearchOpenTrans(Trim(txtFindTransNo.Text))
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowCopyFrom();", True)
    End Sub
    Public Sub SearchOpenTrans(ByVal mTransNo As String)

        Dim lds As New DataTable
        Dim conBase As New BasePage
        Dim mySQL As String = ""

        ' The text is matched as a substring of either the requester's user code or the
        ' transaction number. Only requests with status Open are listed, newest first. The left
        ' join keeps requests with no matching user, and these can still match on transNo.
        mySQL = "select h.transNo, " & _
                "       date_format(h.transdate,'%m/%d/%Y') as transdate, " & _
                "       u.usernm as usernm, " & _
                "       h.refNo " & _
                "From PurchaseRequesth h " & _
                "Left Join Users u on h.usercode = u.usercd" & _
                " where (u.usercd like '%" & EscapeSqlText(Replace(mTransNo, "\", "\\")) & "%' " & _
                "   or h.transNo like '%" & EscapeSqlText(Replace(mTransNo, "\", "\\")) & "%') " & _
                "   and h.`status` = 'Open'" & _
                " Order by h.transDate desc, h.transNo desc"

        lds = conBase.GetSQLQuery(mySQL, Session("dbName")) 'execute query

        gvCopyFrom.DataSource = lds
        gvCopyFrom.DataBind()

    End Sub

End Class
