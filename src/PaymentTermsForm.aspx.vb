Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class PaymentTermsForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Table key passed to CustomFields by every method that reads custom field definitions, so the
    ''' dynamic controls, clearing, enabling, loading and saving all work from the same field list.
    ''' </summary>
    Private g_TableName As String = "paymentterms"

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise the session value Q_FormatQty is
    ''' used as a composite format string, so it must contain a {0} placeholder for the number to
    ''' appear.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' The parameter is already a Double, so the IsNumeric test passes for any value that reaches
    ''' it, and the output depends only on the Q_FormatPrice session pattern; ViewData uses it for
    ''' numeric custom fields shown in text boxes.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""

        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)

        End If

        Return mValue

    End Function
    ''' <summary>
    ''' Same pattern as DisplayPrice, using the Q_FormatPercent session format string.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""

        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)

        End If

        Return mValue

    End Function
    ''' <summary>
    ''' Init runs on every request, postbacks included, before Load, so the login check and master
    ''' page labels are applied each time.
    ''' </summary>
    Private Sub PaymentTermsForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Payment Terms Details")
    End Sub
    ''' <summary>
    ''' Only the first GET loads data; on postbacks the controls keep their values from view state,
    ''' and reloading here would overwrite what the user typed.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            LoadData()
        End If

    End Sub

    ''' <summary>
    ''' Leaves without saving; nothing in the transaction path runs.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Response.Redirect("PaymentTermsListForm.aspx")
    End Sub

    ''' <summary>
    ''' Response.Redirect(url) ends the response by default, so a request without a user code never
    ''' reaches the label code below. The master page must contain every control looked up here,
    ''' because FindControl returns Nothing for a missing ID and the next property access would
    ''' throw.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        ' Header labels are filled from values that the login process is expected to have put in
        ' session.
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = (mTitle)
        Dim lnk As New LinkButton
        ' An empty title shows the change-password and logout links and hides the main menu link;
        ' any other title, such as the one this page passes, does the reverse.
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
    ''' <summary>
    ''' An empty session key means new-record mode: the fields are cleared and editable and only
    ''' Post and Cancel are shown. Otherwise the page is in read-only view mode. PopulateItems must
    ''' run after EnableFields, because it checks txtNoOfInstallments.Enabled to decide whether to
    ''' rebuild the schedule or read the saved one.
    ''' </summary>
    Public Sub LoadData()
        ' A missing session entry also counts as new, because in Visual Basic Nothing compares
        ' equal to an empty string.
        If Session("paymentTypeCode") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
            txtPaymentTermsCode.Focus()
        Else
            EnableFields(False)
            ViewData()
            btnEdit.Visible = True
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
        End If
        PopulateItems()

    End Sub
    ''' <summary>
    ''' The grid has one of three sources. In new mode, and in edit mode while the installment box
    ''' is enabled, an even split is generated from the entered count. In view mode the saved
    ''' schedule rows are read from the database. btnPost_Click later saves whatever the grid shows,
    ''' so any source must produce rows in the same column layout.
    ''' </summary>
    Public Sub PopulateItems()
        Dim tbl As New DataTable
        Dim bp As New BasePage
        Dim sql As String = ""
        If Session("paymentTypeCode") = "" Then
            ' Non-numeric text produces an empty table rather than an error. CInt rounds a
            ' fractional entry, so "2.5" becomes 2 because Visual Basic rounds halves to even.
            If IsNumeric(txtNoOfInstallments.Text) Then
                tbl = GenerateInstallmentTable(CInt(txtNoOfInstallments.Text))
            Else
                tbl = GenerateInstallmentTable(0)
            End If

        Else
            If txtNoOfInstallments.Enabled = True Then
                If IsNumeric(txtNoOfInstallments.Text) Then
                    tbl = GenerateInstallmentTable(CInt(txtNoOfInstallments.Text))
                Else
                    tbl = GenerateInstallmentTable(0)
                End If
            Else
                ' btnPost_Click reads grid cells 1, 2 and 3 as months, days and percentage, so the
                ' bound columns must line up with that order.
                sql = "select p.months, " &
                        "       p.days, " &
                        "       p.days, " &
                        "       p.percentage " &
                        "From paymenttermsschedule p " &
                        "where p.paymentTermsCode='" & Replace(Session("paymentTypeCode"), "'", "''") & "' " &
                        "Order by p.months, p.days "
                tbl = bp.GetSQLQuery(sql, Session("dbName"))

            End If
        End If


        gvList.DataSource = tbl
        gvList.DataBind()

    End Sub
    ''' <summary>
    ''' Builds the default schedule with one row per installment. Months counts up from 1, Days is
    ''' always 0, and each percentage is the rounded even share. The last row takes whatever remains
    ''' to reach 100, so rounding drift never leaves the total short or over. For example, a share
    ''' of 33.33 for three installments gives 33.33, 33.33 and 33.34.
    ''' </summary>
    Public Function GenerateInstallmentTable(ByVal iNoOfMonths As Integer) As DataTable
        Dim tbl As New DataTable
        Dim dtRow As DataRow
        Dim dblPercentTotal As Double = 0
        Dim dblPercentPerMonth As Double = 0
        Dim i As Integer = 1
        tbl.Columns.Add("Months", GetType(String))
        tbl.Columns.Add("Days", GetType(String))
        tbl.Columns.Add("percentage", GetType(String))

        ' Zero or a negative count returns the columns with no rows. This also keeps the 100 /
        ' iNoOfMonths division from being reached with zero.
        If iNoOfMonths <= 0 Then
            Return tbl
        End If

        dblPercentPerMonth = FormatPercent(100 / iNoOfMonths)
        While i <= iNoOfMonths
            dtRow = tbl.NewRow
            ' Exactly one row is added per pass, so Rows.Count + 1 always equals i here.
            dtRow("Months") = tbl.Rows.Count + 1
            dtRow("Days") = 0

            ' Each of the three branches works out to 100 minus the running total of the earlier
            ' rows. The split into branches only decides whether the value goes through
            ' FormatPercent again.
            If i = iNoOfMonths Then
                If dblPercentTotal + dblPercentPerMonth > 100 Then
                    dtRow("percentage") = 100 - dblPercentTotal
                    dblPercentTotal = dblPercentTotal + (100 - dblPercentTotal)
                ElseIf dblPercentTotal + dblPercentPerMonth < 100 Then
                    dtRow("percentage") = FormatPercent(dblPercentPerMonth + (100 - (dblPercentTotal + dblPercentPerMonth)))
                    dblPercentTotal = dblPercentTotal + dblPercentPerMonth + (100 - (dblPercentTotal + dblPercentPerMonth))
                Else
                    dtRow("percentage") = FormatPercent(dblPercentPerMonth)
                    dblPercentTotal = dblPercentTotal + dblPercentPerMonth
                End If
            Else
                dtRow("percentage") = FormatPercent(dblPercentPerMonth)
                dblPercentTotal = dblPercentTotal + dblPercentPerMonth
            End If
            tbl.Rows.Add(dtRow)
            dtRow = Nothing
            i = i + 1
        End While

        Return tbl

    End Function
    ''' <summary>
    ''' Loads the record named by the session key into the form, including its custom field values.
    ''' Each custom column is wrapped in ifnull(…,'') so a database NULL comes back as an empty
    ''' string instead of DBNull, which could not be assigned to Text. Only the first matching row
    ''' is used. If no row matches, the controls keep their current values.
    ''' </summary>
    Public Sub ViewData()
        Dim mUDFUpdate As String = ""
        Dim tblUDF As New DataTable


        tblUDF = CustomFields(g_TableName)
        For Each drw1 In tblUDF.Rows
            If Trim(mUDFUpdate) = "" Then
                ' Each fragment ends with a comma because the fixed column StartMonths always
                ' follows in the select list.
                mUDFUpdate = "ifnull(U_" & drw1("aliasID") & ",'') as U_" & drw1("aliasID") & ","
            Else
                mUDFUpdate = mUDFUpdate & "ifnull(U_" & drw1("aliasID") & ",'') as U_" & drw1("aliasID") & ","
            End If
        Next


        Dim bp As New BasePage
        Dim tblEnt As New DataTable
        Dim sqlEnt As String = ""

        sqlEnt = "select " &
                        "   paymentTypeCode, " &
                        "   DueDateBasedOn, " &
            mUDFUpdate &
                        "   StartMonths, " &
                        "   StartDays, " &
                        "   NoOfInstallments " &
                "From paymentterms p " &
            "Where p.paymentTypeCode='" & Replace(Trim(Session("paymentTypeCode")), "'", "''") & "'"
        tblEnt = bp.GetSQLQuery(sqlEnt, Session("dbName"))

        For Each drw1 In tblEnt.Rows
            txtPaymentTermsCode.Text = drw1("paymentTypeCode")
            txtStartMonths.Text = FormatDays(drw1("StartMonths"))
            txtStartDays.Text = FormatDays(drw1("StartDays"))
            txtNoOfInstallments.Text = FormatDays(drw1("NoOfInstallments"))
            ' The stored value must be one of the dropdown's items for the selection to succeed.
            cboDueDateBasedOn.SelectedValue = drw1("DueDateBasedOn")

            ' Custom values are matched to controls by the txtU_/cboU_ prefix plus aliasID. These
            ' IDs must match the ones CreateHeaderUDF gave the controls, because TryCast yields
            ' Nothing when FindControl finds no control. Only dataType A and N fields are filled
            ' in this loop.
            For Each drw In tblUDF.Rows
                If Trim(mUDFUpdate) = "" Then
                    mUDFUpdate = "ifnull(U_" & drw("aliasID") & ",'') as U_" & drw("aliasID") & ","
                Else
                    mUDFUpdate = mUDFUpdate & "ifnull(U_" & drw("aliasID") & ",'') as U_" & drw("aliasID") & ","
                End If

                If drw("dataType") = "A" Then
                    Select Case drw("validationType")
                        Case "N"
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drw("aliasID")), TextBox)
                            txt.Text = drw1("U_" & drw("aliasID"))
                            Exit Select
                        Case "V"
                            Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drw("aliasID")), DropDownList)
                            cbo.SelectedValue = drw1("U_" & drw("aliasID"))
                            Exit Select
                    End Select
                Else
                    If drw("dataType") = "N" Then
                        Select Case drw("validationType")
                            Case "N"
                                Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drw("aliasID")), TextBox)
                                ' Numeric values are shown through the price format. A non-numeric
                                ' value, including the '' produced by ifnull, leaves the box
                                ' blank.
                                txt.Text = If(IsNumeric(drw1("U_" & drw("aliasID"))), DisplayPrice(drw1("U_" & drw("aliasID"))), "")

                                Exit Select
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drw("aliasID")), DropDownList)
                                cbo.SelectedValue = drw1("U_" & drw("aliasID"))
                                Exit Select
                        End Select
                    End If
                End If
            Next

            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Resets the form for a new record. Setting SelectedIndex to 0 requires each dropdown to have
    ''' at least one item. Installments are set to "0" so that PopulateItems then binds an empty
    ''' grid.
    ''' </summary>
    Public Sub ClearFields()
        txtPaymentTermsCode.Text = ""
        cboDueDateBasedOn.SelectedIndex = 0
        txtStartMonths.Text = "0"
        txtStartDays.Text = "0"
        txtNoOfInstallments.Text = "0"

        Dim tblUDF As New DataTable
        tblUDF = CustomFields(g_TableName)
        For Each drw In tblUDF.Rows
            ' The control type depends only on validationType: N means a text box and V means a
            ' dropdown, the same rule CreateHeaderUDF used when it created them.
            Select Case drw("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drw("aliasID")), TextBox)
                    txt.Text = ""
                    Exit Select
                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drw("aliasID")), DropDownList)
                    cbo.SelectedIndex = 0
                    Exit Select
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Turns the fixed fields and every custom field control on or off together. PopulateItems
    ''' treats the installment box's Enabled state as the signal for edit mode versus view mode.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtPaymentTermsCode.Enabled = mEnable
        cboDueDateBasedOn.Enabled = mEnable
        txtStartMonths.Enabled = mEnable
        txtStartDays.Enabled = mEnable
        txtNoOfInstallments.Enabled = mEnable

        Dim tblUDF As New DataTable
        tblUDF = CustomFields(g_TableName)
        For Each drw In tblUDF.Rows
            Select Case drw("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drw("aliasID")), TextBox)
                    txt.Enabled = mEnable
                    Exit Select
                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drw("aliasID")), DropDownList)
                    cbo.Enabled = mEnable
                    Exit Select
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The code stays disabled while editing because the update and the schedule delete both find
    ''' the record by this text. A disabled box keeps its loaded value through view state. Enabling
    ''' the installment box makes PopulateItems regenerate the schedule on the next change of the
    ''' count.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtPaymentTermsCode.Enabled = False
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnPost.Visible = True
    End Sub

    ''' <summary>
    ''' After validation passes, all writes share one connection and one ReadCommitted transaction.
    ''' The header row is inserted or updated, then the schedule rows are deleted and reinserted
    ''' from the grid, so a failure at any step rolls back the whole save.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim bp As New BasePage
        Dim sql As String = ""
        If ValidateFields() = True Then
            Dim mysqlconn As MySqlConnection
            Dim cmd As MySqlCommand
            Dim dad As MySqlDataAdapter
            Dim ds As DataSet
            Dim mysqltrans As MySqlTransaction


            mysqlconn = New MySqlConnection
            cmd = New MySqlCommand
            dad = New MySqlDataAdapter
            ds = New DataSet
            mysqlconn = bp.GetConnection(Session("dbName"))
            mysqlconn.Open()
            mysqltrans = mysqlconn.BeginTransaction(IsolationLevel.ReadCommitted)

            With cmd
                .Connection = mysqlconn
                .Transaction = mysqltrans
            End With

            Try
                ' An empty session key means a new record, so the header is inserted.
                If Session("paymentTypeCode") = "" Then

                    'insert
                    Dim tblUDF As New DataTable
                    Dim mUDFFld As String = ""
                    Dim mUDFVal As String = ""

                    tblUDF = CustomFields(g_TableName)
                    ' Builds the custom column list and the value list in parallel. Every fragment
                    ' ends with a comma so the fixed columns can follow, and the order of names
                    ' and values must stay matched for the insert to line up.
                    For Each drw In tblUDF.Rows
                        If Trim(mUDFFld) = "" Then
                            mUDFFld = "U_" & drw("aliasID") & ","
                        Else
                            mUDFFld = mUDFFld & "U_" & drw("aliasID") & ","
                        End If

                        If drw("dataType") = "A" Then
                            Select Case drw("validationType")
                                Case "N"
                                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drw("aliasID")), TextBox)
                                    If Trim(mUDFVal) = "" Then
                                        mUDFVal = "'" & Trim(Replace(txt.Text, "'", "''")) & "',"
                                    Else
                                        mUDFVal = mUDFVal & "'" & Trim(Replace(txt.Text, "'", "''")) & "',"
                                    End If

                                    Exit Select
                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drw("aliasID")), DropDownList)
                                    If Trim(mUDFVal) = "" Then
                                        mUDFVal = "'" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                    Else
                                        mUDFVal = mUDFVal & "'" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                    End If
                                    Exit Select
                            End Select
                        Else
                            If drw("dataType") = "N" Then
                                Select Case drw("validationType")
                                    Case "N"
                                        Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drw("aliasID")), TextBox)
                                        ' A non-numeric entry for a numeric custom field throws.
                                        ' The Catch below rolls back the transaction and shows
                                        ' this message in the popup, with quotes removed from the
                                        ' field description.
                                        If IsNumeric(txt.Text) Then
                                            If Trim(mUDFVal) = "" Then
                                                mUDFVal = "'" & CDbl(txt.Text) & "',"
                                            Else
                                                mUDFVal = mUDFVal & "'" & CDbl(txt.Text) & "',"
                                            End If
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & Replace(drw("descr"), "'", ""))
                                        End If

                                        Exit Select
                                    Case "V"
                                        Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drw("aliasID")), DropDownList)
                                        If IsNumeric(cbo.SelectedValue) Then
                                            If Trim(mUDFVal) = "" Then
                                                mUDFVal = "'" & CDbl(cbo.SelectedValue) & "', "
                                            Else
                                                mUDFVal = mUDFVal & "'" & CDbl(cbo.SelectedValue) & "', "
                                            End If
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & Replace(drw("descr"), "'", ""))
                                        End If
                                        Exit Select
                                End Select
                            End If
                        End If
                    Next

                    ' Only DueDateBasedOn is sent as a parameter; the other values are built into
                    ' the text. New rows are stored as active, stamped with now(), and attributed
                    ' to the session user code. The CInt calls rely on ValidateFields having
                    ' confirmed the text is numeric.
                    sql = "Insert Into paymentterms (" & mUDFFld &
                            " paymentTypeCode, " &
                            " DueDateBasedOn, " &
                            " StartMonths, " &
                            " StartDays, " &
                            " NoOfInstallments, " &
                            " isActive, " &
                            " dtAdded, " &
                            " addedByUser " &
                        " ) " &
                        "Values ( " & mUDFVal & " " &
                        "'" & Trim(Replace(txtPaymentTermsCode.Text, "'", "''")) & "', " &
                        " @DueDateBasedOn, " &
                        " '" & CInt(txtStartMonths.Text) & "', " &
                        " '" & CInt(txtStartDays.Text) & "', " &
                        " '" & CInt(txtNoOfInstallments.Text) & "', " &
                        " '1', " &
                        " now(), " &
                        " '" & Session("usercd") & "' " &
                        " ) "
                    cmd.CommandText = sql
                    cmd.CommandType = CommandType.Text
                    ' Parameters are cleared before and after the call so the schedule commands
                    ' that reuse this command object carry no leftover parameter.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@DueDateBasedOn", cboDueDateBasedOn.SelectedValue)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                Else

                    'update
                    Dim tblUDF As New DataTable
                    Dim mUDFUpdate As String = ""

                    tblUDF = CustomFields(g_TableName)
                    ' Builds "U_alias = 'value'," pairs. Each ends with a comma because the text
                    ' is spliced in between the StartMonths and StartDays assignments.
                    For Each drw In tblUDF.Rows
                        If drw("dataType") = "A" Then
                            Select Case drw("validationType")
                                Case "N"
                                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drw("aliasID")), TextBox)
                                    If Trim(mUDFUpdate) = "" Then
                                        mUDFUpdate = "U_" & drw("aliasID") & " = '" & Trim(Replace(txt.Text, "'", "''")) & "',"
                                    Else
                                        mUDFUpdate = mUDFUpdate & "U_" & drw("aliasID") & " = '" & Trim(Replace(txt.Text, "'", "''")) & "',"
                                    End If


                                    Exit Select
                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drw("aliasID")), DropDownList)
                                    If Trim(mUDFUpdate) = "" Then
                                        mUDFUpdate = "U_" & drw("aliasID") & " = '" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                    Else
                                        mUDFUpdate = mUDFUpdate & "U_" & drw("aliasID") & " = '" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                    End If
                                    Exit Select
                            End Select
                        Else
                            If drw("dataType") = "N" Then
                                Select Case drw("validationType")
                                    Case "N"
                                        Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & drw("aliasID")), TextBox)
                                        If IsNumeric(txt.Text) Then
                                            If Trim(mUDFUpdate) = "" Then
                                                mUDFUpdate = "U_" & drw("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                            Else
                                                mUDFUpdate = mUDFUpdate & "U_" & drw("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                            End If
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & Replace(drw("descr"), "'", ""))
                                        End If

                                        Exit Select
                                    Case "V"
                                        Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & drw("aliasID")), DropDownList)
                                        If IsNumeric(cbo.SelectedValue) Then
                                            If Trim(mUDFUpdate) = "" Then
                                                mUDFUpdate = "U_" & drw("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                            Else
                                                mUDFUpdate = mUDFUpdate & "U_" & drw("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                            End If
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & Replace(drw("descr"), "'", ""))
                                        End If
                                        Exit Select
                                End Select
                            End If
                        End If
                    Next
                    ' The WHERE clause uses the code text box, which btnEdit_Click disabled, so it
                    ' still holds the code of the loaded record.
                    sql = "Update paymentterms Set " &
                        "   DueDateBasedOn = @DueDateBasedOn, " &
                        "   StartMonths = '" & CInt(txtStartMonths.Text) & "', " & mUDFUpdate &
                        "   StartDays = '" & CInt(txtStartDays.Text) & "', " &
                        "   NoOfInstallments = '" & CInt(txtNoOfInstallments.Text) & "', " &
                        "   dtLastModified = now() " &
                        " Where paymentTypeCode = '" & Trim(Replace(txtPaymentTermsCode.Text, "'", "''")) & "' "
                    cmd.CommandText = sql
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@DueDateBasedOn", cboDueDateBasedOn.SelectedValue)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                End If

                ' The schedule is replaced in full rather than merged. On an insert the delete
                ' simply matches no rows.
                sql = "Delete From paymenttermsschedule Where paymentTermsCode = '" & Trim(Replace(txtPaymentTermsCode.Text, "'", "''")) & "' "
                cmd.CommandText = sql
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()
                ' Each visible grid row becomes one schedule row. Cell text that CInt or CDbl
                ' cannot convert throws into the Catch, which undoes the header write as well.
                For Each row As GridViewRow In gvList.Rows
                    sql = "Insert Into paymenttermsschedule (" &
                        " paymentTermsCode, " &
                        " months, " &
                        " days, " &
                        " percentage " &
                        " ) " &
                        "Values ( " &
                        " '" & Trim(Replace(txtPaymentTermsCode.Text, "'", "''")) & "', " &
                        " '" & CInt(row.Cells(1).Text) & "', " &
                        " '" & CInt(row.Cells(2).Text) & "', " &
                        " '" & CDbl(row.Cells(3).Text) & "' " &
                        " ) "
                    cmd.CommandText = sql
                    cmd.CommandType = CommandType.Text
                    cmd.ExecuteNonQuery()
                Next


                ' After the commit, the session key is set to the saved code, which switches the
                ' page into view mode. ViewData reloads from the database, and because
                ' EnableFields(False) ran first, PopulateItems now reads the stored schedule.
                mysqltrans.Commit()
                dad.Dispose()
                cmd.Dispose()
                mysqlconn.Close()

                Session("paymentTypeCode") = txtPaymentTermsCode.Text
                EnableFields(False)
                ViewData()
                btnEdit.Visible = True
                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = True
                btnAddNew.Visible = True
                PopulateItems()
                ShowPopupMessage("Record Successfully Saved!", "Saved!")

            Catch ex As Exception
                ' Rollback is attempted only while the connection is open. The exception text,
                ' including the custom numeric-field messages, is shown to the user instead of
                ' being rethrown.
                If mysqlconn.State = ConnectionState.Open Then mysqltrans.Rollback()
                dad.Dispose()
                cmd.Dispose()
                mysqlconn.Close()

                ShowPopupMessage("Error in saving: " & ex.Message, "Transaction not saved!")

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Checks run in order and stop at the first failure, which shows its own popup and returns
    ''' False. IsNumeric accepts fractional text, which CInt later rounds. The duplicate-code lookup
    ''' runs only in new-record mode, because an edit keeps the existing code.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtPaymentTermsCode.Text) = "" Then
            ShowPopupMessage("Please enter a Payment Terms Code .", "No Payment Terms Code")
            Return False
        End If
        If IsNumeric(txtStartMonths.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value for Start (months).", "Not a valid Start (months)")
            Return False
        End If
        If IsNumeric(txtStartDays.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value for Start (days).", "Not a valid Start (days)")
            Return False
        End If
        If IsNumeric(txtNoOfInstallments.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value for no of insallments.", "Not a valid no of insallments")
            Return False
        End If
        Dim tbl As New DataTable
        Dim sql As String = ""
        Dim bp As New BasePage
        If Session("paymentTypeCode") = "" Then
            sql = "SELECT paymentTypeCode From paymentterms where paymentTypeCode = '" & Trim(Replace(txtPaymentTermsCode.Text, "'", "''")) & "' "
            tbl = bp.GetSQLQuery(sql, Session("dbName"))
            If tbl.Rows.Count > 0 Then
                ShowPopupMessage("Payment Type Code already exists.", "Payment Type Code exists.!")
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns to the list page; unsaved edits are discarded.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("PaymentTermsListForm.aspx")
    End Sub
    ''' <summary>
    ''' JavaScriptStringEncode escapes quotes and line breaks so the text cannot end the script's
    ''' string literals. Every call uses the key "Alert", and the script manager keeps only the
    ''' first block registered under a given type and key in a request. The client function
    ''' AlertMessage must exist on the rendered page.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & System.Web.HttpUtility.JavaScriptStringEncode(message) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(messageHeading) & "');", True)
    End Sub

    ''' <summary>
    ''' Clearing the key puts LoadData into new-record mode.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("paymentTypeCode") = ""
        LoadData()

    End Sub

    ''' <summary>
    ''' Rebuilds the even split whenever the count changes. Non-numeric text leaves the grid as it
    ''' was.
    ''' </summary>
    Protected Sub txtNoOfInstallments_TextChanged(sender As Object, e As EventArgs) Handles txtNoOfInstallments.TextChanged
        If IsNumeric(txtNoOfInstallments.Text) Then
            PopulateItems()
        End If
    End Sub


    ''' <summary>
    ''' Dynamic controls are created during Init on every request so that view state and posted
    ''' values are restored onto them before Load and the click handlers read them. Without a
    ''' database name in session nothing can be queried, so no fields are created.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If
    End Sub
    ''' <summary>
    ''' When the table has no active custom fields, the custom column is hidden and the main column
    ''' takes the full width. Otherwise each field gets a form-group div holding a label and either
    ''' a text box or a dropdown. Their txtU_/cboU_ IDs are what every other method looks up.
    ''' </summary>
    Public Sub CreateHeaderUDF()


        'udf

        Dim tblUDF As New DataTable
        Dim mUDFUpdate As String = ""

        tblUDF = CustomFields(g_TableName)

        If tblUDF.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else

            For Each drw In tblUDF.Rows
                Dim myDiv As HtmlGenericControl = New HtmlGenericControl("div")
                myDiv.ID = "myDiv" & drw("aliasID")
                myDiv.Attributes.Add("class", "form-group")

                Dim lblU As New Label
                lblU.ID = "lblU_" & drw("aliasID") & ""
                lblU.Text = drw("descr")
                lblU.Attributes.Add("for", "txtU_" & drw("aliasID"))
                myDiv.Controls.Add(lblU)

                Select Case drw("validationType")
                    Case "N"
                        Dim txt As New TextBox
                        txt.ID = "txtU_" & drw("aliasID") & ""
                        txt.CssClass = "form-control"
                        txt.Text = ""
                        ' For text boxes, the input kind follows the data type: A is single-line,
                        ' T is multi-line, N is a number input, and D is a date or time input
                        ' depending on structuretype, with date as the default.
                        Select Case drw("datatype")
                            Case "A"
                                txt.TextMode = TextBoxMode.SingleLine
                                Exit Select
                            Case "T"
                                txt.TextMode = TextBoxMode.MultiLine
                                Exit Select
                            Case "N"
                                txt.Attributes.Add("type", "number")
                                Exit Select
                            Case "D"
                                Select Case drw("structuretype")
                                    Case "D"
                                        txt.Attributes.Add("type", "date")
                                        Exit Select
                                    Case "T"
                                        txt.Attributes.Add("type", "time")
                                        Exit Select
                                    Case Else
                                        txt.Attributes.Add("type", "date")
                                        Exit Select
                                End Select
                                Exit Select
                        End Select
                        myDiv.Controls.Add(txt)
                        Exit Select
                    Case "V"

                        'validation List
                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & drw("aliasID")
                        ' The options are loaded before the first item is selected.
                        PopulateDropDownUDF(cbo, drw("tableID"), drw("FieldID"))
                        cbo.CssClass = "form-control"
                        cbo.SelectedIndex = 0
                        myDiv.Controls.Add(cbo)

                        Exit Select
                End Select
                pnlUDF.Controls.Add(myDiv)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the active custom field definitions for the given table. It queries the database on
    ''' every call, so each method that needs the list makes a fresh round trip.
    ''' </summary>
    Public Function CustomFields(tableID As String) As DataTable
        Dim tbl As New DataTable
        Dim bp As New BasePage
        Dim sql As String = ""

        sql = "Select " &
        "tableID, " &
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
        tbl = bp.GetSQLQuery(sql, Session("dbName"))

        Return tbl
    End Function


    ''' <summary>
    ''' The list is cleared first, so a repeated call does not duplicate items. Options keep the
    ''' indexID order, with descr as the visible text and fldvalue as the value that is saved.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim tbl As New DataTable
        Dim bp As New BasePage
        Dim sql As String = ""

        sql = "select fldvalue, " &
        "       descr from UDF1 where tableID='" & tableID & "' " &
        "   and fieldID = '" & fieldID & "' Order by indexID "

        tbl = bp.GetSQLQuery(sql, Session("dbName"))
        cboUDF.Items.Clear()

        For Each drw In tbl.Rows
            cboUDF.Items.Add(New ListItem(drw("descr"), drw("fldvalue")))
        Next
    End Sub

End Class
