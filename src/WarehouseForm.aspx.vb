Imports QCore
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


''' <summary>
''' Code-behind for a page that shows, creates and edits one warehouse record. Session("code") names
''' the record; when it is empty the page is in new-record mode. Each warehouse user-defined field
''' is listed as an active OUDF row. That list drives the dynamic controls in pnlUDF and the extra
''' U_&lt;aliasID&gt; columns in every query.
''' </summary>
Public Class WarehouseForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Passed as the tableID to CustomFields, so it chooses which OUDF definitions (and so which U_
    ''' columns and controls) belong to this page.
    ''' </summary>
    Dim g_TableName As String = "warehouse"

    ''' <summary>
    ''' Returns "" for non-numeric input, otherwise formats with the session's quantity format
    ''' string. For example, if Session("Q_FormatQty") held "{0:N2}", "1234.5" would become
    ''' "1,234.50".
    ''' </summary>
    Function DisplayQty(iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
    End Function

    ''' <summary>
    ''' Formats a value with the session's price format string; ViewData uses it to show numeric
    ''' user-defined field values in their text boxes.
    ''' </summary>
    Function DisplayPrice(iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
    End Function

    ''' <summary>
    ''' Formats a value with the session's percent format string, following the same pattern as
    ''' DisplayQty and DisplayPrice.
    ''' </summary>
    Function DisplayPercent(iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
    End Function

    ''' <summary>
    ''' Init runs before Load, so the login check and master-page labels are in place before any
    ''' data is loaded.
    ''' </summary>
    Private Sub WarehouseForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Warehouse Details")
    End Sub

    ''' <summary>
    ''' Only the first request loads from the database; on postbacks the controls keep their values
    ''' through view state, and reloading here would overwrite what the user typed.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("WarehouseListForm.aspx")
    End Sub


    ''' <summary>
    ''' Sends users with no session user code to the login page, then copies the user, branch and
    ''' department from session into labels on the master page. The master page must contain
    ''' lblName, lblBranch, lblDepartment and lblModule, or the Text assignments fail on a null
    ''' reference.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblCurrent As New Label

        lblCurrent = CType(Page.Master.FindControl("lblName"), Label)
        lblCurrent.Text = Session("usernm")
        lblCurrent = CType(Page.Master.FindControl("lblBranch"), Label)
        lblCurrent.Text = Session("brnme")
        lblCurrent = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblCurrent.Text = Session("departmentName")
        lblCurrent = CType(Page.Master.FindControl("lblModule"), Label)
        lblCurrent.Text = mTitle


    End Sub

    ''' <summary>
    ''' Chooses the page mode from Session("code"). A missing or empty code gives a blank, editable
    ''' form with only Save and Cancel. Any other code loads that record read-only with Add, Edit
    ''' and Cancel.
    ''' </summary>
    Sub LoadData()

        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnAdd.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            ' txtCode must be filled before ViewData runs, because ViewData's WHERE clause reads
            ' the code from this text box, not from the session.
            txtCode.Text = Session("code")
            txtCode.Enabled = False
            ViewData()
            btnAdd.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Loads the warehouse whose code is in txtCode and copies its columns into the form controls,
    ''' including each user-defined field column.
    ''' </summary>
    Sub ViewData()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sqlstr As String = ""
        Dim strAlias As String = ""

        Dim rowUDF As Object
        Dim dtUDF As New DataTable
        dtUDF = CustomFields(g_TableName)
        ' Builds the extra select-list entries for user-defined fields. For aliasIDs Color and
        ' Size this gives "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as U_Size,". The
        ' trailing comma is followed by the block column in the query, so an empty field list
        ' still leaves valid SQL.
        For Each rowUDF In dtUDF.Rows
            If Trim(strAlias) = "" Then
                strAlias = "ifnull(U_" & rowUDF("aliasID") & ",'') as U_" & rowUDF("aliasID") & ","
            Else
                strAlias = (strAlias & "ifnull(U_" & rowUDF("aliasID") & ",'') as U_" & rowUDF("aliasID") & ",")
            End If

        Next

        ' The ifnull wrappers turn NULL columns into '' or 0, so the later assignments to Text
        ' properties and the isMain comparison never receive DBNull.
        sqlstr = ("select warehouseCode, " &
         "       warehouseName, " &
         "       ifnull(isMain,0) as isMain, " &
         "       clearingWhse, " &
         "       ifnull(streetPOBox, '') as streetPOBox, " &
         "       ifnull(streetNo, '') as streetNo, " & strAlias &
         "       ifnull(block, '') as block, " &
         "       ifnull(bldngFlrRm, '') as bldngFlrRm, " &
         "       ifnull(zipCode, '') as zipCode, " &
         "       ifnull(city, '') as city, " &
         "       ifnull(province, '') as province, " &
         "       ifnull(country, '') as country, " &
         "       ifnull(state, '') as state, " &
         "       ifnull(tin, '') as tin, " &
         "       ifnull(gln, '') as gln " &
         "From warehouse " &
         "Where warehouseCode='" & SqlText(Trim(txtCode.Text)) & "'")

        ' Query text and database name go to BasePage.GetSQLQuery, which returns the result as a
        ' DataTable.
        dt = bp.GetSQLQuery(sqlstr, Session("dbName"))
        Dim rowData As Object

        ' Only the first matching row is used because of the Exit For at the end of the body. If
        ' no row matches, the controls keep whatever values they already had.
        For Each rowData In dt.Rows
            txtName.Text = rowData("warehouseName")

            ' isMain comes back as 0 when NULL, so only a stored 1 checks the box.
            If rowData("isMain") = 1 Then
                chkMain.Checked = True
            Else
                chkMain.Checked = False
            End If

            ' Maps the stored Y/N flag to the "Yes"/"No" text that btnSave_Click maps back to Y/N
            ' when saving.
            If rowData("clearingWhse") = "Y" Then
                cboInTransit.Text = "Yes"
            Else
                cboInTransit.Text = "No"

            End If

            txtStreetPOBox.Text = rowData("streetPOBox")
            txtStreetNo.Text = rowData("streetNo")
            txtBlock.Text = rowData("block")
            txtBFR.Text = rowData("bldngFlrRm")
            txtZipCode.Text = rowData("zipCode")

            txtCity.Text = rowData("city")
            txtProvince.Text = rowData("province")
            txtCountry.Text = rowData("country")
            txtState.Text = rowData("state")

            txtTin.Text = rowData("tin")
            txtGln.Text = rowData("gln")

            'warehouse UDF

            Dim rowUDFData As Object

            For Each rowUDFData In dtUDF.Rows
                If Trim(strAlias) = "" Then
                    strAlias = "ifnull(U_" & rowUDFData("aliasID") & ",'') as U_" & rowUDFData("aliasID") & ","
                Else
                    strAlias = (strAlias & "ifnull(U_" & rowUDFData("aliasID") & ",'') as U_" & rowUDFData("aliasID") & ",")
                End If

                ' Fills each user-defined field control from its U_<aliasID> column. Controls are
                ' found by the txtU_/cboU_ plus aliasID IDs that CreateHeaderUDF assigns.
                ' Validation type N means a text box and V means a drop-down.
                If rowUDFData("dataType") = "A" Then
                    Select Case rowUDFData("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDFData("aliasID")), TextBox)
                            txt.Text = rowData("U_" & rowUDFData("aliasID"))

                        Case "V"
                            Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDFData("aliasID")), DropDownList)
                            cbo.SelectedValue = rowData("U_" & rowUDFData("aliasID"))
                    End Select
                ElseIf rowUDFData("dataType") = "N" Then
                    Select Case rowUDFData("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDFData("aliasID")), TextBox)
                            ' A NULL numeric value arrives as '' through ifnull, fails IsNumeric
                            ' and shows as an empty box. Real numbers are shown through the
                            ' session price format.
                            txt.Text = If(IsNumeric(rowData("U_" & rowUDFData("aliasID"))), DisplayPrice(CDbl(rowData("U_" & rowUDFData("aliasID")))), "")

                        Case "V"
                            Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDFData("aliasID")), DropDownList)
                            cbo.SelectedValue = rowData("U_" & rowUDFData("aliasID"))
                    End Select
                End If
            Next
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Resets every fixed field to its new-record default and each user-defined field to empty text
    ''' or the first drop-down entry.
    ''' </summary>
    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        chkMain.Checked = False
        cboInTransit.Text = "No"

        txtStreetPOBox.Text = ""
        txtStreetNo.Text = ""
        txtBlock.Text = ""
        txtBFR.Text = ""
        txtZipCode.Text = ""
        txtCity.Text = ""
        txtProvince.Text = ""
        txtCountry.Text = ""
        txtState.Text = ""
        txtTin.Text = ""

        txtGln.Text = ""

        Dim rowUDF As Object

        Dim dtUDF As New DataTable

        dtUDF = CustomFields(g_TableName)

        ' CustomFields runs a fresh query on each call, so the definitions used here match the
        ' controls CreateHeaderUDF built earlier in the same request only if OUDF has not changed
        ' in between.
        For Each rowUDF In dtUDF.Rows
            Select Case rowUDF("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                    txt.Text = ""

                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                    cbo.SelectedIndex = 0
            End Select

        Next


    End Sub

    ''' <summary>
    ''' Turns editing on or off for the fixed fields and for every dynamic user-defined field
    ''' control, found again by its generated ID.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable

        chkMain.Enabled = mEnable
        cboInTransit.Enabled = mEnable

        txtStreetPOBox.Enabled = mEnable
        txtStreetNo.Enabled = mEnable
        txtBlock.Enabled = mEnable
        txtBFR.Enabled = mEnable
        txtZipCode.Enabled = mEnable

        txtCity.Enabled = mEnable
        txtProvince.Enabled = mEnable
        txtCountry.Enabled = mEnable
        txtState.Enabled = mEnable
        txtTin.Enabled = mEnable
        txtGln.Enabled = mEnable

        'warehouse UDF
        Dim rowUDF As Object
        Dim dtUDF As New DataTable

        dtUDF = CustomFields(g_TableName)

        For Each rowUDF In dtUDF.Rows
            Select Case rowUDF("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                    txt.Enabled = mEnable

                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                    cbo.Enabled = mEnable
            End Select

        Next

    End Sub

    ''' <summary>
    ''' Unlocks the fields for editing but keeps the code locked. The update keys on
    ''' Session("code"), and ValidateFields skips the duplicate-code check while txtCode is
    ''' disabled.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAdd.Visible = False
    End Sub

    ''' <summary>
    ''' Save runs in this order: validate, build an INSERT (new) or UPDATE (existing), run it, clear
    ''' the main flag on other warehouses when needed, then reload the record in read-only view
    ''' mode. Any database exception is caught and shown as a popup.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim sqlstr As String = ""
            Dim bp As New BasePage
            Try
                ' An empty session code means the form was opened for a new record or reset by
                ' Add, so an INSERT is built.
                If Session("code") = "" Then


                    Dim strAliasID As String = ""
                    Dim strAliasData As String = ""
                    Dim rowUDF As Object
                    Dim dtUDF As New DataTable
                    dtUDF = CustomFields(g_TableName)
                    ' Builds two parallel lists in the same UDF order: column names in strAliasID
                    ' and values in strAliasData. For Color (text "Red") and Weight (numeric
                    ' "2.5") this gives "U_Color,U_Weight," and "'Red','2.5',". Both are spliced
                    ' in right after warehouseCode, so their orders must stay aligned.
                    For Each rowUDF In dtUDF.Rows
                        If Trim(strAliasID) = "" Then
                            strAliasID = "U_" & rowUDF("aliasID") & ","
                        Else
                            strAliasID = (strAliasID & "U_" & rowUDF("aliasID") & ",")
                        End If

                        If rowUDF("dataType") = "A" Or rowUDF("dataType") = "T" Or rowUDF("dataType") = "D" Then
                            Select Case rowUDF("validationType")
                                Case "N"
                                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                                    ' A blank date or time field is written as SQL null rather
                                    ' than an empty string.
                                    If rowUDF("dataType") = "D" And Trim(txt.Text) = "" Then
                                        strAliasData = (strAliasData & "null,")
                                    ElseIf Trim(strAliasData) = "" Then
                                        strAliasData = "'" & SqlText(Trim(txt.Text)) & "',"
                                    Else
                                        strAliasData = (strAliasData & "'" & SqlText(Trim(txt.Text)) & "',")
                                    End If

                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                    If Trim(strAliasData) = "" Then
                                        strAliasData = "'" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                    Else
                                        strAliasData = (strAliasData & "'" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',")
                                    End If

                            End Select
                        ElseIf rowUDF("dataType") = "N" Then
                            Select Case rowUDF("validationType")
                                Case "N"
                                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                                    ' Numeric text is converted with CDbl and written quoted, and
                                    ' blank text becomes null. Any other text shows a popup, and
                                    ' Return leaves the handler before anything is written.
                                    If IsNumeric(txt.Text) Then
                                        If Trim(strAliasData) = "" Then
                                            strAliasData = "'" & CDbl(txt.Text) & "',"
                                        Else
                                            strAliasData = (strAliasData & "'" & CDbl(txt.Text) & "',")
                                        End If
                                    ElseIf Trim(txt.Text) = "" Then
                                        strAliasData = (strAliasData & "null,")
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowUDF("descr"), "'", ""), "Invalid entry")
                                        Return
                                    End If

                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)

                                    If IsNumeric(cbo.SelectedValue) Then
                                        If Trim(strAliasData) = "" Then
                                            strAliasData = "'" & CDbl(cbo.SelectedValue) & "', "
                                        Else
                                            strAliasData = (strAliasData & "'" & CDbl(cbo.SelectedValue) & "', ")
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowUDF("descr"), "'", ""), "Invalid entry")
                                    End If
                            End Select
                        End If

                    Next


                    ' New rows are always marked active, stamped with the database's now() and
                    ' tagged with the session user code as the creator.
                    sqlstr = ("Insert Into warehouse ( " &
                              "warehouseCode, " & strAliasID &
                              " warehouseName, " &
                              " isMain, " &
                              " isActive, " &
                              " dtAdded, " &
                              " addedByUser, " &
                              " clearingWhse, " &
                              " streetPOBox, " &
                              " streetNo, " &
                              " block, " &
                              " bldngFlrRm, " &
                              " zipCode, " &
                              " city, " &
                              " province, " &
                              " country, " &
                              " state, " &
                              " tin, " &
                              " gln " &
                         " ) Values ( " &
                         " '" & SqlText(Trim(txtCode.Text)) & "', " & strAliasData &
                         " '" & SqlText(Trim(txtName.Text)) & "', " &
                         " '" & IIf(chkMain.Checked = True, 1, 0) & "', " &
                         " '1', " &
                         " now(), " &
                         " '" & Session("usercd") & "', " &
                         " '" & IIf(cboInTransit.Text = "Yes", "Y", "N") & "', " &
                         " '" & SqlText(Trim(txtStreetPOBox.Text)) & "', " &
                         " '" & SqlText(Trim(txtStreetNo.Text)) & "', " &
                         " '" & SqlText(Trim(txtBlock.Text)) & "', " &
                         " '" & SqlText(Trim(txtBFR.Text)) & "', " &
                         " '" & SqlText(Trim(txtZipCode.Text)) & "', " &
                         " '" & SqlText(Trim(txtCity.Text)) & "', " &
                         " '" & SqlText(Trim(txtProvince.Text)) & "', " &
                         " '" & SqlText(Trim(txtCountry.Text)) & "', " &
                         " '" & SqlText(Trim(txtState.Text)) & "', " &
                         " '" & SqlText(Trim(txtTin.Text)) & "', " &
                         " '" & SqlText(Trim(txtGln.Text)) & "' " &
                         " ) ")
                Else
                    'update

                    Dim strAliasData As String = ""
                    ' For an update, each user-defined field becomes a "U_<aliasID> = value,"
                    ' fragment placed after warehouseName. For example, Color "Red" gives "U_Color
                    ' = 'Red',".
                    Dim rowUDF As Object
                    Dim dtUDF As New DataTable
                    dtUDF = CustomFields(g_TableName)
                    For Each rowUDF In dtUDF.Rows
                        If rowUDF("dataType") = "A" Then
                            Select Case rowUDF("validationType")
                                Case "N"
                                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                                    If Trim(strAliasData) = "" Then
                                        strAliasData = "U_" & rowUDF("aliasID") & " = '" & SqlText(Trim(txt.Text)) & "',"
                                    Else
                                        strAliasData = (strAliasData & "U_" & rowUDF("aliasID") & " = '" & SqlText(Trim(txt.Text)) & "',")
                                    End If

                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                                    If Trim(strAliasData) = "" Then
                                        strAliasData = "U_" & rowUDF("aliasID") & " = '" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                    Else
                                        strAliasData = (strAliasData & "U_" & rowUDF("aliasID") & " = '" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',")
                                    End If

                            End Select
                        ElseIf rowUDF("dataType") = "N" Then
                            Select Case rowUDF("validationType")
                                Case "N"
                                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                                    If IsNumeric(txt.Text) Then
                                        If Trim(strAliasData) = "" Then
                                            strAliasData = "U_" & rowUDF("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                        Else
                                            strAliasData = (strAliasData & "U_" & rowUDF("aliasID") & " = '" & CDbl(txt.Text) & "',")
                                        End If
                                    ElseIf Trim(txt.Text) = "" Then
                                        ' A blank numeric field clears the stored value to null
                                        ' instead of keeping the old one.
                                        strAliasData = (strAliasData & "U_" & rowUDF("aliasID") & " = null,")
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowUDF("descr"), "'", ""), "Invalid entry")
                                        Return
                                    End If

                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)

                                    If IsNumeric(cbo.SelectedValue) Then
                                        If Trim(strAliasData) = "" Then
                                            strAliasData = "U_" & rowUDF("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                        Else
                                            strAliasData = (strAliasData & "U_" & rowUDF("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', ")
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowUDF("descr"), "'", ""), "Invalid entry")
                                    End If
                            End Select
                        End If

                    Next

                    ' The WHERE clause uses Session("code"), the record that was loaded, not the
                    ' text box. The code itself is never changed by an update.
                    sqlstr = ("Update warehouse set " &
                             "   warehouseName = '" & SqlText(Trim(txtName.Text)) & "', " &
                             strAliasData &
                             "   isMain = '" & IIf(chkMain.Checked = True, 1, 0) & "', " &
                             "   dtLastModified = now(), " &
                             "   lastModifiedByUser = '" & Session("usercd") & "', " &
                             "   clearingWhse = '" & IIf(cboInTransit.Text = "Yes", "Y", "N") & "', " &
                             "   streetPOBox = '" & SqlText(Trim(txtStreetPOBox.Text)) & "', " &
                             "   streetNo = '" & SqlText(Trim(txtStreetNo.Text)) & "', " &
                             "   block = '" & SqlText(Trim(txtBlock.Text)) & "', " &
                             "   bldngFlrRm = '" & SqlText(Trim(txtBFR.Text)) & "', " &
                             "   zipCode = '" & SqlText(Trim(txtZipCode.Text)) & "', " &
                             "   city = '" & SqlText(Trim(txtCity.Text)) & "', " &
                             "   province = '" & SqlText(Trim(txtProvince.Text)) & "', " &
                             "   country = '" & SqlText(Trim(txtCountry.Text)) & "', " &
                             "   state = '" & SqlText(Trim(txtState.Text)) & "', " &
                             "   tin = '" & SqlText(Trim(txtTin.Text)) & "', " &
                             "   gln = '" & SqlText(Trim(txtGln.Text)) & "' " &
                             "Where warehouseCode= '" & SqlText(Trim(Session("code"))) & "'")

                End If

                ' Sends the statement to BasePage.RunSQL against the session database.
                bp.RunSQL(sqlstr, Session("dbName"))
                ' Runs after the main statement so the saved row already exists. Every other row
                ' with isMain 1 is then reset, leaving the saved warehouse as the only main one.
                If chkMain.Checked = True Then 'set all others to not main once this one is saved
                    sqlstr = "Update warehouse set " &
                    "   isMain = '0' " &
                    "Where isMain= '1' and warehouseCode <> '" & SqlText(Trim(txtCode.Text)) & "' "

                    bp.RunSQL(sqlstr, Session("dbName"))
                End If
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                ' Storing the saved code moves the page into existing-record mode, so a later Save
                ' takes the update path. ViewData then reloads the values as stored, including the
                ' formatted numbers.
                Session("code") = txtCode.Text
                EnableFields(False)
                txtCode.Enabled = False
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True
                btnAdd.Visible = True
            Catch ex As Exception
                ShowPopupMessage("Error:" & ex.Message, "Error Occured")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks the required code and name, then checks for a duplicate code, stopping at the first
    ''' failure with a popup and focus on that field. The duplicate lookup runs only while txtCode
    ''' is enabled, which happens only in new-record mode.
    ''' </summary>
    Function ValidateFields() As Boolean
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
        Dim sqlstr As String = ""

        If txtCode.Enabled = True Then
            sqlstr = ("select warehouseCode " &
                     "From warehouse " &
                     "Where warehouseCode='" & SqlText(Trim(txtCode.Text)) & "'")

            dt = bp.GetSQLQuery(sqlstr, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Doubles backslashes and single quotes before text is placed inside a quoted SQL literal. For
    ''' example, O'Brien\A becomes O''Brien\\A.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Registers a script that calls the page's AlertMessage function with the heading and message.
    ''' Both are encoded with JavaScriptStringEncode so quotes in the text cannot end the script
    ''' string. Every call uses the same "Alert" key, and a block already registered under a type
    ''' and key is not added again, so only the first message in a request is shown.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert",
                                            "AlertMessage('" & System.Web.HttpUtility.JavaScriptStringEncode(messageHeading) & "', '" &
                                            System.Web.HttpUtility.JavaScriptStringEncode(message) & "');", True)
    End Sub

    ''' <summary>
    ''' Clearing the session code sends the next Save down the insert path. It also unlocks txtCode,
    ''' so ValidateFields runs the duplicate-code check.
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
    ''' The dynamic user-defined field controls are rebuilt in Init on every request. They must
    ''' exist before view state and posted values are loaded, or typed values would be lost and
    ''' FindControl would return Nothing in the other methods. This is skipped when no database name
    ''' is in session.
    ''' </summary>
    Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()

        End If
    End Sub

    ''' <summary>
    ''' With no active user-defined fields, the main cell takes the full width and the side cell is
    ''' hidden. Otherwise each field gets a form-group div holding a label and a text box or
    ''' drop-down. Their IDs (lblU_, txtU_, cboU_ plus aliasID) are the ones every other method
    ''' looks up.
    ''' </summary>
    Sub CreateHeaderUDF()
        Dim rowUDF As Object
        Dim dtUDF As New DataTable
        Dim divID As String = ""

        dtUDF = CustomFields(g_TableName)
        If dtUDF.Rows.Count = 0 Then 'no udf
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each rowUDF In dtUDF.Rows

                Dim myDiv As HtmlGenericControl = New HtmlGenericControl("div")
                myDiv.ID = ("myDiv" & rowUDF("aliasID"))
                myDiv.Attributes.Add("class", "form-group")

                Dim lbl As New Label
                lbl.ID = ("lblU_" & rowUDF("aliasID") & "")
                lbl.Text = rowUDF("descr")
                lbl.Attributes.Add("for", "txtU_" & rowUDF("aliasID"))
                myDiv.Controls.Add(lbl)

                Select Case rowUDF("validationType")
                    Case "N"
                        Dim txt As New TextBox
                        txt.ID = ("txtU_" & rowUDF("aliasID") & "")
                        txt.CssClass = "form-control"
                        txt.Text = ""

                        ' Text box mode comes from the data type: A is single-line, T is
                        ' multi-line, N is an HTML number input, and D is a date or time input
                        ' chosen by structuretype, falling back to date.
                        Select Case rowUDF("datatype")
                            Case "A"
                                txt.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txt.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txt.Attributes.Add("type", "number")
                            Case "D"
                                Select Case rowUDF("structuretype")
                                    Case "D"
                                        txt.Attributes.Add("type", "date")
                                    Case "T"
                                        txt.Attributes.Add("type", "time")
                                    Case Else
                                        txt.Attributes.Add("type", "date")
                                End Select
                        End Select
                        myDiv.Controls.Add(txt)

                    Case "V"
                        Dim cbo As New DropDownList
                        cbo.ID = ("cboU_" & rowUDF("aliasID"))
                        ' The list is filled before SelectedIndex is set, so index 0 refers to the
                        ' first option loaded from UDF1.
                        PopulateDropDownUDF(cbo, rowUDF("tableID"), rowUDF("FieldID"))
                        cbo.CssClass = "form-control"
                        cbo.SelectedIndex = 0
                        myDiv.Controls.Add(cbo)
                End Select

                pnlUDF.Controls.Add(myDiv)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the active OUDF definitions for one table, including aliasID, descr, datatype,
    ''' structureType and validationType, which the other methods read. Each call runs a new query.
    ''' </summary>
    Function CustomFields(ByVal tableID As String) As DataTable
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sqlstr As String = ""

        sqlstr = ("Select tableID, " &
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
            "   and tableID = '" & tableID & "' ")


        dt = bp.GetSQLQuery(sqlstr, Session("dbName"))
        Return dt
    End Function

    ''' <summary>
    ''' Refills a drop-down from UDF1 for one table and field, in indexID order, showing descr and
    ''' submitting fldvalue. Clearing the items first keeps repeated calls from adding duplicate
    ''' entries.
    ''' </summary>
    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sqlstr As String = ""

        sqlstr = ("select fldvalue, " &
            "       descr " &
            "from UDF1 where tableID='" & tableID & "' " &
            "   and fieldID = '" & fieldID & "' " &
            "Order by indexID ")

        dt = bp.GetSQLQuery(sqlstr, Session("dbName"))
        cboUDF.Items.Clear()

        For Each rowData As Object In dt.Rows
            cboUDF.Items.Add(New ListItem(rowData("descr"), rowData("fldvalue")))
        Next

    End Sub


End Class
