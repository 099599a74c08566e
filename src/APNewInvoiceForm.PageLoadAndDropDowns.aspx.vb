' Sets up the A/P invoice page and fills its drop-downs. During Init, the user's access to the A/P
' invoice module is read, and the user is either sent to the access-denied page or given the
' buttons built by CreateButtons. On the first request, Page_Load fills the payment-term, currency
' and warehouse lists before calling LoadData, then locks the form through DisableButtons if
' access is read-only. Every lookup goes through BasePage.GetSQLQuery against the database named
' in the session. The Display helpers format values with patterns kept in session keys.
Imports QCore
Imports System.Data
Imports VBDBHelper
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Net.Mail

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric text, including an empty string, returns "" instead of making CDbl throw. For
    ''' example, "12.5" becomes 12.5 and is formatted with the Q_FormatQty pattern.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim Display As String = ""
        If IsNumeric(iValue) Then
            Display = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return Display
    End Function

    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim Display As String = ""
        If IsNumeric(iValue) Then Display = String.Format(Session("Q_FormatPrice"), iValue)
        Return Display
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim Display As String = ""
        If IsNumeric(iValue) Then
            Display = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return Display
    End Function
    ''' <summary>
    ''' Access is checked in Init, before Load, so mModuleAccess is already set when Page_Load
    ''' compares it with ReadOnly.
    ''' </summary>
    Private Sub APNewInvoiceForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("A/P Invoice")
        CheckUserAccess(QAccess.UserAccess.QObjModules.APInvoices)
    End Sub
    Public Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            ' Response.Redirect ends the request here, so CreateButtons runs only for users who
            ' have some access.
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The lists are filled only on the first request. On postbacks, view state keeps the items
        ' and the user's selections, and filling the lists again would reset those choices.
        If IsPostBack = False Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            LoadData()
            If mModuleAccess = QAccess.UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If
            ' Focus moves to the serial number only when a vendor code is already present and the
            ' field can be edited.
            If Trim(txtVendorCode.Text) <> "" And txtItemSerialNo.Enabled = True Then
                txtItemSerialNo.Focus()
            End If
        End If
        ' This check runs on every request, postbacks included. Remarks containing "based" in any
        ' letter case hide the vendor search link.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchVendor.Style("display") = "none"
        End If
    End Sub
    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        EnableDisableWTList(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' Printing stays available only for Draft, Closed or Open. Any other label text, including
        ' an empty one, disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        ' FindControl returns Nothing when the panel holds no such button, so the check avoids a
        ' null reference.
        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        lnkSearchVendor.Style("display") = "none"
    End Sub
    Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim baseCls As New BasePage
        Dim sSQL As String = ""
        sSQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 Order by warehouseName "
        dt = baseCls.GetSQLQuery(sSQL, Session("dbName"))

        Me.cboWarehouse.Items.Clear()
        ' For warehouses, "0" is the value that means nothing is selected. The currency list uses
        ' "" for that instead.
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each dr In dt.Rows
            cboWarehouse.Items.Add(New ListItem(dr("warehouseCode") & "-" & dr("warehouseName"), dr("warehouseCode")))
        Next
    End Sub
    Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim baseCls As New BasePage
        Dim sSQL As String = ""
        Dim mainCurrency As String = ""
        ' Only the first row is read. If currencyCode is null, the query returns the fallback
        ' literal instead.
        sSQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = baseCls.GetSQLQuery(sSQL, Session("dbName"))
        For Each dr In dt.Rows
            mainCurrency = dr("currencyCode")
            Exit For
        Next

        sSQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = baseCls.GetSQLQuery(sSQL, Session("dbName"))

        Me.cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each dr In dt.Rows
            cboCurrency.Items.Add(New ListItem(dr("currencyCode"), dr("currencyCode")))
        Next
        ' If the general settings hold no row, mainCurrency stays "" and matches the placeholder.
        ' A code missing from the active currency list would make the setter throw, so it is skipped.
        If Not IsNothing(cboCurrency.Items.FindByValue(mainCurrency)) Then cboCurrency.SelectedValue = mainCurrency
    End Sub
    Sub GetMainWarehouse()
        Dim dt As New DataTable
        Dim baseCls As New BasePage
        Dim sSQL As String = ""
        ' The key is cleared first, so that if no warehouse is flagged as main it holds "" and not
        ' a code left from an earlier call. If several warehouses are flagged, the first row
        ' returned is used.
        Session("mainWarehouseCode") = ""
        sSQL = "Select warehouseCode From Warehouse where isMain= '1' "
        dt = baseCls.GetSQLQuery(sSQL, Session("dbName"))
        For Each dr In dt.Rows
            Session("mainWarehouseCode") = dr("warehouseCode")
            Exit For
        Next
    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As System.EventArgs)

    End Sub

    Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim baseCls As New BasePage
        Dim sSQL As String = ""
        sSQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = baseCls.GetSQLQuery(sSQL, Session("dbName"))

        Me.cboPaymentTerms.Items.Clear()
        ' The blank first item lets payment terms stay unselected.
        cboPaymentTerms.Items.Add(New ListItem("", ""))
        For Each dr In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(dr("paymentTypeCode"), dr("paymentTypeCode")))
        Next
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Cleanup has to come before the redirect, because Response.Redirect ends the request and
        ' nothing after it would run.
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("APNewInvoiceListForm.aspx")
    End Sub
End Class
