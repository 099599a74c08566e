' Shows, adds and edits one sales employee row in the salesemp table, along with extra columns
' defined in OUDF for that table, whose dropdown options come from UDF1. On every request pnlUDF's
' Init builds one input per active custom field, and the page Init checks the login and fills the
' master page labels. The first load fills the branch list and then shows the record named by
' Session("code"), or a blank form when that is empty. Edit, Add and Save switch between view and
' edit modes, and Save writes an INSERT or UPDATE that includes the U_ columns. The txtU_/cboU_
' plus aliasID control IDs link the control builder to every method that reads or writes the
' custom fields.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient


Public Class SalesPersonForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Used as the tableID filter in CustomFields, so it picks which OUDF rows apply to this page.
    ''' </summary>
    Dim g_TableName As String = "salesemp"

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise the value goes through CDbl and the
    ''' format string held in Session("Q_FormatQty").
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim sReturn As String = ""
        If IsNumeric(iValue) Then
            sReturn = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' The parameter is a Double, so IsNumeric is always true here and the result depends only on
    ''' Session("Q_FormatPrice"); ViewData uses it for numeric free-entry custom fields.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim sReturn As String = ""
        If IsNumeric(iValue) Then
            sReturn = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return sReturn
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim sReturn As String = ""
        If IsNumeric(iValue) Then
            sReturn = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Init fires on postbacks too, so the login check and the master labels run on every request.
    ''' </summary>
    Private Sub SalesPersonForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Person Details")
    End Sub


    ''' <summary>
    ''' Filling only on the first request lets ViewState keep user edits on postbacks.
    ''' PopulateBranch must come before LoadData, because ViewData selects a branch that has to be
    ''' in the list already.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateBranch()
            LoadData()
        End If

    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("SalesPersonListForm.aspx")
    End Sub

