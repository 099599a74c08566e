' Creates and edits one row of the servicevehicle table: plate number, plate type, driver and any
' active user-defined columns. The Session value pID sets the mode. When it is empty, the page
' shows a blank form with the next ID. Otherwise ViewData loads the row read-only, and the Edit
' button unlocks it. OUDF rows describe the user-defined fields: CreateHeaderUDF builds a txtU_ or
' cboU_ control for each field on every request, and ClearFields, EnableFields, ViewData and
' btnSave_Click find those controls again by the same IDs. btnSave_Click validates, builds an
' INSERT or UPDATE string with quoted values, runs it, then reloads the saved row in view mode.
Imports VBDBHelper
Imports QCore
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class PlateNoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Formats a quantity with the pattern held in Session Q_FormatQty. For example, if that
    ''' pattern were {0:N2}, the input 1234.5 would give 1,234.50. Non-numeric text returns an empty
    ''' string instead of reaching CDbl, which would raise on it.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim myString As String = ""
        If IsNumeric(iValue) = True Then
            myString = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return myString
    End Function

    ''' <summary>
    ''' Formats a price with the Session Q_FormatPrice pattern. ViewData uses it to display numeric
    ''' text UDF values, so the saved number reappears in that format.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim myString As String = ""
        If IsNumeric(iValue) = True Then
            myString = String.Format(Session("Q_FormatPrice"), (iValue))
        End If
        Return myString
    End Function

    ''' <summary>
    ''' Formats a percentage with the Session Q_FormatPercent pattern, in the same way as
    ''' DisplayPrice.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim myString As String = ""
        If IsNumeric(iValue) = True Then
            myString = String.Format(Session("Q_FormatPercent"), (iValue))
        End If
        Return myString
    End Function

    ''' <summary>
    ''' Key for this form's custom field definitions in OUDF. It is only passed to CustomFields; the
    ''' SQL statements name servicevehicle directly.
    ''' </summary>
    Private g_TableName As String = "servicevehicle"

    ''' <summary>
    ''' Runs at Init, so the login redirect and the master page header labels happen before Load and
    ''' before any button handler.
    ''' </summary>
    Private Sub PlateNoForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Service Itenerary Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request fills the driver list and loads data; on postbacks the controls
        ' keep their values from view state. Drivers are filled before LoadData so that the stored
        ' driverID exists in the list when ViewData selects it.
        If Not IsPostBack Then
            PopulateDrivers()
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Leaves without saving and without changing Session pID.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("PlateNoListForm.aspx")
    End Sub

    ''' <summary>
    ''' Sends users without a usercd in Session to the login page, then shows name, branch,
    ''' department and the given title in the master page labels.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Response.Redirect with a single argument ends the request, so the label code below runs
        ' only for logged-in users.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim myLabel As New Label

        ' Requires a master page that contains these labels; if FindControl returns Nothing,
        ' setting Text raises an exception.
        myLabel = CType(Page.Master.FindControl("lblName"), Label)
        myLabel.Text = Session("usernm")

        myLabel = CType(Page.Master.FindControl("lblBranch"), Label)
        myLabel.Text = Session("brnme")

        myLabel = CType(Page.Master.FindControl("lblDepartment"), Label)
        myLabel.Text = Session("departmentName")
        myLabel = CType(Page.Master.FindControl("lblModule"), Label)
        myLabel.Text = mTitle
    End Sub

    Public Sub LoadData()
        ' An empty Session pID means a new record: the fields are cleared and unlocked, and a
        ' proposed ID is shown. Any other value loads that record read-only.
        If Session("pID") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True


            Dim mSQL As String = ""
            Dim myPayTermsTable As New DataTable
            Dim [myBase] As New BasePage
            Dim mCurID As Double = 0
            Dim mNewID As Double = 0

            ' Proposes the next ID from the highest pID. For example, if the highest is 41, the
            ' text box shows 42; an empty table gives 1.
            mSQL = "SELECT pID FROM servicevehicle ORDER BY pID DESC LIMIT 1"
            myPayTermsTable = [myBase].GetSQLQuery(mSQL, Session("dbName"))

            If myPayTermsTable.Rows.Count > 0 Then
                ' The pID text is converted to Double implicitly before adding 1.
                mCurID = myPayTermsTable.Rows(0).Item("pID").ToString
                mNewID = mCurID + 1
            Else
                mNewID = 1
            End If
            ' Shown to the user only. The INSERT in btnSave_Click does not write pID, so the real
            ' ID comes from the database and is read back after saving.
            txtPID.Text = mNewID.ToString
        Else
            EnableFields(False)
            txtPID.Text = Session("pID")
            ' pID stays locked because ViewData and the UPDATE use it as the row key.
            txtPID.Enabled = False
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Loads the row whose pID is in txtPID into the fixed controls and into each dynamic UDF
    ''' control created by CreateHeaderUDF.
    ''' </summary>
    Public Sub ViewData()
        Dim myUDFFields As String = ""
        Dim myUDfTable As New DataTable
        myUDfTable = CustomFields(g_TableName)

        For Each myUDFTableRow As Object In myUDfTable.Rows
            If Trim(myUDFFields) = "" Then
                ' Builds one select item per custom field. For alias Color this gives
                ' ifnull(U_Color,'') as U_Color, and the trailing comma joins onto the pID column
                ' below. With no custom fields, the list stays empty and the SELECT starts at pID.
                myUDFFields = "ifnull(U_" & myUDFTableRow("aliasID") & ",'') as U_" & myUDFTableRow("aliasID") & ","
            Else
                myUDFFields = myUDFFields & "ifnull(U_" & myUDFTableRow("aliasID") & ",'') as U_" & myUDFTableRow("aliasID") & ","
            End If
        Next

        Dim mSQL As String = ""
        Dim myTestTable As New DataTable
        Dim [myBase] As New BasePage


        ' txtPID holds the Session pID that LoadData placed there, or the ID read back after an
        ' insert.
        mSQL = "SELECT " & myUDFFields & " pID, " & _
                "       plateNo, " & _
                "       IFNULL(driverID, 0) AS driverID, " & _
                "       plateType " & _
                "FROM servicevehicle " & _
                "WHERE pID = '" & SqlText(Trim(txtPID.Text)) & "'"

        myTestTable = [myBase].GetSQLQuery(mSQL, Session("dbName"))

        ' Only the first returned row is used; Exit For stops after it. No matching row leaves the
        ' controls unchanged.
        For Each myRow As Object In myTestTable.Rows
            txtPID.Text = myRow("pID")
            txtPlateNo.Text = myRow("plateNo")
            ' IFNULL turns a missing driver into 0, which selects the Select Driver placeholder
            ' added by PopulateDrivers.
            cboDriver.SelectedValue = myRow("driverID")
            ' Keeps the loaded driver in Session for use beyond this method.
            Session("driverID") = myRow("driverID")
            cboPlateType.SelectedValue = myRow("plateType")

            For Each myUDFTableRow As Object In myUDfTable.Rows
                If Trim(myUDFFields) = "" Then
                    myUDFFields = "ifnull(U_" & myUDFTableRow("aliasID") & ",'') as U_" & myUDFTableRow("aliasID") & ","
                Else
                    myUDFFields = myUDFFields & "ifnull(U_" & myUDFTableRow("aliasID") & ",'') as U_" & myUDFTableRow("aliasID") & ","
                End If

                ' Alphanumeric (A) values go straight into the control. Numeric (N) text values
                ' are formatted below. Fields of other data types are not filled here.
                If myUDFTableRow("dataType") = "A" Then
                    Select Case myUDFTableRow("validationType")
                        Case "N"
                            Dim myTextBox As TextBox
                            myTextBox = CType(pnlUDF.FindControl("txtU_" & myUDFTableRow("aliasID")), TextBox)
                            myTextBox.Text = myRow("U_" & myUDFTableRow("aliasID"))
                        Case "V"
                            Dim myDropDown As DropDownList
                            myDropDown = CType(pnlUDF.FindControl("cboU_" & myUDFTableRow("aliasID")), DropDownList)
                            ' The stored value must match a fldvalue loaded by PopulateDropDownUDF
                            ' for the dropdown to select it.
                            myDropDown.SelectedValue = (myRow("U_" & myUDFTableRow("aliasID")))
                    End Select
                ElseIf myUDFTableRow("dataType") = "N" Then
                    Select Case myUDFTableRow("validationType")
                        Case "N"
                            Dim myTextBox As TextBox
                            myTextBox = CType(pnlUDF.FindControl("txtU_" & myUDFTableRow("aliasID")), TextBox)
                            ' Numeric values are shown with the price format; anything else,
                            ' including the empty string that ifnull produces, shows as blank.
                            myTextBox.Text = If(IsNumeric(myRow("U_" & myUDFTableRow("aliasID"))), DisplayPrice(CDbl(myRow("U_" & myUDFTableRow("aliasID")))), "")
                        Case "V"
                            Dim myDropDown As DropDownList
                            myDropDown = CType(pnlUDF.FindControl("cboU_" & myUDFTableRow("aliasID")), DropDownList)
                            myDropDown.SelectedValue = (myRow("U_" & myUDFTableRow("aliasID")))
                    End Select
                End If
            Next
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Empties the plate number, the ID and every dynamic UDF control, looking up each one by the
    ''' same txtU_ or cboU_ ID that CreateHeaderUDF assigned.
    ''' </summary>
    Public Sub ClearFields()
        txtPID.Text = ""
        txtPlateNo.Text = ""

        Dim myUDFTable As New DataTable
        myUDFTable = CustomFields(g_TableName)

        For Each myUDFTableRow As Object In myUDFTable.Rows
            Select Case myUDFTableRow("validationType")
                Case "N"
                    Dim myTextBox As TextBox
                    myTextBox = CType(pnlUDF.FindControl("txtU_" & myUDFTableRow("aliasID")), TextBox)
                    myTextBox.Text = ""
                Case "V"
                    Dim myDropDown As DropDownList
                    myDropDown = CType(pnlUDF.FindControl("cboU_" & myUDFTableRow("aliasID")), DropDownList)
                    ' Returns the dropdown to its first item, as CreateHeaderUDF does when it
                    ' builds it.
                    myDropDown.SelectedIndex = 0
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Locks or unlocks the plate number, driver, plate type and all UDF controls together. txtPID
    ''' is handled separately by the callers.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtPlateNo.Enabled = mEnable
        cboDriver.Enabled = mEnable
        cboPlateType.Enabled = mEnable

        Dim myUDFTable As New DataTable
        myUDFTable = CustomFields(g_TableName)

        For Each myUDFTableRow As Object In myUDFTable.Rows
            Select Case myUDFTableRow("validationType")
                Case "N"
                    Dim myTextBox As TextBox
                    myTextBox = CType(pnlUDF.FindControl("txtU_" & myUDFTableRow("aliasID")), TextBox)
                    myTextBox.Enabled = mEnable
                Case "V"
                    Dim myDropDown As DropDownList
                    myDropDown = CType(pnlUDF.FindControl("cboU_" & myUDFTableRow("aliasID")), DropDownList)
                    myDropDown.Enabled = mEnable
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Switches a loaded record into edit mode. Session pID stays set, so btnSave_Click takes the
    ''' UPDATE branch.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)

        txtPID.Enabled = False
        btnEdit.Visible = False
        btnAdd.Visible = False
        btnSave.Visible = True
    End Sub

    ''' <summary>
    ''' Writes the form to servicevehicle after ValidateFields passes. An empty Session pID means
    ''' INSERT; any other value means UPDATE by pID.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim mSQL As String = ""
            Dim [myBase] As New BasePage

            ' The INSERT branch builds two parallel comma-terminated strings, one of column names
            ' and one of quoted values, in the same OUDF row order.
            If Session("pID") = "" Then

                Dim myUDFFields As String = ""
                Dim myUDFValues As String = ""
                Dim myUDFTable As New DataTable
                myUDFTable = CustomFields(g_TableName)

                For Each myUDFTableRow As Object In myUDFTable.Rows
                    ' Only fields of data type A or N add a column, and the blocks below add a
                    ' value only for those same types, so the two lists stay aligned.
                    If myUDFTableRow("dataType") = "A" Or myUDFTableRow("dataType") = "N" Then
                        If Trim(myUDFFields) = "" Then
                            myUDFFields = "U_" & myUDFTableRow("aliasID") & ","
                        Else
                            myUDFFields = myUDFFields & "U_" & myUDFTableRow("aliasID") & ","
                        End If
                    End If

                    'Apply U_defined Fields

                    If myUDFTableRow("dataType") = "A" Then
                        Select Case myUDFTableRow("validationType")
                            Case "N"
                                Dim myTextBox As TextBox
                                myTextBox = CType(pnlUDF.FindControl("txtU_" & myUDFTableRow("aliasID")), TextBox)

                                If Trim(myUDFValues) = "" Then
                                    ' Single quotes are doubled before quoting, so the text It's
                                    ' becomes 'It''s', and the value is trimmed.
                                    myUDFValues = "'" & Trim(Replace(myTextBox.Text, "'", "''")) & "',"
                                Else
                                    myUDFValues = myUDFValues & "'" & Trim(Replace(myTextBox.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim myDropDown As DropDownList
                                myDropDown = CType(pnlUDF.FindControl("cboU_" & myUDFTableRow("aliasID")), DropDownList)

                                If Trim(myUDFValues) = "" Then
                                    myUDFValues = "'" & Trim(Replace(myDropDown.SelectedValue, "'", "''")) & "',"
                                Else
                                    myUDFValues = myUDFValues & "'" & Trim(Replace(myDropDown.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf myUDFTableRow("dataType") = "N" Then
                        Select Case myUDFTableRow("validationType")
                            Case "N"
                                Dim myTextBox As TextBox
                                myTextBox = CType(pnlUDF.FindControl("txtU_" & myUDFTableRow("aliasID")), TextBox)
                                If IsNumeric(myTextBox.Text) = True Then
                                    If Trim(myUDFValues) = "" Then
                                        ' Numeric fields are checked with IsNumeric, then written
                                        ' through CDbl inside quotes. For example, the input 12.50
                                        ' is written as '12.5'.
                                        myUDFValues = "'" & CDbl(myTextBox.Text) & "',"
                                    Else
                                        myUDFValues = myUDFValues & "'" & CDbl(myTextBox.Text) & "',"
                                    End If
                                Else
                                    ' Stops the whole save; no SQL has been run yet, so nothing is
                                    ' written and the form stays as entered.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(myUDFTableRow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"
                                Dim myDropDown As DropDownList
                                myDropDown = CType(pnlUDF.FindControl("cboU_" & myUDFTableRow("aliasID")), DropDownList)
                                If IsNumeric(myDropDown.SelectedValue) = True Then
                                    If Trim(myUDFValues) = "" Then
                                        myUDFValues = "'" & CDbl(myDropDown.SelectedValue) & "', "
                                    Else
                                        myUDFValues = myUDFValues & "'" & CDbl(myDropDown.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(myUDFTableRow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select

                    End If
                Next

                ' The UDF columns and values come first. For example, with Color and Weight the
                ' statement reads INSERT INTO servicevehicle(U_Color,U_Weight,plateType, plateNo,
                ' driverID) VALUES('Red','12.5','...', '...', '...').
                mSQL = "INSERT INTO servicevehicle(" & myUDFFields & "plateType, " & _
                          "                           plateNo, " & _
                          "                           driverID) VALUES(" & myUDFValues & "'" & SqlText(cboPlateType.SelectedValue) & "', " & _
                          "                                           '" & SqlText(Trim(txtPlateNo.Text)) & "', " & _
                          "                                           '" & SqlText(cboDriver.SelectedValue) & "')"

            Else

                ' The UPDATE branch builds a single string of column = 'value' pairs, each ending
                ' in a comma, for example U_Color = 'Red',U_Weight = '12.5', which is then
                ' followed by the fixed columns.
                Dim myUDFFields As String = ""
                Dim myUDFTable As New DataTable
                myUDFTable = CustomFields(g_TableName)

                For Each myUDFTableRow As Object In myUDFTable.Rows
                    If myUDFTableRow("dataType") = "A" Then
                        Select Case myUDFTableRow("validationType")
                            Case "N"
                                Dim myTextBox As TextBox
                                myTextBox = CType(pnlUDF.FindControl("txtU_" & myUDFTableRow("aliasID")), TextBox)
                                If Trim(myUDFFields) = "" Then
                                    myUDFFields = "U_" & myUDFTableRow("aliasID") & " = '" & Trim(Replace(myTextBox.Text, "'", "''")) & "',"
                                Else
                                    myUDFFields = myUDFFields & "U_" & myUDFTableRow("aliasID") & " = '" & Trim(Replace(myTextBox.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim myDropDown As DropDownList
                                myDropDown = CType(pnlUDF.FindControl("cboU_" & myUDFTableRow("aliasID")), DropDownList)
                                If Trim(myUDFFields) = "" Then
                                    myUDFFields = "U_" & myUDFTableRow("aliasID") & " = '" & Trim(Replace(myDropDown.SelectedValue, "'", "''")) & "',"
                                Else
                                    myUDFFields = myUDFFields & "U_" & myUDFTableRow("aliasID") & " = '" & Trim(Replace(myDropDown.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf myUDFTableRow("dataType") = "N" Then
                        Select Case myUDFTableRow("validationType")
                            Case "N"
                                Dim myTextBox As TextBox
                                myTextBox = CType(pnlUDF.FindControl("txtU_" & myUDFTableRow("aliasID")), TextBox)
                                If IsNumeric(myTextBox.Text) = True Then
                                    If Trim(myUDFFields) = "" Then
                                        myUDFFields = "U_" & myUDFTableRow("aliasID") & " = '" & CDbl(myTextBox.Text) & "',"
                                    Else
                                        myUDFFields = myUDFFields & "U_" & myUDFTableRow("aliasID") & " = '" & CDbl(myTextBox.Text) & "',"
                                    End If
                                Else
                                    ' As in the INSERT branch, a non-numeric entry aborts before
                                    ' any SQL runs.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(myUDFTableRow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"
                                Dim myDropDown As DropDownList
                                myDropDown = CType(pnlUDF.FindControl("cboU_" & myUDFTableRow("aliasID")), DropDownList)
                                If IsNumeric(myDropDown.SelectedValue) = True Then
                                    If Trim(myUDFFields) = "" Then
                                        myUDFFields = "U_" & myUDFTableRow("aliasID") & " = '" & CDbl(myDropDown.SelectedValue) & "', "
                                    Else
                                        myUDFFields = myUDFFields & "U_" & myUDFTableRow("aliasID") & " = '" & CDbl(myDropDown.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(myUDFTableRow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select

                    End If

                Next


                ' Updates only the row whose pID equals the locked txtPID value.
                mSQL = "UPDATE servicevehicle SET " & myUDFFields & "plateType = '" & SqlText(cboPlateType.SelectedValue) & "', " & _
                         "                              driverID = '" & SqlText(cboDriver.SelectedValue) & "', " & _
                         "                              plateNo = '" & SqlText(Trim(txtPlateNo.Text)) & "' WHERE pID = '" & SqlText(Trim(txtPID.Text)) & "'"
            End If

            Try
                ' Any database error jumps to the Catch block, which leaves the form in its
                ' current editable state.
                [myBase].RunSQL(mSQL, Session("dbName"))
                If Session("pID") = "" Then
                    ' After an insert, the new ID is taken to be the highest pID in the table and
                    ' is written into txtPID.
                    mSQL = "SELECT pID FROM servicevehicle ORDER BY pID DESC LIMIT 1"
                    txtPID.Text = [myBase].GetSQLQuery(mSQL, Session("dbName")).Rows(0).Item("pID").ToString
                End If
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                ' Storing the ID in Session puts the page into view mode for this record. ViewData
                ' then reloads the values as the database holds them, including the price
                ' formatting of numeric UDFs.
                Session("pID") = txtPID.Text
                EnableFields(False)
                txtPID.Enabled = False
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True
            Catch ex As Exception
                ' Apostrophes are removed from the message before it is passed to the client
                ' script.
                ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "Error Occurred!")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Requires a non-blank plate number and a chosen driver. It returns False on the first rule
    ''' that fails, after showing a popup for it.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        Dim myTable As New DataTable
        Dim [myBase] As New BasePage
        Dim mSQL As String = ""

        If Trim(txtPlateNo.Text) = "" Then
            ShowPopupMessage("Please enter a Plate No.", "No Plate No")
            txtPlateNo.Focus()
            Return False
        End If

        ' The value "0" is the Select Driver placeholder inserted by PopulateDrivers.
        If cboDriver.SelectedValue = "0" Then
            ShowPopupMessage("Please select a Driver.", "No Driver")
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Shows a browser alert through the page's AlertMessage script function, with both strings
    ''' JavaScript-encoded. Because the key is always Alert, only the first message registered in
    ''' one request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & HttpUtility.JavaScriptStringEncode(messageHeading) & "', '" & HttpUtility.JavaScriptStringEncode(message) & "');", True)
    End Sub

    ''' <summary>
    ''' Escapes a value for a single-quoted SQL literal by doubling backslashes first and then
    ''' single quotes. For example, O'Neil\2 becomes O''Neil\\2.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Clearing Session pID makes LoadData take the new-record branch, which resets the fields and
    ''' proposes the next ID.
    ''' </summary>
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Session("pID") = ""
        LoadData()
        EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False

        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' The UDF controls are rebuilt here on every request, including postbacks, so they exist
    ''' before view state and posted values are restored into them. Without a database name in
    ''' Session, no controls are built.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If
    End Sub

    ''' <summary>
    ''' Builds one form-group div per active custom field, containing a label and either a text box
    ''' (validation type N) or a dropdown (validation type V). Each gets the ID txtU_ or cboU_ plus
    ''' the alias.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim myUDFTable As New DataTable
        Dim mSQL As String = ""

        myUDFTable = CustomFields(g_TableName)

        ' With no custom fields, the main cell takes the full width and the UDF cell is hidden.
        If myUDFTable.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each myUDFTableRow As Object In myUDFTable.Rows
                Dim myHTMLDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                myHTMLDiv.ID = "myDiv" & myUDFTableRow("aliasID")
                myHTMLDiv.Attributes.Add("class", "form-group")

                Dim myLabel As New Label
                myLabel.ID = "lblU_" & myUDFTableRow("aliasID") & ""
                myLabel.Text = myUDFTableRow("descr")
                myLabel.Attributes.Add("for", "txtU_" & myUDFTableRow("aliasID"))
                myHTMLDiv.Controls.Add(myLabel)

                Select Case myUDFTableRow("validationType")
                    Case "N"
                        Dim myTextBox As New TextBox
                        myTextBox.ID = "txtU_" & myUDFTableRow("aliasID") & ""
                        myTextBox.CssClass = "form-control"
                        myTextBox.Text = ""
                        ' The field's data type sets the input kind: A gives single line, T gives
                        ' multiline, N gives an HTML number input, and D gives a date or time
                        ' input.
                        Select Case myUDFTableRow("datatype")
                            Case "A"
                                myTextBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                myTextBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                myTextBox.Attributes.Add("type", "number")
                            Case "D"
                                ' For date fields, structure type T gives a time input; D, or any
                                ' other value, gives a date input.
                                Select Case myUDFTableRow("structuretype")
                                    Case "D"
                                        myTextBox.Attributes.Add("type", "date")
                                    Case "T"
                                        myTextBox.Attributes.Add("type", "time")
                                    Case Else
                                        myTextBox.Attributes.Add("type", "date")
                                End Select
                        End Select
                        myHTMLDiv.Controls.Add(myTextBox)
                    Case "V"
                        Dim myDropDown As New DropDownList
                        myDropDown.ID = "cboU_" & myUDFTableRow("aliasID")
                        ' The dropdown is filled from UDF1 before its first item is selected.
                        PopulateDropDownUDF(myDropDown, myUDFTableRow("tableID"), myUDFTableRow("FieldID"))
                        myDropDown.CssClass = "form-control"
                        myDropDown.SelectedIndex = 0
                        myHTMLDiv.Controls.Add(myDropDown)
                End Select
                pnlUDF.Controls.Add(myHTMLDiv)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the active field definitions from OUDF for the given table ID. Each caller runs this
    ''' query again rather than sharing one result.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim myUDFTable As New DataTable
        Dim [myBase] As New BasePage
        Dim mSQL As String = ""

        mSQL = "Select tableID, " & _
               "       fieldID, " & _
               "       aliasID, " & _
               "       descr, " & _
               "       datatype, " & _
               "       structureType, " & _
               "       typeSize, " & _
               "       validationType, " & _
               "       isActive, " & _
               "       notNull from OUDF" & _
               " Where isActive = 1 " & _
               "   and tableID = '" & tableID & "' "
        myUDFTable = [myBase].GetSQLQuery(mSQL, Session("dbName"))

        Return myUDFTable
    End Function

    ''' <summary>
    ''' Fills a dropdown with the allowed values for one custom field, in indexID order. The text
    ''' comes from descr and the value from fldvalue. Any existing items are cleared first.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim myUDFTable As New DataTable
        Dim [myBase] As New BasePage
        Dim mSQL As String = ""

        mSQL = "select fldvalue, " & _
               "       descr from UDF1" & _
               " where tableID='" & tableID & "' " & _
               "   and fieldID = '" & fieldID & "'" & _
               " Order by indexID "
        myUDFTable = [myBase].GetSQLQuery(mSQL, Session("dbName"))

        cboUDF.Items.Clear()

        For Each myRow As Object In myUDFTable.Rows
            cboUDF.Items.Add(New ListItem(myRow("descr"), myRow("fldvalue")))
        Next
    End Sub


    ''' <summary>
    ''' Fills the driver dropdown with the users whose roleID is 16, after a placeholder item.
    ''' </summary>
    Public Sub PopulateDrivers()
        Dim myTable As New DataTable
        Dim [myBase] As New BasePage
        Dim mSQL As String = ""
        Dim myCodeTable As New DataTable
        Dim mFilter As String = ""

        mSQL = "SELECT usercd, " & _
               "       usernm FROM users" & _
               " WHERE roleID = 16"

        myTable = [myBase].GetSQLQuery(mSQL, Session("dbName"))

        cboDriver.Items.Clear()
        ' The placeholder value "0" is what ValidateFields rejects, and what ViewData selects when
        ' the record has no driver.
        cboDriver.Items.Add(New ListItem("Select Driver", "0"))
        For Each myRow As Object In myTable.Rows
            ' Each item shows the code and the name, for example D01 - the user's name, and keeps
            ' usercd as its value. That value is saved as driverID.
            cboDriver.Items.Add(New ListItem(myRow("usercd") & " - " & myRow("usernm"), myRow("usercd")))
        Next

    End Sub

End Class
