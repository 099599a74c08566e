' Runs the single-record edit page for Karat rows, keyed by the code held in Session("code"). Init
' checks that a user is logged in and fills the master page header, and the first load picks add
' mode (empty code) or view mode (filled code). Edit, Save, Add New and Delete postbacks then
' switch the fields and buttons between those modes. Save validates, then inserts or updates
' depending on Session("code"). Delete marks the row inactive and returns to the list page.
Imports System.Data.OleDb
Partial Public Class KaratForm
    Inherits System.Web.UI.Page

#Region "Enumerations"

    ''' <summary>
    ''' Chooses which OK button ShowPopupMessage wires into the popup; only ValidatePopUp differs
    ''' from the other values.
    ''' </summary>
    Public Enum PopupMessageType
        [Error] = 0
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

#End Region

#Region " Form Events "

    Private Sub KaratForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' The title is never empty here, so the Main Menu link shows and the Change Password and
        ' Logout links are hidden.
        InitiatePageDisplay("Karat Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Button handlers manage mode on postbacks, so reloading here would wipe unsaved edits and
        ' reset the buttons.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("KaratListForm.aspx")
    End Sub

#End Region

#Region "user defined Functions "
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing user code redirects to login, and Response.Redirect ends the request, so the
        ' master labels below are filled only for logged-in users.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")

        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")

        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle

        Dim lnk As New LinkButton
        ' An empty title gives the opposite link layout, with Main Menu hidden and Change Password
        ' and Logout shown.
        If mTitle = "" Then
            lnk = Page.Master.FindControl("MainMenuLink")
            lnk.Visible = False
            lnk = Page.Master.FindControl("ChangePasswordLink")
            lnk.Visible = True
            lnk = Page.Master.FindControl("LogoutLink")
            lnk.Visible = True
        Else
            lnk = Page.Master.FindControl("MainMenuLink")
            lnk.Visible = True
            lnk = Page.Master.FindControl("ChangePasswordLink")
            lnk.Visible = False
            lnk = Page.Master.FindControl("LogoutLink")
            lnk.Visible = False
        End If

    End Sub
    ''' LoadData 'source'
    ''' <remarks>If  = "", add new else display old data </remarks>
    Public Sub LoadData()
        ' A missing session value also counts as empty, because VB's late-bound comparison treats
        ' Nothing as equal to "". That case opens the form in add mode.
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
            Me.txtCode.Text = Session("code")
            ' The code is the record key, so it stays locked in view mode; ValidateFields relies
            ' on this to skip its duplicate check.
            Me.txtCode.Enabled = False
            ViewData()
            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If

    End Sub
    Public Sub ViewData()
        Dim ObjGen As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        ' Apostrophes are doubled so a code like O'X becomes O''X inside the quoted literal.
        sql = "select code, " & _
        "       description, " & _
        "       Name From Karat Where Code='" & Trim(Replace(txtCode.Text, "'", "''")) & "' "
        dt = ObjGen.GetSQLQuery(sql, Session("dbName"))
        ' Only the first matching row is used; if none match, the name and description boxes keep
        ' their previous text.
        For Each drx In dt.Rows
            txtDescription.Text = drx("description")
            txtName.Text = drx("name")
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' '  ClearFields 'source'
    ''' </summary>
    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtDescription.Text = ""
    End Sub
    ''' <summary>
    ''' '  EnableFields 'source'
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' The code stays locked so the update's Where clause targets the loaded record and
        ' ValidateFields skips the duplicate check.
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim sql As String = ""
            Dim ObjGen As New BasePage
            ' An empty session code means add mode, so insert a new active row with the added
            ' timestamp; otherwise update the row matching the locked code.
            If Session("code") = "" Then
                sql = "Insert Into Karat ( " & _
                        "code,  " & _
                        "name,  " & _
                        "description,  " & _
                        "isActive,  " & _
                        "dtAdded,  " & _
                        "addedByUser  " & _
                        ") Values (  " & _
                        "'" & Trim(Replace(txtCode.Text, "'", "''")) & "',  " & _
                        "'" & Trim(Replace(txtName.Text, "'", "''")) & "',  " & _
                        "'" & Trim(Replace(txtDescription.Text, "'", "''")) & "',  " & _
                        "'1',  " & _
                        "now(),  " & _
                        "'" & Session("usercd") & "'" & _
                        " ) "
            Else
                sql = "Update Karat set   " & _
                        " name= '" & Trim(Replace(txtName.Text, "'", "''")) & "',  " & _
                        "  description = '" & Trim(Replace(txtDescription.Text, "'", "''")) & "',  " & _
                        "  dtlastModified = now(),  " & _
                        "  lastModifiedByUser = '" & Session("usercd") & "' " & _
                        "Where code= '" & Trim(Replace(txtCode.Text, "'", "''")) & "'"
            End If
            ObjGen.RunSQL(sql, Session("dbName"))

            ' The same message appears whether the row was inserted or updated.
            ShowPopupMessage("Record Successfully Updated!", "Saved!")
            EnableFields(False)
            ' Storing the code switches later saves to the update branch and lets ViewData reread
            ' the stored values.
            Session("code") = txtCode.Text
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' '  ValidateFields 'source'
    ''' </summary>
    Public Function ValidateFields() As Boolean
        'validate mandatory 
        If Trim(txtCode.Text) = "" Then
            ' Checks run in order code, description, name, and the first failure stops validation
            ' and focuses that box.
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
        '==================================================================
        '==check for duplicates
        '==================================================================
        Dim chkTable As New DataTable
        Dim ObjGEn As New BasePage
        Dim chk As String = ""
        ' The code box is enabled only in add mode. In edit mode, code K1 would match its own row
        ' and always fail, so the lookup is skipped.
        If txtCode.Enabled = True Then
            chk = "select code From Karat Where code='" & Trim(Replace(txtCode.Text, "'", "''")) & "'"
            chkTable = ObjGEn.GetSQLQuery(chk, Session("dbName"))
            ' Any existing row blocks the insert, whether or not it was deleted earlier, because
            ' this query has no isActive filter.
            If chkTable.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' Clearing the session code makes the next save take the insert branch.
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub


    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)

        ' ValidatePopUp makes btnOk2 the popup's OK control; every other type, including the
        ' default Message, uses btnOk.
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
        ' mark as deleted
        Dim sql As String = ""
        Dim ObjGen As New BasePage
        ' The row is kept and marked inactive, with the deleting user and time recorded.
        sql = "Update Karat set   " & _
                " isactive = 0,  " & _
                "  dtDeleted = now(),  " & _
                "  deletedByUser = '" & Session("usercd") & "' " & _
                "Where Code = '" & Replace(Trim(txtCode.Text), "'", "''") & "'"
        ' Clearing the session code makes the form open in add mode if it is reached again without
        ' a newly chosen record.
        Session("code") = ""
        ObjGen.RunSQL(sql, Session("dbName"))
        Response.Redirect("KaratListForm.aspx")
    End Sub
#End Region
End Class
