' Backs the sales order page by setting up the header labels, access checks and lookup dropdowns,
' and by discarding unsaved lines on cancel. Init runs first: it fills the master page labels,
' reads the user's module access into mModuleAccess and adds the dynamic Add New button. Page_Load
' then reads that field, so Init must have run before it. On the first request only, Load fills
' the payment terms, currency, warehouse and sales person lists, calls LoadData, and hides editing
' controls for view-only users. Queries are built as strings, with each session or text value
' passed through EscapeSqlValue, and run against the database named in Session("dbName").
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore

Partial Public Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise Session("Q_FormatQty") is used as a
    ''' composite format, so with a setting like "{0:N2}" the input "3" becomes "3.00" in a culture
    ''' using a dot.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""

        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return mValue
    End Function
    ''' <summary>
    ''' Formats with the price pattern held in session, in the same way as DisplayQty.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' Init runs before Load, so mModuleAccess is already set when Page_Load checks for view-only
    ''' access.
    ''' </summary>
    Private Sub SalesOrderForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        'Page setup
        Me.InitiatePageDisplay("Sales Order Details")
        Me.CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.SalesOrder)
    End Sub
    ''' <summary>
    ''' The Add New button is created on every request, postbacks included, because a dynamic
    ''' control must exist again for its Click handler to fire.
    ''' </summary>
    Public Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            ' Redirect ends the response here, so CreateButtons is not reached for users without
            ' access.
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The lists are filled only on the first request; on postbacks their items and selections
        ' come back from view state.
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            PopulateSalesPerson()
            LoadData()

            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ViewOnly Then
                DisableButtons()
            End If
        End If

        ' VB's And evaluates both sides; focus moves to the serial number box only once a customer
        ' code is entered and the box is enabled.
        If Trim(txtCustomerCode.Text) <> "" And txtItemSerialNo.Enabled = True Then
            txtItemSerialNo.Focus()
        End If
        Session("transType") = "SO"
    End Sub
    Public Sub DisableButtons()
        EnableDisableGvList(False)

        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False

        btnCancel.Visible = False

        ' Printing stays available only for the Draft, Closed and Open status texts; any other
        ' status disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        ' The button was added under this ID by CreateButtons; TryCast yields Nothing rather than
        ' throwing if it is not found.
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        lnkSearchCustomer.Style("display") = "none"
    End Sub
    Public Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        Dim myDefaultCurrencyCode As String = ""
        ' A null currencyCode falls back to 'PHP'. Only the first settings row is used, and if
        ' there is no row the default stays "", which selects the placeholder item.
        mySQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = bp.GetSQLQuery(mySQL, Session("dbName"))
        For Each row In dt.Rows
            myDefaultCurrencyCode = row("currencyCode")
            Exit For
        Next

        mySQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))

        For Each row In dt.Rows
            cboCurrency.Items.Add(New ListItem(row("currencyCode"), row("currencyCode")))
        Next
        ' The default code must be among the active currencies loaded above for this selection to
        ' match an item.
        cboCurrency.SelectedValue = myDefaultCurrencyCode
    End Sub
    Public Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        Dim dtHeader As New DataTable

        Dim mFilterWhSql As String = ""

        ' The warehouse list is narrowed only when both the company flag and the user flag are
        ' "Y". The username is escaped for a single-quoted SQL literal.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            mFilterWhSql = "   and warehousecode in (SELECT l.whsecode " & _
                "                       FROM warehousecontroll l  " & _
                "                        Left Join warehousecontrolh h on l.code=h.code  " & _
                "                        Where h.isActive = 1  " & _
                "                         and h.username = '" & EscapeSqlValue(Session("usernm")) & "') "
        End If

        mySQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 " & mFilterWhSql & "Order by warehouseName "

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        ' The placeholder value here is "0", unlike the empty value used by the other lists.
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))


        For Each row In dt.Rows
            cboWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next
    End Sub

    Public Sub PopulateSalesPerson()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        ' No placeholder is added, so the first sales person by name is selected by default.
        mySQL = "select sempcd,  sempnm from salesemp where inactive=0 Order by sempnm "

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cbosalesPerson.Items.Clear()


        For Each row In dt.Rows
            cbosalesPerson.Items.Add(New ListItem(row("sempnm"), row("sempcd")))
        Next

    End Sub
    Public Sub PopulateChildBP()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        ' Lists customers whose fathercard matches the trimmed customer code in descending name
        ' order, after a "- No Child BP -" entry.
        mySQL = "SELECT `code`, " & _
        "       customername FROM customer WHERE fathercard = '" & EscapeSqlValue(Trim(txtCustomerCode.Text)) & "' ORDER BY customername DESC"

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboChildBP.Items.Clear()
        cboChildBP.Items.Add(New ListItem("- No Child BP -", ""))


        For Each row In dt.Rows
            cboChildBP.Items.Add(New ListItem(row("customername"), row("code")))
        Next

    End Sub
    Public Sub PopulateShipToAddress(ByVal customerCode As String)

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        ' AdresType 'S' picks ship-to rows; the address text serves as both the display text and
        ' the value.
        mySQL = "SELECT Address FROM customeraddress WHERE CardCode = '" & EscapeSqlValue(customerCode) & "' AND AdresType = 'S'"

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboShipTo.Items.Clear()
        cboShipTo.Items.Add(New ListItem("Select Ship To", ""))


        For Each row In dt.Rows
            cboShipTo.Items.Add(New ListItem(row("Address"), row("Address")))
        Next

    End Sub
    Public Sub PopulateBillToAddress(ByVal customerCode As String)

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        ' Same as PopulateShipToAddress but with AdresType 'B' for bill-to rows.
        mySQL = "SELECT Address FROM customeraddress WHERE CardCode = '" & EscapeSqlValue(customerCode) & "' AND AdresType = 'B'"

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboBillTo.Items.Clear()
        cboBillTo.Items.Add(New ListItem("Select Bill To", ""))


        For Each row In dt.Rows
            cboBillTo.Items.Add(New ListItem(row("Address"), row("Address")))
        Next

    End Sub
    Public Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""
        mySQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboPaymentTerms.Items.Clear()
        ' A blank first entry lets the payment term be left unselected.
        cboPaymentTerms.Items.Add(New ListItem("", ""))

        For Each row In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next

    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As System.EventArgs) Handles btnCancel.Click
        ' RemoveUnSavedLine runs first because it reads transNo, brcode and usercd from session.
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("SalesOrderListForm.aspx")
    End Sub

    ''' <summary>
    ''' For a Draft, this deletes the header whose draftNo and the lines whose transNo match
    ''' Session("transNo"). Any other status deletes only lines with a blank transNo. Every delete
    ''' is limited to the current branch and user.
    ''' </summary>
    Public Sub RemoveUnSavedLine()
        Dim mySQL As String = ""
        Dim bp As New BasePage
        If lblStatus.Text = "Draft" Then
            mySQL = "Delete from salesorderh Where draftNo='" & EscapeSqlValue(Session("transNo")) & "' " & _
                    "       and brCode = '" & EscapeSqlValue(Session("brcode")) & "'" & _
                    "       and addedByUser = '" & EscapeSqlValue(Session("usercd")) & "'"
            bp.RunSQL(mySQL, Session("dbName"))

            mySQL = "Delete from salesorderl Where transNo='" & EscapeSqlValue(Session("transNo")) & "' " & _
                    "       and brCode = '" & EscapeSqlValue(Session("brcode")) & "'" & _
                    "       and usercd = '" & EscapeSqlValue(Session("usercd")) & "'"
            bp.RunSQL(mySQL, Session("dbName"))
        Else
            mySQL = "Delete from salesorderl Where transNo='' " & _
                    "       and brCode = '" & EscapeSqlValue(Session("brcode")) & "'" & _
                    "       and usercd = '" & EscapeSqlValue(Session("usercd")) & "'"
            bp.RunSQL(mySQL, Session("dbName"))
        End If
    End Sub
    Public Sub CreateButtons()
        Dim btn As New Button
        ' The fixed ID lets DisableButtons find this button through ActionPanel.FindControl.
        btn.ID = "btnAddNew"
        btn.Text = "Add New"
        AddHandler btn.Click, AddressOf btnAddNew_Click

        ' Add the Button control to the Page. 
        ActionPanel.Controls.Add(btn)
    End Sub
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Users without a session user code are sent to the login page before any label is filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Page setup
        Dim lbl As New Label
        ' DirectCast throws if the master page control is missing or is not a Label.
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

    End Sub
    Private Function EscapeSqlValue(ByVal value As Object) As String
        ' Appending "" turns a Nothing session value into an empty string before
        ' MySqlHelper.EscapeString escapes it for a single-quoted MySQL literal.
        Return MySqlHelper.EscapeString(CStr(value) & "")
    End Function
End Class
