Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Web.UI.HtmlControls

''' <summary>
''' Code-behind for a single department record form that shows, adds and edits a row of the
''' Department table. Besides the fixed code and name, it has user-defined fields: each active OUDF
''' row for table "department" becomes a generated control whose ID is "txtU_" or "cboU_" plus the
''' row's aliasID, and it maps to a column named "U_" plus aliasID. Every method that touches those
''' fields reloads the definitions through CustomFields and finds its control by that ID, so the
''' naming must stay the same in all of them.
''' </summary>
Public Class DepartmentForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise the string is converted with CDbl
    ''' and formatted with the session's "Q_FormatQty" pattern.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats with the session's "Q_FormatPrice" pattern; ViewData uses it to show numeric
    ''' user-defined fields held in text boxes.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function

    ''' <summary>
    ''' Key used in every CustomFields call to select the user-defined field definitions for this
    ''' form.
    ''' </summary>
    Dim g_TableName As String = "department"
    ''' <summary>
    ''' Runs on every request, including postbacks, so the login check and the master page header
    ''' labels are always applied.
    ''' </summary>
    Private Sub DepartmentForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Department Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Fields are filled only on the first request; on postbacks the controls keep the values
        ' posted back or held in view state.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("DepartmentListForm.aspx")
    End Sub

    ''' <summary>
    ''' Sends users without a "usercd" session value to the login page, then writes the user,
    ''' branch, department and the given title into labels found on the master page.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        lblName = Me.Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblName = Me.Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")

        lblName = Me.Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")

        lblName = Me.Page.Master.FindControl("lblModule")
        lblName.Text = mTitle


    End Sub

    ''' <summary>
    ''' An empty session "code" means a new record: the fields are cleared and unlocked and only
    ''' Save and Cancel are shown. Otherwise the stored code is loaded read-only and shown with Add
    ''' and Edit.
    ''' </summary>
    Public Sub LoadData()

        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnAdd.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            txtCode.Text = Session("code")
            ' Keeping the code box disabled also tells ValidateFields to skip its duplicate-code
            ' check, because that check runs only while the box is enabled.
            txtCode.Enabled = False
            ViewData()
            btnAdd.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Builds one select column per user-defined field, reads the department whose code is in
    ''' txtCode, and copies the name and each user-defined value into its generated control.
    ''' </summary>
    Public Sub ViewData()
        Dim Querystring As String = ""
        Dim tblCustomfield As New DataTable
        tblCustomfield = CustomFields(g_TableName)
        For Each row In tblCustomfield.Rows
            ' Date fields are cast to date, so ifnull yields '' for nulls, for example
            ' "ifnull(CAST(U_X as date),'') as U_X,". Each piece ends with a comma because
            ' DepartmentName always follows it in the select.
            If row("dataType") = "D" Then
                Querystring = Querystring & "ifnull(CAST(U_" & row("aliasID") & " as date),'') as U_" & row("aliasID") & ","
            ElseIf Trim(Querystring) = Nothing Then
                Querystring = "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            Else
                Querystring = Querystring & "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            End If
        Next

        Dim bp As New BasePage
        Dim dtData As New DataTable
        Dim strSQL As String = ""
        ' With no user-defined fields, Querystring is empty and the query selects only
        ' DepartmentCode and DepartmentName.
        strSQL = "select DepartmentCode, " & Querystring & "       DepartmentName From Department Where DepartmentCode='" & SqlEscape(Trim(txtCode.Text)) & "'"
        dtData = bp.GetSQLQuery(strSQL, Session("dbName"))
        ' Only the first returned row is used, because of the Exit For below.
        For Each row In dtData.Rows
            txtName.Text = row("DepartmentName")
            For Each rowUDF In tblCustomfield.Rows
                If Trim(Querystring) = Nothing Then
                    Querystring = "ifnull(U_" & rowUDF("aliasID") & ",'') as U_" & rowUDF("aliasID") & ","
                Else
                    Querystring = Querystring & "ifnull(U_" & rowUDF("aliasID") & ",'') as U_" & rowUDF("aliasID") & ","
                End If

                ' Text, memo and date fields ("A", "T", "D") are copied as stored. A "V" field
                ' sets the dropdown's SelectedValue, so the stored value has to be one of the
                ' list's values.
                If rowUDF("dataType") = "A" OrElse rowUDF("dataType") = "T" OrElse rowUDF("dataType") = "D" Then
                    Select Case rowUDF("validationType")
                        Case "N"
                            Dim txtNewBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                            txtNewBox.Text = row("U_" & rowUDF("aliasID"))
                        Case "V"
                            Dim cboNewBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                            cboNewBox.SelectedValue = row("U_" & rowUDF("aliasID"))
                    End Select
                ElseIf rowUDF("dataType") = "N" Then
                    Select Case rowUDF("validationType")
                        Case "N"
                            Dim txtNewBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                            ' Numeric fields in text boxes go through DisplayPrice, so they take
                            ' the session price format.
                            txtNewBox.Text = If(IsNumeric(row("U_" & rowUDF("aliasID"))), DisplayPrice(row("U_" & rowUDF("aliasID"))), "")
                        Case "V"
                            Dim cboNewBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                            cboNewBox.SelectedValue = row("U_" & rowUDF("aliasID"))
                    End Select
                End If

            Next

            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Empties the code and name and resets each generated control. Text boxes become blank, and
    ''' dropdowns go back to their first item, so every dropdown needs at least one item.
    ''' </summary>
    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""

        Dim tblCustomfield As New DataTable
        tblCustomfield = CustomFields(g_TableName)
        For Each row In tblCustomfield.Rows

            Select Case row("validationType")
                Case "N"
                    Dim txtNewBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    txtNewBox.Text = ""
                Case "V"
                    Dim cboNewBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    cboNewBox.SelectedIndex = 0
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Turns editing on or off for the code, the name and every generated user-defined control.
    ''' Callers that must keep the code fixed disable txtCode again afterwards.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)

        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable

        Dim tblCustomfield As New DataTable
        tblCustomfield = CustomFields(g_TableName)
        For Each row In tblCustomfield.Rows

            Select Case row("validationType")
                Case "N"
                    Dim txtNewBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    txtNewBox.Enabled = mEnable
                Case "V"
                    Dim cboNewBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    cboNewBox.Enabled = mEnable

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Unlocks the fields for editing but keeps the code read-only, because the update's Where
    ''' clause uses the session code and the code can't change.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click

        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAdd.Visible = False

    End Sub

    ''' <summary>
    ''' Validates the fields, then builds an Insert when the session code is empty or an Update
    ''' otherwise, runs it, and switches the form back to read-only view. A non-numeric value in a
    ''' numeric user-defined field stops the save before any SQL runs.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim strSQL As String

        If ValidateFields() = False Then
            Exit Sub
        End If

        strSQL = ""
        Dim bp As New BasePage

        If Session("code") = "" Then
            Dim strUDF As String = ""
            Dim strUDFvalue As String = ""
            'create header UDF    
            Dim tblCustomfield As New DataTable
            tblCustomfield = CustomFields(g_TableName)
            For Each row In tblCustomfield.Rows
                ' strUDF collects the column list, for example "U_A,U_B,". Its trailing comma is
                ' absorbed by DepartmentName, which follows it in the Insert.
                If Trim(strUDF) = Nothing Then
                    strUDF = "U_" & row("aliasID") & ","
                Else
                    strUDF = strUDF & "U_" & row("aliasID") & ","
                End If
                ' For each field, strUDFvalue receives one quoted value in the same order as the
                ' column names in strUDF, so both strings must grow in the same loop pass.
                If row("dataType") = "A" OrElse row("dataType") = "T" OrElse row("dataType") = "D" Then
                    Select Case row("validationType")
                        Case "N"
                            Dim txtNewBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                            If Trim(strUDFvalue) = Nothing Then
                                strUDFvalue = "'" & Trim(SqlEscape(txtNewBox.Text)) & "',"
                            Else
                                strUDFvalue = strUDFvalue & "'" & Trim(SqlEscape(txtNewBox.Text)) & "',"
                            End If

                        Case "V"
                            Dim cboNewBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                            If Trim(strUDFvalue) = Nothing Then
                                strUDFvalue = "'" & Trim(SqlEscape(cboNewBox.SelectedValue)) & "',"
                            Else
                                strUDFvalue = strUDFvalue & "'" & Trim(SqlEscape(cboNewBox.SelectedValue)) & "',"
                            End If

                    End Select
                ElseIf row("dataType") = "N" Then
                    Select Case row("validationType")
                        Case "N"
                            Dim txtNewBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                            If IsNumeric(txtNewBox.Text) Then
                                If Trim(strUDFvalue) = Nothing Then
                                    ' Numeric values are passed as the CDbl result inside quotes,
                                    ' for example input "12.50" becomes '12.5',.
                                    strUDFvalue = "'" & CDbl(txtNewBox.Text) & "',"
                                Else
                                    strUDFvalue = strUDFvalue & "'" & CDbl(txtNewBox.Text) & "',"
                                End If
                            Else
                                ' Single quotes are removed from the description because the
                                ' message is shown through client script.
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                Exit Sub
                            End If

                        Case "V"
                            Dim cboNewBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                            If IsNumeric(cboNewBox.SelectedValue) Then
                                If Trim(strUDFvalue) = Nothing Then
                                    strUDFvalue = "'" & CDbl(cboNewBox.SelectedValue) & "', "
                                Else
                                    strUDFvalue = strUDFvalue & "'" & CDbl(cboNewBox.SelectedValue) & "', "
                                End If
                            Else
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                Exit Sub
                            End If

                    End Select
                End If
            Next

            ' A new department is always stored as active (isActive '1'), with the current
            ' database time and the logged-in user code as creator.
            strSQL = "Insert Into Department ( " &
                                                "DepartmentCode, " &
                                                strUDF &
                                                " DepartmentName, " &
                                                " isActive, " &
                                                " dtAdded, " &
                                                " addedByUser " &
                                                " ) Values ( " &
                                                " '" & SqlEscape(Trim(txtCode.Text)) & "', " &
                                                strUDFvalue &
                                                " '" & SqlEscape(Trim(txtName.Text)) & "', " &
                                                " '1', " &
                                                " now(), " &
                                                " '" & Session("usercd") & "' " &
                                                " ) "


        Else
            Dim strUDFvalue As String = ""
            'create header UDF    
            Dim tblCustomfield As New DataTable
            tblCustomfield = CustomFields(g_TableName)
            For Each row In tblCustomfield.Rows

                If row("dataType") = "A" OrElse row("dataType") = "T" OrElse row("dataType") = "D" Then
                    Select Case row("validationType")
                        Case "N"
                            Dim txtNewBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)

                            If Trim(strUDFvalue) = Nothing Then
                                ' Each user-defined field adds a "U_alias = 'value'," assignment.
                                ' The trailing comma is absorbed by lastModifiedByUser, which
                                ' always follows in the Update.
                                strUDFvalue = "U_" & row("aliasID") & " = '" & Trim(SqlEscape(txtNewBox.Text)) & "',"
                            Else
                                strUDFvalue = strUDFvalue & "U_" & row("aliasID") & " = '" & Trim(SqlEscape(txtNewBox.Text)) & "',"
                            End If
                        Case "V"
                            Dim cboNewBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)

                            If Trim(strUDFvalue) = Nothing Then
                                strUDFvalue = "U_" & row("aliasID") & " = '" & Trim(SqlEscape(cboNewBox.SelectedValue)) & "',"
                            Else
                                strUDFvalue = strUDFvalue & "U_" & row("aliasID") & " = '" & Trim(SqlEscape(cboNewBox.SelectedValue)) & "',"
                            End If
                    End Select
                ElseIf row("dataType") = "N" Then
                    Select Case row("validationType")
                        Case "N"
                            Dim txtNewBox As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                            If IsNumeric(txtNewBox.Text) Then
                                If Trim(strUDFvalue) = Nothing Then
                                    strUDFvalue = "U_" & row("aliasID") & " = '" & CDbl(txtNewBox.Text) & "',"
                                Else
                                    strUDFvalue = strUDFvalue & "U_" & row("aliasID") & " = '" & CDbl(txtNewBox.Text) & "',"
                                End If
                            Else
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                Exit Sub
                            End If

                        Case "V"
                            Dim cboNewBox As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                            If IsNumeric(cboNewBox.SelectedValue) Then
                                If Trim(strUDFvalue) = Nothing Then
                                    strUDFvalue = "U_" & row("aliasID") & " = '" & CDbl(cboNewBox.SelectedValue) & "', "
                                Else
                                    strUDFvalue = strUDFvalue & "U_" & row("aliasID") & " = '" & CDbl(cboNewBox.SelectedValue) & "', "
                                End If
                            Else
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                Exit Sub
                            End If

                    End Select
                End If
            Next

            ' The target row is chosen by the session code, not by the text box, which stays
            ' disabled in edit mode.
            strSQL = "Update Department set " &
                                    "   DepartmentName = '" & SqlEscape(Trim(txtName.Text)) & "', " &
                                    "   dtLastModified = now(), " &
                                    strUDFvalue &
                                    "   lastModifiedByUser = '" & Session("usercd") & "' " &
                                    "Where DepartmentCode= '" & SqlEscape(Trim(Session("code"))) & "'"

        End If
        ' If RunSQL throws, the error message is shown and the form stays in its editable state
        ' with the session code unchanged.
        Try
            bp.RunSQL(strSQL, Session("dbName"))
            ShowPopupMessage("Record Successfully Saved!", "Saved!")

            ' Storing the saved code means the next Save on this page takes the Update branch
            ' instead of inserting again.
            Session("code") = txtCode.Text

            EnableFields(False)
            txtCode.Enabled = False
            ' Reloads the row from the database, so the controls show values as stored, including
            ' the price formatting of numeric fields.
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
            btnAdd.Visible = True

        Catch ex As Exception
            ShowPopupMessage("Error:" & ex.Message, "Error Occured")
        End Try

    End Sub

    ''' <summary>
    ''' Requires a non-blank code and name. While the code box is enabled, which is only in
    ''' new-record mode, it also rejects a code that already exists in Department. Returns False
    ''' after showing a popup and focusing the field.
    ''' </summary>
    Public Function ValidateFields() As Boolean

        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code.", "No Code")
            txtCode.Focus()
            Return False
        End If

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name.", "No Name")
            txtName.Focus()
            Return False
        End If

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        If txtCode.Enabled = True Then

            'check duplicate 
            strSQL = "select DepartmentCode From Department Where DepartmentCode='" & SqlEscape(Trim(txtCode.Text)) & "'"
            dt = bp.GetSQLQuery(strSQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Registers a call to the client-side AlertMessage with both texts encoded as JavaScript
    ''' strings. All popups use the same key "Alert", and ScriptManager ignores a second block with
    ''' the same type and key, so only the first message in a request is shown.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & HttpUtility.JavaScriptStringEncode(messageHeading) & "', '" & HttpUtility.JavaScriptStringEncode(message) & "');", True)
    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so a value can sit inside a quoted SQL literal. For
    ''' example, O'Neil becomes O''Neil and a\b becomes a\\b.
    ''' </summary>
    Private Function SqlEscape(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Clearing the session code puts the page into new-record mode, so the next Save inserts and
    ''' ValidateFields checks for duplicate codes again.
    ''' </summary>
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click

        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True

    End Sub

    ''' <summary>
    ''' The user-defined controls are created during the panel's Init on every request, so they
    ''' exist before view state and posted values are restored and before the handlers look them up
    ''' with FindControl. Nothing is built when no database is set in the session.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) = Nothing Then Exit Sub
        CreateHeaderUDF()
    End Sub

    ''' <summary>
    ''' For each active field definition, adds a "form-group" div holding a label and either a text
    ''' box (validation "N") or a dropdown (validation "V"). A definition with any other validation
    ''' type gets only a label. When there are no definitions, the main cell widens to 100% and the
    ''' custom-field cell is hidden.
    ''' </summary>
    Public Sub CreateHeaderUDF()

        Dim dtCustomfield As New DataTable
        Dim strQuery As String = ""
        dtCustomfield = CustomFields(g_TableName)
        If dtCustomfield.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        End If

        For Each row In dtCustomfield.Rows
            Dim cboNewSeries As New HtmlGenericControl("div")
            cboNewSeries.ID = "myDiv" & row("aliasID")
            cboNewSeries.Attributes.Add("class", "form-group")

            Dim lblNewSeries As New Label
            lblNewSeries.ID = "lblU_" & row("aliasID") & ""
            lblNewSeries.Text = row("descr")
            lblNewSeries.Attributes.Add("for", "txtU_" & row("aliasID"))
            cboNewSeries.Controls.Add(lblNewSeries)

            Select Case row("validationType")
                Case "N"
                    Dim txtNewBox As New TextBox
                    txtNewBox.ID = "txtU_" & row("aliasID") & ""
                    txtNewBox.CssClass = "form-control"
                    txtNewBox.Text = ""

                    ' The data type sets the input kind: "A" is a single-line box, "T" is
                    ' multi-line, "N" is an HTML number input, and "D" is a date input, or a time
                    ' input when structuretype is "T".
                    Select Case row("datatype")
                        Case "A"
                            txtNewBox.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txtNewBox.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txtNewBox.Attributes.Add("type", "number")
                        Case "D"
                            Select Case row("structuretype")
                                Case "D"
                                    txtNewBox.Attributes.Add("type", "date")
                                Case "T"
                                    txtNewBox.Attributes.Add("type", "time")
                                Case Else
                                    txtNewBox.Attributes.Add("type", "date")
                            End Select
                    End Select
                    cboNewSeries.Controls.Add(txtNewBox)

                Case "V"
                    Dim cboNewBox As New DropDownList
                    cboNewBox.ID = "cboU_" & row("aliasID")
                    ' The dropdown's items come from UDF1 for this field's tableID and fieldID.
                    ' Selecting index 0 assumes that list has at least one entry.
                    PopulateDropDownUDF(cboNewBox, row("tableID"), row("FieldID"))
                    cboNewBox.CssClass = "form-control"
                    cboNewBox.SelectedIndex = 0
                    cboNewSeries.Controls.Add(cboNewBox)

            End Select

            pnlUDF.Controls.Add(cboNewSeries)

        Next

    End Sub

    ''' <summary>
    ''' Returns the active (isActive = 1) OUDF definitions for the given table key, reading them
    ''' from the session database on each call. The columns read elsewhere are aliasID, descr,
    ''' datatype, structureType, validationType, tableID and fieldID.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        strSQL = "Select tableID, " &
                                "       fieldID, " &
                                "       aliasID, " &
                                "       descr, " &
                                "       datatype, " &
                                "       structureType, " &
                                "       typeSize, " &
                                "       validationType, " &
                                "       isActive, " &
                                "       notNull from OUDF Where " &
                                "isActive = 1 " &
                                "   and tableID = '" & tableID & "' "
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))

        Return dt
    End Function

    ''' <summary>
    ''' Replaces the dropdown's items with the UDF1 values for the field, in indexID order, showing
    ''' descr as the text and submitting fldvalue as the value. Clearing first means repeated calls
    ''' don't duplicate items.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        strSQL = "select fldvalue, " &
                                "       descr from UDF1 where tableID='" & tableID & "' " &
                                "   and fieldID = '" & fieldID & "' Order by indexID "

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))

        cboUDF.Items.Clear()
        For Each row In dt.Rows

            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next

    End Sub


End Class
