' Runs a vendor maintenance page that adds, views, edits, soft-deletes and reconciles one vendor
' record in a MySQL table. The vendor code kept in Session("code") picks the mode: empty means a
' new record, otherwise the record is loaded read-only. Page_Load fills the lookup drop-downs
' before LoadData, because ViewData selects stored values inside those lists. Every SQL statement
' is built as text, with each value inside single quotes after passing through EscapeSqlText. It
' is then run through BasePage against the database named in Session("dbName").
Imports System.Data
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Imports VB = Microsoft.VisualBasic

Partial Public Class VendorForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Picks the popup style for ShowPopupMessage. Only ValidatePopUp changes its behaviour; every
    ''' other value uses the same OK button.
    ''' </summary>
    Public Enum PopupMessageType
        [Error] = 0
        Message = 1
        Warning = 2
        Success = 3
        ValidatePopUp = 4
    End Enum

#Region "Page Events"

    ''' <summary>
    ''' Runs in Init, before Page_Load, so the login check and redirect happen before any lookup
    ''' query is sent.
    ''' </summary>
    Private Sub VendorForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Vendor Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The lists and fields are filled only on the first request. On postbacks, view state
        ' keeps the items and the values the user has typed.
        If Not (IsPostBack) Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateTaxGroup()
            PopulatePriceList()
            LoadData()
        End If
    End Sub
#End Region

