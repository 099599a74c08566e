Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class RoleForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, so the master page labels are set on postbacks as well.
    ''' </summary>
    Private Sub RoleForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Role Details")
    End Sub
    ''' <summary>
    ''' Loads the form only on the first request; later requests keep the fields and the grid
    ''' through view state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack = True Then
            LoadData()
        End If

    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("RoleListForm.aspx")
    End Sub
    ''' <summary>
    ''' Missing a user code redirects to login. Unlike the return page, this page does not change
    ''' the master page links.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblname As New Label
        lblname = CType(Page.Master.FindControl("lblName"), Label)
        lblname.Text = CStr(Session("usernm"))


        lblname = CType(Page.Master.FindControl("lblBranch"), Label)
        lblname.Text = CStr(Session("brnme"))

        lblname = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblname.Text = CStr(Session("departmentName"))

        lblname = CType(Page.Master.FindControl("lblModule"), Label)
        lblname.Text = mTitle

    End Sub
    Public Sub LoadData()

        ' An empty role code means a new role. The access grid stays hidden then, because access
        ' rows need an existing role ID to attach to.
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnAdd.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
            gvList.Visible = False
        Else
            ' An existing role opens read-only, with its code locked, its name loaded and its
            ' access grid filled; Edit unlocks it.
            EnableFields(False)
            txtCode.Text = Session("code")
            txtCode.Enabled = False
            ViewData()
            btnAdd.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
            gvList.Visible = True
            PopulateItems()
        End If



    End Sub
    ''' <summary>
    ''' Reads the role name for the ID in txtCode, and uses only the first row.
    ''' </summary>
    Public Sub ViewData()
        Dim oBase As New BasePage
        Dim rsData As New DataTable
        Dim mySQL As String = ""

        mySQL = "select roleID, " _
                & "       roleName " _
                & "From roles " _
                & "Where roleID='" & Trim(txtCode.Text) & "'"

        rsData = oBase.GetSQLQuery(mySQL, Session("dbName"))

        For Each leadRow In rsData.Rows

            txtName.Text = leadRow("roleName")

            Exit For
        Next
    End Sub

    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
    End Sub
    ''' <summary>
    ''' Only the name and the grid are switched here; callers lock txtCode separately.
    ''' </summary>
    Public Sub EnableFields(mEnable As Boolean)
        txtName.Enabled = mEnable
        gvList.Enabled = mEnable
    End Sub


    ''' <summary>
    ''' Edit unlocks the name and the grid but keeps the code locked, so a save updates the same
    ''' role ID.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAdd.Visible = False
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() Then

            Dim mySQL As String = ""
            Dim oBase As New BasePage

            Try

                ' A new role is inserted as active, stamped with the current time and user. No
                ' access rows are written for it, because its grid is not shown.
                If Session("code") = "" Then

                    mySQL = "Insert Into roles " _
                  & "( roleName," _
                  & "  isActive," _
                  & "  dtAdded," _
                  & "  addedByUser " _
                  & " ) " _
                  & "Values (" _
                  & "  '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "'," _
                  & "  '1'," _
                  & "  now()," _
                  & "  '" & Session("usercd") & "' " _
                  & " ) "

                    oBase.RunSQL(mySQL, Session("dbName"))

                Else

                    ' For an existing role, the name is updated first, and then one access row is
                    ' saved for each module shown in the grid.
                    mySQL = "Update roles set " _
                 & "   roleName = '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "', " _
                 & "   dtLastModified = now(), " _
                 & "   lastModifiedByUser = '" & Session("usercd") & "' " _
                 & "Where roleID= '" & Trim(Session("code")) & "'"

                    oBase.RunSQL(mySQL, Session("dbName"))


                    For Each row As GridViewRow In gvList.Rows
                        If row.RowType = DataControlRowType.DataRow Then
                            ' Reads the module ID from the first cell and the chosen access from
                            ' the ddlAccess dropdown in the third cell.
                            Dim modCode As String = row.Cells(0).Text
                            Dim modName As String = row.Cells(1).Text
                            Dim gvDDL As DropDownList = CType(row.Cells(2).FindControl("ddlAccess"), DropDownList)
                            Dim rd As New DataTable

                            mySQL = "Select  accessID " _
                                    & "From RoleAccess  " _
                                    & "Where moduleID = '" & modCode & "' " _
                                    & "    and roleID = '" & Session("code") & "'"

                            rd = oBase.GetSQLQuery(mySQL, Session("dbName"))

                            ' A module without a roleaccess row for this role gets a new active
                            ' row; one that has a row gets its access type updated.
                            If rd.Rows.Count = 0 Then

                                mySQL = "Insert Into roleaccess " _
                                        & "(   roleID, " _
                                        & "   moduleID, " _
                                        & "   accessType, " _
                                        & "   isActive, " _
                                        & "  dtAdded, " _
                                        & "  addedByuser) " _
                                        & "values (" _
                                        & "   '" & Session("code") & "', " _
                                        & "   '" & modCode & "', " _
                                        & "   '" & gvDDL.SelectedValue & "', " _
                                        & "   1," _
                                        & "   now()," _
                                        & "   '" & Session("usercd") & "'" _
                                        & ") "

                                oBase.RunSQL(mySQL, Session("dbName"))


                            Else

                                mySQL = "Update roleaccess Set" _
                                        & "   accessType = '" & gvDDL.SelectedValue & "', " _
                                        & "   dtlastModified = now(), " _
                                        & "  lastModifiedByUser = '" & Session("usercd") & "' " _
                                        & "Where moduleID = '" & modCode & "'  " _
                                        & "   and roleID = '" & Session("code") & "'"

                                oBase.RunSQL(mySQL, Session("dbName"))


                            End If

                        End If
                    Next

                End If

                ShowPopupMessage("Record Successfully Saved!", "Saved!")

                ' The new role's ID is not returned by the insert, so it is found again as the
                ' highest roleID this user added today. For example, roles 14 and 15 added today
                ' give 15.
                If Session("code") = "" Then
                    Dim rsData As New DataTable

                    mySQL = "Select roleID from roles " _
                           & "where datediff(dtAdded,now())=0 " _
                           & "and addedByUser='" & Session("usercd") & "' " _
                           & "Order by roleID desc limit 1"

                    rsData = oBase.GetSQLQuery(mySQL, Session("dbName"))

                    For Each leadRow In rsData.Rows

                        txtCode.Text = leadRow("roleID")

                        Exit For
                    Next

                End If
                ' Storing the code sends later saves to the update branch. The grid is then shown,
                ' so access can be set for the role that was just created.
                Session("code") = txtCode.Text
                EnableFields(False)
                gvList.Visible = True
                PopulateItems()
                txtCode.Enabled = False
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True
                btnAdd.Visible = True

            Catch ex As Exception
                ShowPopupMessage("Error:" & ex.Message, "Error Occured")
                Exit Sub
            End Try
        End If

    End Sub
    ''' <summary>
    ''' The name is required. A duplicate name is checked only for a new role, so renaming an
    ''' existing role skips this check.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name.", "No Name")
            txtName.Focus()
            Return False
        End If

        Dim rs As New DataTable
        Dim oBase As New BasePage
        Dim mySQL As String = ""

        If Session("code") = "" Then
            mySQL = "select roleID From Roles " _
                    & "Where roleName='" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "'"

            rs = oBase.GetSQLQuery(mySQL, Session("dbName"))
            If rs.Rows.Count > 0 Then
                ShowPopupMessage("Role Name already exists", "Name exists")
                Return False
            End If
        End If
        Return True
    End Function

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' Registers a client script that calls AlertMessage with the heading and the message, each
        ' wrapped in single quotes.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' Clearing the session code switches the form into new-role mode, so btnSave_Click and
        ' ValidateFields take their insert branches.
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        gvList.Visible = False
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True

    End Sub

    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim gvDDL As DropDownList = CType(e.Row.FindControl("ddlAccess"), DropDownList)
            ' The second insert at index 1 pushes ReadOnly to the end, which gives the order
            ' NoAccess, FullAccess, ReadOnly.
            gvDDL.Items.Insert(0, New ListItem("NoAccess"))
            gvDDL.Items.Insert(1, New ListItem("ReadOnly"))
            gvDDL.Items.Insert(1, New ListItem("FullAccess"))

            Dim currAccess As String = DirectCast(e.Row.FindControl("lblAccess"), Label).Text

            ' Selects the stored access type from the hidden lblAccess label; a module with no
            ' stored row arrives as NoAccess.
            gvDDL.SelectedValue = currAccess


        End If
    End Sub

    Public Sub PopulateItems()
        Dim rs As New DataTable
        Dim oBase As New BasePage
        Dim mySQL As String = ""

        ' Lists active menu entries that have a parent and a real URL, not 'javascript:;', sorted
        ' by parent and order number. Each row shows this role's access type for that module, or
        ' NoAccess when it has none.
        mySQL = "select m.menuID, " _
                & "       m.description, " _
                & "       Ifnull((Select accessType " _
                & "        From roleaccess  " _
                & "        Where moduleID = m.menuID " _
                & "            and roleID = '" & Session("code") & "' " _
                & "       ),'NoAccess') as accessType " _
                & "From menu m  " _
                & "where m.isActive ='1' and m.url <> 'javascript:;'  and m.ParentMenuID <> 0 " _
                & "Order by m.ParentMenuID, m.orderno "

        rs = oBase.GetSQLQuery(mySQL, Session("dbName"))

        gvList.DataSource = rs
        gvList.DataBind()
    End Sub

End Class