#Region "Custom Functions"
    ''' <summary>
    ''' Response.Redirect ends the response by default, so a visitor without usercd never reaches
    ''' the label code.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' The new Label is replaced at once by the master page's control, and each later
        ' assignment writes into a master page label.
        Dim lbl As New Label
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")


        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

    End Sub

    ''' <summary>
    ''' An empty Session("code") means add mode. In VB an unset key (Nothing) also equals "", so a
    ''' missing value opens a blank editable form.
    ''' </summary>
    Sub LoadData()
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            ' The code must be in txtCode before ViewData, because ViewData reads it from the
            ' textbox for its WHERE clause.
            txtCode.Text = Session("code")
            txtCode.Enabled = False
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Wraps each active custom column in ifnull(...,'') so nulls come back as empty strings.
    ''' Example: aliases REG and AGE give "ifnull(U_REG,'') as U_REG,ifnull(U_AGE,'') as U_AGE,",
    ''' and the trailing comma is followed by brcode.
    ''' </summary>
    Sub ViewData()
        Dim sFields As String = ""
        'get cols here
        Dim dt As New DataTable

        dt = CustomFields(g_TableName)
        For Each row In dt.Rows
            If Trim(sFields) = "" Then
                sFields = "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            Else
                sFields = sFields & "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            End If
        Next


        Dim dtData As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        ' sFields sits between sempnm and brcode, which is why each piece ends in a comma. With no
        ' custom fields the list is just sempcd, sempnm, brcode, inactive.
        sSQL = "select sempcd, " & _
                "       sempnm, " & sFields & _
                "       brcode, " & _
                "       inactive " & _
                "From salesemp " & _
                "Where sempcd='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"

        dtData = bp.GetSQLQuery(sSQL, Session("dbName"))

        ' Only the first returned row fills the form, because of the Exit For at the end of this
        ' loop.
        For Each row In dtData.Rows
            txtName.Text = row("sempnm")
            ' Setting SelectedValue needs brcode to be among the items loaded by PopulateBranch.
            cboBranch.SelectedValue = row("brcode")
            ' Only the value 1 checks the box; any other value leaves it unchecked.
            If row("inactive") = 1 Then
                chkInactive.Checked = True
            Else
                chkInactive.Checked = False
            End If
            For Each roww In dt.Rows

                If Trim(sFields) = "" Then
                    sFields = "ifnull(U_" & roww("aliasID") & ",'') as U_" & roww("aliasID") & ","
                Else
                    sFields = sFields & "ifnull(U_" & roww("aliasID") & ",'') as U_" & roww("aliasID") & ","
                End If
                ' The dataType groups A, T and D (text, multi-line, date/time inputs) apart from N
                ' (number input). Within each group, validationType N means a TextBox and V means
                ' a DropDownList, matching what CreateHeaderUDF built.
                Select Case roww("dataType")
                    Case "A", "T", "D"
                        Select Case roww("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & roww("aliasID")), TextBox)
                                ' A date box takes yyyy-MM-dd, not the stored date and time.
                                txtUDF.Text = If(CStr(roww("dataType")) = "D" AndAlso IsDate(row("U_" & roww("aliasID"))), Format(CDate(row("U_" & roww("aliasID"))), "yyyy-MM-dd"), row("U_" & roww("aliasID")))
                            Case "V"
                                Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & roww("aliasID")), DropDownList)
                                ' The selection is only set when the stored value is one of the
                                ' list items, because assigning an absent value to SelectedValue
                                ' would throw.
                                If cboUDF.Items.FindByValue(row("U_" & roww("aliasID")).ToString()) IsNot Nothing Then
                                    cboUDF.SelectedValue = row("U_" & roww("aliasID"))
                                End If
                        End Select
                    Case "N"
                        Select Case roww("validationType")
                            Case "N"
                                Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & roww("aliasID")), TextBox)
                                ' Because ifnull turned NULL into '', an empty column fails
                                ' IsNumeric and shows blank instead of a formatted zero.
                                txtUDF.Text = If(IsNumeric(row("U_" & roww("aliasID"))), DisplayPrice(row("U_" & roww("aliasID"))), "")
                            Case "V"
                                Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & roww("aliasID")), DropDownList)
                                If cboUDF.Items.FindByValue(row("U_" & roww("aliasID")).ToString()) IsNot Nothing Then
                                    cboUDF.SelectedValue = row("U_" & roww("aliasID"))
                                End If
                        End Select
                End Select
            Next
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Text is the branch name and value is brCode, sorted by name. Clearing first keeps a repeated
    ''' call from duplicating items.
    ''' </summary>
    Sub PopulateBranch()

        Dim dtData As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "select brCode,brnme from branch Order by brnme "
        dtData = bp.GetSQLQuery(sSQL, Session("dbName"))

        cboBranch.Items.Clear()

        For Each row In dtData.Rows
            cboBranch.Items.Add(New ListItem(row("brnme"), row("brCode")))
        Next

    End Sub


    ''' <summary>
    ''' Custom inputs are reset by control type: textboxes are emptied and dropdowns go back to
    ''' their first option.
    ''' </summary>
    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        cboBranch.SelectedIndex = -1
        chkInactive.Checked = False

        Dim dt As New DataTable

        dt = CustomFields(g_TableName)

        For Each row In dt.Rows
            Select Case row("validationType")
                Case "N"
                    Dim cboUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    cboUDF.Text = ""
                Case "V"
                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    cboUDF.SelectedIndex = 0
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Callers that show an existing record disable txtCode again afterwards, because the code is
    ''' the key the UPDATE matches on.
    ''' </summary>
    Sub EnableFields(mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        cboBranch.Enabled = mEnable
        chkInactive.Enabled = mEnable

        Dim dt As New DataTable

        dt = CustomFields(g_TableName)

        For Each row In dt.Rows
            Select Case row("validationType")
                Case "N"
                    Dim cboUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    cboUDF.Enabled = mEnable
                Case "V"
                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    cboUDF.Enabled = mEnable
            End Select
        Next
    End Sub

    ''' <summary>
    ''' txtCode stays disabled, which also makes ValidateFields skip the duplicate-code lookup for
    ''' this existing record.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnAdd.Visible = False
        btnSave.Visible = True
    End Sub

    ''' <summary>
    ''' Runs only when ValidateFields passes. An empty Session("code") builds an INSERT, otherwise
    ''' an UPDATE of that code. Success leaves the page viewing the saved record.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() Then


            Dim sSQL As String = ""
            Dim bp As New BasePage
            Dim sFields As String = ""
            Dim sValues As String = ""

            ' Columns and values are appended in the same loop, so the nth U_ column matches the
            ' nth value. Example: REG text "AB" and AGE number "30" give sFields "U_REG,U_AGE,"
            ' and sValues "'AB','30',".
            If Session("code") = "" Then
                'get cols here
                Dim dt As New DataTable

                dt = CustomFields(g_TableName)
                For Each row In dt.Rows
                    If Trim(sFields) = "" Then
                        sFields = "U_" & row("aliasID") & ","
                    Else
                        sFields = sFields & "U_" & row("aliasID") & ","

                    End If

                    Select Case row("dataType")
                        Case "A", "T", "D"
                            Select Case row("validationType")
                                Case "N"
                                    Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                    If Trim(sValues) = "" Then

                                        ' A blank date is written as SQL NULL instead of an empty
                                        ' string. Other text is trimmed, escaped and quoted.
                                        sValues = If(CStr(row("dataType")) = "D" AndAlso Trim(txtUDF.Text) = "", "NULL,", "'" & MySqlHelper.EscapeString(Trim(txtUDF.Text)) & "',")
                                    Else

                                        sValues = sValues & If(CStr(row("dataType")) = "D" AndAlso Trim(txtUDF.Text) = "", "NULL,", "'" & MySqlHelper.EscapeString(Trim(txtUDF.Text)) & "',")
                                    End If
                                Case "V"
                                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                    If Trim(sValues) = "" Then

                                        ' Dropdown values are escaped by doubling single quotes
                                        ' before quoting.
                                        sValues = "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                    Else

                                        sValues = sValues & "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                    End If
                            End Select
                        Case "N"
                            Select Case row("validationType")
                                Case "N"
                                    Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                    ' Numeric text goes through CDbl and back to a string before
                                    ' being quoted. A blank box becomes NULL.
                                    If IsNumeric(txtUDF.Text) Then
                                        If Trim(sValues) = "" Then

                                            sValues = "'" & CDbl(txtUDF.Text) & "',"
                                        Else

                                            sValues = sValues & "'" & CDbl(txtUDF.Text) & "',"
                                        End If
                                    ElseIf Trim(txtUDF.Text) = "" Then
                                        sValues = sValues & "NULL,"
                                    Else
                                        ' Other input stops the whole save before any SQL is built
                                        ' or run.
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                                Case "V"
                                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                    If IsNumeric(cboUDF.SelectedValue) Then
                                        If Trim(sValues) = "" Then

                                            sValues = "'" & CDbl(cboUDF.SelectedValue) & "', "
                                        Else

                                            sValues = sValues & "'" & CDbl(cboUDF.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    End If
                            End Select
                    End Select
                Next

                ' Column order is sempcd, the U_ columns, sempnm, brcode, inactive, and the VALUES
                ' list follows the same order. inactive is written as '1' or '0'.
                sSQL = "Insert Into salesemp ( " &
                        "sempcd, " & sFields & " sempnm, " &
                        " brcode, " &
                        " inactive " &
                        " ) " &
                        "Values " &
                        "( " &
                        " '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "', " &
                        sValues &
                        " '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "', " &
                        " '" & MySqlHelper.EscapeString(cboBranch.SelectedValue) & "', " &
                        " '" & IIf(chkInactive.Checked = True, 1, 0) & "' " &
                        " ) "

            Else
                ' Each custom field becomes "U_alias = value," and the list is placed between
                ' sempnm and brcode in the SET list.
                Dim sFieldValues As String = ""
                'get cols here
                Dim dt As New DataTable

                dt = CustomFields(g_TableName)
                For Each row In dt.Rows
                    Select Case row("dataType")
                        Case "A", "T", "D"
                            Select Case row("validationType")
                                Case "N"
                                    Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                    If Trim(sFieldValues) = "" Then
                                        sFieldValues = "U_" & row("aliasID") & " = " & If(CStr(row("dataType")) = "D" AndAlso Trim(txtUDF.Text) = "", "NULL,", "'" & MySqlHelper.EscapeString(Trim(txtUDF.Text)) & "',")
                                    Else
                                        sFieldValues = sFieldValues & "U_" & row("aliasID") & " = " & If(CStr(row("dataType")) = "D" AndAlso Trim(txtUDF.Text) = "", "NULL,", "'" & MySqlHelper.EscapeString(Trim(txtUDF.Text)) & "',")
                                    End If

                                Case "V"
                                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                    If Trim(sFieldValues) = "" Then
                                        sFieldValues = "U_" & row("aliasID") & " = '" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                    Else
                                        sFieldValues = sFieldValues & "U_" & row("aliasID") & " = '" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                    End If
                            End Select
                        Case "N"
                            Select Case row("validationType")
                                Case "N"
                                    Dim txtUDF As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                    If IsNumeric(txtUDF.Text) Then
                                        If Trim(sFieldValues) = "" Then
                                            sFieldValues = "U_" & row("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                        Else
                                            sFieldValues = sFieldValues & "U_" & row("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    End If

                                Case "V"
                                    Dim cboUDF As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                    If IsNumeric(cboUDF.SelectedValue) Then
                                        If Trim(sFieldValues) = "" Then
                                            sFieldValues = "U_" & row("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                        Else
                                            sFieldValues = sFieldValues & "U_" & row("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    End If
                            End Select
                    End Select
                Next
                ' In edit mode txtCode is disabled and holds Session("code"). The WHERE clause
                ' uses the session code, so it matches the row that was loaded.
                sSQL = "Update salesemp set " &
                        "   sempcd= '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "', " &
                        "   sempnm = '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "', " &
                       sFieldValues &
                        "   brcode = '" & MySqlHelper.EscapeString(cboBranch.SelectedValue) & "', " &
                        "   inactive = '" & IIf(chkInactive.Checked = True, 1, 0) & "' " &
                        "Where sempcd= '" & MySqlHelper.EscapeString(Trim(Session("code"))) & "'"

            End If
            ' After a successful save, Session("code") holds the saved code so later saves update
            ' instead of insert. ViewData then re-reads the row so the form shows what was stored.
            Try
                bp.RunSQL(sSQL, Session("dbName"))
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                Session("code") = txtCode.Text
                EnableFields(False)
                txtCode.Enabled = False
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True
                btnAdd.Visible = True
            Catch ex As Exception
                ' Single quotes are removed because ShowPopupMessage places the text inside a
                ' single-quoted JavaScript string. The form stays in edit mode.
                ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "Error Occurred!")
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Checks run in order, and the first failure shows a popup, focuses the control and returns
    ''' False.
    ''' </summary>
    Function ValidateFields() As Boolean

        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code.", "No Code")
            txtCode.Focus()
            Return False
        ElseIf Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name.", "No Name")
            txtName.Focus()
            Return False
        ElseIf cboBranch.SelectedIndex = -1 Then
            ShowPopupMessage("Please select a Type.", "No Type")
            cboBranch.Focus()
            Return False
        Else
            Dim dt As New DataTable
            Dim bp As New BasePage
            Dim sSQL As String = ""

            ' txtCode is enabled only in add mode, so only new codes are checked against existing
            ' rows.
            If txtCode.Enabled = True Then
                sSQL = "select sempcd From salesemp Where sempcd='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"
                dt = bp.GetSQLQuery(sSQL, Session("dbName"))

                If dt.Rows.Count > 0 Then
                    ShowPopupMessage("Code already exists", "Code exists")
                    txtCode.Focus()
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Calls the client-side AlertMessage(heading, message). Every call uses the same type and key
    ''' "Alert", so only the first registration in a request is sent to the browser.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" + messageHeading + "', '" + message + "');", True)
    End Sub

    ''' <summary>
    ''' Clearing Session("code") makes the next save an INSERT.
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
    ''' Building the controls during Init on each request means they exist before ViewState and
    ''' posted values are loaded. Without this, FindControl in the other methods would return
    ''' Nothing. Nothing is built when no database name is in the session.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If

    End Sub
    ''' <summary>
    ''' Each active field gets a form-group div holding a label and either txtU_alias or cboU_alias.
    ''' With no fields, the main cell takes the full width and the custom field cell is hidden.
    ''' </summary>
    Sub CreateHeaderUDF()
        Dim dt As New DataTable
        Dim sButtonClick As String = ""

        dt = CustomFields(g_TableName)
        If dt.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each row In dt.Rows

                Dim myLabel As New HtmlGenericControl("div")
                myLabel.ID = "myDiv" & row("aliasID")
                myLabel.Attributes.Add("class", "form-group")


                Dim lbl As New Label
                lbl.ID = "lblU_" & row("aliasID") & ""
                lbl.Text = row("descr")
                lbl.Attributes.Add("for", "txtU_" & row("aliasID"))
                myLabel.Controls.Add(lbl)

                Select Case row("validationType")
                    Case "N"
                        Dim txt As New TextBox
                        txt.ID = "txtU_" & row("aliasID") & ""
                        txt.CssClass = "form-control"
                        txt.Text = ""
                        ' Input kind follows datatype: A is single-line, T is multi-line, N is an
                        ' HTML number input, and D is a date or time input chosen by
                        ' structuretype, with date as the default.
                        Select Case row("datatype")
                            Case "A"
                                txt.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txt.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txt.Attributes.Add("type", "number")
                            Case "D"

                                Select Case row("structuretype")
                                    Case "D"
                                        txt.Attributes.Add("type", "date")
                                    Case "T"
                                        txt.Attributes.Add("type", "time")
                                    Case Else
                                        txt.Attributes.Add("type", "date")
                                End Select

                        End Select
                        myLabel.Controls.Add(txt)

                    Case "V"
                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & row("aliasID")
                        ' The list is filled before SelectedIndex is set, so its first option
                        ' becomes the default.
                        PopulateDropDownUDF(cbo, row("tableID"), row("FieldID"))
                        cbo.CssClass = "form-control"
                        cbo.SelectedIndex = 0
                        myLabel.Controls.Add(cbo)


                End Select
                pnlUDF.Controls.Add(myLabel)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the active field definitions for tableID. It is queried again on each call (Init,
    ''' ViewData, ClearFields, EnableFields and save), so these only line up while OUDF stays the
    ''' same between requests.
    ''' </summary>
    Function CustomFields(tableID As String) As DataTable
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "Select tableID, " &
                "       fieldID, " &
                "       aliasID, " &
                "       descr, " &
                "       datatype, " &
                "       structureType, " &
                "       typeSize, " &
                "       validationType, " &
                "       isActive, " &
                "       notNull " &
                "from OUDF " &
                "Where isActive = 1 " &
                "   and tableID = '" & tableID & "' "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))
        Return dt
    End Function

    ''' <summary>
    ''' Options come from UDF1 in indexID order, with descr as the shown text and fldvalue as the
    ''' value. The list is cleared first so a repeated call does not duplicate items.
    ''' </summary>
    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim dtData As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "select fldvalue, " &
                "       descr " &
                "from UDF1 " &
                "where tableID='" & tableID & "' " &
                "   and fieldID = '" & fieldID & "' " &
                "Order by indexID "
        dtData = bp.GetSQLQuery(sSQL, Session("dbName"))

        cboUDF.Items.Clear()

        For Each row In dtData.Rows
            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next
    End Sub

#End Region
End Class
