Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Deletes the pending rows the current user left for this invoice and then calls
    ''' InitializeSession, whichever branch runs. For a Draft, the rows are keyed by
    ''' Session("transNo"). Otherwise they are keyed by an empty transno, which is the value
    ''' SaveMultipleGRPO writes on lines copied from receipts before the invoice has a number.
    ''' </summary>
    Public Sub RemoveUnSavedLine()
        Dim strSQL As String = ""
        Dim proc As New BasePage

        If lblStatus.Text = "Draft" Then

            ' The header row is matched on draftNo, while the child tables below are matched on
            ' transNo or invtransNo, all with the same session value.
            strSQL = "Delete from apinvoiceh Where draftNo='" & Session("transNo") & "' " &
                     "       and brCode = '" & Session("brcode") & "'" &
                     "       and addedByUser = '" & Session("usercd") & "'"
            proc.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete from apinvoicel Where transNo='" & Session("transNo") & "' " &
                     "       and brCode = '" & Session("brcode") & "'" &
                     "       and usercd = '" & Session("usercd") & "'"
            proc.RunSQL(strSQL, Session("dbName"))

            ' Serial, down-payment and withholding-tax rows are scoped by user only, not by
            ' branch, unlike the header and line deletes.
            strSQL = "Delete From serialtrans Where fromModule='AP' " &
                     "     and transno='" & Session("transNo") & "'" &
                     "      and addedByUser = '" & Session("usercd") & "' "
            proc.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete from apinvoiceDP Where invtransNo='" & Session("transNo") & "' " &
                     "       and addedByUser = '" & Session("usercd") & "'"
            proc.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete from apInvoiceWTax Where transNo='" & Session("transNo") & "' " &
                     "       and addedByUser = '" & Session("usercd") & "'"
            proc.RunSQL(strSQL, Session("dbName"))
        Else
            ' Outside Draft there is no header to delete, only rows still carrying an empty
            ' transno. The user filter keeps other users' pending rows in place.
            strSQL = "Delete from apinvoicel Where transNo='' " &
                     "       and brCode = '" & Session("brcode") & "'" &
                     "       and usercd = '" & Session("usercd") & "'"
            proc.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete From serialtrans Where fromModule='AP' " &
                     "      and transno=''" &
                     "       and addedByUser = '" & Session("usercd") & "' "
            proc.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete from apinvoiceDP Where invtransNo='' " &
                     "       and addedByUser = '" & Session("usercd") & "'"
            proc.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete from apInvoiceWTax Where transNo='' " &
                     "       and addedByUser = '" & Session("usercd") & "'"
            proc.RunSQL(strSQL, Session("dbName"))

        End If
        InitializeSession()
    End Sub

    ''' <summary>
    ''' Because the button is added in code, it has to be added again on a postback before its Click
    ''' can reach btnAddNew_Click.
    ''' </summary>
    Public Sub CreateButtons()

        ' Create a new button
        Dim btnAddNew As New Button()
        ' LoadData finds this button by the ID "btnAddNew" and does nothing when it is absent, so
        ' the ID and the lookup must match.
        btnAddNew.ID = "btnAddNew"
        btnAddNew.Text = "Add New"
        AddHandler btnAddNew.Click, AddressOf btnAddNew_Click
        ' Add the button to the Panel
        ActionPanel.Controls.Add(btnAddNew)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response by default, so the label updates below run only for
        ' a signed-in user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblTemp As New Label
        ' CType of a missing master-page label gives Nothing, and the Text assignment after it
        ' would then throw.
        lblTemp = CType(Page.Master.FindControl("lblName"), Label)
        lblTemp.Text = Session("usernm")
        lblTemp = CType(Page.Master.FindControl("lblBranch"), Label)
        lblTemp.Text = Session("brnme")
        lblTemp = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblTemp.Text = Session("departmentName")
        lblTemp = CType(Page.Master.FindControl("lblModule"), Label)
        lblTemp.Text = mTitle
    End Sub

    ''' <summary>
    ''' Picks new-document mode when Session("transNo") is empty and view mode otherwise, then fills
    ''' the grids and sets the grid locks. It applies edit mode last. Later blocks override button
    ''' and field states set earlier, so the order of these blocks matters.
    ''' </summary>
    Public Sub LoadData()

        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()

            ' An empty vendor code after GetSession means no header was restored, so pending lines
            ' are discarded. With lblStatus still "New", RemoveUnSavedLine takes its non-Draft
            ' branch.
            If Trim(txtVendorCode.Text) = "" Then RemoveUnSavedLine()

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False
            ' Since lblStatus was just set to "New", printing stays disabled here unless
            ' GetSession changed the label.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            EnableDisableWTList(True)
            Dim btnCtrl As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnCtrl) Then
                btnCtrl.Visible = False
            End If
            txtVendorCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            lnkSearchVendor.Style("display") = "inline"

        Else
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
            Dim btnCtrl As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnCtrl) Then
                btnCtrl.Visible = True
            End If
            btnEdit.Visible = True

            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchVendor.Style("display") = "none"
            btnCopyFrom.Enabled = False

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            ' Any approval status other than empty or "For Edit" hides Edit and Close. For
            ' example, "Approved" hides Edit even on a Draft.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If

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
        ' The grids are filled after both branches, so they show whichever saved or pending rows
        ' exist at this point.
        PopulateItems(Nothing)
        PopulateSchedule()
        PopulateDP()
        ' Open locks the withholding-tax list and the creator's eligible Draft unlocks it. Any
        ' other status keeps the earlier setting: unlocked for a new document and unchanged in
        ' view mode.
        If lblStatus.Text = "Open" Then
            EnableDisableWTList(False)
        ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
            EnableDisableWTList(True)
        End If

        If Session("transNo") = "" Then
            ' For a new document, only the exact string "True" locks the line grid and Apply
            ' Changes. Any other value, including an empty one, leaves them editable. Existing
            ' documents are always locked here.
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

        ' Trim turns a missing session value into an empty string, so the test is simply false
        ' when EditMode was never set. Because this block runs last, it reopens the fields and the
        ' line grid and hides Add New and Edit, whatever the status checks above decided.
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
            Dim btnCtrl As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnCtrl) Then
                btnCtrl.Visible = False
            End If
            btnEdit.Visible = False
            lnkSearchVendor.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False

            EnableDisableGvList(True)
        End If

    End Sub

End Class
