Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient

Imports CrystalDecisions
Imports CrystalDecisions.Web

Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports QCore.BaseLib



Partial Public Class PriceListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs a page that lists active price lists in a grid and lets the user add a new list by
    ''' name. On Init, it redirects users without a session user code to the login page and fills
    ''' the master page's header labels from session values. On every load, it rebinds the grid from
    ''' the database named in the session. The Add, Save and Cancel buttons switch the name box
    ''' between read-only and edit mode. Save rejects empty or duplicate names before inserting, and
    ''' messages appear through a modal popup.
    ''' </summary>
    Private Sub PriceListForm_Init(sender As Object, e As EventArgs) Handles Me.Init

        InitiatePageDisplay("Price List")

    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")


        Dim dbLabel As New Label

        dbLabel = CType(Page.Master.FindControl("lblName"), Label)
        dbLabel.Text = Session("usernm")

        dbLabel = CType(Page.Master.FindControl("lblBranch"), Label)
        dbLabel.Text = Session("brnme")

        dbLabel = CType(Page.Master.FindControl("lblDepartment"), Label)
        dbLabel.Text = Session("departmentName")

        dbLabel = CType(Page.Master.FindControl("lblModule"), Label)
        dbLabel.Text = mTitle

        Dim myLink As New LinkButton

        ' An empty title shows the change-password and logout links and hides the main-menu link,
        ' while any non-empty title does the reverse.
        If mTitle = "" Then
            myLink = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            myLink.Visible = False

            myLink = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            myLink.Visible = True

            myLink = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            myLink.Visible = True

        Else
            myLink = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            myLink.Visible = True

            myLink = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            myLink.Visible = False

            myLink = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            myLink.Visible = False
        End If


    End Sub
    ''' <summary>
    ''' This runs on every request, postbacks included, so the grid is refetched and rebound before
    ''' any button or paging handler fires.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        PopulateList()
    End Sub
    Sub PopulateList()
        Dim bp As New BasePage
        Dim dt As New DataTable

        Dim strQuery As String = ""

        ' Only rows with isActive = 1 are listed, and only their ID and listname columns are
        ' fetched.
        strQuery = "select ID,        listname From Pricelist Where isActive = 1 "

        dt = bp.GetSQLQuery(strQuery, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()


    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then

            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim currencyID As String = gvList.SelectedRow.Cells(1).Text

    End Sub
    ''' <summary>
    ''' Setting PageIndex alone leaves the grid on the old page, so it is rebound to show the new
    ''' one.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    ''' <summary>
    ''' These four visibility and enabled settings are the edit-mode state, and Cancel and Save
    ''' restore the opposite set.
    ''' </summary>
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click

        txtListName.Enabled = True
        btnAdd.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True

    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        txtListName.Text = ""

        txtListName.Enabled = False
        btnAdd.Visible = True
        btnSave.Visible = False
        btnCancel.Visible = False

    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strsql As String = ""


        ' A name made only of spaces counts as empty.
        If Trim(txtListName.Text) = "" Then
            ShowPopupMessage("Please enter price list name.", "No list name entered.")
            txtListName.Focus()
            Exit Sub
        End If

        ' Backslashes and single quotes are removed before trimming, so " O'Neil " is checked as
        ' "ONeil", the same value the insert stores. The check ignores isActive, so an inactive
        ' list with that name also blocks the save.
        strsql = "select * From PriceList Where listname='" & Trim(Replace(Replace(txtListName.Text, "\", ""), "'", "")) & "'"
        dt = bp.GetSQLQuery(strsql, Session("dbName"))

        If dt.Rows.Count > 0 Then
            ShowPopupMessage("Listname already exists", "Already exists")
            txtListName.Focus()
            Exit Sub
        End If

        ' isActive is set to 1 so the new row appears in the grid. now() sits inside the SQL text,
        ' so the database supplies the timestamp, and the creator is the session user code.
        strsql = "Insert into pricelist (   listname,    isActive,    dtAdded,    addedByuser ) " &
         "Values (   '" & Trim(Replace(Replace(txtListName.Text, "\", ""), "'", "")) & "',    '1',    now(),    '" & Session("usercd") & "' " & ")"

        bp.RunSQL(strsql, Session("dbName"))

        PopulateList()

        txtListName.Text = ""

        txtListName.Enabled = False
        btnAdd.Visible = True
        btnSave.Visible = False
        btnCancel.Visible = False

        ShowPopupMessage("Record successfully saved", "Saved!")

        Response.Redirect("PriceListForm.aspx")

    End Sub


    ''' <summary>
    ''' Only ValidatePopUp makes btnOk2 the extender's OK control. Every other type, including the
    ''' default Message, uses btnOk.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        If messageType = PopupMessageType.ValidatePopUp Then
            mpeMessagePopup.OkControlID = "btnOk2"
            btnOk.Visible = False
            btnOk2.Visible = True
        Else
            mpeMessagePopup.OkControlID = "btnOk"
            btnOk.Visible = True
            btnOk2.Visible = False
        End If
        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message


        mpeMessagePopup.Show()
    End Sub

    ''' <summary>
    ''' In this page only ValidatePopUp changes behaviour, and the other values are all handled the
    ''' same way.
    ''' </summary>
    Public Enum PopupMessageType As Integer
        [Error] = 0
        Message = 1
        Warning = 2
        Success = 3
        ValidatePopUp = 4
    End Enum


End Class
