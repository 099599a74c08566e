' Sets up the A/R credit memo page: number formatting helpers, the access check, and what happens
' on first load. On Init the page sets its title and looks up the user's access to the credit memo
' module. A user with no access is redirected to the access-denied page; any other user gets the
' buttons created. On the first load the lookup lists are filled and the record is loaded, and
' view-only users then have their editing controls hidden or disabled.
Imports Microsoft.VisualBasic
Imports System.Web.Services
Imports System.Web.Script.Services
Imports QCore.QAccess
Imports VBDBHelper.DB
Imports BeldeTix.QUserAccess
Imports System.Threading.Thread
Imports BELTETIX.TaskSchedule
Imports System.Math
Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric input, such as "abc", returns an empty string instead of reaching CDbl, which
    ''' would throw.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim ReturnValue As String = ""
        If IsNumeric(iValue) Then
            ReturnValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' iValue is typed Double, so IsNumeric passes and the session price format is applied.
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim ReturnValue As String = ""
        If IsNumeric(iValue) Then
            ReturnValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return ReturnValue
    End Function
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim ReturnValue As String = ""
        If IsNumeric(iValue) Then
            ReturnValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return ReturnValue
    End Function


    Private Sub ARCreditMemoForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("A/R Credit Memo")
        CheckUserAccess(UserAccess.QObjModules.ARCreditMemoForm)
    End Sub

    Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        ' The access level is kept in mModuleAccess, which Page_Load reads later to decide whether
        ' to call DisableButtons.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            ' A user without access never reaches CreateButtons.
            Response.Redirect("../AccessDeniedForm.aspx")
            Exit Sub
        End If

        CreateButtons()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Lookups and data are loaded only on the first request, and postbacks reuse the control
        ' state.
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            Call LoadData()

            ' DisableButtons reads lblStatus, so the status shown at this point decides whether
            ' printing stays available.
            If mModuleAccess = UserAccess.AccessType.ViewOnly Then
                DisableButtons()
            End If
            If Trim(txtCustomerCode.Text) <> "" And txtItemSerialNo.Enabled = True Then
                txtItemSerialNo.Focus()
            End If
        End If

        ' This check runs on every request and ignores case, so remarks like "Based on return"
        ' hide the customer search link.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style("display") = "none"
        End If
    End Sub

    Sub DisableButtons()
        Call EnableDisableGvList(False)
        Call EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' Printing stays enabled only for Draft, Closed or Open, and any other status text,
        ' including an empty one, disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False

        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        ' btnAddNew may not exist inside ActionPanel, so the lookup result is checked before use.
        If Not IsNothing(btnAddNew) Then btnAddNew.Visible = False
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        btnCopyFromReturn.Enabled = False
        lnkSearchCustomer.Style("display") = "none"
    End Sub

    Sub PopulateWarehouse()
        Dim dtTemp As New DataTable
        Dim Conn As New BasePage
        Dim strsql As String = ""
        strsql = "select warehouseCode,warehouseName from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
        dtTemp = Conn.GetSQLQuery(strsql, Session("dbName"))
        cboWarehouse.Items.Clear()
        ' The placeholder item carries value "0", which does not clash with a warehouse code.
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each row In dtTemp.Rows
            cboWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next
    End Sub

    Sub PopulateCurrency()
        Dim dtTemp As New DataTable
        Dim Conn As New BasePage
        Dim strsql As String = ""
        Dim mValue As String = ""
        ' Reads the default currency, using PHP when the setting is null; only the first row is
        ' used.
        strsql = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dtTemp = Conn.GetSQLQuery(strsql, Session("dbName"))
        For Each row In dtTemp.Rows
            mValue = row("currencyCode")
            Exit For
        Next

        strsql = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dtTemp = Conn.GetSQLQuery(strsql, Session("dbName"))
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each row In dtTemp.Rows
            cboCurrency.Items.Add(New ListItem(row("currencyCode"), row("currencyCode")))
        Next
        ' This selection is made after the list is refilled, so the default must be one of the
        ' active currencies listed.
        cboCurrency.SelectedValue = mValue
    End Sub

End Class
