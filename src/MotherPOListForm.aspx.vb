' Lists active parent production records in a grid and sends the user to the detail form, either
' for a picked row or for a new blank entry. On Init the page fills the master page's header
' labels, looks up the user's production-module access and adds a Create New button. Load then
' hides that button for read-only users and binds the grid on the first request. Sorting and
' paging both rebuild the list through PopulateList, which queries the database again and keeps
' the sort column and direction in ViewState between postbacks. Row selection and the button pass
' the chosen entry to the detail form through Session and the query string.
Imports System.Data
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports QCore

Public Class MotherPOListForm
    Inherits System.Web.UI.Page

    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As QCore.QAccess.UserAccess = New QCore.QAccess.UserAccess()
    ''' <summary>
    ''' Formats a quantity with the pattern held in Session Q_FormatQty. Text that is not numeric
    ''' gives an empty string instead of an error.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim Text As String = ""
        If IsNumeric(iValue) Then
            Text = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return Text

    End Function
    ''' <summary>
    ''' Uses the same pattern lookup as DisplayQty, reading Session Q_FormatPrice here and
    ''' Q_FormatPercent in the function below.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim Text As String = ""
        If IsNumeric(iValue) Then
            Text = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return Text

    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim Text As String = ""
        If IsNumeric(iValue) Then
            Text = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return Text
    End Function
    ''' <summary>
    ''' Init runs before Load, so mModuleAccess is already set when Page_Load checks for read-only
    ''' access. The button is added here on every request, postbacks included, so that its Click
    ''' handler can fire.
    ''' </summary>
    Private Sub MotherPOListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Parent Production List")
        CheckUserAccess()
    End Sub
    Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.PRODUCTION, Session("dbName"))
        ' Comparing the enum to Nothing tests for its default value, which is handled as no access
        ' at all.
        If mModuleAccess = Nothing Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    Sub CreateButtons()

        'Create new button 
        Dim btn As New Button()
        btn.ID = "btnNewBranch"
        btn.Text = "Create New"
        btn.Style("background") = "#1565c0"
        btn.ForeColor = Drawing.Color.White
        btn.Font.Bold = True
        AddHandler btn.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btn)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Redirect ends the response, so a user without a session code never reaches the label
        ' lookups below.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' The header labels live on the master page, and each FindControl expects the master to
        ' define that ID.
        Dim lblCurrentUser As New Label
        lblCurrentUser = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblCurrentUser.Text = Session("usernm")

        Dim lblBranch As Label
        lblBranch = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblBranch.Text = Session("brnme")

        Dim lblDepartment As Label
        lblDepartment = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblDepartment.Text = Session("departmentName")

        Dim lblMod As Label
        lblMod = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblMod.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These two keys are cleared on every load, postbacks included.
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.READONLY Then
                DisableButtons()
            End If
            PopulateList()
        End If
    End Sub
    ''' <summary>
    ''' The button is hidden rather than disabled, so read-only users never see it.
    ''' </summary>
    Sub DisableButtons()

        Dim btn As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If

    End Sub
    ''' <summary>
    ''' Returns ASC when nothing has been stored yet.
    ''' </summary>
    Private Property SortDirection As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    ''' <summary>
    ''' Queries the database again on each call, so sorting and paging always work on current rows.
    ''' </summary>
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)

        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim newSql As String = ""

        ' Fetches at most the 1000 most recently added active rows. The dates come back as
        ' mm/dd/yyyy text, so a grid sort on them orders by that text.
        newSql = "select docEntry as docEntry," & _
        "        date_format(p.prodDate,'%m/%d/%Y') as productionDate," & _
        "        date_format(p.prodDueDate,'%m/%d/%Y') as productionDueDate," & _
        "        p.plant," & _
        "        p.shift," & _
        "        ifnull(p.`status`,'') as `status` " & _
        " From productionparent p Where isactive=1 Order by p.dtAdded desc Limit 1000 "

        dt = bp.GetSQLQuery(newSql, Session("dbName"))

        ' A new sort click flips the stored direction before sorting. With nothing stored, the
        ' getter gives ASC, so the first click sorts DESC and a second click sorts ASC.
        If Not String.IsNullOrEmpty(sortExpression) Then
            Me.SortDirection = IIf(Me.SortDirection = "ASC", "DESC", "ASC")
            Dim dv As DataView = dt.DefaultView
            dv.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dv As DataView = dt.DefaultView
            dv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & Me.SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dt
        End If
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            'mouseover
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If
    End Sub


    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' Cells 1 and 6 are the second and seventh grid columns, so these indexes must match the
        ' column order in the page markup.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Dim transStat As String = gvList.SelectedRow.Cells(6).Text
        Session("docEntry") = transNo
        Session("stat") = transStat
        Session("EditMode") = ""
        Response.Redirect("motherPoForm.aspx?id=" & transNo)
    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)

        ' Empties the keys that row selection fills and passes an empty id to the detail form.
        Session("docEntry") = ""
        Session("stat") = ""
        Session("EditMode") = ""
        Response.Redirect("motherPoForm.aspx?id=")

    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

End Class
