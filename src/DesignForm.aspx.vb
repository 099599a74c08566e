''' <summary>
''' An ASP.NET page that shows, adds, edits and soft-deletes one row of the Design table. The row is
''' chosen by the code stored in Session("code"). On the first request, LoadData picks add mode when
''' that session code is empty and view mode otherwise, filling the fields through ViewData. The
''' button handlers then switch field enabling and button visibility between view, edit and add
''' states. Save and delete build SQL text with each user or session value passed through
''' EscapeSqlText, and run it through a BasePage instance against the database named in
''' Session("dbName"); results are reported in a modal popup.
''' </summary>
Public Class DesignForm
    Inherits System.Web.UI.Page

    Private Sub DesignForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Init runs before Load, so the login check and the master-page labels are handled before
        ' LoadData reads session data.
        InitiatePageDisplay("Design Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Fields are loaded only on the first request, so postbacks keep what the user typed and
        ' the visibility held in view state.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("DesignListForm.aspx")
    End Sub

    Public Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect with one argument ends the request, so the label setup below runs only
        ' when usercd is in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        Dim lnk As New LinkButton

        ' No FindControl result is checked for Nothing, so the master page must define every label
        ' and link named here.
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

        ' An empty title hides the main-menu link and shows change-password and logout; any other
        ' title does the reverse. This page passes "Design Details", so the Else branch applies.
        If mTitle = "" Then
            lnk = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnk.Visible = False
            lnk = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnk.Visible = True
            lnk = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnk.Visible = True
        Else
            lnk = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnk.Visible = True
            lnk = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnk.Visible = False
            lnk = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnk.Visible = False
        End If
    End Sub

    Sub LoadData()

        ' An empty session code means add mode, where only Save and Cancel show. Otherwise the
        ' code box is locked so the key of the loaded row cannot be changed.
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
            txtCode.Enabled = False
            ViewData()
            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    Sub ViewData()
        Dim dr As Object
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim bp As New BasePage

        sSQL = "select code,        description,        Name " & _
                "From Design " & _
                "Where Code='" & EscapeSqlText(Trim(txtCode.Text)) & "' "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        ' Only the first row is used. If no row matches, the description and name boxes keep their
        ' previous text.
        For Each dr In dt.Rows
            txtDescription.Text = dr("description")
            txtName.Text = dr("name")
            Exit For
        Next
    End Sub

    Private Function EscapeSqlText(ByVal value As String) As String
        ' If(value, "") turns Nothing into an empty string, then MySqlHelper.EscapeString escapes
        ' quotes and backslashes so the value can sit inside a single-quoted SQL literal.
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(value, ""))
    End Function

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
        ' Keeping the code locked means the UPDATE's WHERE targets the loaded row, and
        ' ValidateFields skips its duplicate check.
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() Then
            Dim sSQL As String = ""
            Dim bp As New BasePage

            ' The session code, not the text box, decides between insert and update. It is empty
            ' after add-mode LoadData or btnAddNew_Click.
            If Session("code") = "" Then
                sSQL = "Insert Into Design " & _
                        "( code, " & _
                        " name, " & _
                        " description, " & _
                        " isActive, " & _
                        " dtAdded, " & _
                        " addedByUser " & _
                        " ) Values (  " & _
                        "'" & EscapeSqlText(Trim(txtCode.Text)) & "',  " & _
                        "'" & EscapeSqlText(Trim(txtName.Text)) & "',  " & _
                        "'" & EscapeSqlText(Trim(txtDescription.Text)) & "',  " & _
                       "'1', " & _
                      " now(),  " & _
                        "'" & EscapeSqlText(Convert.ToString(Session("usercd"))) & "'" & _
                        " ) "
            Else
                sSQL = "Update Design set  " & _
                            "  name= '" & EscapeSqlText(Trim(txtName.Text)) & "',  " & _
                            "  description = '" & EscapeSqlText(Trim(txtDescription.Text)) & "',  " & _
                            "  dtlastModified = now(),  " & _
                            "  lastModifiedByUser = '" & EscapeSqlText(Convert.ToString(Session("usercd"))) & "' " & _
                        "Where code= '" & EscapeSqlText(Trim(txtCode.Text)) & "'"
            End If

            bp.RunSQL(sSQL, Session("dbName"))
            ShowPopupMessage("Record Successfully Updated!", "Saved!")

            EnableFields(False)
            ' Storing the code moves the page into view mode, so a later save updates this row
            ' instead of inserting it again. For example, after inserting D01, Session("code")
            ' becomes D01 and ViewData reloads it.
            Session("code") = txtCode.Text
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    Function ValidateFields() As Boolean
        ' Checks run in the order code, description, name. The first failure shows its message,
        ' moves focus and returns False, so btnSave_Click does nothing.
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code")
            txtCode.Focus()
            Return False
        End If

        If Trim(txtDescription.Text) = "" Then
            ShowPopupMessage("Please enter a short description", "No Short Description")
            txtDescription.Focus()
            Return False
        End If

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name", "No Name")
            txtName.Focus()
            Return False
        End If

        Dim dtCheck As New DataTable
        Dim sqlCheck As New BasePage

        Dim sSQL As String = ""
        ' An enabled code box means a new record, so only then is the code checked for existence.
        ' The query ignores isActive, so a soft-deleted code still counts as taken.
        If txtCode.Enabled = True Then
            sSQL = "select code From Design " & _
                "Where code='" & EscapeSqlText(Trim(txtCode.Text)) & "'"
            dtCheck = sqlCheck.GetSQLQuery(sSQL, Session("dbName"))

            If dtCheck.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' Clearing the session code makes the next save an INSERT.
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Only ValidatePopUp changes ShowPopupMessage's behaviour; every other value uses btnOk.
    ''' </summary>
    Enum PopupMessageType
        [Error] = 0
        Message = 1
        Warning = 2
        [Success] = 3
        ValidatePopUp = 4
    End Enum

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        ' ValidatePopUp makes btnOk2 the popup's OK control and shows only that button.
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

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim sSQL As String = ""
        Dim bp As New BasePage

        ' Deletion is soft: the row stays, with isactive set to 0 and the deletion time and user
        ' recorded.
        sSQL = "Update Design set  " & _
                    "  isactive = 0,  " & _
                    "  dtDeleted = now(),  " & _
                    "  deletedByUser = '" & EscapeSqlText(Convert.ToString(Session("usercd"))) & "' " & _
               "Where Code = '" & EscapeSqlText(Trim(txtCode.Text)) & "'"
        ' The session code is cleared before redirecting, so the next visit to this page opens in
        ' add mode.
        Session("code") = ""
        bp.RunSQL(sSQL, Session("dbName"))
        Response.Redirect("DesignListForm.aspx")
    End Sub
End Class