#Region "Page Buttons/Methods"
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("VendorListForm.aspx")
    End Sub

    Public Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect ends the current response, so the label setup below runs only for a
        ' signed-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' One Label variable is reused to fill each of the master page's four labels from session
        ' values and the page title.
        Dim lblSession As Label = New Label
        lblSession = CType(Page.Master.FindControl("lblName"), Label)
        lblSession.Text = CStr(Session("usernm"))

        lblSession = CType(Page.Master.FindControl("lblBranch"), Label)
        lblSession.Text = CStr(Session("brnme"))

        lblSession = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblSession.Text = CStr(Session("departmentName"))

        lblSession = CType(Page.Master.FindControl("lblModule"), Label)
        lblSession.Text = mTitle
    End Sub

    ''' <summary>
    ''' Chooses between add mode and view mode. A missing Session("code") compares equal to "" in
    ''' VB, so a first visit with no code also opens in add mode.
    ''' </summary>
    Public Sub LoadData()
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            ' In view mode, txtCode is filled before ViewData is called, because ViewData looks up
            ' the vendor by the text in txtCode.
            EnableFields(False)
            txtCode.Text = CStr(Session("code"))
            txtCode.Enabled = False
            ViewData()
            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Fills the payment terms list with active codes. The placeholder at index 0 is the item that
    ''' ValidateFields rejects.
    ''' </summary>
    Public Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strTmp As String = ""
        Dim drw As Object

        strTmp = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = basePage.GetSQLQuery(strTmp, CStr(Session("dbName")))
        cboPaymentTerms.Items.Clear()
        cboPaymentTerms.Items.Add(New ListItem("Select Payment Terms", ""))
        For Each drw In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(CStr(drw("paymentTypeCode")), CStr(drw("paymentTypeCode"))))
        Next
    End Sub

    ''' <summary>
    ''' Loads the default currency first, then the active currency list, and then preselects the
    ''' default.
    ''' </summary>
    Public Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strTmp As String = ""
        Dim drw As Object
        Dim currencyCode As String = ""

        ' Only the first settings row is read (Exit For below). If the table has no rows,
        ' currencyCode stays "", which matches the placeholder's value and so leaves "Select
        ' Currency" selected.
        strTmp = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = basePage.GetSQLQuery(strTmp, CStr(Session("dbName")))
        For Each drw In dt.Rows
            currencyCode = CStr(drw("currencyCode"))
            Exit For
        Next

        strTmp = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = basePage.GetSQLQuery(strTmp, CStr(Session("dbName")))
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each drw In dt.Rows
            cboCurrency.Items.Add(New ListItem(CStr(drw("currencyCode")), CStr(drw("currencyCode"))))
        Next

        ' Selects the default only after the list is rebuilt. Setting it before Items.Clear would
        ' lose the selection.
        cboCurrency.SelectedValue = currencyCode
    End Sub

    Public Sub PopulateTaxGroup()
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strTmp As String = ""
        Dim drw As Object

        ' Only active tax groups with category 'I' are offered. The placeholder value "" is also
        ' what ViewData selects when ECVatGroup is null.
        strTmp = "select code from TaxGroup where isactive=1 and category='I' Order by code "
        dt = basePage.GetSQLQuery(strTmp, CStr(Session("dbName")))
        cboTaxGroupCode.Items.Clear()
        cboTaxGroupCode.Items.Add(New ListItem("Select Tax Code", ""))
        For Each drw In dt.Rows
            cboTaxGroupCode.Items.Add(New ListItem(CStr(drw("code")), CStr(drw("code"))))
        Next

    End Sub

    Public Sub PopulatePriceList()
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strTmp As String = ""
        Dim drw As Object

        strTmp = "select id, listname from pricelist where isactive=1 Order by listname "
        dt = basePage.GetSQLQuery(strTmp, CStr(Session("dbName")))
        cboPriceList.Items.Clear()
        ' The placeholder's value is "0" to match ifnull(listnum,'0') in ViewData. A vendor with
        ' no price list therefore shows "Select Pricelist" instead of an unmatched value.
        cboPriceList.Items.Add(New ListItem("Select Pricelist", "0"))
        For Each drw In dt.Rows
            cboPriceList.Items.Add(New ListItem(CStr(drw("listname")), CStr(drw("id"))))
        Next

    End Sub

    ''' <summary>
    ''' Reads the vendor whose code is in txtCode into the form. ifnull defaults keep CStr and CDbl
    ''' from meeting DBNull; a null creditLimit, for example, becomes '0' and is shown through
    ''' FormatPrice.
    ''' </summary>
    Public Sub ViewData()
        Dim basePage As New BasePage
        Dim dt As New DataTable
        Dim strTmp As String = ""

        ' The code is escaped and placed in single quotes. Every other query on this page that
        ' takes user or session values follows the same pattern.
        strTmp = "select code, " &
                    "       VendorName, " &
                    "       ifnull(lastname,'') as lastname, " &
                    "       ifnull(firstname,'') as firstname, " &
                    "       ifnull(middlename,'') as middlename, " &
                    "       ifnull(address,'') as address, " &
                    "       ifnull(mobileNo,'') as mobileNo, " &
                    "       ifnull(creditLimit,'0') as creditLimit, " &
                    "       ifnull(commitmentLimit,'0') as commitmentLimit, " &
                    "       ifnull(accountBalance,'0') as accountBalance, " &
                    "       ifnull(deliveries,'0') as deliveries, " &
                    "       ifnull(orders,'0') as orders, " &
                    "       ifnull(opportunities,'0') as opportunities, " &
                    "       ifnull(listnum,'0') as listnum, " &
                    "       ifnull(fathercard,'') as fathercard, " &
                    "       ifnull(VatStatus,'') as VatStatus, " &
                    "       ifnull(ECVatGroup,'') as ECVatGroup, " &
                    "       ifnull(WTLiable,'') as WTLiable, " &
                    "       ifnull(paymentTerms,'') as paymentTerms, " &
                    "       ifnull(email,'') as email, " &
                    "       ifnull(tinNo,'') as tinNo, " &
                    "       ifnull(currencyCode,'PHP') as currencyCode From Vendor Where Code='" & EscapeSqlText(Trim(txtCode.Text)) & "' "
        dt = basePage.GetSQLQuery(strTmp, CStr(Session("dbName")))
        ' Only the first matching row is used. If no row matches, the controls keep whatever they
        ' held before.
        For Each drw As Object In dt.Rows
            txtName.Text = CStr(drw("VendorName"))
            txtLastName.Text = CStr(drw("lastname"))
            txtFirstName.Text = CStr(drw("firstname"))
            txtMiddleName.Text = CStr(drw("middlename"))
            txtAddress.Text = CStr(drw("address"))
            txtMobileNo.Text = CStr(drw("mobileNo"))
            txtEmail.Text = CStr(drw("email"))
            txtTinNo.Text = CStr(drw("tinNo"))
            ' These SelectedValue assignments need the lists already filled, which is why
            ' Page_Load populates them before LoadData.
            cboPaymentTerms.SelectedValue = CStr(drw("paymentTerms"))
            cboCurrency.SelectedValue = CStr(drw("currencyCode"))
            txtCreditLimit.Text = FormatModule.FormatPrice(CDbl(drw("creditLimit")))
            txtCommitment.Text = FormatModule.FormatPrice(CDbl(drw("commitmentLimit")))
            txtBalance.Text = FormatModule.FormatPrice(CDbl(drw("accountBalance")))
            txtDeliveries.Text = FormatModule.FormatPrice(CDbl(drw("deliveries")))
            txtOrders.Text = FormatModule.FormatPrice(CDbl(drw("orders")))
            txtOpportunities.Text = FormatModule.FormatPrice(CDbl(drw("opportunities")))
            cboPriceList.SelectedValue = CStr(drw("listnum"))
            txtConsolidatingBP.Text = CStr(drw("fathercard"))
            cboTaxStatus.SelectedValue = CStr(drw("VatStatus"))
            cboTaxGroupCode.SelectedValue = CStr(drw("ECVatGroup"))

            ' WTLiable is stored as the text "1" or "0" by btnSave_Click. Any other value,
            ' including the '' default, leaves the box unchecked.
            If Trim(CStr(drw("WTLiable"))) = "1" Then
                chkSubjectToWithHoldingTax.Checked = True
            Else
                chkSubjectToWithHoldingTax.Checked = False
            End If
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets every text box to empty and every list to its placeholder at index 0, ready for a new
    ''' record.
    ''' </summary>
    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtLastName.Text = ""
        txtFirstName.Text = ""
        txtMiddleName.Text = ""
        txtAddress.Text = ""
        txtMobileNo.Text = ""
        txtEmail.Text = ""
        txtTinNo.Text = ""
        cboPaymentTerms.SelectedIndex = 0
        cboCurrency.SelectedIndex = 0
        txtCreditLimit.Text = ""
        txtCommitment.Text = ""
        txtBalance.Text = ""
        txtDeliveries.Text = ""
        txtOrders.Text = ""
        txtOpportunities.Text = ""
        cboPriceList.SelectedIndex = 0
        txtConsolidatingBP.Text = ""
        cboTaxStatus.SelectedIndex = 0
        cboTaxGroupCode.SelectedIndex = 0
        chkSubjectToWithHoldingTax.Checked = False
    End Sub

    ''' <summary>
    ''' Switches the form between editable and read-only. Some controls deliberately ignore the
    ''' flag.
    ''' </summary>
    Public Sub EnableFields(mEnable As Boolean)
        ' For one specific database name, the reconciliation button is hidden whatever the mode.
        If Session("dbname") = "dorretix" Then
            btnRecon.Visible = False
        End If
        btnGenerate.Enabled = mEnable
        txtName.Enabled = mEnable
        txtLastName.Enabled = mEnable
        txtFirstName.Enabled = mEnable
        txtMiddleName.Enabled = mEnable
        txtAddress.Enabled = mEnable
        txtMobileNo.Enabled = mEnable
        txtEmail.Enabled = mEnable
        cboPaymentTerms.Enabled = mEnable
        txtTinNo.Enabled = mEnable
        cboCurrency.Enabled = mEnable
        ' Reconciliation works the other way round from the edit fields. It is enabled only while
        ' the form is read-only, so it acts on a saved vendor.
        btnRecon.Enabled = Not mEnable
        txtCreditLimit.Enabled = mEnable
        txtCommitment.Enabled = mEnable
        ' Balance, deliveries, orders and opportunities are shown from the database only. They
        ' stay disabled in every mode, and neither SQL statement in btnSave_Click writes them.
        txtBalance.Enabled = False
        txtDeliveries.Enabled = False
        txtOrders.Enabled = False
        txtOpportunities.Enabled = False
        cboPriceList.Enabled = mEnable
        txtConsolidatingBP.Enabled = mEnable
        cboTaxStatus.Enabled = mEnable
        cboTaxGroupCode.Enabled = mEnable
        chkSubjectToWithHoldingTax.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Opens an existing vendor for editing. The code and its generator stay locked, so the
    ''' UPDATE's WHERE clause still targets the loaded record.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnGenerate.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    ''' <summary>
    ''' Saves only after ValidateFields passes. Session("code") decides between INSERT (new record)
    ''' and UPDATE (existing record).
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If (ValidateFields()) Then
            Dim mySQL As String = ""
            Dim basePage As New BasePage

            If Session("code") = "" Then
                ' The new row is marked active with isActive '1', and the database clock stamps it
                ' with the adding user.
                mySQL = "Insert Into Vendor (" &
                                        " code, " &
                                        " Vendorname, " &
                                        " lastname, " &
                                        " firstname, " &
                                        " middlename, " &
                                        " address, " &
                                        " mobileNo, " &
                                        " email, " &
                                        " paymentTerms, " &
                                        " creditLimit, " &
                                        " commitmentLimit, " &
                                        " listnum, " &
                                        " fathercard, " &
                                        " VatStatus, " &
                                        " ECVatGroup, " &
                                        " WTLiable, " &
                                        " currencyCode, " &
                                        " tinNo, " &
                                        " isActive, " &
                                        " dtAdded, " &
                                        " addedByUser " &
                                        " ) Values ( " &
                                        " '" & EscapeSqlText(Trim(txtCode.Text)) & "', " &
                                        " '" & EscapeSqlText(Trim(txtName.Text)) & "', " &
                                        " '" & EscapeSqlText(Trim(txtLastName.Text)) & "', " &
                                        " '" & EscapeSqlText(Trim(txtFirstName.Text)) & "', " &
                                        " '" & EscapeSqlText(Trim(txtMiddleName.Text)) & "', " &
                                        " '" & EscapeSqlText(Trim(txtAddress.Text)) & "', " &
                                        " '" & EscapeSqlText(Trim(txtMobileNo.Text)) & "', " &
                                        " '" & EscapeSqlText(Trim(txtEmail.Text)) & "', " &
                                        " '" & EscapeSqlText(cboPaymentTerms.SelectedValue) & "', " &
                                        " '" & CDbl(txtCreditLimit.Text) & "', " &
                                        " '" & CDbl(txtCommitment.Text) & "', " &
                                        " '" & EscapeSqlText(cboPriceList.SelectedValue) & "', " &
                                        " '" & EscapeSqlText(Trim(txtConsolidatingBP.Text)) & "', " &
                                        " '" & EscapeSqlText(cboTaxStatus.SelectedValue) & "', " &
                                        " '" & EscapeSqlText(cboTaxGroupCode.SelectedValue) & "', " &
                                        " '" & IIf(chkSubjectToWithHoldingTax.Checked = True, "1", "0") & "', " &
                                        " '" & EscapeSqlText(cboCurrency.SelectedValue) & "', " &
                                        " '" & EscapeSqlText(Trim(txtTinNo.Text)) & "', " &
                                        " '1', " &
                                        " now(), " &
                                        " '" & EscapeSqlText(CStr(Session("usercd"))) & "'" &
                                        " ) "
            Else
                ' Updates every editable field except the code, which only identifies the row, and
                ' records who modified it and when.
                mySQL = "Update Vendor set " &
                        "   Vendorname= '" & EscapeSqlText(Trim(txtName.Text)) & "', " &
                        "   lastname = '" & EscapeSqlText(Trim(txtLastName.Text)) & "', " &
                        "   firstname = '" & EscapeSqlText(Trim(txtFirstName.Text)) & "', " &
                        "   middlename = '" & EscapeSqlText(Trim(txtMiddleName.Text)) & "', " &
                        "   address = '" & EscapeSqlText(Trim(txtAddress.Text)) & "', " &
                        "   mobileNo = '" & EscapeSqlText(Trim(txtMobileNo.Text)) & "', " &
                        "   email = '" & EscapeSqlText(Trim(txtEmail.Text)) & "', " &
                        "   tinNo = '" & EscapeSqlText(Trim(txtTinNo.Text)) & "', " &
                        "   paymentTerms = '" & EscapeSqlText(cboPaymentTerms.SelectedValue) & "', " &
                        "   creditLimit = '" & CDbl(txtCreditLimit.Text) & "', " &
                        "   commitmentLimit = '" & CDbl(txtCommitment.Text) & "', " &
                        "   listnum = '" & EscapeSqlText(cboPriceList.SelectedValue) & "', " &
                        "   fathercard = '" & EscapeSqlText(Trim(txtConsolidatingBP.Text)) & "', " &
                        "   VatStatus = '" & EscapeSqlText(cboTaxStatus.SelectedValue) & "', " &
                        "   ECVatGroup = '" & EscapeSqlText(cboTaxGroupCode.SelectedValue) & "', " &
                        "   WTLiable = '" & IIf(chkSubjectToWithHoldingTax.Checked = True, "1", "0") & "', " &
                        "   currencyCode = '" & EscapeSqlText(cboCurrency.SelectedValue) & "', " &
                        "   dtlastModified = now(), " &
                        "   lastModifiedByUser = '" & EscapeSqlText(CStr(Session("usercd"))) & "' " &
                        "Where code= '" & EscapeSqlText(Trim(txtCode.Text)) & "'"
            End If

            ' On success, the form is locked again. Session("code") is set so the next save
            ' becomes an UPDATE, and ViewData reloads the stored values in their formatted form.
            Try
                basePage.RunSQL(mySQL, CStr(Session("dbName")))
                ShowPopupMessage("Record Successfully Updated!", "Saved!", PopupMessageType.Message)
                EnableFields(False)
                ' Setting the session code here is what turns a freshly inserted record into an
                ' existing one for later edits, deletes and reloads.
                Session("code") = txtCode.Text
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnDelete.Visible = True
                btnAddNew.Visible = True
            Catch ex As Exception
                ' On failure, the message is shown with single quotes removed. The form stays
                ' editable, and Session("code") is left unchanged.
                ShowPopupMessage("Error:" + Replace(ex.Message, "'", ""), "Error!")
                Exit Sub
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Checks fields in a fixed order and stops at the first problem. It shows that one message,
    ''' moves focus to the field and returns False. For example, an empty name with a bad credit
    ''' limit reports only the missing name.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code")
            txtCode.Focus()
            Return False
        ElseIf Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter Vendor name", "No Name")
            txtName.Focus()
            Return False
        ElseIf Not IsNumeric(txtCreditLimit.Text) Then
            ShowPopupMessage("Please enter a valid numeric value for Credit Limit", "Invalid Credit Limit")
            txtCreditLimit.Focus()
            Return False
        ElseIf Not IsNumeric(txtCommitment.Text) Then
            ShowPopupMessage("Please enter a valid numeric value for Commitment Limit", "Invalid Commitment Limit")
            txtCommitment.Focus()
            Return False
        ElseIf cboPaymentTerms.SelectedIndex = 0 Then
            ShowPopupMessage("Please choose Payment Terms.", "Invalid Payment Terms")
            cboPaymentTerms.Focus()
            Return False
        ElseIf cboCurrency.SelectedIndex = 0 Then
            ShowPopupMessage("Please choose Currency.", "Invalid Currency")
            cboCurrency.Focus()
            Return False
        ElseIf cboTaxGroupCode.SelectedIndex = 0 Then
            ShowPopupMessage("Please choose Tax Group.", "Invalid Tax Group")
            cboTaxGroupCode.Focus()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Clears the session code so that LoadData-style add mode applies and the next save performs
    ''' an INSERT.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Fills and shows the shared modal popup. The message type decides which OK button closes it.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String,
                                 messageHeading As String,
                                 Optional messageType As PopupMessageType = PopupMessageType.Message)
        ' ValidatePopUp swaps in btnOk2 as both the visible button and the extender's OK control.
        ' Every other type uses btnOk.
        If messageType = PopupMessageType.ValidatePopUp Then
            mpeMessagePopup.OkControlID = "btnOk2"
            btnOk.Visible = False
            btnOk2.Visible = True
        Else
            mpeMessagePopup.OkControlID = "btnOk"
            btnOk.Visible = True
            btnOk2.Visible = False
        End If
        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message
        mpeMessagePopup.Show()
    End Sub

    ''' <summary>
    ''' Deletes softly: the row is kept but marked inactive, with the time and user recorded.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim mySQL As String = ""
        Dim basePage As New BasePage

        ' The WHERE clause is built from Session("code") while the code is still set. Clearing the
        ' session on the next line therefore does not affect the statement.
        mySQL = "Update Vendor set " &
                        "   isactive = 0, " &
                        "   dtDeleted = now(), " &
                        "   deletedByUser = '" & EscapeSqlText(CStr(Session("usercd"))) & "' " &
                        "Where Code = '" & EscapeSqlText(Trim(CStr(Session("code")))) & "'"
        Session("code") = ""
        ' Redirects to the list page after the update. An exception from RunSQL is not caught
        ' here.
        basePage.RunSQL(mySQL, CStr(Session("dbName")))
        Response.Redirect("VendorListForm.aspx")
    End Sub

    ''' <summary>
    ''' Passes the reconciliation type and the selected currency through the session. The target
    ''' page also receives t=v in its query string.
    ''' </summary>
    Protected Sub btnRecon_Click(sender As Object, e As EventArgs) Handles btnRecon.Click
        Session("rtype") = "vendor"
        Session("currency") = cboCurrency.SelectedValue
        Response.Redirect(Me.ResolveUrl("~/") + "Banking/Reconciliation.aspx?t=v")
    End Sub

    ''' <summary>
    ''' Gets a new vendor code from Utilities for the current database, passing "S", the session
    ''' branch code and "vendor". The box is then locked so the generated code is saved unchanged.
    ''' </summary>
    Private Sub btnGenerate_Click(sender As Object, e As EventArgs) Handles btnGenerate.Click
        Dim utils As New Utilities With {.dbname = CStr(Session("dbName"))}
        txtCode.Text = utils.GenerateBPNumber("S", CStr(Session("brcode")), "vendor")
        txtCode.Enabled = False
        utils = Nothing
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing. Otherwise it uses MySqlHelper.EscapeString so the value can sit
    ''' inside a single-quoted MySQL literal.
    ''' </summary>
    Private Function EscapeSqlText(value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(value)
    End Function
#End Region

End Class
