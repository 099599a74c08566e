' Maintains rows of the collectassignment table: gvList lists them, a customer-search popup fills
' the customer fields, and the buttons insert, update or delete the row shown. Session("bCode") is
' the state the handlers share: empty means the next save inserts, otherwise it holds the id of
' the displayed row, which ViewData, btnSave_Click and btnDelete_Click read. SQL goes through
' BasePage.GetSQLQuery or RunSQL against Session("dbName"), with text values passed through
' SqlLiteral before concatenation. Init checks the login and fills the master labels before Load
' fills the lists on the first request.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class CollectionAssignmentForm
    Inherits System.Web.UI.Page
    Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

    ''' <summary>
    ''' Non-numeric text gives an empty string; otherwise the value is converted to Double and
    ''' formatted with the pattern held in Session("Q_FormatQty"), so "12.5" is formatted as 12.5.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String
        mValue = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        DisplayQty = mValue
    End Function

    ''' <summary>
    ''' The parameter is already a Double, so IsNumeric is True and the Session("Q_FormatPrice")
    ''' pattern is applied to every call.
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String
        mValue = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        DisplayPrice = mValue
    End Function

    Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String
        mValue = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        DisplayPercent = mValue
    End Function

    Private Sub CollectionAssignmentForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Called with an empty title, so lblModule on the master page is blanked on every request.
        InitiatePageDisplay("")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no logged-in user, Response.Redirect ends the response here, so the label lookups
        ' below do not run.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        ' The master page must contain lblName, lblBranch and lblModule; FindControl returns
        ' Nothing for a missing one and setting Text would then throw.
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")

        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The lists are filled only on the first request; postbacks rely on view state to keep the
        ' grid and dropdown items.
        If Not Page.IsPostBack Then

            PopulateList()
            PopulateUser()

            LoadData()

        End If
    End Sub

    ''' <summary>
    ''' txtCode is left out because its value comes from the customer search popup rather than
    ''' typing.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtName.Enabled = mEnable
        txtAddress.Enabled = mEnable
        txtAssignedDate.Enabled = mEnable
        cboUsers.Enabled = mEnable
        cboStatus.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Index 0 of both dropdowns is the placeholder item that ValidateFields rejects.
    ''' </summary>
    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtAddress.Text = ""
        txtAssignedDate.Text = ""
        cboUsers.SelectedIndex = 0
        cboStatus.SelectedIndex = 0

    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' Clearing the key makes the next btnSave_Click build an INSERT instead of an UPDATE.
        Session("bCode") = ""
        ClearFields()
        EnableFields(True)
        lnkSearchCustomer.Visible = True

        'menu user
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Status is locked while editing, and the UPDATE in btnSave_Click does not write stats; Delete
    ''' is enabled only when the status value is "1" (Open).
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        cboStatus.Enabled = False

        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
        If cboStatus.SelectedValue = "1" Then
            btnDelete.Enabled = True
        Else
            btnDelete.Enabled = False
        End If

    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Session("bCode") = ""
        btnEdit.Visible = False
        btnSave.Visible = False
        btnAddNew.Visible = True
        ClearFields()
        EnableFields(False)
    End Sub


    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = False Then
            Exit Sub
        End If

        Dim mSQL As String = ""
        Dim mDB As New BasePage


        ' An empty Session("bCode") means a new record. Otherwise it holds the id of the row
        ' picked in gvList or of the row this page has just added.
        If Session("bCode") = "" Then

            ' Customer code, name and address are escaped then trimmed; the date is reparsed with
            ' CDate and rewritten as yyyy-MM-dd, so "3/5/2020" under a US culture is stored as
            ' 2020-03-05. The trailing SELECT returns the new id in the same batch.
            mSQL = "Insert Into collectassignment ( " &
                    " usercd, " &
                    " customercode, " &
                    " customerContactPerson, " &
                    " stats, " &
                    " customerAddress, " &
                    " dtAssign, " &
                    " dtAdded, " &
                    " addedByuser " &
                    " ) Values (  " &
                    " '" & SqlLiteral(cboUsers.SelectedValue) & "', " &
                    " '" & Trim(SqlLiteral(txtCode.Text)) & "',  " &
                    " '" & Trim(SqlLiteral(txtName.Text)) & "',  " &
                    " '" & SqlLiteral(cboStatus.SelectedValue) & "',  " &
                    " '" & Trim(SqlLiteral(txtAddress.Text)) & "',  " &
                    " '" & Format(CDate(txtAssignedDate.Text), "yyyy-MM-dd") & "',  " &
                    " now(),  " &
                    " '" & SqlLiteral(Session("usercd")) & "'" &
                    " ); select LAST_INSERT_ID() as id"

        Else

            ' Only contact person, address, assigned date and collector change; customercode and
            ' stats keep their stored values.
            mSQL = "Update collectassignment set  " &
                   "  customerContactPerson = '" & Trim(SqlLiteral(txtName.Text)) & "', " &
                   "  customerAddress = '" & Trim(SqlLiteral(txtAddress.Text)) & "', " &
                   "  dtAssign = '" & Format(CDate(txtAssignedDate.Text), "yyyy-MM-dd") & "', " &
                   "  usercd = '" & SqlLiteral(cboUsers.SelectedValue) & "'" &
                   "Where id= '" & SqlLiteral(Session("bCode")) & "'"
        End If

        Try
            ' The insert returns the new row's id, which becomes the record's key so a later save
            ' updates it.
            Dim dtSaved As DataTable = mDB.GetSQLQuery(mSQL, Session("dbName"))
            ShowPopupMessage("Record Successfully Updated!", "Saved!")

            EnableFields(False)
            ' On an update Session("bCode") already holds the id, so the insert id is read only
            ' when the key was empty.
            Session("code") = txtCode.Text
            If Session("bCode") = "" Then Session("bCode") = CStr(dtSaved.Rows(0)("id"))

            ' Reloads the fields from the database so the form shows what was actually stored.
            ViewData()

            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            If cboStatus.SelectedValue = "1" Then
                btnDelete.Enabled = True
            Else
                btnDelete.Enabled = False
            End If

            btnAddNew.Visible = True

            PopulateList()

        Catch ex As Exception
            ' Single quotes are removed because ShowPopupMessage places the text inside a
            ' single-quoted JavaScript string.
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Error!")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, so with both code and name empty only
    ''' "Please enter a code" is shown and focus goes to txtCode.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code")
            txtCode.Focus()
            Return False
        End If

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter customer name", "No Name")
            txtName.Focus()
            Return False
        End If

        ' IsDate must pass here because btnSave_Click calls CDate on this text without further
        ' checks.
        If Trim(txtAssignedDate.Text) = "" OrElse Not IsDate(txtAssignedDate.Text) Then
            ShowPopupMessage("Please enter date assigned", "No date assigned")
            txtAssignedDate.Focus()
            Return False
        End If

        If cboUsers.SelectedIndex = 0 Then
            ShowPopupMessage("Please enter collector name", "No collector name")
            cboUsers.Focus()
            Return False
        End If
        If cboStatus.SelectedIndex = 0 Then
            ShowPopupMessage("Please enter status", "No status")
            cboStatus.Focus()
            Return False
        End If
        Return True
    End Function

    Private Function SqlLiteral(ByVal value As String) As String
        ' Nothing becomes an empty string before MySqlHelper.EscapeString escapes quotes and
        ' backslashes for a MySQL string literal.
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(value, ""))
    End Function

    Private Function CellText(ByVal cell As TableCell) As String
        ' A GridView renders an empty cell as &nbsp;, which decodes to the single character
        ' U+00A0; that is mapped to an empty string.
        Dim text As String = System.Web.HttpUtility.HtmlDecode(cell.Text)
        If text = ChrW(160) Then Return ""
        Return text
    End Function

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' Every call uses the key "Alert", and ScriptManager registers a key only once per
        ' request, so a second popup in the same request is dropped.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    Sub LoadData()

        ' Session("bCode") outlives the page, so returning here reopens the last selected or saved
        ' record; Nothing also compares equal to "" in VB.
        If Session("bCode") = "" Then
            'menu user
            btnEdit.Visible = False
            lnkSearchCustomer.Visible = True
        Else
            ViewData()
            lnkSearchCustomer.Visible = False

            btnEdit.Visible = True
        End If
    End Sub


    Sub ViewData()
        Dim mDB As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""

        ' Only the first returned row is used; assigning SelectedValue throws if stats or usercd
        ' is not among the dropdown items.
        mSQL = "select * from collectassignment where id = '" & SqlLiteral(Session("bCode")) & "'"
        dt = mDB.GetSQLQuery(mSQL, Session("dbName"))
        For Each dr In dt.Rows

            txtCode.Text = dr("customercode")
            txtName.Text = dr("customerContactPerson")
            txtAddress.Text = dr("customerAddress")
            cboStatus.SelectedValue = dr("stats")
            cboUsers.SelectedValue = dr("usercd")
            txtAssignedDate.Text = dr("dtAssign")
            Exit For
        Next

    End Sub

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim mDB As New BasePage
        Dim mSQL As String = ""

        ' Backslashes are doubled before escaping so they match literally in LIKE: input a\b
        ' becomes a\\\\b in the SQL text. At most 20 active customers are returned, ordered by
        ' name.
        mSQL = "select customerName as customerName, " &
               "       code, " &
               "       ifnull(U_BilltoAddress,'') as U_BilltoAddress From customer  where customerName like '%" & SqlLiteral(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%'  " &
               "  and isActive = 1 Order by customerName Limit 20 "

        dt = mDB.GetSQLQuery(mSQL, Session("dbName"))

        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()
        ' Opens the client-side search popup so the freshly bound results are visible.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)

    End Sub


    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCustomerList.SelectedIndexChanged

        ' Columns are read by position: 0 code, 1 name, 2 address; reordering gvCustomerList
        ' columns in markup changes what lands in each field.
        Dim code As String = System.Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(0).Text)
        Dim name As String = System.Web.HttpUtility.HtmlDecode(gvCustomerList.SelectedRow.Cells(1).Text)
        Dim address As String = CellText(gvCustomerList.SelectedRow.Cells(2))
        Dim terms As String = gvCustomerList.SelectedRow.Cells(3).Text

        txtCode.Text = code
        txtName.Text = System.Web.HttpUtility.HtmlDecode(name)
        txtAddress.Text = address

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' The placeholder is inserted at index 0 before the users, which is what the SelectedIndex = 0
    ''' checks rely on.
    ''' </summary>
    Sub PopulateUser()
        Dim mdb As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""

        mSQL = "select usercd from users;"

        dt = mdb.GetSQLQuery(mSQL, Session("dbName"))

        cboUsers.Items.Clear()
        ' The user code serves as both text and value, so ViewData and grid selection can set
        ' SelectedValue straight from usercd.
        cboUsers.Items.Add(New ListItem("Please Select", "Please Select"))
        For Each dr In dt.Rows
            cboUsers.Items.Add(New ListItem(dr("usercd"), dr("usercd")))
        Next

    End Sub


    Sub PopulateList()
        Dim gDB As New BasePage
        Dim dt As New DataTable

        Dim mSQL As String = ""
        Dim mFilter As String = ""

        If Trim(txtSearch.Text) <> "" Then
            ' A search term matches either an exact customer code or any contact person containing
            ' it, with the same backslash handling as the customer search.
            mFilter = " where (" &
                     "      customercode='" & SqlLiteral(Trim(txtSearch.Text)) & "'  " &
                     "           or " &
                     "      customerContactPerson like '%" & SqlLiteral(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                     "     ) "
        End If

        ' stats1 turns status 1, 2 and 3 into Open, On Process and Closed; any other value shows
        ' as an empty string.
        mSQL = "select *, " &
               "                            Case when stats = 1 then 'Open'  " &
               "           when stats = 2 then 'On Process'     " &
               "     when stats = 3 then 'Closed'   " &
               "          else ''   " &
               "                       end stats1  " &
               "                           from collectassignment   " &
               "               " & mFilter

        dt = gDB.GetSQLQuery(mSQL, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()
    End Sub


    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    ''' <summary>
    ''' Fields are filled from the grid row by cell position rather than reread from the database:
    ''' cell 1 is the id, then code, name, address, date, collector and the status text.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim mCode As String

        mCode = gvList.SelectedRow.Cells(1).Text

        lnkSearchCustomer.Visible = False

        Session("bCode") = mCode

        txtCode.Text = CellText(gvList.SelectedRow.Cells(2))
        txtName.Text = CellText(gvList.SelectedRow.Cells(3))
        txtAddress.Text = CellText(gvList.SelectedRow.Cells(4))
        txtAssignedDate.Text = CellText(gvList.SelectedRow.Cells(5))
        cboUsers.SelectedValue = gvList.SelectedRow.Cells(6).Text
        Dim status As String = gvList.SelectedRow.Cells(7).Text
        ' The status text from stats1 is mapped back to its numeric value; any other text selects
        ' value 0.
        If status = "Open" Then
            cboStatus.SelectedValue = 1
        ElseIf status = "On Process" Then
            cboStatus.SelectedValue = 2
        ElseIf status = "Closed" Then
            cboStatus.SelectedValue = 3
        Else
            cboStatus.SelectedValue = 0
        End If

        EnableFields(False)

        btnAddNew.Visible = True
        btnEdit.Visible = True
        btnDelete.Visible = True
        If cboStatus.SelectedValue = "1" Then
            btnDelete.Enabled = True
        Else
            btnDelete.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Clears Session("transNo") before leaving so the target page does not reopen a previous
    ''' transaction.
    ''' </summary>
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Response.Redirect("outgoingPaymentForm.aspx")
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only when the grid markup names it; the grid is rebound
    ''' because a page change needs fresh data.
    ''' </summary>
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub


    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim mSQL As String = ""
        Dim mDB As New BasePage

        ' The statement is built before the key is cleared because it reads Session("bCode");
        ' clearing it afterwards makes the next save an insert.
        mSQL = "delete from collectassignment where id ='" & SqlLiteral(Session("bCode")) & "'"

        Session("bCode") = ""

        ClearFields()

        mDB.RunSQL(mSQL, Session("dbName"))

        ' Rebinds the grid so the deleted row disappears from the list.
        PopulateList()
    End Sub
End Class
