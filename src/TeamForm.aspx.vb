Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI

''' <summary>
''' Code-behind page for creating, viewing and editing one service team in serviceteamh, with its
''' member technicians in serviceteaml. Session("teamID") sets the mode. When it is empty, the page
''' is in new-record mode. Otherwise that team is shown read-only until Edit is clicked. Custom
''' fields defined in OUDF for this table are built as controls inside pnlUDF during Init. Later
''' methods find those controls by the IDs "txtU_" or "cboU_" plus the field's aliasID.
''' </summary>
Public Class TeamForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Table key for looking up custom field definitions in OUDF. The SQL statements below name
    ''' serviceteamh directly rather than reading this field.
    ''' </summary>
    Dim g_TableName As String = "serviceteamh"

#Region "Formatting"

    ''' <summary>
    ''' Formats the value with the pattern stored in Session("Q_FormatQty"), e.g. "12.5" with
    ''' "{0:N2}" gives "12.50". Input that is not numeric returns an empty string instead of failing
    ''' in CDbl.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String

        Dim iReturn As String = ""

        If IsNumeric(iValue) Then

            iReturn = String.Format(Session("Q_FormatQty"), CDbl(iValue))

        End If

        Return iReturn

    End Function

    ''' <summary>
    ''' Formats with the pattern in Session("Q_FormatPrice"). ViewData uses it to show numeric
    ''' custom fields. The parameter is already a Double, so the IsNumeric check passes for any
    ''' value that reaches it.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String

        Dim iReturn As String = ""
        If IsNumeric(iValue) Then
            iReturn = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return iReturn

    End Function

    ''' <summary>
    ''' Formats with the pattern in Session("Q_FormatPercent"), in the same way as DisplayPrice.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String

        Dim iReturn As String = ""

        If IsNumeric(iValue) Then

            iReturn = String.Format(Session("Q_FormatPercent"), iValue)

        End If

        Return iReturn

    End Function

#End Region

    ''' <summary>
    ''' Init runs before Load on every request, postbacks included, so the login check and the
    ''' master-page header are applied each time.
    ''' </summary>
    Private Sub TeamForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        InitiatePageDisplay("Sales Person Details")

    End Sub

    ''' <summary>
    ''' The form is filled from the database only on the first request. On postbacks the fields and
    ''' grid come back from view state, and reloading here would overwrite the user's edits before
    ''' the button handlers read them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
            PopulateList()
        End If
    End Sub

    ''' <summary>
    ''' Leaves for the team list without saving anything.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Response.Redirect("TeamListForm.aspx")
    End Sub

    ''' <summary>
    ''' Sends the user to the login page when no user code is in session. Response.Redirect ends the
    ''' response, so the header labels are only filled for a logged-in user. The labels are found by
    ''' ID on the master page and filled from session values and the given title.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblLabel As New Label

        lblLabel = Page.Master.FindControl("lblName")
        lblLabel.Text = Session("usernm")

        lblLabel = Page.Master.FindControl("lblBranch")
        lblLabel.Text = Session("brnme")

        lblLabel = Page.Master.FindControl("lblDepartment")
        lblLabel.Text = Session("departmentName")

        lblLabel = Page.Master.FindControl("lblModule")
        lblLabel.Text = mTitle
    End Sub

    ''' <summary>
    ''' Prepares the form for the mode chosen by Session("teamID"). In new mode it clears and
    ''' enables the fields, shows Save and proposes the next code. Otherwise it locks the code,
    ''' loads the team through ViewData and shows Edit.
    ''' </summary>
    Public Sub LoadData()
        ' In VB a missing session value compares equal to "", so a session with no teamID key also
        ' opens in new mode.
        If Session("teamID") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True

            Dim iSQL As String = ""
            Dim dt As DataTable = New DataTable
            Dim basePage As BasePage = New BasePage
            Dim iGenID As Double = 0
            Dim newGenID As Double = 0

            ' The highest teamID plus one becomes the proposed code. For example, a highest ID of
            ' 14 shows 15, and an empty table gives 1.
            iSQL = "SELECT teamID FROM serviceteamh ORDER BY teamID DESC LIMIT 1"
            dt = basePage.GetSQLQuery(iSQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ' The text is converted back to a Double on assignment, so the +1 below is numeric
                ' addition, not string concatenation.
                iGenID = dt.Rows(0).Item("teamID").ToString
                newGenID = iGenID + 1
            Else
                newGenID = 1
            End If

            txtCode.Text = newGenID.ToString
        Else
            EnableFields(False)
            txtCode.Text = CStr(Session("teamID"))
            txtCode.Enabled = False
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
            ' Hides the grid's fourth column (index 3) in read-only mode, the same column
            ' EnableFields toggles.
            gvList.Columns(3).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Reads teamName and every active custom column for the code in txtCode, then writes them into
    ''' txtName and the pnlUDF controls. Each custom column is wrapped as, for example,
    ''' "ifnull(U_Area,'') as U_Area,", so a NULL comes back as an empty string. The trailing comma
    ''' is closed by teamName in the select list.
    ''' </summary>
    Public Sub ViewData()
        Dim iUDF As String = ""

        Dim dtUDF As DataTable = New DataTable
        dtUDF = CustomFields(g_TableName)

        For Each dbrow In dtUDF.Rows
            If Trim(iUDF) = "" Then
                iUDF = "ifnull(U_" & dbrow("aliasID") & ",'') as U_" & dbrow("aliasID") & ","
            Else
                iUDF = iUDF & "ifnull(U_" & dbrow("aliasID") & ",'') as U_" & dbrow("aliasID") & ","
            End If
        Next

        Dim dt As DataTable = New DataTable
        Dim basePage As BasePage = New BasePage
        Dim iSQL As String = ""

        iSQL = "SELECT " & iUDF & "teamName FROM serviceteamh WHERE teamID = '" & SafeSQL(Trim(txtCode.Text)) & "'"

        dt = basePage.GetSQLQuery(iSQL, Session("dbName"))

        ' Only the first returned row is used because of Exit For. If no row matches, the controls
        ' keep their current values.
        For Each dbrow In dt.Rows
            txtName.Text = dbrow("teamName")
            For Each drUDF In dtUDF.Rows
                If Trim(iUDF) = "" Then
                    iUDF = "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                Else
                    iUDF = iUDF & "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                End If

                ' Alphanumeric values are copied as stored. Numeric values are shown through
                ' DisplayPrice, or blank if not numeric.
                If drUDF("dataType") = "A" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            Dim txtUDF As TextBox = CType(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                            txtUDF.Text = dbrow("U_" & drUDF("aliasID"))
                        Case "V"
                            Dim cboUDF As DropDownList = CType(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                            ' The dropdown is only set when the stored value exists among its
                            ' items, because assigning a SelectedValue that is not in the list
                            ' raises an exception. Otherwise the current selection stays.
                            If cboUDF.Items.FindByValue(CStr(dbrow("U_" & drUDF("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = dbrow("U_" & drUDF("aliasID"))
                            End If
                    End Select
                ElseIf drUDF("dataType") = "N" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            Dim txtUDF As TextBox = CType(pnlUDF.FindControl("txtU_" & drUDF("aliasID")), TextBox)
                            txtUDF.Text = If(IsNumeric(dbrow("U_" & drUDF("aliasID"))), DisplayPrice(dbrow("U_" & drUDF("aliasID"))), "")
                        Case "V"
                            Dim cboUDF As DropDownList = CType(pnlUDF.FindControl("cboU_" & drUDF("aliasID")), DropDownList)
                            If cboUDF.Items.FindByValue(CStr(dbrow("U_" & drUDF("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = dbrow("U_" & drUDF("aliasID"))
                            End If
                    End Select
                End If
            Next
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Blanks the code, the name and every custom text box, and resets every custom dropdown to its
    ''' first item. It relies on CreateHeaderUDF having built controls with matching IDs from the
    ''' same OUDF rows. A control not found gives Nothing and the assignment fails.
    ''' </summary>
    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""

        Dim dtUDF As DataTable = New DataTable

        dtUDF = CustomFields(g_TableName)

        For Each dbrow In dtUDF.Rows
            Select Case dbrow("validationType")
                Case "N"
                    Dim txtUDF As TextBox = CType(pnlUDF.FindControl("txtU_" & dbrow("aliasID")), TextBox)
                    txtUDF.Text = ""
                Case "V"
                    Dim cboUDF As DropDownList = CType(pnlUDF.FindControl("cboU_" & dbrow("aliasID")), DropDownList)
                    cboUDF.SelectedIndex = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Switches editability as a whole: the name box, grid column index 3, the Add Technician
    ''' button and each custom control. The code box is handled separately by callers.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtName.Enabled = mEnable
        gvList.Columns(3).Visible = mEnable
        btnAddTech.Visible = mEnable

        Dim dtUDF As DataTable = New DataTable

        dtUDF = CustomFields(g_TableName)

        For Each dbrow In dtUDF.Rows
            Select Case dbrow("validationType")
                Case "N"
                    Dim txtUDF As TextBox = CType(pnlUDF.FindControl("txtU_" & dbrow("aliasID")), TextBox)
                    txtUDF.Enabled = mEnable
                Case "V"
                    Dim cboUDF As DropDownList = CType(pnlUDF.FindControl("cboU_" & dbrow("aliasID")), DropDownList)
                    cboUDF.Enabled = mEnable
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Enters edit mode for an existing team. The code stays locked because it is the key in the
    ''' UPDATE's WHERE clause.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnAdd.Visible = False
        btnSave.Visible = True
    End Sub

    ''' <summary>
    ''' Saves once ValidateFields passes. An empty Session("teamID") builds an INSERT, otherwise an
    ''' UPDATE. Custom fields with dataType A or N are written. Numeric ones must parse, or a popup
    ''' is shown and the method returns before any SQL runs.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim iSQL As String = ""
            Dim basePage As BasePage = New BasePage

            If Session("teamID") = "" Then
                Dim iFieldID As String = ""
                Dim iFieldValue As String = ""

                Dim dtUDF As DataTable = New DataTable
                dtUDF = CustomFields(g_TableName)

                ' Column names and values are appended in the same loop order, so the Nth column
                ' matches the Nth value. For example, fields Area (A) and Rate (N) give
                ' "U_Area,U_Rate," and "'North','12.5',".
                For Each dbrow In dtUDF.Rows
                    If dbrow("dataType") = "A" Or dbrow("dataType") = "N" Then
                        If Trim(iFieldID) = "" Then
                            iFieldID = "U_" & dbrow("aliasID") & ","
                        Else
                            iFieldID = iFieldID & "U_" & dbrow("aliasID") & ","
                        End If
                    End If

                    If dbrow("dataType") = "A" Then
                        Select Case dbrow("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = CType(pnlUDF.FindControl("txtU_" & dbrow("aliasID")), TextBox)

                                If Trim(iFieldValue) = "" Then
                                    ' Single quotes in text are doubled, so O'Brien is stored
                                    ' through the literal 'O''Brien'.
                                    iFieldValue = "'" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                Else
                                    iFieldValue = iFieldValue & "'" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                End If
                            Case "V"  'Dropdown list

                                Dim cboUDF As DropDownList = CType(pnlUDF.FindControl("cboU_" & dbrow("aliasID")), DropDownList)

                                If Trim(iFieldValue) = "" Then
                                    iFieldValue = "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                Else
                                    iFieldValue = iFieldValue & "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf dbrow("dataType") = "N" Then
                        Select Case dbrow("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = CType(pnlUDF.FindControl("txtU_" & dbrow("aliasID")), TextBox)

                                If IsNumeric(txtUDF.Text) Then
                                    If Trim(iFieldValue) = "" Then
                                        iFieldValue = "'" & CDbl(txtUDF.Text) & "',"
                                    Else
                                        iFieldValue = iFieldValue & "'" & CDbl(txtUDF.Text) & "',"
                                    End If
                                Else
                                    ' Apostrophes are removed from the description because the
                                    ' message ends up inside a single-quoted script literal in
                                    ' ShowPopupMessage.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dbrow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"  'Dropdown list
                                Dim cboUDF As DropDownList = CType(pnlUDF.FindControl("cboU_" & dbrow("aliasID")), DropDownList)

                                If IsNumeric(cboUDF.SelectedValue) Then
                                    If Trim(iFieldValue) = "" Then
                                        iFieldValue = "'" & CDbl(cboUDF.SelectedValue) & "', "
                                    Else
                                        iFieldValue = iFieldValue & "'" & CDbl(cboUDF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dbrow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select
                    End If
                Next
                ' teamID comes first, then the custom columns, each followed by a comma, and
                ' teamName closes both the column list and the value list.
                iSQL = "INSERT INTO serviceteamh(teamID, " & iFieldID & "teamName)" &
                       " VALUES('" & SafeSQL(Trim(txtCode.Text)) & "', " & iFieldValue & "'" & SafeSQL(Trim(txtName.Text)) & "')"
            Else
                Dim iUDF As String = ""

                Dim dtUDF As DataTable = New DataTable
                dtUDF = CustomFields(g_TableName)

                ' The update branch builds pairs such as "U_Area = 'North'," with the same type
                ' handling and numeric checks as the insert branch.
                For Each dbrow In dtUDF.Rows
                    If dbrow("dataType") = "A" Then
                        Select Case dbrow("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = CType(pnlUDF.FindControl("txtU_" & dbrow("aliasID")), TextBox)

                                If Trim(iUDF) = "" Then
                                    iUDF = "U_" & dbrow("aliasID") & " = '" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                Else
                                    iUDF = iUDF & "U_" & dbrow("aliasID") & " = '" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                End If
                            Case "V"  'Dropdown list

                                Dim cboUDF As DropDownList = CType(pnlUDF.FindControl("cboU_" & dbrow("aliasID")), DropDownList)

                                If Trim(iUDF) = "" Then
                                    iUDF = "U_" & dbrow("aliasID") & " = '" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                Else
                                    iUDF = iUDF & "U_" & dbrow("aliasID") & " = '" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf dbrow("dataType") = "N" Then
                        Select Case dbrow("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = CType(pnlUDF.FindControl("txtU_" & dbrow("aliasID")), TextBox)

                                If IsNumeric(txtUDF.Text) Then
                                    If Trim(iUDF) = "" Then
                                        iUDF = "U_" & dbrow("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    Else
                                        iUDF = iUDF & "U_" & dbrow("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dbrow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"  'Dropdown list
                                Dim cboUDF As DropDownList = CType(pnlUDF.FindControl("cboU_" & dbrow("aliasID")), DropDownList)

                                If IsNumeric(cboUDF.SelectedValue) Then
                                    If Trim(iUDF) = "" Then
                                        iUDF = "U_" & dbrow("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    Else
                                        iUDF = iUDF & "U_" & dbrow("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dbrow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select
                    End If
                Next

                ' "teamName = ..." ends the SET list, which absorbs the trailing comma of the last
                ' custom pair.
                iSQL = "UPDATE serviceteamh SET " & iUDF & "teamName = '" & SafeSQL(Trim(txtName.Text)) & "'" &
                       " WHERE teamID = '" & SafeSQL(Trim(txtCode.Text)) & "'"
            End If
            Try
                ' Runs the statement built above. A failure jumps to the Catch, so the session and
                ' form state below change only after a successful write.
                basePage.RunSQL(iSQL, Session("dbName"))
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                ' Storing the code makes later postbacks treat this team as existing, so a second
                ' Save runs an UPDATE rather than another INSERT.
                Session("teamID") = txtCode.Text
                EnableFields(False)
                txtCode.Enabled = False
                ' Reloads from the database so the form shows the stored values, including numbers
                ' reformatted by DisplayPrice.
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True
                btnAdd.Visible = True
            Catch ex As Exception
                ' Apostrophes are stripped so the error text cannot end the script string early.
                ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "Error Occurred!")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Requires a non-blank name and at least one row in gvList, which PopulateList binds to the
    ''' team's members. Each failure shows a popup and returns False.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Team Name.", "No Team Name")
            txtName.Focus()
            Return False
        Else
            If gvList.Rows.Count > 0 Then
                Return True
            Else
                ShowPopupMessage("Please add a Technician.", "No Technician")
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Registers a script that calls the client-side AlertMessage(heading, message) when the page
    ''' loads. Both texts are placed inside single-quoted script literals. Because the key is fixed
    ''' as "Alert", only the first popup registered in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    ''' <summary>
    ''' Backslashes are doubled first, then single quotes. For example, a\b'c becomes a\\b''c.
    ''' </summary>
    Private Function SafeSQL(ByVal iValue As String) As String
        Return Replace(Replace(iValue, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Clears the session key so LoadData switches to new mode and proposes a fresh code. It then
    ''' shows Save and hides Add and Edit.
    ''' </summary>
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Session("teamID") = ""
        LoadData()
        EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Custom controls must be recreated on every request, during Init, so posted values and view
    ''' state can be attached to them. They are only built when a database name is in session, since
    ''' CustomFields queries that database.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If
    End Sub

    ''' <summary>
    ''' For each active OUDF row, adds a div with class form-group holding a label and either a text
    ''' box or a dropdown. With no rows, the main cell is widened to 100% and the custom field cell
    ''' is hidden.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim dtUDF As DataTable = New DataTable
        Dim iStr As String = ""

        dtUDF = CustomFields(g_TableName)

        If dtUDF.Rows.Count = 0 Then

            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"

        Else

            For Each dbrow In dtUDF.Rows

                Dim divUDF As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("div")

                divUDF.ID = "myDiv" & dbrow("aliasID")

                divUDF.Attributes.Add("class", "form-group")

                Dim lblUDF As Label = New Label

                lblUDF.ID = "lblU_" & dbrow("aliasID") & ""
                lblUDF.Text = dbrow("descr")
                ' The label's for attribute uses the text-box ID pattern. The dropdown branch
                ' below uses "cboU_" instead.
                lblUDF.Attributes.Add("for", "txtU_" & dbrow("aliasID"))
                divUDF.Controls.Add(lblUDF)

                Select Case dbrow("validationType")
                    Case "N"
                        Dim txtUDF As TextBox = New TextBox

                        txtUDF.ID = "txtU_" & dbrow("aliasID") & ""
                        txtUDF.CssClass = "form-control"
                        txtUDF.Text = ""

                        ' The datatype sets the text box kind: A gives a single line, T multiline,
                        ' N an HTML number input, and D a date input, or a time input when
                        ' structuretype is T.
                        Select Case dbrow("datatype")
                            Case "A" 'Alphanumeric
                                txtUDF.TextMode = TextBoxMode.SingleLine
                            Case "T" 'Text
                                txtUDF.TextMode = TextBoxMode.MultiLine
                            Case "N" 'Numeric
                                txtUDF.Attributes.Add("type", "number")
                            Case "D" 'Date
                                Select Case dbrow("structuretype")
                                    Case "D"
                                        txtUDF.Attributes.Add("type", "date")
                                    Case "T" 'Time
                                        txtUDF.Attributes.Add("type", "time")
                                    Case Else
                                        txtUDF.Attributes.Add("type", "date")
                                End Select
                        End Select

                        divUDF.Controls.Add(txtUDF)
                    Case "V" 'Dropdown list

                        Dim cboUDF As DropDownList = New DropDownList

                        cboUDF.ID = "cboU_" & dbrow("aliasID")

                        ' Items are loaded before SelectedIndex is set, so index 0 is the first
                        ' UDF1 entry.
                        PopulateDropDownUDF(cboUDF, dbrow("tableID"), dbrow("FieldID"))

                        cboUDF.CssClass = "form-control"
                        cboUDF.SelectedIndex = 0

                        divUDF.Controls.Add(cboUDF)
                End Select

                pnlUDF.Controls.Add(divUDF)

            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the active (isActive = 1) OUDF definitions for one table key. Every caller queries
    ''' again, so one request reads OUDF several times.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable

        Dim dtUDF As DataTable = New DataTable
        Dim basePage As BasePage = New BasePage
        Dim iSQL As String = ""

        iSQL = "Select tableID, " &
                "       fieldID, " &
                "       aliasID, " &
                "       descr, " &
                "       datatype, " &
                "       structureType, " &
                "       typeSize, " &
                "       validationType, " &
                "       isActive, " &
                "       notNull from OUDF Where isActive = 1 " &
                "   and tableID = '" & tableID & "' "

        dtUDF = basePage.GetSQLQuery(iSQL, Session("dbName"))
        Return dtUDF
    End Function

    ''' <summary>
    ''' Clears the list and then adds one item per UDF1 row for the table and field pair, ordered by
    ''' indexID. The item text comes from descr and the value from fldvalue, so repeated calls do
    ''' not duplicate items.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim dt As DataTable = New DataTable
        Dim basePage As BasePage = New BasePage
        Dim iSQL As String = ""

        iSQL = "select fldvalue, " &
                "      descr from UDF1 where tableID='" & tableID & "' " &
                "   and fieldID = '" & fieldID & "' Order by indexID "

        dt = basePage.GetSQLQuery(iSQL, Session("dbName"))

        cboUDF.Items.Clear()
        For Each dbrow In dt.Rows

            cboUDF.Items.Add(New ListItem(dbrow("descr"), dbrow("fldvalue")))

        Next
    End Sub

    ''' <summary>
    ''' Binds gvList to the members of the team in txtCode. The LEFT JOIN keeps a membership row
    ''' even when no user matches, with the user columns left null.
    ''' </summary>
    Public Sub PopulateList()
        Dim dt As DataTable = New DataTable
        Dim iSQL As String = ""
        Dim basePage As BasePage = New BasePage

        iSQL = "SELECT B.usercd, " &
                "       B.usernm, " &
                "       B.userid" &
                " FROM serviceteaml A" &
                " LEFT JOIN users B ON A.userid = B.userid" &
                " WHERE A.teamID = '" & SafeSQL(Trim(txtCode.Text)) & "' "

        dt = basePage.GetSQLQuery(iSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' Row delete handler for a LinkButton whose CommandArgument is "userid;usercd;usernm". Only
    ''' the first part is used in the DELETE. An argument with fewer than three parts raises an
    ''' index error. The membership row is removed at once, not at Save, and the grid is rebound.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim iSQL As String = ""
        Dim basePage As BasePage = New BasePage
        Dim arg As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString.Split(";")
        Dim userID As String = arg(0)
        Dim userCode As String = arg(1)
        Dim userName As String = arg(2)

        iSQL = "DELETE FROM serviceteaml WHERE userid = '" & SafeSQL(userID) & "' AND teamID = '" & SafeSQL(Trim(txtCode.Text)) & "'"

        basePage.RunSQL(iSQL, Session("dbName"))

        PopulateList()
    End Sub

    ''' <summary>
    ''' Finds active users with roleID 2 or 7 whose code or name contains the search text and who
    ''' belong to no team at all. The subquery checks serviceteaml across every teamID.
    ''' </summary>
    Protected Sub btnSearchTech_Click(sender As Object, e As EventArgs) Handles btnSearchTech.Click
        Dim dt As DataTable = New DataTable
        Dim basePage As BasePage = New BasePage
        Dim iSQL As String = ""
        Dim iAss As String = ""

        iSQL = "SELECT A.userid," &
            "       A.usercd," &
            "       A.usernm" &
            " FROM users A" &
            " WHERE (A.roleID = '2' OR A.roleID = '7')" &
            " AND A.inactive = 0" &
            " AND A.userid NOT IN(SELECT userid" &
            "                     FROM serviceteaml)" &
            " AND (A.usercd LIKE '%" & SafeSQL(Trim(txtSearchTech.Text).Replace("\", "\\")) & "%'" &
            " OR A.usernm LIKE '%" & SafeSQL(Trim(txtSearchTech.Text).Replace("\", "\\")) & "%')"

        dt = basePage.GetSQLQuery(iSQL, Session("dbName"))

        gvTechList.DataSource = dt
        gvTechList.DataBind()
        ' Registers ShowSearchTech() so the client-side search popup reopens after this postback
        ' with the new results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchTech();", True)
    End Sub

    ''' <summary>
    ''' For each checked row, reads the user ID from cell 1 and inserts a membership row for the
    ''' code in txtCode, one statement per user, then rebinds the member grid. The cell text is
    ''' HTML-decoded because bound cells hold encoded text. Non-numeric text makes CInt throw.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each gvrow In gvTechList.Rows
            Dim chkRow As CheckBox = TryCast(gvrow.Cells(0).FindControl("chkRow"), CheckBox)
            Dim iMemID As Integer = CInt(HttpUtility.HtmlDecode(gvrow.Cells(1).Text))

            If chkRow.Checked Then
                Dim iSQL As String = ""
                Dim basePage As BasePage = New BasePage
                Dim dt As DataTable = New DataTable

                iSQL = "INSERT INTO serviceteaml(teamID," &
                       "                          userid)" &
                       " VALUES('" & SafeSQL(Trim(txtCode.Text)) & "'," &
                       "        '" & iMemID & "')"

                basePage.RunSQL(iSQL, Session("dbName"))
            End If
        Next
        PopulateList()
    End Sub
End Class
