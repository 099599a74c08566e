' Shows one currency record from the Currencies table and lets the user add, edit or soft-delete
' it. The session value "currencyCode" sets the mode: empty means a new record, and any other
' value loads that record read-only on the first request. Button handlers switch which buttons are
' visible and whether the text boxes are enabled. Save and Delete build SQL text from escaped
' values and run it through a BasePage helper against the database named in the session. All
' feedback goes through one modal popup.
Imports System.Web.UI.WebControls

Public Class CurrencyForm
    Inherits System.Web.UI.Page
    Private Sub CurrencyForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Init runs before Load, so the login check and the master-page header labels are handled
        ' before any data is loaded.
        InitiatePageDisplay("Currency Details")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This runs only on the first request. On postbacks, view state keeps the field values and
        ' button states, and reloading here would overwrite what the user typed.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("CurrencyListForm.aspx")
    End Sub
    Public Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect with one argument ends the response, so a visitor with no user code
        ' never reaches the label lookups.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        ''menu haader labels
        Dim lbl As New Label
        ' The header labels belong to the master page, so they are found by ID there rather than
        ' on this page.
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub
    Public Sub LoadData()
        ' An empty session code puts the page in new-record mode, with editable fields and only
        ' Save and Cancel shown. Any other code gives read-only view mode.
        If Session("currencyCode") = "" Then
            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            txtCode.Text = Session("currencyCode")
            ' The code is the record key and stays locked for existing records, even after Edit
            ' re-enables the other field.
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
        Dim pageHelper As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        ' The lookup reads txtCode, so callers must fill that box before calling ViewData.
        sql = "select currencyCode,        currencyName " & _
        "From Currencies " & _
        "Where currencyCode='" & EscapeSqlText(Trim(txtCode.Text)) & "' "
        dt = pageHelper.GetSQLQuery(sql, Session("dbName"))
        ' Only the first matching row is used. If no row matches, txtName keeps whatever it
        ' already held.
        For Each row In dt.Rows
            txtName.Text = row("currencyName")
            Exit For
        Next
    End Sub
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        ' Backslashes are doubled first and then quotes, so a\b'c becomes a\\b''c. Nothing becomes
        ' an empty string.
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function
    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
    End Sub
    Public Sub EnableFields(mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
    End Sub
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If ValidateFields() Then
            Dim sql As String = ""
            Dim pageHelper As New BasePage
            ' The session code, not the form, chooses between insert and update. The update is
            ' keyed by txtCode, which is locked to that same code in edit mode.
            If Session("currencyCode") = "" Then
                sql = "Insert Into Currencies (" &
                " currencyCode, " &
                " currencyName, " &
                " isActive, " &
                " dtAdded, " &
                " addedByUser " &
                " ) Values ( " &
                " '" & EscapeSqlText(Trim(txtCode.Text)) & "', " &
                " '" & EscapeSqlText(Trim(txtName.Text)) & "', " &
                " '1', " &
                " now(), " &
                " '" & EscapeSqlText(Session("usercd")) & "'" &
                " ) "
            Else
                sql = "Update Currencies set    " & _
                "currencyName = '" & EscapeSqlText(Trim(txtName.Text)) & "', " &
                "   dtlastModified = now(), " &
                "   lastModifiedByUser = '" & EscapeSqlText(Session("usercd")) & "' " &
                "Where currencyCode= '" & EscapeSqlText(Trim(txtCode.Text)) & "'"
            End If
            Try
                pageHelper.RunSQL(sql, Session("dbName"))
                ShowPopupMessage("Record Successfully Updated!", "Saved!", PopupMessageType.Message)
                EnableFields(False)
                ' Storing the saved code means later saves take the update branch, and Delete
                ' targets this record.
                Session("currencyCode") = txtCode.Text
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnDelete.Visible = True
                btnAddNew.Visible = True
            Catch Ex As Exception
                ' On failure the fields and buttons stay in their editable state, so the user can
                ' correct the input and save again.
                ShowPopupMessage("Error:" & Replace(Ex.Message, "'", ""), "Error!", PopupMessageType.Message)
            End Try
        End If
    End Sub
    Public Function ValidateFields() As Boolean
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code", PopupMessageType.Message)
            txtCode.Focus()
            Return False
        End If
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name", "No Name", PopupMessageType.Message)
            txtName.Focus()
            Return False
        End If
        Dim dt As New DataTable
        Dim pageHelper As New BasePage
        Dim sql As String = ""
        ' The code box is enabled only for a new record, so the duplicate check runs just before
        ' inserts.
        If txtCode.Enabled = True Then
            sql = "select currencyCode " & _
            "From currencies " & _
            "Where currencyCode='" & EscapeSqlText(Trim(txtCode.Text)) & "'"
            dt = pageHelper.GetSQLQuery(sql, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists", PopupMessageType.Message)
                txtCode.Focus()
                Return False
            End If
        End If
        Return True
    End Function
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddNew.Click
        ' Clearing the session code makes the next Save insert a new row instead of updating the
        ' current one.
        Session("currencyCode") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        ' Only ValidatePopUp changes behaviour. It makes the second OK button the popup's OK
        ' control, and every other type uses btnOk.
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
        Dim sql As String = ""
        Dim pageHelper As New BasePage
        ' This is a soft delete: the row is kept and marked inactive, with a deletion time and
        ' user recorded.
        sql = "Update currencies set    " & _
        "isactive = 0, " & _
        "   dtDeleted = now(), " & _
        "   deletedByUser = '" & EscapeSqlText(Session("usercd")) & "' " & _
        "Where currencyCode = '" & EscapeSqlText(Trim(Session("currencyCode"))) & "'"
        ' The SQL text already holds the code, so clearing the session here does not change which
        ' row is updated.
        Session("currencyCode") = ""
        pageHelper.RunSQL(sql, Session("dbName"))
        Response.Redirect("CurrencyListForm.aspx")
    End Sub
End Class
