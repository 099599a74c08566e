' Edits the descriptions and active flags of five fixed dimension records in a MySQL table from
' one page. Init checks the session and fills the master page's header labels, and the first load
' reads all five rows into paired checkbox and text box controls with the fields locked. Edit
' unlocks the fields, and Post checks that every description is non-blank, writes all five rows in
' one transaction, then reloads them. Cancel reloads from the database to discard edits.
' Connections and queries come from BasePage, and the database name, user code and header values
' come from session state.
Imports MySql.Data.MySqlClient
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.Web.Services.Protocols
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.MasterPage
Imports System.ComponentModel

Public Class DimensionForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs during Init, before Load, so the login redirect happens before any data is read. The
    ''' non-empty title selects the header link set that shows the main-menu link.
    ''' </summary>
    Private Sub DimensionForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Dimensions")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Only the first request loads from the database. On postbacks the controls keep the
        ' user's edits through view state, so reloading here would overwrite them before the
        ' button handlers run.
        If IsPostBack = False Then


            LoadData()


        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Discards unsaved edits by locking the fields and re-reading all five rows, then returns
        ' to view mode where only Edit is shown.
        EnableFields(False)
        ViewData()
        btnEdit.Visible = True
        btnPost.Visible = False
        btnCancel.Visible = False
        btnPrint.Visible = False
        btnAddNew.Visible = False

    End Sub

    Public Sub InitiatePageDisplay(mTitle As String)
        ' A missing user code sends the visitor to the login page. Redirect with one argument ends
        ' the response, so the label lookups below are not reached.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim myLabel As New Label()
        ' The header labels live on the master page, so each one is found there by ID. The New
        ' Label created above is replaced at once and never shown.
        myLabel = CType(Page.Master.FindControl("lblName"), Label)
        myLabel.Text = Session("usernm")

        myLabel = CType(Page.Master.FindControl("lblBranch"), Label)
        myLabel.Text = Session("brnme")

        myLabel = CType(Page.Master.FindControl("lblDepartment"), Label)
        myLabel.Text = Session("departmentName")

        myLabel = CType(Page.Master.FindControl("lblModule"), Label)
        myLabel.Text = mTitle

        Dim mLink As New LinkButton

        ' An empty title shows the change-password and logout links and hides the main-menu link.
        ' Any other title, such as the one passed from Init, flips all three.
        If mTitle = "" Then
            mLink = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            mLink.Visible = False
            mLink = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            mLink.Visible = True
            mLink = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            mLink.Visible = True
        Else
            mLink = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            mLink.Visible = True
            mLink = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            mLink.Visible = False
            mLink = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            mLink.Visible = False
        End If
    End Sub

    Sub LoadData()

        ' Puts the page in view mode: fields locked, data read, and only the Edit button visible.
        ' Print and Add New stay hidden in every state this page sets.
        EnableFields(False)
        ViewData()
        btnEdit.Visible = True
        btnPost.Visible = False
        btnCancel.Visible = False
        btnPrint.Visible = False
        btnAddNew.Visible = False
    End Sub
    Sub ViewData()
        Dim objBase As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""

        ' Reads every row of the dimension table with no filter. Rows are matched to controls by
        ' name below rather than by position, so the order the rows come back in does not matter.
        sSQL = "select " & _
        "   dimName, " & _
        "   dimActive, " & _
        "   dimDesc " & _
        "From Dimension p "

        dt = objBase.GetSQLQuery(sSQL, Session("dbName"))

        For Each row In dt.Rows
            ' Names are trimmed before comparison, so a stored "Dimension 2 " still fills the
            ' second pair. Names other than the five listed are ignored, and a dimension with no
            ' row leaves its controls as they were.
            Dim mCode As String = Trim(row("dimName"))
            If mCode = "Dimension 1" Then
                ' The column value is converted to Boolean by late binding, so a stored 1 checks
                ' the box and 0 clears it.
                chkActivated1.Checked = row("dimActive")
                txtDimensionName1.Text = row("dimDesc")
            ElseIf mCode = "Dimension 2" Then
                chkActivated2.Checked = row("dimActive")
                txtDimensionName2.Text = row("dimDesc")
            ElseIf mCode = "Dimension 3" Then
                chkActivated3.Checked = row("dimActive")
                txtDimensionName3.Text = row("dimDesc")
            ElseIf mCode = "Dimension 4" Then
                chkActivated4.Checked = row("dimActive")
                txtDimensionName4.Text = row("dimDesc")
            ElseIf mCode = "Dimension 5" Then
                chkActivated5.Checked = row("dimActive")
                txtDimensionName5.Text = row("dimDesc")
            End If

        Next

    End Sub


    Sub ClearFields()
        ' Resets all five checkbox and text box pairs to unchecked and empty.
        chkActivated1.Checked = False
        chkActivated2.Checked = False
        chkActivated3.Checked = False
        chkActivated4.Checked = False
        chkActivated5.Checked = False
        txtDimensionName1.Text = ""
        txtDimensionName2.Text = ""
        txtDimensionName3.Text = ""
        txtDimensionName4.Text = ""
        txtDimensionName5.Text = ""
    End Sub
    Sub EnableFields(mEnable As Boolean)

        ' The first checkbox stays locked whatever the argument, so Dimension 1's active flag
        ' cannot be changed here. Post still writes its current state back.
        chkActivated1.Enabled = False
        chkActivated2.Enabled = mEnable
        chkActivated3.Enabled = mEnable
        chkActivated4.Enabled = mEnable
        chkActivated5.Enabled = mEnable
        txtDimensionName1.Enabled = mEnable
        txtDimensionName2.Enabled = mEnable
        txtDimensionName3.Enabled = mEnable
        txtDimensionName4.Enabled = mEnable
        txtDimensionName5.Enabled = mEnable

    End Sub


    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click

        ' Enters edit mode: the fields unlock and Post and Cancel replace Edit.
        EnableFields(True)
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False

    End Sub

    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click

        Dim objBase As New BasePage
        Dim sSQL As String = ""

        ' On failure, validation shows its own popup, so nothing else happens and the page stays
        ' in edit mode.
        If ValidateFields() = True Then

            Dim MyCon As New MySqlConnection
            Dim MyCmd As New MySqlCommand
            Dim MyTrans As MySqlTransaction
            Dim MyDa As New MySqlDataAdapter
            Dim MyDs As New DataSet

            MyCon = objBase.GetConnection(Session("dbName"))

            MyCon.Open()
            ' One ReadCommitted transaction covers all five updates, so either all of them are
            ' saved or, on any exception, none are.
            MyTrans = MyCon.BeginTransaction(IsolationLevel.ReadCommitted)
            With MyCmd
                .Connection = MyCon
                .Transaction = MyTrans
            End With

            Try

                ' Each update targets one row by its fixed name. The same command object is
                ' reused, so Parameters.Clear must run before each new set, or AddWithValue would
                ' add a second parameter with the same name.
                sSQL = "Update dimension Set " & _
                    "   DimActive = @DimActive, " & _
                    "   DimDesc = @DimDesc, " & _
                    "   dtLastModified = now(), " & _
                    "   lastModifiedByUser = @LastModifiedByUser " & _
                    " Where dimName = '" & "Dimension 1" & "' "

                MyCmd.CommandText = sSQL

                MyCmd.CommandType = CommandType.Text

                MyCmd.Parameters.Clear()
                ' The flag is sent as the text "1" or "0", and descriptions are trimmed before
                ' saving. Appending an empty string to the session user code turns a missing value
                ' into an empty string instead of Nothing.
                MyCmd.Parameters.AddWithValue("@DimActive", IIf(chkActivated1.Checked = True, "1", "0"))
                MyCmd.Parameters.AddWithValue("@DimDesc", Trim(txtDimensionName1.Text))
                MyCmd.Parameters.AddWithValue("@LastModifiedByUser", Session("usercd") & "")

                ' An update that matches no row affects zero rows without raising an error. The
                ' count returned here is not read, so the save is still reported as successful.
                MyCmd.ExecuteNonQuery()

                sSQL = "Update dimension Set " & _
                    "   DimActive = @DimActive, " & _
                    "   DimDesc = @DimDesc, " & _
                    "   dtLastModified = now(), " & _
                    "   lastModifiedByUser = @LastModifiedByUser " & _
                    " Where dimName = '" & "Dimension 2" & "' "

                MyCmd.CommandText = sSQL

                MyCmd.CommandType = CommandType.Text

                MyCmd.Parameters.Clear()
                MyCmd.Parameters.AddWithValue("@DimActive", IIf(chkActivated2.Checked = True, "1", "0"))
                MyCmd.Parameters.AddWithValue("@DimDesc", Trim(txtDimensionName2.Text))
                MyCmd.Parameters.AddWithValue("@LastModifiedByUser", Session("usercd") & "")

                MyCmd.ExecuteNonQuery()

                sSQL = "Update dimension Set " & _
                    "   DimActive = @DimActive, " & _
                    "   DimDesc = @DimDesc, " & _
                    "   dtLastModified = now(), " & _
                    "   lastModifiedByUser = @LastModifiedByUser " & _
                    " Where dimName = '" & "Dimension 3" & "' "

                MyCmd.CommandText = sSQL

                MyCmd.CommandType = CommandType.Text

                MyCmd.Parameters.Clear()
                MyCmd.Parameters.AddWithValue("@DimActive", IIf(chkActivated3.Checked = True, "1", "0"))
                MyCmd.Parameters.AddWithValue("@DimDesc", Trim(txtDimensionName3.Text))
                MyCmd.Parameters.AddWithValue("@LastModifiedByUser", Session("usercd") & "")

                MyCmd.ExecuteNonQuery()

                sSQL = "Update dimension Set " & _
                    "   DimActive = @DimActive, " & _
                    "   DimDesc = @DimDesc, " & _
                    "   dtLastModified = now(), " & _
                    "   lastModifiedByUser = @LastModifiedByUser " & _
                    " Where dimName = '" & "Dimension 4" & "' "

                MyCmd.CommandText = sSQL

                MyCmd.CommandType = CommandType.Text

                MyCmd.Parameters.Clear()
                MyCmd.Parameters.AddWithValue("@DimActive", IIf(chkActivated4.Checked = True, "1", "0"))
                MyCmd.Parameters.AddWithValue("@DimDesc", Trim(txtDimensionName4.Text))
                MyCmd.Parameters.AddWithValue("@LastModifiedByUser", Session("usercd") & "")

                MyCmd.ExecuteNonQuery()

                sSQL = "Update dimension Set " & _
                    "   DimActive = @DimActive, " & _
                    "   DimDesc = @DimDesc, " & _
                    "   dtLastModified = now(), " & _
                    "   lastModifiedByUser = @LastModifiedByUser " & _
                    " Where dimName = '" & "Dimension 5" & "' "

                MyCmd.CommandText = sSQL

                MyCmd.CommandType = CommandType.Text

                MyCmd.Parameters.Clear()
                MyCmd.Parameters.AddWithValue("@DimActive", IIf(chkActivated5.Checked = True, "1", "0"))
                MyCmd.Parameters.AddWithValue("@DimDesc", Trim(txtDimensionName5.Text))
                MyCmd.Parameters.AddWithValue("@LastModifiedByUser", Session("usercd") & "")

                MyCmd.ExecuteNonQuery()


                ' Commit runs only after all five updates succeed. The page then returns to view
                ' mode and re-reads the rows, so the display shows what was stored.
                MyTrans.Commit()
                MyDa.Dispose()
                MyCmd.Dispose()
                MyCon.Close()


                EnableFields(False)
                ViewData()
                btnEdit.Visible = True
                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = False
                btnAddNew.Visible = False

                ShowPopupMessage("Record Successfully Saved!", "Saved!")

            Catch ex As Exception
                ' Any failure in the five updates or the commit rolls all of them back. Single
                ' quotes are stripped from the error text because ShowPopupMessage places it
                ' inside a single-quoted JavaScript string.
                MyTrans.Rollback()
                MyDa.Dispose()
                MyCmd.Dispose()
                MyCon.Close()
                ShowPopupMessage("Error in saving: " & Replace(ex.Message, "'", ""), "Transaction not saved!")
            End Try


        End If


    End Sub
    Function ValidateFields() As Boolean

        ' Checks the five descriptions in order and stops at the first blank one, so only one
        ' popup appears. A value of only spaces counts as blank after Trim. For example, if
        ' descriptions 2 and 4 are blank, only the message for Dimension 2 is shown.
        If Trim(txtDimensionName1.Text) = "" Then
            ShowPopupMessage("Please enter a description for Dimension 1.", "No Description")
            Return False
        End If
        If Trim(txtDimensionName2.Text) = "" Then
            ShowPopupMessage("Please enter a description for Dimension 2.", "No Description")
            Return False
        End If
        If Trim(txtDimensionName3.Text) = "" Then
            ShowPopupMessage("Please enter a description for Dimension 3.", "No Description")
            Return False
        End If
        If Trim(txtDimensionName4.Text) = "" Then
            ShowPopupMessage("Please enter a description for Dimension 4.", "No Description")
            Return False
        End If
        If Trim(txtDimensionName5.Text) = "" Then
            ShowPopupMessage("Please enter a description for Dimension 5.", "No Description")
            Return False
        End If

        Return True

    End Function
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click


        ' Leaves without saving. The relative path resolves against this page's URL, one folder
        ' up.
        Response.Redirect("../default.aspx")

    End Sub
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ' Registers a script that calls the client-side AlertMessage function with the message and
        ' heading wrapped in single quotes, so callers must keep single quotes out of both texts.
        ' The fixed key "Alert" means only the first popup registered in a request is emitted.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" + message + "', '" + messageHeading + "');", True)
    End Sub

End Class
