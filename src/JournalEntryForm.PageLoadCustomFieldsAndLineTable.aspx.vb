' Sets up the journal entry page: on Init it checks the login and module access, fills the master
' page labels and adds an Add New button, and the header custom-field panel builds its controls
' from active OUDF rows for JEH. Init sets the shared field mModuleAccess and creates btnAddNew,
' and both are read later during Load. On the first request only, Load fills the currency list,
' adds a grid column for each active JEL custom field and binds an empty line table kept in
' ViewState. It then shows either a blank new entry or an existing one, and hides buttons when
' access is read-only.
Imports QCore.QAccess.UserAccess
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Security.AntiXss
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.WebControls.WebControl

Partial Public Class JournalEntryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for input that is not numeric; otherwise it formats the value with
    ''' the format string held in Session("Q_FormatQty"). For example, if that held "{0:N2}",
    ''' "1234.5" would give "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Works like DisplayQty but uses Session("Q_FormatPrice"); DispayForAccount sends positive
    ''' amounts through here.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As String) As String
        Dim mValue As String = ""

        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' The argument is already a Double, so the IsNumeric check passes and the value is always
    ''' formatted with Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""

        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' Init runs before Load, so mModuleAccess is set before Page_Load reads it. btnAddNew is also
    ''' added on every request, postbacks included, so its Click handler is wired when that event is
    ''' raised.
    ''' </summary>
    Private Sub JournalEntryForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Journal Entry Details")
        CheckUserAccess(QObjModules.JournalEntry)


    End Sub
    ''' <summary>
    ''' Stores the user's access level for the module in mModuleAccess. With NoAccess the default
    ''' Response.Redirect ends the request, so CreateButtons is reached only for users with some
    ''' access.
    ''' </summary>
    Public Sub CheckUserAccess(ByVal mModule As QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))

        If mModuleAccess = AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    ''' <summary>
    ''' The steps run in this order so that the custom columns exist before InitializedTable binds
    ''' the grid, and the currency list is filled before LoadData shows an entry. DisableButtons
    ''' runs last so read-only access overrides the button states LoadData sets.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateCurrency()
            PopulateGridUDF()
            InitializedTable()
            LoadData()
            Session("transType") = "JE"
            If mModuleAccess = AccessType.ReadOnly Then
                DisableButtons()
            End If
        End If
    End Sub
    ''' <summary>
    ''' This runs on every request, so the dynamic header fields exist again on postback and can
    ''' take their posted values; it is skipped when no database name is in session.
    ''' </summary>
    Public Sub pnlUDF_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlUDF.Init


        If Trim((Session("dbname"))) <> "" Then

            CreateHeaderUDF()

        End If

    End Sub
    ''' <summary>
    ''' Returns the active OUDF rows for one table ID. The ID is placed inside the SQL literal after
    ''' doubling backslashes and single quotes, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable

        Dim tbl As New DataTable
        Dim obj As New BasePage
        Dim sql As String = ""

        sql = "Select tableID," & _
                "       fieldID," & _
                "       aliasID," & _
                "       descr," & _
                "       datatype," & _
                "       structureType," & _
                "       typeSize," & _
                "       validationType," & _
                "       isActive," & _
                "       notNull" & _
                " from OUDF" & _
                " Where isActive = 1" & _
                "    and tableID = '" & Replace(Replace(tableID, "\", "\\"), "'", "''") & "' "
        tbl = obj.GetSQLQuery(sql, Session("dbName"))
        Return tbl

    End Function
    ''' <summary>
    ''' When JEH has no active custom fields, the main cell is widened to 100% and the custom-field
    ''' cell is hidden. Otherwise a labelled form-group div is added to pnlUDF for each field.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim mtable As DataTable = New DataTable
        Dim mlabel As String = ""
        mtable = CustomFields("JEH")
        If mtable.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else

            For Each Row In mtable.Rows ' This loop cycles through all the rows in the Datatable

                Dim div As HtmlGenericControl = New HtmlGenericControl("div")
                ' Control IDs are built from aliasID, so each aliasID must be unique within JEH or
                ' the controls would get clashing IDs.
                div.ID = "myDiv" & Row("aliasID")
                div.Attributes.Add("class", "form-group")

                Dim lbl As New System.Web.UI.WebControls.Label
                lbl.ID = "lblU_" & Row("aliasID") & ""
                lbl.Text = Row("descr")
                lbl.Attributes.Add("for", "txtU_" & Row("aliasID"))

                div.Controls.Add(lbl)

                ' Only validationType "N" gets a text box, named txtU_<aliasID>. For "V" or any
                ' other value the div holds just the label.
                Select Case Row("validationType")

                    Case "N"

                        Dim txt As New System.Web.UI.WebControls.TextBox
                        txt.ID = "txtU_" & Row("aliasID") & ""
                        txt.CssClass = "form-control"
                        txt.Text = ""

                        div.Controls.Add(txt)

                    Case "V"

                End Select

                pnlUDF.Controls.Add(div)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds one TemplateField per active JEL custom field, with descr as its header. It has to run
    ''' before BindGrid so these columns are present at the first DataBind.
    ''' </summary>
    Public Sub PopulateGridUDF()
        Dim mtable As DataTable = New DataTable
        Dim obj As New BasePage
        Dim sql As String = ""

        sql = "Select tableID," & _
                "       fieldID," & _
                "       aliasID," & _
                "       descr," & _
                "       datatype," & _
                "       structureType," & _
                "       typeSize," & _
                "       validationType," & _
                "       isActive," & _
                "       notNull" & _
                " from OUDF" & _
                " Where isActive = 1" & _
                "    and tableID = 'JEL' "
        mtable = obj.GetSQLQuery(sql, Session("dbName"))
        If mtable.Rows.Count > 0 Then
            For Each Row In mtable.Rows ' This loop cycles through all the rows in the Datatable
                Dim templateField = New TemplateField()
                templateField.HeaderText = Row("descr") ' Assign the Column Name to the HeaderText.
                gvList.Columns.Add(templateField) ' Add the Column to the Grid View.
            Next Row
        End If


    End Sub
    ''' <summary>
    ''' Builds the schema of the empty line table, with every column typed as String. One
    ''' U_&lt;aliasID&gt; column is added for each active JEL custom field, using the same query as
    ''' PopulateGridUDF.
    ''' </summary>
    Public Sub InitializedTable()

        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("lType", GetType(String)))

        dt.Columns.Add(New DataColumn("code", GetType(String)))
        dt.Columns.Add(New DataColumn("name", GetType(String)))
        dt.Columns.Add(New DataColumn("CtrlAcct", GetType(String)))
        dt.Columns.Add(New DataColumn("CurrencyCode", GetType(String)))
        dt.Columns.Add(New DataColumn("DebitFC", GetType(String)))
        dt.Columns.Add(New DataColumn("CreditFC", GetType(String)))
        dt.Columns.Add(New DataColumn("Debit", GetType(String)))
        dt.Columns.Add(New DataColumn("Credit", GetType(String)))
        dt.Columns.Add(New DataColumn("DebitSC", GetType(String)))
        dt.Columns.Add(New DataColumn("CreditSC", GetType(String)))
        dt.Columns.Add(New DataColumn("remarks", GetType(String)))
        dt.Columns.Add(New DataColumn("Ref1", GetType(String)))
        dt.Columns.Add(New DataColumn("Ref2", GetType(String)))
        dt.Columns.Add(New DataColumn("Ref3", GetType(String)))
        dt.Columns.Add(New DataColumn("taxCode", GetType(String)))
        dt.Columns.Add(New DataColumn("taxAmount", GetType(String)))
        dt.Columns.Add(New DataColumn("baseAmount", GetType(String)))
        dt.Columns.Add(New DataColumn("ocrCode", GetType(String)))
        dt.Columns.Add(New DataColumn("ocrCode2", GetType(String)))
        dt.Columns.Add(New DataColumn("ocrCode3", GetType(String)))
        dt.Columns.Add(New DataColumn("ocrCode4", GetType(String)))
        dt.Columns.Add(New DataColumn("ocrCode5", GetType(String)))

        Dim mtable As DataTable = New DataTable
        Dim obj As New BasePage
        Dim sql As String = ""

        sql = "Select tableID," & _
                "       fieldID," & _
                "       aliasID," & _
                "       descr," & _
                "       datatype," & _
                "       structureType," & _
                "       typeSize," & _
                "       validationType," & _
                "       isActive," & _
                "       notNull" & _
                " from OUDF" & _
                " Where isActive = 1" & _
                "    and tableID = 'JEL' "
        mtable = obj.GetSQLQuery(sql, Session("dbName"))

        For Each Row In mtable.Rows

            dt.Columns.Add(New DataColumn("U_" & Row("aliasID"), GetType(String)))

        Next
        ' Keeping the table in ViewState lets the line schema survive postbacks without querying
        ' OUDF again.
        ViewState("dt") = dt
        BindGrid()

    End Sub
    Protected Sub BindGrid()
        ' TryCast yields Nothing when ViewState has no DataTable under "dt", and the grid is then
        ' bound to no source.
        Dim dt As DataTable = TryCast(ViewState("dt"), DataTable)
        gvList.DataSource = dt
        gvList.DataBind()

    End Sub

    ''' <summary>
    ''' Read-only mode: the grid and fields are disabled, the post, save and cancel buttons are
    ''' hidden, printing is disabled, and Add New is hidden if CreateButtons added it.
    ''' </summary>
    Public Sub DisableButtons()

        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        btnPrints.Disabled = True

        Dim mBtnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(mBtnAdd) Then
            mBtnAdd.Visible = False

        End If


    End Sub

    Public Sub PopulateCurrency()

        Dim tbl As New DataTable
        Dim obj As New BasePage
        Dim sql As String = ""
        Dim defaultCurrency As String = ""

        ' ifnull turns a null setting into 'PHP'. If generalsettings has no row, defaultCurrency
        ' stays "" and the placeholder item is selected.
        sql = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings "
        tbl = obj.GetSQLQuery(sql, Session("dbName"))

        For Each Row In tbl.Rows ' This loop cycles through all the rows in the Datatable

            defaultCurrency = Row("currencyCode")
            ' Only the first row counts.
            Exit For

        Next

        sql = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        tbl = obj.GetSQLQuery(sql, Session("dbName"))
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))

        For Each Row In tbl.Rows ' This loop cycles through all the rows in the Datatable

            cboCurrency.Items.Add(New ListItem(Row("currencyCode"), Row("currencyCode")))

        Next
        ' Setting SelectedValue to a value missing from the list throws, so the default currency
        ' has to be among the active Currencies rows, or be "".
        cboCurrency.SelectedValue = defaultCurrency

    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Reloads the form with an empty id, dropping any unsaved input.
        Response.Redirect("JournalEntryForm.aspx?id=")
    End Sub
    Public Sub CreateButtons()
        'create Add New Button

        Dim btnAdd As New Button
        ' LoadData and DisableButtons find this button by the ID btnAddNew.
        btnAdd.ID = "btnAddNew"
        btnAdd.Text = "Add New"
        AddHandler btnAdd.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btnAdd)

    End Sub
    ''' <summary>
    ''' Redirects to login when no user code is in session. Each FindControl result is cast and used
    ''' directly, so the master page must contain all four labels or a NullReferenceException
    ''' follows.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblMod As New Label

        lblMod = CType(Page.Master.FindControl("lblName"), Label)
        lblMod.Text = Session("usernm")

        lblMod = CType(Page.Master.FindControl("lblBranch"), Label)
        lblMod.Text = Session("brnme")

        lblMod = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblMod.Text = Session("departmentName")

        lblMod = CType(Page.Master.FindControl("lblModule"), Label)
        lblMod.Text = mTitle

    End Sub

    Public Sub LoadData()
        ' An empty transNo in session means a new entry; anything else shows an existing one.
        txtTransNo.Text = Session("transNo")
        If Trim(txtTransNo.Text) = "" Then

            ClearFields()
            EnableFields(True)
            txtPostingDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDueDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"


            If Session("transNo") = "" Then
                'This transNo2 is only use in Journal Entry as Trans No..
                txtOriginNo.Text = "JE"
                Dim sql2 As String = ""
                Dim tbl2 As New DataTable
                Dim obj2 As New BasePage
                sql2 = "select ifnull(transID,1) as transID from jeh ORDER BY transID DESC LIMIT 1"
                tbl2 = obj2.GetSQLQuery(sql2, Session("dbName"))
                ' The next entry number is the highest transID in jeh plus one; for example, a
                ' last transID of 41 shows 42. The ifnull only covers a row whose transID is null;
                ' with no entry yet the first number is 1.
                Dim transNo As Object = If(tbl2.Rows.Count > 0, tbl2.Rows(0)("transID"), 0)
                Dim transNo2 As Object = transNo + 1
                txtTransNo2.Text = transNo2

            End If

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True

            Dim mBtnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(mBtnAdd) Then
                mBtnAdd.Visible = False

            End If

            txtRemarks.Focus()
            btnPrints.Disabled = True
        Else

            EnableFields(False)
            txtTransNo.Enabled = False

            ' ViewData must fill lblStatus, lblApprovalStatus and lblAddedByUser before the checks
            ' below read them.
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False

            btnCancel.Visible = False
            btnPrints.Disabled = False

            Dim mBtnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(mBtnAdd) Then
                mBtnAdd.Visible = True

            End If

            btnEdit.Visible = True

            ' For example, an approval status of "Pending" hides Edit, while "" or "For Edit"
            ' leaves it shown.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                'disable Edit button if Approval Status is <> "", <> "For Edit"
                btnEdit.Visible = False
                btnEdit.Enabled = False
            End If

            If lblStatus.Text = "Open" Then
                'disable Edit button if status is Open

                btnEdit.Enabled = False
            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                ' For example, a Draft with an empty approval status, entered by the current user,
                ' gets Post back so it can still be posted.
                btnPost.Visible = True

            End If

        End If


        ' Both branches end with the grid filled and then locked against editing.
        PopulateItems(Nothing)
        EnableDisableGvList(False)
    End Sub
    ''' <summary>
    ''' Negative amounts are shown in parentheses without the session price format, so -1234.5
    ''' becomes "(1234.5)". Zero gives an empty string, and positive amounts go through
    ''' DisplayPrice.
    ''' </summary>
    Public Function DispayForAccount(ByVal mValue As Double) As String
        Dim mtext As String
        If mValue < 0 Then
            mtext = "(" & mValue * -1 & ")"
            Return mtext
        ElseIf mValue = 0 Then
            Return ""
        Else
            Return DisplayPrice(mValue)
        End If
    End Function
End Class
