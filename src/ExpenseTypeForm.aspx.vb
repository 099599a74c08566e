' Maintains one expense type record (code, description and on-hold flag) in the Expensetype table.
' The Session "code" value decides the mode. When it is empty, the page is for a new record and
' the fields are editable. Otherwise the matching row is loaded read-only and can be switched to
' editing, with the code kept locked. Save validates the fields, builds an insert or update
' statement with quotes doubled by EscapeSql, runs it through BasePage, then stores the saved code
' in Session and rereads the row. Messages appear in a modal popup driven by ShowPopupMessage.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class ExpenseTypeForm
    Inherits System.Web.UI.Page
#Region "Page Events"
    ''' <summary>
    ''' Runs at Init so an anonymous request is redirected before Load, and the master-page labels
    ''' are filled on every request, postbacks included.
    ''' </summary>
    Private Sub ExpenseTypeForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Expense Type Details")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request sets the mode and loads the record; on postbacks the controls
        ' keep their values and states from view state, so reloading here would overwrite what the
        ' user typed.
        If Not IsPostBack Then
            Call LoadData()
        End If
    End Sub
    ''' <summary>
    ''' Leaves without saving; Session code is left unchanged.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("ExpenseTypeListForm.aspx")
    End Sub
#End Region
#Region "Page Specific Functions"
    Sub InitiatePageDisplay(mTitle As String)

        'Check first if there is an active user
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Display User Name on MasterPage
        Dim lblLabel As New Label
        lblLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblLabel.Text = Session("usernm")

        'Display Branch Name on MasterPage
        lblLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblLabel.Text = Session("brnme")

        'Display Department Name on MasterPage
        lblLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblLabel.Text = Session("departmentName")

        '//'Display Page Title - ModuleName
        lblLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblLabel.Text = mTitle

        '//'Hide Main Menu link and Change Password link if viewing the Main Menu
        Dim lnkLink As New LinkButton
        ' An empty title marks the main menu, which shows Change Password and Logout instead of
        ' the Main Menu link; the title passed in this file is not empty, so the Else branch
        ' applies here.
        If mTitle = "" Then
            lnkLink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkLink.Visible = False
            lnkLink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkLink.Visible = True
            lnkLink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkLink.Visible = True
        Else
            lnkLink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkLink.Visible = True
            lnkLink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkLink.Visible = False
            lnkLink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkLink.Visible = False
        End If

    End Sub
    Sub LoadData()
        ' An empty code means a new record: blank, editable fields with Save and Cancel. Any other
        ' value is the key of an existing row, which is shown read-only with Add New and Edit.
        If Session("code") = "" Then
            Call ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnAddNew.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            ' The code box is filled before ViewData because ViewData reads its key from txtCode,
            ' not from Session.
            txtCode.Text = Session("code")
            txtCode.Enabled = False
            Call ViewData()
            btnAddNew.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True

        End If
    End Sub

    Private Function EscapeSql(ByVal value As String) As String
        ' Doubles each single quote so the value stays inside a quoted SQL literal, e.g. it's
        ' becomes it''s.
        Return Replace(value, "'", "''")
    End Function

    Sub ViewData()
        Dim dt As New DataTable
        Dim mBase As New BasePage
        Dim sSQL As String = ""

        sSQL = "select expCode,        expDesc,        onHold " & _
                "From Expensetype " & _
                "Where expcode='" & EscapeSql(Trim(txtCode.Text)) & "'"

        ' Session dbName is passed to BasePage as the database to query.
        dt = mBase.GetSQLQuery(sSQL, Session("dbName"))
        Dim drow As Object
        ' Only the first matching row is used; if no row is found, the description and check box
        ' keep their current values.
        For Each drow In dt.Rows
            txtName.Text = drow("expDesc")
            ' onHold holds a number: 1 checks the box and any other value clears it.
            If drow("onHold") = 1 Then
                chkHold.Checked = True
            Else
                chkHold.Checked = False
            End If

            Exit For
        Next
    End Sub

    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        chkHold.Checked = False
    End Sub

    Sub EnableFields(mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        chkHold.Enabled = mEnable
    End Sub

    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        'Set page display to edit mode
        EnableFields(True)
        ' The code stays locked while editing, which also makes ValidateFields skip its duplicate
        ' check and keeps the updated code equal to Session code.
        txtCode.Enabled = False

        'Edit access only
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnSave.Visible = True

    End Sub

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then 'Save record
            Dim sSQL As String = ""
            Dim mBase As New BasePage
            ' The same Session test as in LoadData picks an insert for a new record and an update
            ' for an existing one.
            If Session("code") = "" Then
                '//Query insert
                sSQL = "Insert Into Expensetype ( expCode, " & _
                                                " expDesc, " & _
                                                " onHold " & _
                                                " ) Values ( " & _
                            " '" & EscapeSql(Trim(txtCode.Text)) & "', " & _
                            " '" & EscapeSql(Trim(txtName.Text)) & "', " & _
                            " '" & IIf(chkHold.Checked, 1, 0) & "' " & _
                          " ) "
            Else
                ' Matches the row by the code held in Session; because the code box is locked in
                ' edit mode, expCode is rewritten with its own value, and the flag is sent as the
                ' quoted text '1' or '0'.
                sSQL = "Update Expensetype set " & _
                        "   expCode= '" & EscapeSql(Trim(txtCode.Text)) & "', " & _
                        "   expDesc = '" & EscapeSql(Trim(txtName.Text)) & "', " & _
                        "   onhold = '" & IIf(chkHold.Checked, 1, 0) & "' " & _
                        "Where expCode= '" & EscapeSql(Trim(Session("code"))) & "'"
            End If

            ' Once the statement runs, Session code takes the entered code so a later load or save
            ' treats the record as existing, and ViewData rereads it to show what was stored.
            mBase.RunSQL(sSQL, Session("dbName"))

            'Refresh page
            Session("code") = txtCode.Text
            EnableFields(False)
            ShowPopupMessage("Record Successfully Saved!", "Saved!", PopupMessageType.Message)

            Call ViewData()

            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    Function ValidateFields() As Boolean
        ' Checks run in order and stop at the first failure, which shows a message and moves focus
        ' to the offending box.
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code.", "No Code!", PopupMessageType.Message)
            txtCode.Focus()
            Return False
        End If

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a description.", "No Description!", PopupMessageType.Message)
            txtName.Focus()
            Return False
        End If
        Dim dt As New DataTable
        Dim mBase As New BasePage
        Dim sSQL As String = ""
        ' txtCode is enabled only while a new record is being entered, so only inserts are checked
        ' for an existing code; an edit keeps its own code.
        If txtCode.Enabled = True Then
            '//Check for duplication
            sSQL = "select expCode,        expDesc " & _
                    "From expenseType " & _
                    "Where expCode='" & EscapeSql(Trim(txtCode.Text)) & "'"

            dt = mBase.GetSQLQuery(sSQL, Session("dbName"))
            ' Any returned row means the code is already taken, and nothing is saved.
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists", PopupMessageType.Message)
                txtCode.Focus()
                Return False
            End If
        End If
        Return True
    End Function

#End Region

#Region "Message Popup Methods"
    ''' <summary>
    ''' ShowPopupMessage handles ValidatePopUp differently; every other value shares the default OK
    ''' button.
    ''' </summary>
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum


    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        ' The popup's OK control switches between two buttons, with only the matching one visible,
        ' so ValidatePopUp closes through btnOk2 and every other type closes through btnOk.
        If (messageType = PopupMessageType.ValidatePopUp) Then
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


    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' Clearing Session code puts the page into new-record mode, so the next save inserts and
        ' ValidateFields checks for a duplicate code.
        Session("code") = ""

        Call ClearFields()
        EnableFields(True)


        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True

    End Sub


#End Region

End Class
