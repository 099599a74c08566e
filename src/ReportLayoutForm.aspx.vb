' Edits one row of the RPTLOUT report-layout table, chosen by the layout ID held in
' Session("code"), where an empty code means a new record is being added. On the first request
' Page_Load fills the module list and then either clears the form or loads the row through
' ViewData. The save button runs ValidateFields, then builds an INSERT or an UPDATE from the form
' values, re-reads the ID for inserts and reloads the row. All SQL goes through BasePage against
' the database named in Session("dbName"), with each value escaped by SqlText. Delete only flags
' the row inactive and then returns to the list page.
Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.IO
Imports MySql.Data.MySqlClient

Partial Public Class ReportLayoutForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Runs at Init so the login check and the master-page header labels are done before Load and
    ''' any click handlers.
    ''' </summary>
    Private Sub ReportLayoutForm_Init(sender As Object, e As EventArgs) Handles Me.Init

        InitiatePageDisplay("Report Layout Details")

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Only the first request loads from the database; postbacks keep the field values and
        ' button states through view state.
        If Not IsPostBack Then

            ' Must run before LoadData, because ViewData sets cboModule.SelectedValue, and a
            ' ListControl throws when that value is not among its items.
            PopulateModules()

            LoadData()

        End If

    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Response.Redirect("ReportLayoutListForm.aspx")

    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)


        ' Response.Redirect ends the response by default, so with no logged-in user the label code
        ' below does not run.
        If Session("usercd") = Nothing Then

            Response.Redirect("~/LoginForm.aspx")

        End If

        Dim lbl As New Label

        ' Each label is found on the master page and filled from values stored in the session at
        ' login.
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

        ' An empty session code puts the form in add mode: blank, editable fields, with only Save
        ' and Cancel shown.
        If Session("code") = "" Then

            ClearFields()

            EnableFields(True)

            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True

        Else

            ' View mode keeps fields read-only until Edit is clicked; the ID box stays disabled in
            ' every mode.
            EnableFields(False)

            txtID.Text = Session("code")
            txtID.Enabled = False

            ViewData()

            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True

        End If

    End Sub

    Sub PopulateModules()

        Dim dtModules As New DataTable
        Dim cr As New BasePage
        Dim sqlData As String = ""

        ' Lists active child menus that have a real URL, in menuID order, as the modules a layout
        ' can belong to.
        sqlData = "select menuID, " & _
                "       title from menu m where m.isactive=1 " & _
                "       and m.parentMenuID <> 0 " & _
                "       and m.url <> 'javascript:;' Order by m.menuID "

        dtModules = cr.GetSQLQuery(sqlData, Session("dbName"))

        cboModule.Items.Clear()

        ' The "0" placeholder is what ClearFields selects and what ValidateFields rejects as no
        ' module chosen.
        cboModule.Items.Add(New System.Web.UI.WebControls.ListItem("Select Module", "0"))

        For Each drw In dtModules.Rows

            cboModule.Items.Add(New System.Web.UI.WebControls.ListItem(drw("title"), drw("menuID")))

        Next

    End Sub

    Sub ViewData()

        Dim cr As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        strSQL = "select layoutID, " & _
                "       LayoutName,  " & _
                "       moduleID,   " & _
                "       author,   " & _
                "       reportType,   " & _
                "       docType,   " & _
                "       spName,   " & _
                "       crystalReportName,   " & _
                "       crystalPath, " & _
                "       isActive " & _
                "From RPTLOUT  " & _
                "Where layoutID ='" & SqlText(Trim(txtID.Text)) & "' "

        dt = cr.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the first returned row is used, because of Exit For; if no row matches, the fields
        ' keep their current values.
        For Each dr In dt.Rows
            txtName.Text = dr("LayoutName")
            cboModule.SelectedValue = dr("moduleID")
            txtAuthor.Text = dr("author")
            cboReportType.SelectedValue = dr("reportType")
            cboDocType.SelectedValue = dr("docType")
            txtSPName.Text = dr("spName")
            txtCrystalReportName.Text = dr("crystalReportName")
            txtCrystalReportPath.Text = dr("crystalPath")

            ' Layouts whose author is SYSTEM, in any letter case, are shown but cannot be edited
            ' or deleted from this page.
            If UCase(dr("author")) = "SYSTEM" Then
                btnEdit.Enabled = False
                btnDelete.Enabled = False
            End If

            Exit For
        Next

    End Sub

    Sub ClearFields()
        txtID.Text = ""
        txtName.Text = ""
        ' Relies on the "0" placeholder added by PopulateModules being present.
        cboModule.SelectedValue = "0"
        txtAuthor.Text = ""
        cboReportType.SelectedIndex = 0
        cboDocType.SelectedIndex = 0
        txtSPName.Text = ""
        txtCrystalReportName.Text = ""
        txtCrystalReportPath.Text = ""
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)

        ' The ID is never typed by the user; the INSERT omits layoutID and btnSave_Click reads the
        ' new value back after saving.
        txtID.Enabled = False
        txtName.Enabled = mEnable
        cboModule.Enabled = mEnable
        txtAuthor.Enabled = mEnable
        cboReportType.Enabled = mEnable
        cboDocType.Enabled = mEnable
        txtSPName.Enabled = mEnable
        txtCrystalReportName.Enabled = mEnable
        txtCrystalReportPath.Enabled = mEnable

    End Sub

    ''' <summary>
    ''' Switches the loaded record into edit mode; Session("code") stays set, so Save will take the
    ''' UPDATE branch.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click

        EnableFields(True)

        txtID.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False

    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Dim strSQL As String
        Dim cr As BasePage
        Dim dt As DataTable

        If ValidateFields() = True Then

            strSQL = ""
            cr = New BasePage

            ' The same session flag as LoadData decides between INSERT and UPDATE.
            If Session("code") = "" Then

                'ADD NEW

                strSQL = "Insert Into RPTLOUT ( " &
             "layoutName, " &
             " moduleID, " &
             " author, " &
             " reportType, " &
             " docType, " &
             " spName, " &
             " crystalReportName, " &
             " crystalPath, " &
             " isActive, " &
             " dtAdded, " &
             " addedByUser " &
             " ) Values ( " &
             " '" & Trim(SqlText(txtName.Text)) & "', " &
             " '" & Trim(SqlText(cboModule.SelectedValue)) & "', " &
             " '" & Trim(SqlText(txtAuthor.Text)) & "', " &
             " '" & Trim(SqlText(cboReportType.SelectedValue)) & "', " &
             " '" & Trim(SqlText(cboDocType.SelectedValue)) & "', " &
             " '" & Trim(SqlText(txtSPName.Text)) & "', " &
             " '" & Trim(SqlText(txtCrystalReportName.Text)) & "', " &
             " '" & Trim(SqlText(txtCrystalReportPath.Text)) & "', " &
             " '1', " &
             " now(), " &
             " '" & SqlText(Session("usercd")) & "'" &
             " ) "

            Else

                'UPDATE
                strSQL = "Update RPTLOUT set " &
             " layoutName = '" & Trim(SqlText(txtName.Text)) & "', " &
             " moduleID = '" & Trim(SqlText(cboModule.SelectedValue)) & "', " &
             " author = '" & Trim(SqlText(txtAuthor.Text)) & "', " &
             " reportType = '" & Trim(SqlText(cboReportType.SelectedValue)) & "', " &
             " docType = '" & Trim(SqlText(cboDocType.SelectedValue)) & "', " &
             " spName = '" & Trim(SqlText(txtSPName.Text)) & "', " &
             " crystalReportName = '" & Trim(SqlText(txtCrystalReportName.Text)) & "', " &
             " crystalPath = '" & Trim(SqlText(txtCrystalReportPath.Text)) & "', " &
             " dtlastModified = now(), " &
             " lastModifiedByUser = '" & SqlText(Session("usercd")) & "' " &
             "Where layoutID = '" & Trim(SqlText(txtID.Text)) & "'"

            End If

            ' Errors from either statement or from the ID lookup are caught and shown in the
            ' popup, so the form stays in edit mode with the user's input.
            Try

                'Execute the SQL String
                cr.RunSQL(strSQL, Session("dbName"))

                'Get the newly generated ID for newly added record and store it to the control
                If Session("code") = "" Then

                    ' The new ID is taken as the highest layoutID among rows added by this user;
                    ' for example, if that user's rows hold 4, 7 and the new 15, txtID becomes 15.
                    dt = New DataTable
                    strSQL = "SELECT Max(layoutID) as mLayoutID " &
                     "From RPTLOUT " &
                     "Where addedByUser = '" & SqlText(Session("usercd")) & "'"

                    dt = cr.GetSQLQuery(strSQL, Session("dbName"))

                    For Each dr In dt.Rows
                        txtID.Text = dr("mLayoutID")
                    Next

                End If

                ShowPopupMessage("Record Successfully Updated!", "Saved!", PopupMessageType.Message)

                EnableFields(False)

                ' Setting the code turns a just-added record into a loaded one, so a later Save
                ' updates it instead of inserting again.
                Session("code") = txtID.Text

                ' Reloads the row from the database, so the form shows the stored, trimmed values
                ' and applies the SYSTEM author lock.
                ViewData()

                btnEdit.Visible = True
                btnSave.Visible = False
                btnDelete.Visible = True
                btnAddNew.Visible = True

            Catch ex As Exception
                ' Single quotes are removed from the exception text before it is placed in the
                ' popup label.
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Error!", PopupMessageType.Message)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Checks run in order and the first failing check shows its popup and returns False; the
    ''' database lookups run only after all required text fields are filled.
    ''' </summary>
    Function ValidateFields() As Boolean

        Dim dtSPName As DataTable = New DataTable
        Dim dtParamInfo As DataTable = New DataTable
        Dim cr As BasePage = New BasePage
        Dim strSQL As String = ""

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter Layout name", "No Layout Name", PopupMessageType.Message)
            Return False
        End If

        If Trim(cboModule.SelectedValue) = "0" Or Trim(cboModule.SelectedValue) = "" Then
            ShowPopupMessage("Please select a module.", "No module selected", PopupMessageType.Message)
            Return False
        End If

        If Trim(txtSPName.Text) = "" Then
            ShowPopupMessage("Please enter SP name", "No SP Name", PopupMessageType.Message)
            Return False
        End If

        If Trim(txtCrystalReportName.Text) = "" Then
            ShowPopupMessage("Please enter Crystal Report name", "No Crystal Report Name", PopupMessageType.Message)
            Return False
        End If

        If Trim(txtCrystalReportPath.Text) = "" Then
            ShowPopupMessage("Please enter Crystal Report Path", "No Crystal Report Path", PopupMessageType.Message)
            Return False
        End If

        Dim reportFound As Boolean = False
        Try
            ' Server.MapPath turns the entered virtual path into a disk path; a path MapPath
            ' cannot resolve throws, which is counted as not found.
            reportFound = File.Exists(Server.MapPath(txtCrystalReportPath.Text))
        Catch ex As Exception
            reportFound = False
        End Try
        If reportFound = False Then
            ShowPopupMessage("The Crystal Report does not exists.", "Crystal Report not found", PopupMessageType.Message)
        End If

        'Validate SP
        strSQL = "" &
            "SELECT ROUTINE_NAME FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_TYPE = 'PROCEDURE' " &
            "   AND ROUTINE_SCHEMA ='" & SqlText(Session("dbName")) & "' " &
            "   AND ROUTINE_NAME = '" & SqlText(Trim(txtSPName.Text)) & "' "

        ' Looks up a stored procedure of that exact name in the schema named by Session("dbName").
        dtSPName = cr.GetSQLQuery(strSQL, Session("dbName"))

        If dtSPName.Rows.Count = 0 Then
            ShowPopupMessage("SP does not Exists", "SP not Found.", PopupMessageType.Message)
            Return False
        End If

        'Check that the SP has exactly one parameter
        If cboReportType.SelectedValue = "L" Then
            ' For report type "L" the procedure must have exactly one row in
            ' INFORMATION_SCHEMA.PARAMETERS: zero rows and, for example, two rows are both
            ' rejected.
            strSQL = "" &
           "SELECT parameter_name, ordinal_position FROM INFORMATION_SCHEMA.parameters WHERE SPECIFIC_SCHEMA ='" & SqlText(Session("dbName")) & "' " &
           "   AND SPECIFIC_NAME ='" & SqlText(Trim(txtSPName.Text)) & "' "

            dtParamInfo = cr.GetSQLQuery(strSQL, Session("dbName"))

            If dtParamInfo.Rows.Count = 0 Then
                ShowPopupMessage("The SP has no parameters. Kindly put one parameter only.", "Invalid SP.", PopupMessageType.Message)
                Return False
            Else
                'Check if there are multiple parameters
                If dtParamInfo.Rows.Count > 1 Then
                    ShowPopupMessage("The SP has multiple parameters. Kindly put one parameter only.", "Invalid SP.", PopupMessageType.Message)
                    Return False
                End If
            End If

        End If

        Return True

    End Function

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click

        ' Clearing the code switches Save to the INSERT branch, matching the add mode set up by
        ' LoadData.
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
    ''' Every call in this page passes Message, so the btnOk branch is the one used here;
    ''' ValidatePopUp swaps in btnOk2 as the popup's OK control.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        If messageType = PopupMessageType.ValidatePopUp Then
            Me.mpeMessagePopup.OkControlID = "btnOk2"
            Me.btnOk.Visible = False
            Me.btnOk2.Visible = True
        Else
            Me.mpeMessagePopup.OkControlID = "btnOk"
            Me.btnOk.Visible = True
            Me.btnOk2.Visible = False
        End If
        Me.lblMessagePopupHeading.Text = messageHeading
        Me.lblMessagePopupText.Text = message
        ' Show opens the modal popup when the page renders after this postback.
        Me.mpeMessagePopup.Show()
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, and MySqlHelper.EscapeString escapes
    ''' quote and backslash characters so the value can sit inside a quoted SQL literal.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click

        Dim strSQL As String = ""
        Dim cr As New BasePage

        ' A soft delete: the row stays in RPTLOUT with isactive set to 0, which also hides it from
        ' queries that filter on that flag.
        strSQL = "Update RPTLOUT set " &
                "   isactive = 0, " &
                "   dtDeleted = now(), " &
                "   deletedByUser = '" & SqlText(Session("usercd")) & "' " &
                "Where layoutID = '" & SqlText(Trim(Session("code"))) & "'"

        'Clear ID
        Session("code") = ""

        cr.RunSQL(strSQL, Session("dbName"))

        ' The redirect happens after the update, returning to the list page; an exception from
        ' RunSQL is not caught in this handler.
        Response.Redirect("ReportLayoutListForm.aspx")

    End Sub

End Class
