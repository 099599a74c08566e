' Manages one user's pending count lines for the ongoing inventory count of the branch held in
' Session("invBranchCode"). On first load, ViewData reads that branch's ON-GOING count header into
' the transaction number and date, and PopulateItems lists the user's unposted lines and sets the
' buttons. Scanning a serial inserts a line with quantity 1 unless one is already pending, and a
' grid link deletes one. Post marks lines POSTED and Cancel deletes the pending ones; both then
' clear the branch in session and return to InventoryCountForm.aspx. txtTransNo is the key every
' line query filters on, and "unposted" always means ifnull(stat,'') is empty.
Imports QCore
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports AjaxControlToolkit
Imports MySql.Data.MySqlClient

Partial Class InventoryCountDetailsForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric text, otherwise the value formatted through the
    ''' session's quantity format; if that format were "{0:N2}", input "5" would give "5.00".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String

        DisplayQty = ""

        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

    End Function

    ''' <summary>
    ''' Output depends entirely on Session("Q_FormatPrice"), which must be a composite format string
    ''' with a {0} placeholder.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String

        DisplayPrice = ""

        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If

    End Function

    ''' <summary>
    ''' Formats through Session("Q_FormatPercent") the same way the price helper uses its own
    ''' session format.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String

        DisplayPercent = ""

        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If

    End Function

    ''' <summary>
    ''' Init runs before Load, so the login redirect in InitiatePageDisplay happens before any data
    ''' query.
    ''' </summary>
    Private Sub InventoryCountDetailsForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Count Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Deletes only the current user's unposted lines for this transaction; posted lines and other
    ''' users' lines are kept.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim mBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "Delete from invcountln Where transNo='" & SqlText(txtTransNo.Text) & "' " & _
                 "   and ifnull(stat,'')='' " & _
                 "   and usercd = '" & SqlText(Session("usercd")) & "'"
        mBase.RunSQL(strSQL, Session("dbName"))

        ' With the branch cleared, a later load of this page falls into the empty, disabled state
        ' in LoadData.
        Session("invBranchCode") = ""
        Response.Redirect("InventoryCountForm.aspx")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the request by default, so the master label lookups below run
        ' only for a logged-in user.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim lblObject As New System.Web.UI.WebControls.Label

        ' FindControl returns Nothing when the master lacks the named label, so the master page
        ' must define all four labels.
        lblObject = Me.Page.Master.FindControl("lblName")
        lblObject.Text = Session("usernm")

        lblObject = Me.Page.Master.FindControl("lblBranch")
        lblObject.Text = Session("brnme")

        lblObject = Me.Page.Master.FindControl("lblDepartment")
        lblObject.Text = Session("departmentName")

        lblObject = Me.Page.Master.FindControl("lblModule")
        lblObject.Text = mTitle
    End Sub

    Sub LoadData()
        ' In VB a missing session value also compares equal to "", so a missing branch gives the
        ' cleared state too.
        If Session("invBranchCode") = "" Then
            ClearDataDisableFields()
        Else
            ViewData()
        End If
        ' Runs after either branch so that the grid, buttons and add link always match whatever
        ' txtTransNo now holds.
        PopulateItems()
    End Sub

    Sub ClearDataDisableFields()
        ClearFields()
        EnableFields(False)

        ' With no count loaded, Back is the only visible way off the page.
        btnCancel.Visible = False
        btnPost.Visible = False
        btnBack.Visible = True

        txtTransDate.Text = ""
        txtTransNo.Text = ""
        lblBranch.Text = ""
    End Sub

    Sub PopulateItems()
        Dim mBase As New BasePage
        Dim dt As DataTable = New DataTable
        Dim strSQL As String = ""

        ' Lists the user's unposted lines for the loaded transaction, newest first by the dtAdded
        ' stamp set on insert.
        strSQL = "select serNo, " & _
                 "       itemcd, " & _
                 "       itemnm, " & _
                 "       qty From invcountln where transno='" & SqlText(txtTransNo.Text) & "' " & _
                 "        and usercd = '" & SqlText(Session("usercd")) & "'" & _
                 "       and ifnull(stat,'') = ''" & _
                 "Order by dtAdded desc "

        dt = mBase.GetSQLQuery(strSQL, Session("dbName"))

        ' Post and Cancel are shown only when at least one pending line exists.
        If dt.Rows.Count = 0 Then
            btnPost.Visible = False
            btnCancel.Visible = False
        Else
            btnPost.Visible = True
            btnCancel.Visible = True
        End If

        gvList.DataSource = dt
        gvList.DataBind()

        ' Shows the number of pending lines, not a sum of their qty values.
        lblTotalQty.Text = dt.Rows.Count

        ' Grid column 5 and the add link appear only once a transaction number is loaded, since
        ' adds and deletes key on it.
        If txtTransNo.Text <> "" Then
            gvList.Columns(5).Visible = True
            AddItemLink.Visible = True
        Else
            gvList.Columns(5).Visible = False
            AddItemLink.Visible = False
        End If
    End Sub

    Sub ViewData()
        Dim mBase As New BasePage
        Dim dt As DataTable = New DataTable
        Dim strSQL As String = ""

        ' The left join keeps the count header even when no matching Branch row exists.
        strSQL = "select B.brnme, I.* From invcount I left Join Branch B on B.brcode=I.brcode Where I.brcode='" & SqlText(Session("invBranchCode")) & "' " & _
                 "   and I.Status='ON-GOING'"
        dt = mBase.GetSQLQuery(strSQL, Session("dbName"))
        If dt.Rows.Count = 0 Then
            ClearDataDisableFields()
        Else
            ' When a branch has several ongoing counts, only the first returned row is used; the
            ' date is shown as MM/dd/yyyy, for example 03/07/2024.
            For Each dr In dt.Rows
                lblBranch.Text = dr("brnme")
                txtTransNo.Text = dr("transNo")
                txtTransDate.Text = Format(CDate(dr("transDate")), "MM/dd/yyyy")
                Exit For
            Next
        End If
    End Sub

    Sub ClearFields()
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtSerialNo.Text = ""
        txtCode.Text = ""
        txtDescription.Text = ""
        lblTotalQty.Text = "0"
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)

    End Sub

    ''' <summary>
    ''' Validation first requires at least one pending line; the update then marks lines matching
    ''' transaction, branch and user as POSTED.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() = False Then Exit Sub

        Dim strSQL As String = ""
        Dim mBase As New BasePage

        strSQL = "Update invcountln set " & _
                 "   stat='POSTED' where transno='" & SqlText(Trim(txtTransNo.Text)) & "' " & _
                 "       and brcode='" & SqlText(Session("invBranchCode")) & "'" & _
                 "       and usercd='" & SqlText(Session("usercd")) & "'"
        mBase.RunSQL(strSQL, Session("dbName"))

        Session("invBranchCode") = ""
        Response.Redirect("InventoryCountForm.aspx")
    End Sub

    Function ValidateFields() As Boolean
        Dim dt As DataTable = New DataTable
        Dim strSQL As String = ""
        Dim mBase As New BasePage

        ' Only the row count of this query is used, to block posting an empty count.
        strSQL = "select serNo, " & _
                 "       itemcd, " & _
                 "       itemnm, " & _
                 "       fromWarehouse, " & _
                 "       qty From invcountln where transno='" & SqlText(txtTransNo.Text) & "' " & _
                 "    and ifnull(stat,'')='' " & _
                 "    and usercd='" & SqlText(Session("usercd")) & "'"
        dt = mBase.GetSQLQuery(strSQL, Session("dbName"))

        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The serial is stored as both serno and itemcd, and the duplicate check on itemcd among
    ''' pending lines means scanning the same serial twice leaves one line with qty 1.
    ''' </summary>
    Protected Sub btnAddItem_Click(sender As Object, e As EventArgs) Handles btnAddItem.Click
        Dim mBase As New BasePage, dt As DataTable = New DataTable
        Dim strSQL As String = ""
        Dim dtCheck As DataTable = New DataTable

        strSQL = "Select * from invcountln where transno='" & SqlText(txtTransNo.Text) & "' " & _
                 "       and itemcd='" & SqlText(Trim(txtSerialNo.Text)) & "' " & _
                 "       and ifnull(stat,'')='' " & _
                 "       and usercd='" & SqlText(Session("usercd")) & "'"

        dtCheck = mBase.GetSQLQuery(strSQL, Session("dbName"))

        If dtCheck.Rows.Count = 0 Then
            strSQL = "Insert Into invcountln ( transno, " & _
                     " brcode, " & _
                     " usercd, " & _
                     " serno, " & _
                     " itemcd, " & _
                     " itemnm, " & _
                     " fromWarehouse, " & _
                     " qty, " & _
                     " dtAdded " & _
                     " ) Values ( " & _
                     " '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                     " '" & SqlText(Session("invBranchCode")) & "', " & _
                     " '" & SqlText(Session("usercd")) & "', " & _
                     " '" & SqlText(Trim(txtSerialNo.Text)) & "', " & _
                     " '" & SqlText(Trim(txtSerialNo.Text)) & "', " & _
                     " '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                     " '', " & _
                     " '1', " & _
                     " now() " & _
                     " ) "
            mBase.RunSQL(strSQL, Session("dbName"))
        End If

        ' Inputs are cleared whether or not a line was inserted, so the next scan starts empty.
        txtSerialNo.Text = ""
        txtCode.Text = ""
        txtDescription.Text = ""

        PopulateItems()
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Session("invBranchCode") = ""
        Response.Redirect("InventoryCountForm.aspx")
    End Sub

    ''' <summary>
    ''' The sender is the grid LinkButton whose CommandArgument carries the line's item code; only
    ''' this user's unposted lines of the loaded transaction can be removed.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim mBase As New BasePage
        Dim strSQL As String = ""
        Dim comArg As String = TryCast(sender, LinkButton).CommandArgument

        strSQL = "Delete From invcountln Where itemcd='" & SqlText(Trim(comArg)) & "' " & _
                 "      and transno='" & SqlText(txtTransNo.Text) & "' " & _
                 "     and ifnull(stat,'')='' " & _
                 "      and usercd = '" & SqlText(Session("usercd")) & "' " & _
                 ""
        mBase.RunSQL(strSQL, Session("dbName"))

        PopulateItems()
    End Sub

    ''' <summary>
    ''' Converts any value to text, with Nothing becoming an empty string, then escapes it for use
    ''' inside the single-quoted MySQL literals built above.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
    End Enum

    ''' <summary>
    ''' Fills the popup's heading and body labels, then opens the modal through its popup extender.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        'Assign Text
        Me.lblMessagePopupHeading.Text = messageHeading
        Me.lblMessagePopupText.Text = message
        'Show MessageBox
        Me.mpeMessagePopup.Show()
    End Sub

End Class
