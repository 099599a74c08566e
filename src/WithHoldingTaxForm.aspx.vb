' Serves a page for creating, viewing and editing one withholding tax record in a MySQL table,
' keyed by the code held in Session("WTCode"). An empty or unset code puts the page in new-record
' mode; a non-empty code loads that record read-only. LoadData picks the mode on the first
' request, and the Edit, Add New and Post handlers switch modes on postbacks by toggling field
' enablement and button visibility. On Post, ValidateFields runs first, then a single transaction
' either inserts or updates. After the save the session code is set to the saved code, so later
' posts become updates.
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Public Class WithHoldingTaxForm
    Inherits System.Web.UI.Page

    Protected WithEvents txtWTCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWTName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboCategory As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtRate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEffectivity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents cboBaseType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtBaseAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboRoundingType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtOfficialCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAccount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Runs on every request, postbacks included, so the session check and the master-page labels
    ''' are applied before any button handler.
    ''' </summary>
    Private Sub WithHoldingTaxForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Withholding Tax Details")
    End Sub

    ''' <summary>
    ''' Loading only on the first request lets postbacks keep the user's typed values through view
    ''' state. Otherwise ViewData or ClearFields would overwrite them before Post read them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack Then
            Exit Sub
        End If
        LoadData()
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("WithHoldingTaxListForm.aspx")
    End Sub

    ''' <summary>
    ''' Requires a master page with the four labels named here; DirectCast fails if FindControl
    ''' returns another control type.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)


        ' Response.Redirect with only a URL ends the response, so a visitor without a user code
        ' never reaches the label code below.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As New Label
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")
        lblName = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")
        lblName = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")
        lblName = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub

    ''' <summary>
    ''' Chooses new-record mode (empty, editable fields; only Post and Cancel shown) or view mode
    ''' (locked fields loaded from the database; Edit, Print and Add New shown). The same two button
    ''' layouts are repeated in btnEdit_Click, btnAddNew_Click and after a successful post.
    ''' </summary>
    Sub LoadData()
        If Session("WTCode") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
            txtWTCode.Focus()
        Else
            EnableFields(False)
            ViewData()
            btnEdit.Visible = True
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the record for the session code into a DataTable and copies only the first row into
    ''' the controls. If no row matches, the controls keep their current values.
    ''' </summary>
    Sub ViewData()
        Dim dbase As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        strSQL = "select " & _
                 "   WTName, " & _
                 "   category, " & _
                 "   effecDate, " & _
                 "   rate, " & _
                 "   PrctBsAmnt, " & _
                 "   OffclCode, " & _
                 "   RoundType, " & _
                 "   BaseType, " & _
                 "   account " & _
             "From WithHoldingTax p " & _
             "Where p.WTCode=@WTCode"
        ' GetConnection is passed the per-user database name from session, so each session may
        ' point at a different database.
        Dim MyCmd As New MySqlCommand(strSQL, dbase.GetConnection(Session("dbName")))
        MyCmd.Parameters.AddWithValue("@WTCode", Trim(Session("WTCode")))
        Dim MyDA As New MySqlDataAdapter(MyCmd)
        MyDA.Fill(dt)
        MyDA.Dispose()
        MyCmd.Dispose()

        For Each RWITEM In dt.Rows
            txtWTCode.Text = Session("WTCode")
            txtWTName.Text = RWITEM("WTName")
            cboCategory.SelectedValue = RWITEM("category")
            ' Dates are shown as month/day/year, and btnPost_Click parses this text back with
            ' CDate. Changing this format means checking that parse as well.
            txtEffectivity.Text = Format(CDate(RWITEM("effecDate")), "MM/dd/yyyy")
            ' FormatPercent (FormatModule) only rounds to two decimals, so a stored rate of 5
            ' shows as "5.00" and saves back unchanged.
            txtRate.Text = FormatPercent(RWITEM("rate"))
            txtAccount.Text = RWITEM("account")
            ' Shown with the same two-decimal formatting as the rate; a stored 100 appears as
            ' "100.00".
            txtBaseAmount.Text = FormatPercent(RWITEM("PrctBsAmnt"))
            txtOfficialCode.Text = RWITEM("OffclCode")
            cboRoundingType.SelectedValue = RWITEM("RoundType")
            cboBaseType.SelectedValue = RWITEM("BaseType")
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Default values for a new record: rate 0, base amount 100, and the first entry of each
    ''' drop-down.
    ''' </summary>
    Sub ClearFields()
        txtWTCode.Text = ""
        txtWTName.Text = ""
        cboCategory.SelectedIndex = 0
        txtRate.Text = "0"
        txtEffectivity.Text = ""
        txtAccount.Text = ""
        cboBaseType.SelectedIndex = 0
        cboRoundingType.SelectedIndex = 0
        txtBaseAmount.Text = "100"
        txtOfficialCode.Text = ""
    End Sub
    ''' <summary>
    ''' Turns all ten input controls on or off together. Edit mode then re-locks the code field,
    ''' because the code is the key used by the update.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtWTCode.Enabled = mEnable
        txtWTName.Enabled = mEnable
        cboCategory.Enabled = mEnable
        txtRate.Enabled = mEnable
        txtEffectivity.Enabled = mEnable
        txtAccount.Enabled = mEnable
        cboBaseType.Enabled = mEnable
        cboRoundingType.Enabled = mEnable
        txtBaseAmount.Enabled = mEnable
        txtOfficialCode.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Keeps the code field disabled so the record key cannot change; the update's WHERE clause
    ''' uses that field's value.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtWTCode.Enabled = False
        btnEdit.Visible = False
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
        txtWTName.Focus()
    End Sub

    ''' <summary>
    ''' Nothing is written unless ValidateFields passes. All values are bound as parameters once and
    ''' shared by the insert and the update.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim dbase As New BasePage
        Dim strSQL As String = ""
        If ValidateFields() = True Then

            Dim MyConn As New MySqlConnection
            Dim MyCmd As New MySqlCommand
            Dim MyTrans As MySqlTransaction
            Dim MyDA As New MySqlDataAdapter
            Dim MyDs As New DataSet

            MyConn = dbase.GetConnection(Session("dbName"))
            MyConn.Open()
            ' Insert or update runs inside one ReadCommitted transaction. Any exception inside Try
            ' rolls it back, and the page stays in its current mode.
            MyTrans = MyConn.BeginTransaction(IsolationLevel.ReadCommitted)
            With MyCmd
                .Connection = MyConn
                .Transaction = MyTrans
            End With

            Try

                With MyCmd.Parameters
                    .AddWithValue("@WTCode", Trim(txtWTCode.Text))
                    .AddWithValue("@WTName", Trim(txtWTName.Text))
                    .AddWithValue("@category", cboCategory.SelectedValue)
                    ' Safe to convert only because ValidateFields has already checked IsNumeric;
                    ' text "12.5" is stored as 12.5.
                    .AddWithValue("@rate", CDbl(txtRate.Text))
                    ' The date the user entered is parsed with the current culture and sent as ISO
                    ' year-month-day text for the MySQL date column.
                    .AddWithValue("@effecDate", Format(CDate(txtEffectivity.Text), "yyyy-MM-dd"))
                    .AddWithValue("@RoundType", cboRoundingType.SelectedValue)
                    .AddWithValue("@PrctBsAmnt", CDbl(txtBaseAmount.Text))
                    .AddWithValue("@BaseType", cboBaseType.SelectedValue)
                    .AddWithValue("@OffclCode", Trim(txtOfficialCode.Text))
                    .AddWithValue("@account", Trim(txtAccount.Text))
                    ' Used only by the insert; the update leaves addedByUser, isActive and dtAdded
                    ' as they were.
                    .AddWithValue("@addedByUser", CStr(Session("usercd")))
                End With

                ' Mode is decided by the session code, not by the code field. The same code typed
                ' on an existing record therefore goes down the update path.
                If Session("WTCode") = "" Then

                    ' New rows are always created active, with the server's now() as the added
                    ' time.
                    strSQL = "Insert Into WithHoldingTax ( " & _
                             "WTCode, " & _
                             " WTName, " & _
                             " category, " & _
                             " rate, " & _
                             " effecDate, " & _
                             " RoundType, " & _
                             " PrctBsAmnt, " & _
                             " BaseType, " & _
                             " OffclCode, " & _
                             " account, " & _
                             " isActive, " & _
                             " dtAdded, " & _
                             " addedByUser " & _
                             ") Values ( " & _
                             " @WTCode, " & _
                             " @WTName, " & _
                             " @category, " & _
                             " @rate, " & _
                             " @effecDate, " & _
                             " @RoundType, " & _
                             " @PrctBsAmnt, " & _
                             " @BaseType, " & _
                             " @OffclCode, " & _
                             " @account, " & _
                             " '1', " & _
                             " now(), " & _
                             " @addedByUser " & _
                             " ) "


                    With MyCmd
                        .CommandText = strSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                Else
                    ' Matches on the code field's value; because that field is locked in edit
                    ' mode, it equals the loaded record's code.
                    strSQL = "Update WithHoldingTax Set " & _
                             "   WTName = @WTName, " & _
                             "   category = @category, " & _
                             "   rate = @rate, " & _
                             "   effecDate = @effecDate, " & _
                             "   RoundType = @RoundType, " & _
                             "   PrctBsAmnt = @PrctBsAmnt, " & _
                             "   BaseType = @BaseType, " & _
                             "   OffclCode = @OffclCode, " & _
                             "   account = @account, " & _
                             "   dtLastModified = now() " & _
                             " Where WTCode = @WTCode "

                    With MyCmd
                        .CommandText = strSQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With
                End If

                MyTrans.Commit()
                MyDA.Dispose()
                MyCmd.Dispose()
                MyConn.Close()

                ' Storing the saved code switches the page to view mode, and the ViewData call
                ' below re-reads the row as it was committed.
                Session("WTCode") = txtWTCode.Text

                EnableFields(False)
                ViewData()
                btnEdit.Visible = True
                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = True
                btnAddNew.Visible = True

                ShowPopupMessage("Record Successfully Saved!", "Saved!")
            Catch ex As Exception
                MyTrans.Rollback()
                MyDA.Dispose()
                MyCmd.Dispose()
                MyConn.Close()
                ShowPopupMessage("Error in saving: " & ex.Message, "Transaction not saved!")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, showing one popup for it. The
    ''' duplicate-code check runs only for new records.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtWTCode.Text) = "" Then
            ShowPopupMessage("Please enter a Code .", "No Code")
            Return False
        End If
        If Trim(txtWTName.Text) = "" Then
            ShowPopupMessage("Please enter a name .", "No Name")
            Return False
        End If
        If Trim(cboCategory.SelectedValue) = "" Then
            ShowPopupMessage("Please select a category .", "No Category")
            Return False
        End If

        ' IsNumeric here is what makes the CDbl conversions in btnPost_Click succeed for rate and
        ' base amount.
        If Not IsNumeric(txtRate.Text) Then
            ShowPopupMessage("Please enter a valid numeric value for Rate (%).", "Not a valid rate")
            Return False
        End If
        If Not IsDate(txtEffectivity.Text) Then
            ShowPopupMessage("Please enter a valid effectivity date .", "Not valid effectivity date")
            Return False
        End If
        If Trim(cboBaseType.SelectedValue) = "" Then
            ShowPopupMessage("Please select a Base Type .", "No Base Type")
            Return False
        End If
        If Not IsNumeric(txtBaseAmount.Text) Then
            ShowPopupMessage("Please enter a valid numeric value for % Base Amount.", "Not a valid Base amount")
            Return False
        End If
        If Trim(cboRoundingType.SelectedValue) = "" Then
            ShowPopupMessage("Please select a Rounding Type .", "No Rounding Type")
            Return False
        End If

        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim dbase As New BasePage

        ' Looks up the trimmed code on a separate connection, outside the save transaction, and
        ' rejects the save if any row already uses it.
        If Session("WTCode") = "" Then
            strSQL = "SELECT WTCode From WithHoldingTax " & _
                    "where WTCode = @WTCode "
            Dim MyCmd As New MySqlCommand(strSQL, dbase.GetConnection(Session("dbName")))
            MyCmd.Parameters.AddWithValue("@WTCode", Trim(txtWTCode.Text))
            Dim MyDA As New MySqlDataAdapter(MyCmd)
            MyDA.Fill(dt)
            MyDA.Dispose()
            MyCmd.Dispose()
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists.", "Code exists.!")
                Return False
            End If
        End If


        Return True
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("WithHoldingTaxListForm.aspx")
    End Sub

    ''' <summary>
    ''' Encodes both strings so quotes or line breaks in a message, such as an exception text,
    ''' cannot break the generated script. The fixed key "Alert" means only the first popup
    ''' registered in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & HttpUtility.JavaScriptStringEncode(message) & "', '" & HttpUtility.JavaScriptStringEncode(messageHeading) & "');", True)

    End Sub

    ''' <summary>
    ''' Clearing the session code is what makes the next Post insert instead of update.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("WTCode") = ""
        ClearFields()
        EnableFields(True)
        btnEdit.Visible = False
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
        txtWTCode.Focus()
    End Sub
End Class
