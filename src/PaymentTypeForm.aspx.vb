' Edits one row of the paytype table. On the first request the page fills the type and price list
' dropdowns, then either clears the form for a new entry or reads the row whose code is in
' Session("code"). That session value is set by the list page and decides the mode: an empty
' string means insert; any other value means the fields start disabled until Edit is pressed, and
' Save updates that code. Save runs ValidateFields first, builds an insert or an update, and then
' either resets for another new record or returns to the list.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class PaymentTypeForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Init runs before Load, so the login check and the header labels are handled before any data
    ''' is read.
    ''' </summary>
    Private Sub PaymentTypeForm_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Payment Type Details")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The dropdowns and fields are filled only on the first request; on postbacks the controls
        ' keep their posted values, and filling them again here would overwrite what the user
        ' chose.
        If Not IsPostBack Then
            PopulateType()
            ' This must run before LoadData, because ViewData selects values in both dropdowns.
            PopulatePricelist()
            LoadData()
        End If
    End Sub
    ''' <summary>
    ''' Builds the fixed list of four payment types. ListItem takes text and then value, and both
    ''' columns hold the same string, so text and value match. ViewData and btnSave_Click depend on
    ''' these values.
    ''' </summary>
    Sub PopulateType()
        With Me
            Dim mTable As New DataTable
            mTable.Columns.Add("value", GetType(String))
            mTable.Columns.Add("display", GetType(String))

            With mTable.Rows
                .Add("Cash", "Cash")
                .Add("Credit Card", "Credit Card")
                .Add("Check", "Check")
                .Add("Bank Transfer", "Bank Transfer")
            End With

            mTable.AcceptChanges()

            For Each mRow In mTable.Rows
                .cboType.Items.Add(New System.Web.UI.WebControls.ListItem(mRow("value"), mRow("display")))
            Next
        End With
    End Sub
    ''' <summary>
    ''' Lists each distinct active price list name once, sorted, using the name as both text and
    ''' value, which is what paytype.pricelist holds. Clearing the list first prevents duplicates if
    ''' this is called again.
    ''' </summary>
    Sub PopulatePricelist()
        With Me
            Dim objBase As New BasePage
            Dim mTable As New DataTable
            Dim mSQLQuery As String = ""
            mSQLQuery = "select distinct listname from pricelist where isactive=1 Order by listname "
            mTable = objBase.GetSQLQuery(mSQLQuery, Session("dbName"))

            .cboPricelist.Items.Clear()
            For Each dr In mTable.Rows
                .cboPricelist.Items.Add(New System.Web.UI.WebControls.ListItem(dr("listname"), dr("listname")))
            Next
        End With

    End Sub
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Response.Redirect("PaymentTypeListForm.aspx")
    End Sub
    ''' <summary>
    ''' Copies the signed-in user's name, branch and department from the session into labels on the
    ''' master page, along with the page title.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the response, so when the session has no user code, neither the label code
        ' below nor later page events run.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim lbl As New Label
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub
    Sub LoadData()
        With Me
            ' An empty session code starts a blank, editable new record with Save shown. Any other
            ' value loads that code read-only with Edit shown.
            If Session("code") = "" Then
                ClearFields()
                EnableFields(True)
                .btnEdit.Visible = False
                .btnSave.Visible = True
                .btnCancel.Visible = True
            Else
                EnableFields(False)
                .txtCode.Text = Session("code")
                ' The code is the key for the lookup in ViewData and is not editable for an
                ' existing record.
                .txtCode.Enabled = False
                ViewData()
                .btnEdit.Visible = True
                .btnSave.Visible = False
                .btnCancel.Visible = True
            End If
        End With
    End Sub
    ''' <summary>
    ''' Looks up the row by the code box and uses only the first match (Exit For). If no row
    ''' matches, the fields keep whatever they already held.
    ''' </summary>
    Sub ViewData()
        With Me
            Dim mTable As New DataTable
            Dim objBase As New BasePage
            Dim mSQLQuery As String = ""
            mSQLQuery = "select paycd,        paynm,        Type,        pricelist,        hold From paytype Where paycd='" & MySqlHelper.EscapeString(Trim(.txtCode.Text)) & "'"
            mTable = objBase.GetSQLQuery(mSQLQuery, Session("dbName"))

            For Each dr In mTable.Rows
                .txtName.Text = dr("paynm")
                ' The stored Type must be one of the four PopulateType items, or setting SelectedValue
                ' throws. A stored price list that is no longer active is added so it can be shown.
                .cboType.SelectedValue = dr("Type")
                If .cboPricelist.Items.FindByValue(dr("pricelist")) Is Nothing Then .cboPricelist.Items.Add(New System.Web.UI.WebControls.ListItem(dr("pricelist"), dr("pricelist")))
                .cboPricelist.SelectedValue = dr("pricelist")
                ' hold is stored as 1 or 0; any value other than 1 leaves the box unchecked.
                If dr("hold") = 1 Then .chkHold.Checked = True Else .chkHold.Checked = False
                Exit For
            Next
        End With
    End Sub
    Sub ClearFields()
        With Me
            .txtCode.Text = ""
            .txtName.Text = ""
            ' SelectedIndex -1 clears the dropdown selection, which ValidateFields then reports as
            ' a missing choice.
            .cboType.SelectedIndex = -1
            .cboPricelist.SelectedIndex = -1
            .chkHold.Checked = False
        End With
    End Sub
    Sub EnableFields(ByVal mEnable As Boolean)
        With Me
            .txtCode.Enabled = mEnable
            .txtName.Enabled = mEnable
            .cboType.Enabled = mEnable
            .cboPricelist.Enabled = mEnable
            .chkHold.Enabled = mEnable
        End With
    End Sub
    ''' <summary>
    ''' Unlocks every field except the code, so the code written back by the update stays the same
    ''' as the key it is matched on.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
        With Me
            EnableFields(True)
            .txtCode.Enabled = False
            .btnEdit.Visible = False
            .btnSave.Visible = True
        End With
    End Sub
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        With Me
            If ValidateFields() = True Then
                Dim mSQLQuery As String = ""
                Dim objBase As New BasePage
                ' Uses the same session test as LoadData. Empty means a new row, which is
                ' inserted; otherwise the existing row is updated.
                If Session("code") = "" Then
                    mSQLQuery = "Insert Into paytype ( paycd,  paynm,  Type,  pricelist,  hold  ) " &
                                "Values (  '" & MySqlHelper.EscapeString(Trim(.txtCode.Text)) & "',  " & _
                                            "'" & MySqlHelper.EscapeString(Trim(.txtName.Text)) & "',  " & _
                                            "'" & MySqlHelper.EscapeString(.cboType.SelectedValue) & "',  " & _
                                            "'" & MySqlHelper.EscapeString(.cboPricelist.SelectedValue) & "',  " & _
                                             "'" & IIf(.chkHold.Checked, 1, 0) & "' "
                    ' hold is written as a quoted '1' or '0' taken from the check box.
                    mSQLQuery = mSQLQuery & " ) "
                Else
                    mSQLQuery = "Update paytype set    paycd= '" & MySqlHelper.EscapeString(Trim(.txtCode.Text)) & "',  " & _
                                                    "  paynm = '" & MySqlHelper.EscapeString(Trim(.txtName.Text)) & "',  " & _
                                                    "  Type= '" & MySqlHelper.EscapeString(.cboType.SelectedValue) & "',  " & _
                                                    "  pricelist = '" & MySqlHelper.EscapeString(.cboPricelist.SelectedValue) & "',  " & _
                                                    "  hold = '" & IIf(.chkHold.Checked, 1, 0) & "' "
                    ' The row is matched on the session code rather than the text box, so the row
                    ' that ViewData loaded is the one changed.
                    mSQLQuery = mSQLQuery & "Where paycd= '" & MySqlHelper.EscapeString(Trim(Session("code"))) & "'"
                End If
                objBase.RunSQL(mSQLQuery, Session("dbName"))
                ' Yes resets the session code to an empty string so the next Save inserts instead
                ' of updating the row just saved; No returns to the list.
                If MsgBox("Record Successfully Saved!" & vbCrLf & "Do you want to add new record?", vbQuestion + vbYesNo + vbDefaultButton2, "Saved!") = vbYes Then
                    Session("code") = ""
                    ClearFields()
                    EnableFields(True)
                    .btnEdit.Visible = False
                    .btnSave.Visible = True
                    .btnCancel.Visible = True
                Else
                    Response.Redirect("PaymentTypeListForm.aspx")
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Checks the fields in order and stops at the first failure, focusing that control and
    ''' returning False. It returns True only when every check passes.
    ''' </summary>
    Function ValidateFields() As Boolean
        With Me
            ValidateFields = False
            If Trim(.txtCode.Text) = "" Then
                MsgBox("Please enter a code.", vbExclamation, "No Code")
                .txtCode.Focus()
                Exit Function
            ElseIf Trim(.txtName.Text) = "" Then
                MsgBox("Please enter a Name.", vbExclamation, "No Name")
                .txtName.Focus()
                Exit Function
            ElseIf .cboType.SelectedIndex = -1 Then
                MsgBox("Please select a Type.", vbExclamation, "No Type")
                .cboType.Focus()
                Exit Function
            ElseIf .cboPricelist.SelectedIndex = -1 Then
                MsgBox("Please select a Price List.", vbExclamation, "No Price List")
                .cboPricelist.Focus()
                Exit Function
            Else
                Dim mTable As New DataTable
                Dim objBase As New BasePage
                Dim mSQLQuery As String = ""
                ' The duplicate check runs only while the code box is enabled, which happens only
                ' for a new record; in edit mode the lookup would always find the row itself. For
                ' example, entering code "CC" when a row "CC" already exists stops the save.
                If .txtCode.Enabled = True Then
                    mSQLQuery = "select paycd,        paynm,        Type,        pricelist,        hold From paytype Where paycd='" & MySqlHelper.EscapeString(Trim(.txtCode.Text)) & "'"
                    mTable = objBase.GetSQLQuery(mSQLQuery, Session("dbName"))
                    If mTable.Rows.Count > 0 Then
                        MsgBox("Code already exists", vbExclamation, "Code exists")
                        .txtCode.Focus()
                        Exit Function
                    End If
                End If
            End If
            ValidateFields = True
        End With
    End Function
End Class
