' Shows and edits one row of the ItemClass table, switching between a new-record mode and an
' existing-record mode according to the "code" session value. Init fills the master page labels
' and sends users with no "usercd" session value to the login page, and the first Load calls
' LoadData to either clear the fields or fetch the row through ViewData. The Edit, Save, Add New
' and Delete handlers toggle button visibility to move between the modes. The session "code" is
' shared state: Save reads it to choose insert or update and then sets it, while Add New and
' Delete clear it. Every user message goes through one modal popup.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QConstants
Imports VB = Microsoft.VisualBasic

Partial Public Class ItemClassForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs at Init, before Load, so a request with no logged-in user is redirected before LoadData
    ''' reads anything.
    ''' </summary>
    Private Sub ItemClassForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Item Classification Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then

            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("ItemClassListForm.aspx")
    End Sub

    ''' <summary>
    ''' Response.Redirect with this overload ends the request, so the label lookups below never run
    ''' for a missing login.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If (Session.Item("usercd") = Nothing) Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lbl As New Label
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session.Item("usernm")

        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session.Item("brnme")

        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session.Item("departmentName")

        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

        Dim lnk As New LinkButton

        ' An empty title shows Change Password and Logout and hides Main Menu, and any other title
        ' does the reverse, so this page's "Item Classification Details" title shows only Main
        ' Menu.
        If mTitle = "" Then
            lnk = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnk.Visible = False

            lnk = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnk.Visible = True

            lnk = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnk.Visible = True
        Else
            lnk = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnk.Visible = True

            lnk = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnk.Visible = False

            lnk = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnk.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' A missing session value compares equal to "" in this loose VB comparison, so a first visit
    ''' with no code chosen also opens in new-record mode.
    ''' </summary>
    Sub LoadData()

        If Session.Item("code") = "" Then


            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True

        Else

            EnableFields(False)
            ' The code is written into the text box before ViewData because ViewData builds its
            ' query from txtCode.
            txtCode.Text = Session.Item("code")
            txtCode.Enabled = False
            ViewData()

            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Only the first matching row is copied into the fields, and if no row matches, the
    ''' description and name boxes keep their current contents.
    ''' </summary>
    Sub ViewData()

        Dim db As New BasePage
        Dim dtTable As New DataTable
        Dim mSQL As String = ""
        mSQL = "select code," & _
               "        description," & _
               "        Name " & _
               "From ItemClass " & _
               "Where Code='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "' "

        dtTable = db.GetSQLQuery(mSQL, Session.Item("dbName"))
        For Each row1 As Object In dtTable.Rows
            ' The row is declared as Object, so these lookups are late-bound, and the column names
            ' are resolved at run time.
            txtDescription.Text = row1("description")
            txtName.Text = row1("name")
            Exit For
        Next
    End Sub

    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtDescription.Text = ""
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim SQL As String = ""
            Dim db As New BasePage

            ' An empty session code means the row does not exist yet, so it is inserted as active
            ' with the creation time and user, and otherwise the existing row is updated by code.
            If Session.Item("code") = "" Then
                SQL = "Insert Into ItemClass (" & _
                       " code, " & _
                       " name, " & _
                       " description, " & _
                       " isActive, " & _
                       " dtAdded, " & _
                       " addedByUser " & _
                       " ) Values ( " & _
                       " '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "', " & _
                       " '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "', " & _
                       " '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "', " & _
                       " '1', " & _
                       " now(), " & _
                       " '" & Session.Item("usercd") & "'" & _
                       " ) "
            Else
                ' The code itself is never changed here because the code box is disabled in edit
                ' mode and serves only as the key.
                SQL = "Update ItemClass set " & _
                       "   name= '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "', " & _
                       "   description = '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "', " & _
                       "   dtlastModified = now(), " & _
                       "   lastModifiedByUser = '" & Session.Item("usercd") & "' " & _
                       "Where code= '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"
            End If
            db.RunSQL(SQL, Session.Item("dbName"))
            ShowPopupMessage("Record Successfully Updated!", "Saved!", PopupMessageType.Message)

            EnableFields(False)
            ' Storing the saved code makes any further Save on this page an update rather than a
            ' second insert, and ViewData then reloads the stored values.
            Session.Item("code") = txtCode.Text
            ViewData()

            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Checks run in the order code, description, then name, and the first blank field stops
    ''' validation with a popup and moves focus to that field.
    ''' </summary>
    Function ValidateFields() As Boolean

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

        Dim dtTable As New DataTable
        Dim db As New BasePage

        Dim SQL As String = ""
        ' The code box is enabled only in new-record mode, since btnEdit_Click and LoadData
        ' disable it, so the duplicate check applies only to inserts.
        If txtCode.Enabled = True Then
            SQL = "select code From ItemClass " & _
                  "Where code='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"

            dtTable = db.GetSQLQuery(SQL, Session.Item("dbName"))
            ' Any existing row with this code blocks the insert, whether or not it is active.
            If dtTable.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists", PopupMessageType.Message)
                txtCode.Focus()
                Return False
            End If
        End If

        Return True
    End Function
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' Clearing the session code makes the next Save insert a new row instead of updating the
        ' one just shown.
        Session.Item("code") = ""
        ClearFields()

        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub
    ''' <summary>
    ''' For ValidatePopUp the popup's OK control becomes btnOk2 and only btnOk2 is shown, and for
    ''' every other type it becomes btnOk, so only one OK button is visible at a time.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)

        If messageType = PopupMessageType.ValidatePopUp Then
            'Use this if you want to validate before deleting something. This message pops up and you cannot delete until u choose the OK item on the popup
            'if you dont want to confirm you can tweek this by making the cancel control id a panel with visible false on clicking it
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
    ''' <summary>
    ''' The delete is soft: the row stays in the table with isActive set to 0 and the deletion time
    ''' and user recorded.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim SQL As String = ""
        Dim db As New BasePage


        SQL = "Update ItemClass set " & _
              "   isactive = 0, " & _
              "   dtDeleted = now(), " & _
              "   deletedByUser = '" & Session.Item("usercd") & "' " & _
              "Where Code = '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"
        ' The session code is cleared so that the next visit to this page opens in new-record mode
        ' and not on the deleted row.
        Session.Item("code") = ""


        db.RunSQL(SQL, Session.Item("dbName"))
        Response.Redirect("ItemClassListForm.aspx")

    End Sub
    ''' <summary>
    ''' Only ValidatePopUp changes how ShowPopupMessage behaves, and Error, Message, Warning and
    ''' Success all take the same branch there.
    ''' </summary>
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

End Class
