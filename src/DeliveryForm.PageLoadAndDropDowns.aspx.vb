' Sets up the delivery details page: on Init it sets the page display title and checks the session
' user's access to the Delivery module, redirecting to an access-denied page or building the
' buttons. On the first request Load fills the salesperson, payment term and currency dropdowns
' from the session's database, loads the data, and locks the form for view-only users. Load relies
' on Init having stored the access level in mModuleAccess. Session values supply the user code,
' the database name and the number formats used by the display helpers.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI.WebControls
Imports QCore.QAccess
Imports Newtonsoft.Json

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise converts the value to Double and
    ''' formats it with the session's quantity format string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats the price with the format string kept in the session.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function

    Private Sub DeliveryForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Delivery Details")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.Delivery)
    End Sub
    Public Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        ' The stored access level is read again in Page_Load to decide whether to lock the form.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            ' Denied users are sent away before CreateButtons runs, so no buttons are built for
            ' them.
            Response.Redirect("../AccessDeniedForm.aspx")
            Exit Sub
        End If
        CreateButtons()
    End Sub
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Set on every request, including postbacks.
        Session("transType") = "DELIVERY"

        ' The dropdowns and data load only on the first request, so postbacks keep the user's
        ' selections.
        If Not IsPostBack Then
            PopulateSalesPerson()
            PopulatePayentTerms()

            PopulateCurrency()
            LoadData()

            If mModuleAccess = UserAccess.AccessType.ViewOnly Then
                DisableButtons()
            End If

            ' The Add Item button is shown only for a fixed set of user codes and hidden for
            ' everyone else.
            If Session("usercd") = "jsmith" Or
            Session("usercd") = "mlopez" Or
            Session("usercd") = "akim" Or
            Session("usercd") = "manager" Then
                btnAddItem.Visible = True
            Else
                btnAddItem.Visible = False
            End If

        End If
        ' Runs on every request; the uppercase check matches "based" in any letter case, and a
        ' match hides the customer search link.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style("display") = "none"
        End If
    End Sub
    Public Sub DisableButtons()
        'tab list 
        EnableDisableGvList(False)

        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' Printing and closing are allowed only for Draft, Closed or Open status, although the
        ' Close button is then hidden in every case.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False 'prints
            btnClose.Enabled = True
        Else
            btnPrints.Disabled = True 'prints
            btnClose.Enabled = False
        End If
        btnClose.Visible = False

        ' The Add New button may not be inside ActionPanel, so a missing control is skipped.
        Dim mTemp As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(mTemp) Then
            mTemp.Visible = False
        End If

        'tab items
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        lnkSearchCustomer.Style("display") = "none"
    End Sub
    Public Sub PopulateCurrency()
        Dim dt As New DataTable

        Dim bp As New BasePage
        Dim mSQL As String = ""
        Dim mcurrencyCode As String = ""
        ' A null currency code in the settings falls back to PHP, and only the first row is used.
        mSQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = bp.GetSQLQuery(mSQL, Session("dbName"))
        For Each rw In dt.Rows
            mcurrencyCode = rw("currencyCode")
            Exit For
        Next

        mSQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = bp.GetSQLQuery(mSQL, Session("dbName"))
        cboCurrency.Items.Clear()
        ' The placeholder has an empty value and comes first, so it is selected when no default
        ' matches.
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each rw In dt.Rows
            cboCurrency.Items.Add(New ListItem(rw("currencyCode"), rw("currencyCode")))
        Next

        ' An empty default selects the placeholder; a default code missing from the active
        ' currencies is not in the list, so the placeholder stays selected.
        If Not IsNothing(cboCurrency.Items.FindByValue(mcurrencyCode)) Then
            cboCurrency.SelectedValue = mcurrencyCode
        End If
    End Sub
    Public Sub PopulateSalesPerson()
        Dim dt As New DataTable

        Dim bp As New BasePage
        Dim mSQL As String = ""
        ' No placeholder is added, so the first active salesperson by name is selected by default.
        mSQL = "select sempcd,  sempnm from salesemp where inactive=0 Order by sempnm "
        dt = bp.GetSQLQuery(mSQL, Session("dbName"))
        cbosalesPerson.Items.Clear()
        For Each rw In dt.Rows
            cbosalesPerson.Items.Add(New ListItem(rw("sempnm"), rw("sempcd")))
        Next
    End Sub
    Public Sub PopulatePayentTerms()
        Dim dt As New DataTable

        Dim bp As New BasePage
        Dim mSQL As String = ""
        ' Like the salesperson list, there is no placeholder, so the first active term in code
        ' order starts selected.
        mSQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = bp.GetSQLQuery(mSQL, Session("dbName"))
        cboPaymentTerms.Items.Clear()
        For Each rw In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(rw("paymentTypeCode"), rw("paymentTypeCode")))
        Next

    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        InitializeSession()
        ' The user stays on the page only when the status is Draft and the back flag is not "1";
        ' for example, Draft with back "1" still redirects to the list.
        If lblStatus.Text <> "Draft" Or Session("back") = "1" Then
            Response.Redirect("DeliveryListForm.aspx")
        End If
    End Sub

End Class
