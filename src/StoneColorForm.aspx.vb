' Shows and edits one stone color record, chosen by the code kept in Session("code"): an empty
' code opens the form blank for a new entry, and any other code loads that row read-only. The
' header labels come from session values at Init, and the form data loads only on the first
' request. The button handlers then switch between view, edit and new modes by changing which
' fields are enabled and which buttons are visible. Save inserts or updates depending on
' Session("code"), and Delete marks the row inactive instead of removing it.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class StoneColorForm
    Inherits System.Web.UI.Page

    Private Sub StoneColorForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' A non-empty title is passed, so the master page shows the main menu link and hides
        ' change-password and logout.
        Me.InitiatePageDisplay("Stone Color Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On postbacks the controls keep their values through view state, so reloading here would
        ' overwrite what the user typed.
        If Not (IsPostBack) Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("StoneColorListForm.aspx")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a logged-in user the request is redirected to the login page, and
        ' Response.Redirect ends the response before the master labels are filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim Label As New Label
        Label = CType(Page.Master.FindControl("lblName"), Label)
        Label.Text = Session("usernm")

        Label = CType(Page.Master.FindControl("lblBranch"), Label)
        Label.Text = Session("brnme")

        Label = CType(Page.Master.FindControl("lblDepartment"), Label)
        Label.Text = Session("departmentName")

        Label = CType(Page.Master.FindControl("lblModule"), Label)
        Label.Text = mTitle

        Dim lbl As New LinkButton
        ' An empty title gives the opposite set of links, showing change-password and logout and
        ' hiding the main menu.
        If mTitle = "" Then
            lbl = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lbl.Visible = False
            lbl = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lbl.Visible = True
            lbl = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lbl.Visible = True
        Else
            lbl = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lbl.Visible = True
            lbl = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lbl.Visible = False
            lbl = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lbl.Visible = False
        End If
    End Sub

    Public Sub LoadData()
        ' Session("code") is the mode switch for the whole page: empty means a new record,
        ' otherwise it is the key of the record to show.
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            txtCode.Text = Session("code")
            ' The code is the key for updates, and leaving it disabled also tells ValidateFields
            ' to skip the duplicate check.
            txtCode.Enabled = False
            ViewData()
            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True

        End If
    End Sub

    Public Sub ViewData()
        Dim DB As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""

        mSQL = "select code, " & _
                "       description, " & _
                "       Name " & _
                "From StoneColor " & _
                "Where Code='" & EscapeSqlText(Trim(txtCode.Text)) & "' "

        dt = DB.GetSQLQuery(mSQL, Session("dbName"))
        ' Only the first matching row is used; if no row matches, the text boxes keep whatever
        ' they already held.
        For Each dr In dt.Rows
            txtDescription.Text = dr("description")
            txtName.Text = dr("name")
            Exit For
        Next
    End Sub

    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtDescription.Text = ""
    End Sub

    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' The code stays locked while editing because it is the WHERE key of the update and is
        ' never rewritten.
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = False Then
            Exit Sub
        End If

        Dim mSQL As String = ""
        Dim DB As New BasePage
        ' The insert or update choice comes from the session and not from the fields, so after Add
        ' New the same typed code is inserted as a new row.
        If Session("code") = "" Then
            mSQL = "Insert Into StoneColor ( " & _
                            "code, " & _
                            " name, " & _
                            " description, " & _
                            " isActive, " & _
                            " dtAdded, " & _
                            " addedByUser " & _
                            " ) Values ( " & _
                            " '" & EscapeSqlText(Trim(txtCode.Text)) & "', " & _
                            " '" & EscapeSqlText(Trim(txtName.Text)) & "', " & _
                            " '" & EscapeSqlText(Trim(txtDescription.Text)) & "', " & _
                            " '1', " & _
                            " now(), " & _
                            " '" & EscapeSqlText(Session("usercd")) & "'" & _
                            " ) "

        Else
            mSQL = "Update StoneColor set " & _
                                "   name= '" & EscapeSqlText(Trim(txtName.Text)) & "', " & _
                                "   description = '" & EscapeSqlText(Trim(txtDescription.Text)) & "', " & _
                                "   dtlastModified = now(), " & _
                                "   lastModifiedByUser = '" & EscapeSqlText(Session("usercd")) & "' " & _
                                "Where code= '" & EscapeSqlText(Trim(txtCode.Text)) & "'"

        End If
        DB.RunSQL(mSQL, Session("dbName"))
        ShowPopupMessage("Record Successfully Updated!", "Saved!", PopupMessageType.Message)
        EnableFields(False)

        ' From here on the record counts as existing, so a second Save in this session runs an
        ' update and not a second insert.
        Session("code") = txtCode.Text
        ViewData()
        btnEdit.Visible = True
        btnSave.Visible = False
        btnDelete.Visible = True
        btnAddNew.Visible = True
    End Sub

    ''' <summary>
    ''' Checks run in the order code, description, name, then duplicate code; the first failure
    ''' shows its popup, focuses that box and returns False.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code", PopupMessageType.Message)
            txtCode.Focus()
            Return False
        End If

        If Trim(txtDescription.Text) = "" Then
            ShowPopupMessage("Please enter a short description", "No Short Description", PopupMessageType.Message)
            txtDescription.Focus()
            Return False
        End If
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name", "No Name", PopupMessageType.Message)
            txtName.Focus()
            Return False
        End If

        Dim dt As New DataTable
        Dim DB As New BasePage
        Dim mSQL As String = ""

        ' txtCode is enabled only in new-record mode, set by LoadData or Add New, so the lookup
        ' runs only before an insert.
        If txtCode.Enabled = True Then
            'Do not allow duplicates
            mSQL = "select code From StoneColor Where code='" & EscapeSqlText(Trim(txtCode.Text)) & "'"
            dt = DB.GetSQLQuery(mSQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists", PopupMessageType.Message)
                txtCode.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' Clearing the session code puts the page into insert mode for the next Save.
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    Private Sub ShowPopupMessage(message As String, messageHeading As String, Optional messageType As PopupMessageType = PopupMessageType.Message)
        ' ValidatePopUp makes btnOk2 the popup's OK control, and every other type uses btnOk; each
        ' call in this file passes Message.
        If messageType = PopupMessageType.ValidatePopUp Then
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
    Enum PopupMessageType
        ''' <summary>
        ''' Error is a reserved word in Visual Basic, so the member name is written in brackets.
        ''' </summary>
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim mSQL As String = ""
        Dim DB As New BasePage

        ' Deleting is soft: the row stays in the table with isactive set to 0 and a record of who
        ' deleted it and when.
        mSQL = "Update StoneColor set " & _
                       "   isactive = 0, " & _
                       "   dtDeleted = now(), " & _
                       "   deletedByUser = '" & EscapeSqlText(Session("usercd")) & "' " & _
                       "Where Code = '" & EscapeSqlText(Trim(txtCode.Text)) & "'"
        ' The session code is cleared before the redirect, because Response.Redirect ends the
        ' request and no line after it runs.
        Session("code") = ""
        DB.RunSQL(mSQL, Session("dbName"))
        Response.Redirect("StoneColorListForm.aspx")
    End Sub

    Private Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        ' Backslashes are doubled and single quotes are doubled, so a\b'c becomes a\\b''c inside
        ' the quoted SQL literal; a Nothing value gives an empty string.
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function
End Class
