' Loads the AR invoice form's dropdowns (currency, sales employee, payment terms) from the
' database named in Session("dbName") and records the main warehouse code in session. LoadData
' sets up the form on load: an empty Session("transNo") means a new invoice, and anything else
' means an existing invoice that is viewed. It then sets buttons, grids and editability from
' lblStatus, lblApprovalStatus, lblAddedByUser and Session("EditMode"). RemoveUnSavedLine deletes
' the current user's unsaved or draft rows, and Cancel runs it before InitializeSession and the
' redirect. Each method that queries builds its own BasePage for the call.
Imports System.Math
Imports System.Data
Imports MySql.Data.MySqlClient
Imports BeldeTix.GlobalCsMod
Imports BeldeTix.GlobalTEMPCsMod
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads the default currency first and the active list second, so the default can be
    ''' preselected once the items exist. The ifnull turns a NULL setting into 'PHP'.
    ''' </summary>
    Public Sub PopulateCurrency()
        Dim SQL As String
        Dim data3 As DataTable
        Dim dRow As Object
        Dim bp As New BasePage
        Dim GLOBAL_CURRENCY_CODE As String
        data3 = New DataTable
        SQL = ""
        GLOBAL_CURRENCY_CODE = ""
        SQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        data3 = bp.GetSQLQuery(SQL, Session("dbName"))
        ' Only the first settings row is used. With no rows the default stays "" and the "Select
        ' Currency" placeholder is selected.
        For Each dRow In data3.Rows
            GLOBAL_CURRENCY_CODE = dRow("currencyCode")
            Exit For
        Next
        SQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        data3 = bp.GetSQLQuery(SQL, Session("dbName"))
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each dRow In data3.Rows
            cboCurrency.Items.Add(New ListItem(dRow("currencyCode"), dRow("currencyCode")))
        Next
        ' The value must be "" or one of the active codes just added, because a ListControl
        ' rejects a SelectedValue that is not among its items.
        cboCurrency.SelectedValue = GLOBAL_CURRENCY_CODE
    End Sub

    ''' <summary>
    ''' Stores the code of the warehouse flagged isMain in Session("mainWarehouseCode"), or "" when
    ''' none is flagged.
    ''' </summary>
    Public Sub GetMainWarehouse()
        Dim SQL As String
        Dim data3 As DataTable
        Dim dRow As Object
        Dim bp As New BasePage
        data3 = New DataTable
        SQL = ""
        ' The session value is cleared before querying, so a value left by an earlier call is not
        ' kept when no main warehouse exists.
        Session("mainWarehouseCode") = ""
        SQL = "Select warehouseCode From Warehouse where isMain= '1' "
        data3 = bp.GetSQLQuery(SQL, Session("dbName"))
        ' Without an ORDER BY, if several warehouses are flagged as main, the one the database
        ' returns first wins.
        For Each dRow In data3.Rows
            Session("mainWarehouseCode") = dRow("warehouseCode")
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Shows employee names but posts back the employee code. The placeholder's value "" means "no
    ''' sales person chosen".
    ''' </summary>
    Public Sub PopulateSalesPerson()
        Dim SQL As String
        Dim data3 As DataTable
        Dim dRow As Object
        Dim bp As New BasePage
        data3 = New DataTable
        SQL = ""
        SQL = "select sempcd,  sempnm from salesemp where inactive=0 Order by sempnm "
        data3 = bp.GetSQLQuery(SQL, Session("dbName"))
        Me.cbosalesPerson.Items.Clear()
        Me.cbosalesPerson.Items.Add(New ListItem("- Select sales employee -", ""))
        For Each dRow In data3.Rows
            Me.cbosalesPerson.Items.Add(New ListItem(dRow("sempnm"), dRow("sempcd")))
        Next
    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)


    End Sub

    ''' <summary>
    ''' There is no placeholder item, so after loading, the first active term in code order is the
    ''' selected one.
    ''' </summary>
    Public Sub PopulatePayentTerms()
        Dim SQL As String
        Dim data3 As DataTable
        Dim dRow As Object
        Dim bp As New BasePage
        data3 = New DataTable
        SQL = ""
        SQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        data3 = bp.GetSQLQuery(SQL, Session("dbName"))
        Me.cboPaymentTerms.Items.Clear()
        For Each dRow In data3.Rows
            Me.cboPaymentTerms.Items.Add(New ListItem(dRow("paymentTypeCode"), dRow("paymentTypeCode")))
        Next
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Runs first, while lblStatus and the session keys it filters on still describe the
        ' invoice being cancelled. Response.Redirect then ends the request.
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("InvoiceListForm.aspx")
    End Sub

    ''' <summary>
    ''' Gives "" for Nothing or DBNull, so a missing session key becomes the literal '' in the SQL.
    ''' Other values are converted to string and escaped with MySqlHelper.EscapeString, so quotes
    ''' inside them cannot close the surrounding quoted literal.
    ''' </summary>
    Private Function SqlEscapeSessionValue(ByVal value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
        Return MySqlHelper.EscapeString(CStr(value))
    End Function

    ''' <summary>
    ''' A Draft invoice loses its header, lines, serials, down payments and withholding tax rows for
    ''' Session("transNo"). Any other status removes only rows with an empty transaction number,
    ''' which are rows written before the invoice got a number.
    ''' </summary>
    Public Sub RemoveUnSavedLine()
        Dim SQL As String = ""
        Dim bp As New BasePage
        If lblStatus.Text = "Draft" Then
            ' Header and lines are also limited to the current branch. The serial, down payment
            ' and tax deletes filter only on transaction number and adding user.
            SQL = "Delete from invoiceh Where draftNo='" & SqlEscapeSessionValue(Session("transNo")) & "' " &
                  "       and brCode = '" & SqlEscapeSessionValue(Session("brcode")) & "'" &
                  "       and addedByUser = '" & SqlEscapeSessionValue(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))
            SQL = "Delete from invoicel Where transNo='" & SqlEscapeSessionValue(Session("transNo")) & "' " &
                  "       and brCode = '" & SqlEscapeSessionValue(Session("brcode")) & "'" &
                  "       and usercd = '" & SqlEscapeSessionValue(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))
            SQL = "Delete From serialtrans Where fromModule='ARI'" &
                  "      and transno='" & SqlEscapeSessionValue(Session("transNo")) & "'" &
                  "      and addedByUser = '" & SqlEscapeSessionValue(Session("usercd")) & "' "
            bp.RunSQL(SQL, Session("dbName"))
            SQL = "Delete from invoiceDP Where invtransNo='" & SqlEscapeSessionValue(Session("transNo")) & "' " &
                  "       and addedByUser = '" & SqlEscapeSessionValue(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))
            SQL = "Delete from InvoiceWTax Where transNo='" & SqlEscapeSessionValue(Session("transNo")) & "' " &
                  "       and addedByUser = '" & SqlEscapeSessionValue(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))
        Else
            ' Cleans up leftovers from abandoned new entries by this user and branch. For example,
            ' lines added to a new invoice and never saved still carry transNo ''.
            SQL = "Delete from invoicel Where transNo=''" &
                  "        and brCode = '" & SqlEscapeSessionValue(Session("brcode")) & "'" &
                  "       and usercd = '" & SqlEscapeSessionValue(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))
            SQL = "Delete From serialtrans Where fromModule='ARI'" &
                  "      and transno=''" &
                  "      and addedByUser = '" & SqlEscapeSessionValue(Session("usercd")) & "' "
            bp.RunSQL(SQL, Session("dbName"))
            SQL = "Delete from invoiceDP Where invtransNo=''" &
                  "        and addedByUser = '" & SqlEscapeSessionValue(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))
            SQL = "Delete from InvoiceWTax Where transNo=''" &
                 "        and addedByUser = '" & SqlEscapeSessionValue(Session("usercd")) & "'"
            bp.RunSQL(SQL, Session("dbName"))
        End If
    End Sub

    Public Sub CreateButtons()
        ' The fixed ID lets LoadData find this button through
        ' ActionPanel.FindControl("btnAddNew"). A dynamically added button must be recreated on
        ' every request for its Click handler to fire.
        Dim btn As New Button
        btn.ID = "btnAddNew"
        btn.Text = "Add New"
        AddHandler btn.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btn)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no user code the request goes to the login page, and the redirect ends it before
        ' the labels below are touched.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim lbl As New Label
        ' The master page must provide labels with these IDs. FindControl returns Nothing
        ' otherwise, and setting Text would then fail.
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

    End Sub

    Public Sub LoadData()

        ' Empty transNo is the new-invoice path: the fields are cleared and enabled, today's date
        ' is filled in, and a fresh number is displayed.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()
            ' lblStatus was set to "New" just above, so RemoveUnSavedLine takes its non-draft
            ' branch here and only purges this user's rows with an empty transaction number.
            If Trim(txtCustomerCode.Text) = "" Then
                RemoveUnSavedLine()
            End If
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False

            If lblStatus.Text = "Closed" Or lblStatus.Text = "Draft" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            btnClose.Visible = False
            EnableDisableWTList(True)
            ' The Add New button may not exist if CreateButtons has not run, hence the Nothing
            ' check.
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If
            txtCustomerCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            btnCopyFromSO.Enabled = False
            lnkSearchCustomer.Style("display") = "inline"
        Else
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False

            ' After ViewData fills the form, the status checks below read lblStatus,
            ' lblApprovalStatus and lblAddedByUser.
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Closed" Or lblStatus.Text = "Draft" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = True
            End If
            btnEdit.Visible = False
            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchCustomer.Style("display") = "none"

            btnCopyFrom.Enabled = False
            btnCopyFromSO.Enabled = False

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            ' Any approval state other than empty or "For Edit", such as a pending approval, hides
            ' and disables Edit and Close.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If
            ' An Open invoice is read-only, including the sales person.
            If lblStatus.Text = "Open" Then
                btnClose.Visible = False
                btnClose.Enabled = False
                If lblStatus.Text = "Draft" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnEdit.Enabled = False
                cbosalesPerson.Enabled = False
            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                btnPost.Visible = True
            End If
        End If
        ' The item, schedule and down payment grids are filled on both the new and existing paths.
        PopulateItems(Nothing)
        PopulateSchedule()
        PopulateDP()
        ' Same rule as for the Post button: Open locks the withholding tax list and an editable
        ' own draft unlocks it. Other statuses keep the setting made earlier.
        If lblStatus.Text = "Open" Then
            EnableDisableWTList(False)
        ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
            EnableDisableWTList(True)
        End If
        ' On a new invoice, Session("EnableEdit") = "True" locks the line grid and Apply Changes.
        ' Otherwise lines can be entered. Existing invoices always start with the grid locked.
        If Session("transNo") = "" Then
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
            Else
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                btnEditList.Enabled = False
            End If
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If
        ' Runs last so that edit mode on an existing invoice overrides the locks set above:
        ' fields, grid, Post, Save as Draft and Cancel come back, while copy and customer search
        ' stay off.
        If Trim(Session("EditMode")) = "True" And Session("transNo") <> "" Then
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            If lblStatus.Text = "Draft" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            btnCopyFrom.Enabled = False
            btnCopyFromSO.Enabled = False
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If
            btnEdit.Visible = False
            lnkSearchCustomer.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)

        End If
    End Sub
End Class
