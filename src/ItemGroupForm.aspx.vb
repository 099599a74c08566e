Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class ItemGroupForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Table key passed to CustomFields, so every custom-field lookup on this page reads the OUDF
    ''' definitions registered under "itemgroup".
    ''' </summary>
    Private g_TableName As String = "itemgroup"

    ''' <summary>
    ''' Prepares text for use inside a single-quoted SQL literal. Backslashes are doubled first,
    ''' then single quotes are doubled, then outer spaces are trimmed. For example, " O'Neil\A "
    ''' becomes "O''Neil\\A". Because of the trim, stored values never keep leading or trailing
    ''' spaces.
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As String) As String
        Return Trim(Replace(Replace(value, "\", "\\"), "'", "''"))
    End Function



    ''' <summary>
    ''' Returns "" when the input is not numeric. Otherwise it formats the number with the composite
    ''' format string kept in Session("Q_FormatQty"). For example, if that format were "{0:N2}", the
    ''' input "1234.5" would give "1,234.50" (the result depends on the culture).
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String

        DisplayQty = ""

        If IsNumeric(iValue) = True Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    ''' <summary>
    ''' Formats with the pattern in Session("Q_FormatPrice"). ViewData uses this for numeric custom
    ''' fields that are shown in text boxes.
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String

        DisplayPrice = ""

        If IsNumeric(iValue) = True Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function
    ''' <summary>
    ''' Same approach as DisplayPrice, but it uses the pattern in Session("Q_FormatPercent").
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String

        DisplayPercent = ""

        If IsNumeric(iValue) = True Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function


    ''' <summary>
    ''' Init runs before Load on every request, postbacks included. So the login check and the
    ''' master-page header are applied each time.
    ''' </summary>
    Private Sub ItemGroupForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Item Group Details")
    End Sub
    ''' <summary>
    ''' Only the first request loads the record. On postbacks, view state keeps the control values,
    ''' so reloading here would overwrite what the user has typed.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        If Me.IsPostBack = False Then
            LoadData()
        End If
    End Sub
    ''' <summary>
    ''' Leaves the page without saving and without changing Session("code").
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("ItemGroupListForm.aspx")
    End Sub
    ''' <summary>
    ''' With no user code in session, the page redirects to login. Response.Redirect(url) ends the
    ''' request, so the labels below are not filled in that case.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' Each FindControl must find a Label of that ID on the master page. Otherwise DirectCast
        ' or the .Text assignment fails.
        Dim lblLabel As New Label

        'Get name of logged in user
        lblLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblLabel.Text = Session("usernm")

        'Get branch of logged in user
        lblLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblLabel.Text = Session("brnme")

        'Get department of logged in User
        lblLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblLabel.Text = Session("departmentName")


        'Set the name of form
        lblLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblLabel.Text = mTitle

    End Sub
    ''' <summary>
    ''' Session("code") selects the mode. An empty value (or a missing key, since Nothing compares
    ''' equal to "" here) means a new blank, editable record. Any other value is the code of an
    ''' existing record, which is shown read-only with Add, Edit and Delete offered.
    ''' </summary>
    Sub LoadData()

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
            ' The code box must be filled before ViewData runs, because ViewData keys its query on
            ' txtCode.Text.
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
    ''' <summary>
    ''' Reads the record plus each active custom column, named U_&lt;aliasID&gt;. ifnull turns NULL
    ''' into '' so the values can be assigned to Text. For example, aliases "Color" and "Size" give
    ''' "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as U_Size,". The trailing comma is absorbed
    ''' because "description" follows it in the select list.
    ''' </summary>
    Sub ViewData()
        Dim strUDFFields As String = ""
        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        For Each dr In dt.Rows
            If Trim(strUDFFields) = "" Then
                strUDFFields = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            Else
                strUDFFields = strUDFFields & "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If
        Next

        Dim basePage As New BasePage
        Dim mydt As New DataTable
        Dim SQL As String = ""
        SQL = "select code, " &
              strUDFFields &
              "       description, " &
              "       shortName " &
              "From Itemgroup " &
              "Where Code='" & EscapeSqlText(txtCode.Text) & "' "


        ' BasePage.GetSQLQuery runs the query against the database named in Session("dbName"). The
        ' same pattern is used for every query on this page.
        mydt = basePage.GetSQLQuery(SQL, Session("dbName"))

        ' Only the first returned row is used, because of the Exit For below. On insert,
        ' ValidateFields refuses codes that already exist.
        For Each dr In mydt.Rows
            txtDescription.Text = dr("description")
            txtName.Text = dr("shortName")

            ' Each custom field is written into the control that CreateHeaderUDF built for it. The
            ' control is found by its ID: "txtU_" plus aliasID for validationType N, and "cboU_"
            ' plus aliasID for V. Only dataType A and N are filled here. Fields of any other data
            ' type keep their current contents.
            For Each drudf In dt.Rows
                If Trim(strUDFFields) = "" Then
                    strUDFFields = "ifnull(U_" & drudf("aliasID") & ",'') as U_" & drudf("aliasID") & ","
                Else
                    strUDFFields = strUDFFields & "ifnull(U_" & drudf("aliasID") & ",'') as U_" & drudf("aliasID") & ","
                End If
                Select Case drudf("dataType")
                    Case "A"
                        Select Case drudf("validationType")
                            Case "N"
                                Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drudf("aliasID")), TextBox)
                                txtEntry.Text = dr("U_" & drudf("aliasID"))

                            Case "V"
                                Dim cboEntry As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drudf("aliasID")), DropDownList)
                                ' The stored value must match one of the fldvalue items loaded by
                                ' PopulateDropDownUDF. Otherwise the list control cannot select
                                ' it.
                                cboEntry.SelectedValue = dr("U_" & drudf("aliasID"))

                        End Select
                    Case "N"
                        Select Case drudf("validationType")
                            Case "N"
                                Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drudf("aliasID")), TextBox)
                                ' Numeric text fields are shown through DisplayPrice, so they take
                                ' the session price format. Non-numeric stored values, including
                                ' '' from ifnull, are shown as "".
                                txtEntry.Text = If(IsNumeric(dr("U_" & drudf("aliasID"))), DisplayPrice(dr("U_" & drudf("aliasID"))), "")
                            Case "V"
                                Dim cboEntry As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drudf("aliasID")), DropDownList)
                                cboEntry.SelectedValue = dr("U_" & drudf("aliasID"))

                        End Select

                End Select
            Next
            Exit For
        Next


    End Sub
    ''' <summary>
    ''' Empties the three fixed fields and every custom-field control. Controls are chosen by
    ''' validationType alone: text boxes are blanked and drop-downs go back to their first item.
    ''' </summary>
    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtDescription.Text = ""

        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        For Each dr In dt.Rows

            Select Case dr("validationType")
                Case "N"
                    Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtEntry.Text = ""

                Case "V"
                    Dim cboEntry As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboEntry.SelectedIndex = 0

            End Select

        Next

    End Sub
    ''' <summary>
    ''' Toggles whether fields can be edited. LoadData uses it for view mode, and btnEdit_Click and
    ''' btnAddNew_Click use it to open the form for input. Custom controls are located with the same
    ''' txtU_/cboU_ naming as everywhere else.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)

        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable

        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        For Each dr In dt.Rows

            Select Case dr("validationType")
                Case "N"
                    Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    txtEntry.Enabled = mEnable
                Case "V"
                    Dim cboEntry As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                    cboEntry.Enabled = mEnable
            End Select

        Next

    End Sub
    ''' <summary>
    ''' Everything except the code becomes editable. The code stays locked because it is the key in
    ''' the UPDATE's WHERE clause, and ValidateFields skips its duplicate check while txtCode is
    ''' disabled.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click

        EnableFields(True)
        txtCode.Enabled = False

        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False

    End Sub
    ''' <summary>
    ''' Flow: validate, build an INSERT when Session("code") is empty or an UPDATE otherwise, run
    ''' it, then switch back to view mode. Any custom-field value that fails its numeric check stops
    ''' the save before anything is written.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        If ValidateFields() Then
            Dim mySQL As String = ""
            Dim basePage As New BasePage

            If Session("code") = "" Then

                Dim SQLFields As String = ""
                Dim SQLValues As String = ""

                Dim dt As New DataTable
                dt = CustomFields(g_TableName)

                ' The column list gets U_<aliasID> for every custom field whose dataType is A or
                ' N. The value list below gets one quoted value per field in the same order. The
                ' two lists stay in step as long as each such field has validationType N or V.
                For Each dr In dt.Rows

                    If dr("dataType") = "A" Or dr("dataType") = "N" Then
                        If Trim(SQLFields) = "" Then
                            SQLFields = "U_" & dr("aliasID") & ","
                        Else
                            SQLFields = SQLFields & "U_" & dr("aliasID") & ","

                        End If
                    End If

                    Select Case dr("dataType")
                        Case "A"
                            Select Case dr("validationType")
                                Case "N"
                                    Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                    If Trim(SQLValues) = "" Then
                                        SQLValues = "'" + EscapeSqlText(txtEntry.Text) + "',"
                                    Else
                                        SQLValues = SQLValues & "'" + EscapeSqlText(txtEntry.Text) + "',"
                                    End If
                                Case "V"
                                    Dim cboEntry As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                    If Trim(SQLValues) = "" Then
                                        SQLValues = "'" + EscapeSqlText(cboEntry.SelectedValue) + "',"
                                    Else
                                        SQLValues = SQLValues & "'" + EscapeSqlText(cboEntry.SelectedValue) + "',"
                                    End If
                            End Select
                        Case "N"
                            Select Case dr("validationType")
                                Case "N"
                                    Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                    ' An empty or non-numeric entry aborts the whole save with a
                                    ' popup. A number is converted with CDbl and stored as a
                                    ' quoted literal, so "12.5" is appended as '12.5',.
                                    If IsNumeric(txtEntry.Text) Then
                                        If Trim(SQLValues) = "" Then

                                            SQLValues = "'" & CDbl(txtEntry.Text) & "',"
                                        Else

                                            SQLValues = SQLValues & "'" & CDbl(txtEntry.Text) & "',"
                                        End If
                                    Else
                                        ' Single quotes are removed from the field description
                                        ' before it is shown in the message.
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                                Case "V"
                                    Dim cboEntry As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                    If IsNumeric(cboEntry.SelectedValue) Then
                                        If Trim(SQLValues) = "" Then
                                            SQLValues = "'" & CDbl(cboEntry.SelectedValue) & "', "
                                        Else
                                            SQLValues = SQLValues & "'" & CDbl(cboEntry.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                            End Select
                    End Select

                Next

                ' The trailing commas of SQLFields and SQLValues are absorbed because shortName
                ' and its value follow. With one field "Color" holding "Red", the statement begins
                ' "Insert Into itemGroup ( code, U_Color, shortName," with values "'X1', 'Red',
                ' ...". New rows are stored active with the current time and the session user.
                mySQL = "Insert Into itemGroup ( code, " &
                                      SQLFields &
                                      " shortName, " &
                                      " description, " &
                                      " isActive, " &
                                      " dtAdded, " &
                                      " addedByUser " &
                                      " ) " &
                                      "Values ( " &
                                      " '" & EscapeSqlText(txtCode.Text) & "', " &
                                      SQLValues &
                                      " '" & EscapeSqlText(txtName.Text) & "', " &
                                      " '" & EscapeSqlText(txtDescription.Text) & "', " &
                                      " '" & "1" & "', " &
                                      " now(), " &
                                      " '" & EscapeSqlText(Session("usercd")) & "'" &
                                      " ) "


            Else

                Dim SQLFields As String = ""

                Dim dt As New DataTable
                dt = CustomFields(g_TableName)

                ' Uses the same per-field rules as the insert, but builds "U_alias = 'value',"
                ' pairs. For example, Color set to Red gives "U_Color = 'Red',", and its comma is
                ' absorbed by the shortName assignment that follows.
                For Each dr In dt.Rows

                    Select Case dr("dataType")
                        Case "A"
                            Select Case dr("validationType")
                                Case "N"
                                    Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                    If Trim(SQLFields) = "" Then
                                        SQLFields = "U_" & dr("aliasID") & " = '" & EscapeSqlText(txtEntry.Text) & "',"
                                    Else
                                        SQLFields = SQLFields & "U_" & dr("aliasID") & " = '" & EscapeSqlText(txtEntry.Text) & "',"
                                    End If
                                Case "V"
                                    Dim cboEntry As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                    If Trim(SQLFields) = "" Then
                                        SQLFields = "U_" & dr("aliasID") & " = '" & EscapeSqlText(cboEntry.SelectedValue) & "',"
                                    Else
                                        SQLFields = SQLFields & "U_" & dr("aliasID") & " = '" & EscapeSqlText(cboEntry.SelectedValue) & "',"
                                    End If
                            End Select
                        Case "N"
                            Select Case dr("validationType")
                                Case "N"
                                    Dim txtEntry As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                    If IsNumeric(txtEntry.Text) Then
                                        If Trim(SQLFields) = "" Then
                                            SQLFields = "U_" & dr("aliasID") & " = '" & CDbl(txtEntry.Text) & "',"
                                        Else
                                            SQLFields = SQLFields & "U_" & dr("aliasID") & " = '" & CDbl(txtEntry.Text) & "',"
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                                Case "V"
                                    Dim cboEntry As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                    If IsNumeric(cboEntry.SelectedValue) Then
                                        If Trim(SQLFields) = "" Then
                                            SQLFields = "U_" & dr("aliasID") & " = '" & CDbl(cboEntry.SelectedValue) & "', "
                                        Else
                                            SQLFields = SQLFields & "U_" & dr("aliasID") & " = '" & CDbl(cboEntry.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                            End Select
                    End Select
                Next

                ' The row is matched on txtCode.Text. The code box is locked during edit, so this
                ' is the code that was loaded from Session("code").
                mySQL = "Update itemGroup set " & _
                        SQLFields &
                        "   shortName= '" & EscapeSqlText(txtName.Text) & "', " & _
                        "   description = '" & EscapeSqlText(txtDescription.Text) & "', " & _
                        "   dtlastModified = now(), " & _
                        "   lastModifiedByUser = '" & EscapeSqlText(Session("usercd")) & "' " & _
                        "Where code= '" & EscapeSqlText(txtCode.Text) & "'"
            End If

            ' The same success popup is shown whether an insert or an update was run.
            basePage.RunSQL(mySQL, Session("dbName"))

            ShowPopupMessage("Record Successfully Updated!", "Saved!")

            EnableFields(False)

            ' Storing the code puts later postbacks and btnDelete_Click on the existing-record
            ' path. ViewData then re-reads the saved row, so numeric fields come back formatted.
            Session("code") = txtCode.Text

            ViewData()

            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True

        End If

    End Sub
    ''' <summary>
    ''' Checks code, then description, then short name. The first empty one shows a popup, takes
    ''' focus and returns False.
    ''' </summary>
    Function ValidateFields() As Boolean


        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code")
            txtCode.Focus()
            Return False
        End If

        If Trim(txtDescription.Text) = "" Then
            ShowPopupMessage("Please enter a description", "No Description")
            txtDescription.Focus()
            Return False
        End If

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Short Name", "No Short Name")
            txtName.Focus()
            Return False
        End If

        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim mySQL As String = ""


        'Check if code already exists if new record
        If txtCode.Enabled = True Then
            mySQL = "select code From itemGroup Where code='" & EscapeSqlText(txtCode.Text) & "'"
            dt = basePage.GetSQLQuery(mySQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False

            End If
        End If


        Return True

    End Function
    ''' <summary>
    ''' Clearing Session("code") sends the next save down the INSERT path, and it makes the code box
    ''' editable again.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddNew.Click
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
    ''' Only ValidatePopUp changes behaviour: ShowPopupMessage then uses the second OK button. The
    ''' other values are treated alike.
    ''' </summary>
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum
    ''' <summary>
    ''' Chooses which OK button closes the modal and shows only that one. It then sets the heading
    ''' and text and opens the popup in the response to this request. With the default message type,
    ''' btnOk is used.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String, Optional messageType As PopupMessageType = PopupMessageType.Message)

        If messageType = PopupMessageType.ValidatePopUp Then
            mpeMessagePopup.OkControlID = btnOk2.ID
            btnOk.Visible = False
            btnOk2.Visible = True
        Else
            mpeMessagePopup.OkControlID = btnOk.ID
            btnOk.Visible = True
            btnOk2.Visible = False
        End If

        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message

        mpeMessagePopup.Show()

    End Sub
    ''' <summary>
    ''' A soft delete. The row stays, but it is marked inactive with the time and the deleting user.
    ''' The key comes from Session("code"), not from the code box.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click

        Dim mySQL As String = ""

        Dim basePage As New BasePage


        mySQL = "Update itemgroup set " &
                "   isactive = 0, " &
                "   dtDeleted = now(), " &
                "   deletedByUser = '" & EscapeSqlText(Session("usercd")) & "' " &
                "Where Code = '" & EscapeSqlText(Session("code")) & "'"

        ' The session is cleared after the code has already been copied into mySQL, so the
        ' statement still targets the right row.
        Session("code") = ""

        basePage.RunSQL(mySQL, Session("dbName"))

        ' The redirect ends this request and returns to the list page.
        Response.Redirect("ItemGroupListForm.aspx")

    End Sub
    ''' <summary>
    ''' The custom controls are created during the panel's Init. That way they exist before view
    ''' state and posted values are applied, which lets entries survive postbacks and lets
    ''' FindControl locate them. Without a database name in session, no controls are created.
    ''' </summary>
    Sub pnlUDF_Init(ByVal sender As Object, ByVal e As EventArgs) Handles pnlUDF.Init

        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If

    End Sub
    ''' <summary>
    ''' With no active custom fields, the custom-field cell is hidden and the main cell takes the
    ''' full width. Otherwise each field gets a "form-group" div holding a label and either a text
    ''' box (validationType N) or a drop-down (V). The IDs follow the txtU_/cboU_ naming that the
    ''' other methods depend on.
    ''' </summary>
    Sub CreateHeaderUDF()
        Dim dt As New DataTable
        Dim tblName As String = ""
        dt = CustomFields(g_TableName)

        If dt.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else


            For Each dr In dt.Rows
                Dim div As New HtmlGenericControl("div")
                div.ID = "myDiv" & dr("aliasID")
                div.Attributes.Add("class", "form-group")

                Dim label As New Label
                label.ID = "lblU_" & dr("aliasID") & ""
                label.Text = dr("descr")
                ' The label's "for" always names the text-box ID, including for drop-down fields.
                label.Attributes.Add("for", "txtU_" & dr("aliasID"))
                div.Controls.Add(label)

                Select Case dr("validationType")

                    Case "N"
                        Dim txtBox As New TextBox
                        txtBox.ID = "txtU_" & dr("aliasID") & ""
                        txtBox.CssClass = "form-control"
                        txtBox.Text = ""


                        ' The text-box mode depends on the data type. A is single-line and T is
                        ' multi-line. N sets the HTML input type to number. D uses date or time
                        ' according to structuretype, and falls back to date. Any other data type
                        ' leaves a plain text box.
                        Select Case dr("datatype")
                            Case "A"
                                txtBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtBox.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr("structuretype")
                                    Case "D"
                                        txtBox.Attributes.Add("type", "date")
                                    Case "T"
                                        txtBox.Attributes.Add("type", "time")
                                    Case Else
                                        txtBox.Attributes.Add("type", "date")

                                End Select
                            Case Else
                        End Select

                        div.Controls.Add(txtBox)
                    Case "V"
                        Dim cboBox As New DropDownList
                        cboBox.ID = "cboU_" & dr("aliasID")
                        ' Items are loaded before SelectedIndex is set, so the first option from
                        ' UDF1 starts selected.
                        PopulateDropDownUDF(cboBox, dr("tableID"), dr("FieldID"))

                        cboBox.CssClass = "form-control"
                        cboBox.SelectedIndex = 0

                        div.Controls.Add(cboBox)

                    Case Else
                End Select

                pnlUDF.Controls.Add(div)

            Next
        End If

    End Sub
    ''' <summary>
    ''' Returns the active custom-field definitions for a table from OUDF, one row per field.
    ''' Several methods call it in a single request, and each call runs a fresh query.
    ''' </summary>
    Function CustomFields(ByVal tableID As String) As DataTable
        CustomFields = New DataTable
        Dim basePage As New BasePage
        Dim mySQL As String = ""

        mySQL = "Select tableID, " &
                       "       fieldID, " &
                       "       aliasID, " &
                       "       descr, " &
                       "       datatype, " &
                       "       structureType, " &
                       "       typeSize, " &
                       "       validationType, " &
                       "       isActive, " &
                       "       notNull from OUDF " &
                       "Where isActive = 1 " &
                       "   and tableID = '" & tableID & "' "

        CustomFields = basePage.GetSQLQuery(mySQL, Session("dbName"))

    End Function
    ''' <summary>
    ''' Fills a drop-down from UDF1 for one table and field, in indexID order. Each item shows descr
    ''' and carries fldvalue as its value. Existing items are cleared first, so repeated calls do
    ''' not duplicate entries.
    ''' </summary>
    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim SQL As String = ""

        SQL = "select fldvalue, " &
              "       descr from UDF1 " &
              "where tableID='" & tableID & "' " &
              "   and fieldID = '" & fieldID & "' " &
              "Order by indexID "

        dt = basePage.GetSQLQuery(SQL, Session("dbName"))

        cboUDF.Items.Clear()

        For Each dr In dt.Rows
            cboUDF.Items.Add(New ListItem(dr("descr"), dr("fldvalue")))
        Next

    End Sub
End Class
