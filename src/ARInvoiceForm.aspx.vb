' Serves the A/R invoice page. Init resolves the user's access to the ARInvoice module into
' mModuleAccess. Load then reads that field, which works because Init always runs before Load in
' the page life cycle. On the first request Load fills the salesperson, payment-term, currency and
' warehouse lists, loads the record and, for read-only users, locks the form through
' DisableButtons. On every request it sets the visibility of the search link and the copy buttons.
' The Display functions format numbers with format strings kept in session.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports QCore.QAccess
Imports QCore.QAccess.UserAccess
Imports VB = Microsoft.VisualBasic

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric text gives an empty string. Numeric text is converted to Double and passed as
    ''' argument {0} to the format string held in Session("Q_FormatQty"), so that session value
    ''' decides the decimals and grouping.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim retval As String = ""

        If VB.IsNumeric(iValue) Then
            retval = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return retval
    End Function
    ''' <summary>
    ''' Follows the same pattern as DisplayQty, using the format string in Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim retval As String = ""

        If VB.IsNumeric(iValue) Then
            retval = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If

        Return retval
    End Function
    ''' <summary>
    ''' Follows the same pattern, using Session("Q_FormatPercent"); the value is passed unscaled, so
    ''' how it appears as a percentage depends entirely on that format string.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim retval As String = ""

        If VB.IsNumeric(iValue) Then
            retval = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If

        Return retval
    End Function
    Private Sub ARInvoiceForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'Purpose: this will check if user has access to this page
        '         please put this on every page
        'Parameter/s: none
        InitiatePageDisplay("A/R Invoice")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.ARInvoice)
    End Sub
    ''' <summary>
    ''' The access level is kept in mModuleAccess so Page_Load can later decide whether to lock the
    ''' form.
    ''' </summary>
    Public Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        'Purpose: this will check if user has access to this page
        '         please put this on every page
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        ' Response.Redirect with one argument ends the response, so CreateButtons never runs for a
        ' denied user.
        If mModuleAccess = AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()

        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateSalesPerson()
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            LoadData()

            ' Read-only access is applied only on the first request,
            ' after LoadData, so the status label is already filled when DisableButtons reads it.
            If mModuleAccess = AccessType.ReadOnly Then
                DisableButtons()
            End If

            ' Puts the cursor in the serial-number box only when a customer is already loaded and
            ' that box is enabled.
            If Trim(txtCustomerCode.Text) <> "" And txtItemSerialNo.Enabled = True Then txtItemSerialNo.Focus()
        End If
        ' Runs on every request, not just the first: remarks containing BASED in any letter case
        ' keep the customer search link hidden.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then lnkSearchCustomer.Style.Item("display") = "none"

        ' IndexOf is case-sensitive here, so only database names containing lowercase leading
        ' force the SO copy button on and the plain copy button off. Every other database shows
        ' the SO copy button only when the session flag is exactly Y.
        If Session("dbName").ToString.IndexOf("leading") > -1 Then
            btnCopyFrom.Visible = False
            btnCopyFromSO.Visible = True
        Else
            If Session("Q_CopyFromSOinARI") <> "Y" Then btnCopyFromSO.Visible = False Else btnCopyFromSO.Visible = True
        End If

    End Sub
    Public Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        EnableDisableWTList(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' Printing stays available only when the status label reads Closed or Draft; any other
        ' status disables it.
        If lblStatus.Text = "Closed" Or lblStatus.Text = "Draft" Then btnPrints.Disabled = False Else btnPrints.Disabled = True
        btnClose.Visible = False

        ' FindControl may return Nothing or a non-Button, and TryCast then yields Nothing, so the
        ' check keeps a page without that control from failing.
        Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAdd) Then
            btnAdd.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        btnCopyFromSO.Enabled = False
        lnkSearchCustomer.Style.Item("display") = "none"
    End Sub
    Public Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim ga As New BasePage
        Dim strqry As String = ""
        strqry = "select warehouseCode,warehouseName from Warehouse where isactive=1 Order by warehouseName "
        dt = ga.GetSQLQuery(strqry, Session("dbName"))

        ' Clearing first stops repeated calls from duplicating entries. The placeholder with value
        ' 0 sits at index 0, ahead of the active warehouses sorted by name.
        cboWarehouse.Items.Clear()
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each row1 In dt.Rows
            cboWarehouse.Items.Add(New ListItem(row1("warehouseName"), row1("warehouseCode")))
        Next
    End Sub
End Class
