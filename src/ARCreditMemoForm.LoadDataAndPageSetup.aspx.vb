' Code-behind for the AR credit memo page that loads lookup data, builds the dynamic Add New
' button and sets the form's state for a new or an existing memo. LoadData is the central routine:
' it branches on the session's transNo, fills or clears fields, and then sets which buttons and
' grids are usable from the status, approval and edit-mode values. Session values (dbName, brcode,
' usercd, transNo, EditMode, EnableEdit) are shared across these methods. Queries run through
' BasePage's GetSQLQuery and RunSQL against the database named in Session("dbName").
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

#Region "Function"
    ''' <summary>
    ''' Clears the main warehouse code first, so the session holds an empty string when no warehouse
    ''' has isMain = '1'. Otherwise it stores the code from the first returned row; Exit For ignores
    ''' any further rows.
    ''' </summary>
    Public Sub GetMainWarehouse()
        Dim functions As New DataTable, otherFunctions As New BasePage, SQL As String = ""
        Session("mainWarehouseCode") = ""
        SQL = "Select warehouseCode From Warehouse where isMain= '1' "
        functions = otherFunctions.GetSQLQuery(SQL, Session("dbName"))
        For Each r As Object In functions.Rows
            Session("mainWarehouseCode") = r("warehouseCode")
            Exit For
        Next
    End Sub
    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub
    ''' <summary>
    ''' Rebuilds the payment terms dropdown from active terms sorted by code, using the code as both
    ''' text and value. Clearing first keeps repeated calls from adding duplicates.
    ''' </summary>
    Public Sub PopulatePayentTerms()
        Dim dts As New DataTable
        Dim Functions As New BasePage
        Dim strSQL As String = ""
        strSQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dts = Functions.GetSQLQuery(strSQL, Session("dbName"))
        cboPaymentTerms.Items.Clear()
        For Each r As Object In dts.Rows
            cboPaymentTerms.Items.Add(New ListItem(r("paymentTypeCode"), r("paymentTypeCode")))
        Next
    End Sub
    ''' <summary>
    ''' RemoveUnSavedLine runs before InitializeSession because its deletes are built from the
    ''' session's transNo, brcode and usercd values.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("ARCreditMemoListForm.aspx")
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

    ''' <summary>
    ''' For a Draft, deletes its header (matched on draftNo), lines, withholding-tax rows and ARCM
    ''' serial records, limited to the current user and, for header and lines, the branch. For any
    ''' other status, it deletes only when transNo is blank, removing rows saved under an empty
    ''' transNo by this user. A non-draft with a number is left untouched. Each session value passes
    ''' through SqlText before it is concatenated into the SQL.
    ''' </summary>
    Sub RemoveUnSavedLine()
        Dim strsql As String = ""
        Dim bPage As New BasePage
        If lblStatus.Text = "Draft" Then
            strsql = "Delete from arcreditmemoh Where draftNo='" & SqlText(Session("transNo")) & "' " & _
                     "       and brCode = '" & SqlText(Session("brcode")) & "' " & _
                     "       and addedByUser = '" & SqlText(Session("usercd")) & "'"
            bPage.RunSQL(strsql, Session("dbName"))

            strsql = "Delete from arcreditmemol Where transNo='" & SqlText(Session("transNo")) & "' " & _
                     "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                     "       and usercd = '" & SqlText(Session("usercd")) & "'"
            bPage.RunSQL(strsql, Session("dbName"))

            strsql = "Delete from arcminvoicewtax Where transNo='" & SqlText(Session("transNo")) & "' " & _
                     "       and addedByuser = '" & SqlText(Session("usercd")) & "'"
            bPage.RunSQL(strsql, Session("dbName"))

            strsql = "Delete From serialtrans Where fromModule='ARCM' " & _
                     "     and transno='" & SqlText(Session("transNo")) & "'" & _
                     "      and addedByUser = '" & SqlText(Session("usercd")) & "' "
            bPage.RunSQL(strsql, Session("dbName"))
        Else
            If Trim(Session("transNo")) = "" Then
                strsql = "Delete from arcreditmemol Where transNo='' " & _
                         "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                         "       and usercd = '" & SqlText(Session("usercd")) & "'"
                bPage.RunSQL(strsql, Session("dbName"))
                strsql = "Delete from arcminvoicewtax Where transNo='' " & _
                         "       and addedByuser = '" & SqlText(Session("usercd")) & "'"
                bPage.RunSQL(strsql, Session("dbName"))
                strsql = "Delete From serialtrans Where fromModule='ARCM' " & _
                         "     and transno='' " & _
                         "     and addedByUser = '" & SqlText(Session("usercd")) & "' "
                bPage.RunSQL(strsql, Session("dbName"))
            End If
        End If

    End Sub
    ''' <summary>
    ''' The button is created in code, so it must be added on each request for its Click event to
    ''' reach btnAddNew_Click. LoadData later finds it by the ID "btnAddNew".
    ''' </summary>
    Sub CreateButtons()

        Dim btnNew As New Button()
        btnNew.ID = "btnAddNew"
        btnNew.Text = "Add New"
        AddHandler btnNew.Click, AddressOf btnAddNew_Click


        ActionPanel.Controls.Add(btnNew)

    End Sub
    ''' <summary>
    ''' Response.Redirect ends the response by default, so the label code below does not run for a
    ''' visitor with no usercd. The master page is expected to contain all four labels.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim labelControl As Label

        labelControl = Page.Master.FindControl("lblName")
        labelControl.Text = Session("usernm")
        labelControl = Page.Master.FindControl("lblBranch")
        labelControl.Text = Session("brnme")
        labelControl = Page.Master.FindControl("lblDepartment")
        labelControl.Text = Session("departmentName")
        labelControl = Page.Master.FindControl("lblModule")
        labelControl.Text = mTitle
    End Sub
    ''' <summary>
    ''' A blank Session("transNo") means a new memo: fields are cleared and enabled, both dates are
    ''' set to today as MM/dd/yyyy, and a new number is shown. Otherwise the saved memo is loaded
    ''' read-only. The grid and edit-mode blocks at the end run after either branch and override its
    ''' settings.
    ''' </summary>
    Sub LoadData()
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()
            ' The status is "New" here, so RemoveUnSavedLine skips its Draft branch. With transNo
            ' blank it deletes leftover lines entered under an empty number by this user.
            If Trim(txtCustomerCode.Text) = "" Then
                RemoveUnSavedLine()
            End If
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False

            ' The status was just set to "New", so printing is disabled unless GetSession changed
            ' the label.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            btnClose.Visible = False
            Dim btnparent As Button

            ' TryCast and the Nothing check let this run even when CreateButtons has not added the
            ' button.
            btnparent = TryCast(ActionPanel.FindControl("btnAddNew"), Button)

            If Not IsNothing(btnparent) Then
                btnparent.Visible = False
            End If
            txtCustomerCode.Focus()

            btnApplyChanges.Enabled = True

            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            btnCopyFromReturn.Enabled = False
            lnkSearchCustomer.Style("display") = "inline"
        Else
            ' ViewData fills the fields and labels that the status and approval checks below read,
            ' so it must run before them.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")

            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            Dim btnparent As Button

            btnparent = TryCast(ActionPanel.FindControl("btnAddNew"), Button)

            If Not IsNothing(btnparent) Then
                btnparent.Visible = True
            End If
            btnEdit.Visible = True

            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchCustomer.Style("display") = "none"

            btnCopyFrom.Enabled = False
            btnCopyFromReturn.Enabled = False
            btnApplyChanges.Enabled = False

            btnEditList.Enabled = False
            ' Any approval status other than blank or "For Edit" hides and disables both Edit and
            ' Close.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If
            ' Inside this branch the status is "Open", so the inner test always enables printing.
            ' Editing an open memo is blocked.
            If lblStatus.Text = "Open" Then
                btnClose.Visible = False
                btnClose.Enabled = False

                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnEdit.Enabled = False
            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                btnPost.Visible = True
            End If
        End If
        PopulateItems()
        ' For a new memo, EnableEdit = "True" locks the line grid and Apply Changes. Otherwise
        ' both are open. A saved memo always starts locked.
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
        ' Edit mode on a saved memo reopens the fields, grid and Post, Save as Draft and Cancel.
        ' Because it runs last, it replaces the read-only settings made above. Add New and Edit
        ' are hidden while editing is in progress.
        If Trim(Session("EditMode")) = "True" And Session("transNo") <> "" Then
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
            Dim btnparent As Button

            btnparent = TryCast(ActionPanel.FindControl("btnAddNew"), Button)

            If Not IsNothing(btnparent) Then
                btnparent.Visible = False
            End If

            btnEdit.Visible = False

            lnkSearchCustomer.Style("display") = "none"

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False

            EnableDisableGvList(True)
        End If
    End Sub
#End Region

End Class
