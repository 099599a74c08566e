Imports QCore.QTransactionProcess
Imports QCore

Imports VBDBHelper
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json
Imports System.Data.SqlClient

''' <summary>
''' Web page that lists service itinerary headers with search, sort and paging. It passes the chosen
''' id, or an empty one for a new record, to ServiceIteneraryForm.aspx through Session("id").
''' </summary>
Public Class ServiceIteneraryListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Access level read by CheckUserAccess during Init, then checked again in Page_Load to hide
    ''' the Create New button for view-only users.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Formats with the pattern held in Session("Q_FormatQty"). Input that is not numeric gives an
    ''' empty string instead of a conversion error.
    ''' </summary>
    Function DisplayQty(iValue As String) As String
        Dim functionReturnValue As String = ""
        If IsNumeric(iValue) Then
            functionReturnValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return functionReturnValue
    End Function
    ''' <summary>
    ''' Works like DisplayQty but uses the Session("Q_FormatPrice") pattern; DisplayPercent below
    ''' does the same with Session("Q_FormatPercent").
    ''' </summary>
    Function DisplayPrice(iValue As Double) As String
        Dim functionReturnValue As String = ""
        If IsNumeric(iValue) Then
            functionReturnValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        Return functionReturnValue
    End Function

    Function DisplayPercent(iValue As Double) As String
        Dim functionReturnValue As String = ""
        If IsNumeric(iValue) Then
            functionReturnValue = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' The header labels and login check run before the access check, and the access check comes
    ''' before the button is built.
    ''' </summary>
    Private Sub ServiceIteneraryListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Transfer List")

        CheckUserAccess()
    End Sub

    ''' <summary>
    ''' A user with NoAccess is redirected before any button is made. Every other level gets the
    ''' Create New button.
    ''' </summary>
    Public Sub CheckUserAccess()
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.menu_ServiceIteneraryForm, Session("dbName"))

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")

            Exit Sub
        End If

        CreateButtons()

    End Sub
    ''' <summary>
    ''' The button is built in Init on every request, so it exists when postback events are raised
    ''' and its Click reaches btnNewBranch_Click.
    ''' </summary>
    Sub CreateButtons()
        Dim btnCreateNew As New Button
        btnCreateNew.ID = "btnNewBranch"
        btnCreateNew.Text = "Create New"

        btnCreateNew.Style("background") = "#1565c0"
        btnCreateNew.ForeColor = Drawing.Color.White
        btnCreateNew.Font.Bold = True
        AddHandler btnCreateNew.Click, AddressOf btnNewBranch_Click

        ActionPanel.Controls.Add(btnCreateNew)

    End Sub
    ''' <summary>
    ''' Without a user code in session the request goes to the login page. Otherwise the master page
    ''' labels show the user, branch, department and the given title.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label

        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included; the sort, page and search handlers run later and
    ''' bind again. Clearing Session("id") here does not undo OnSelectedIndexChanged, which runs
    ''' after Load and sets the id just before redirecting.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()

        Session("id") = ""
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.VIEW Then
            DisableButtons()
        End If
    End Sub

    Sub DisableButtons()
        Dim lBut As Button
        lBut = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(lBut) Then
            lBut.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Kept in ViewState so it survives postbacks; it reads as "ASC" until first set.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property


    ''' <summary>
    ''' Storing the column lets later rebinds from paging or search keep sorting by it.
    ''' </summary>
    Protected Sub OnSorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs)
        ViewState("SortExpression") = e.SortExpression
        PopulateList(e.SortExpression)
    End Sub

    Sub PopulateList(Optional sortExpression As String = Nothing)
        Dim clsBase As New BasePage
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Dim sAddCriteria As String = ""

        If Trim(txtSearch.Text) <> "" Then
            ' Each backslash becomes four backslashes and each single quote becomes two before the
            ' text goes into the LIKE patterns, so O'Br\ becomes O''Br\\\\.
            Dim sSearch As String = Replace(Replace(Trim(txtSearch.Text), "\", "\\\\"), "'", "''")
            sAddCriteria = "WHERE A.joborderNo LIKE '%" & sSearch & "%' OR B.teamName LIKE '%" & sSearch & "%' OR A.addedByUser LIKE '%" & sSearch & "%' OR A.driver LIKE '%" & sSearch & "%' "
        End If

        sQuery = "SELECT A.id," & _
                        "        B.teamName," & _
                        "        C.usernm AS driver," & _
                        "        A.dtAdded," & _
                        "        A.addedByUser " & _
                    "FROM serviceiteneraryh A " & _
                    "LEFT JOIN serviceteamh B ON A.teamID = B.teamID " & _
                    "LEFT JOIN users C ON A.driver = C.usercd " & _
                    sAddCriteria & _
                    "ORDER BY A.id DESC"

        dt = clsBase.GetSQLQuery(sQuery, Session("dbName"))

        ' A new sort flips the direction before applying it. With nothing stored the getter gives
        ' "ASC", so the first click on teamName applies "teamName DESC" and the next click applies
        ' "teamName ASC".
        If (sortExpression IsNot Nothing) Then
            Dim dataView As DataView = dt.AsDataView()
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dataView.Sort = sortExpression + " " + SortDirection
            gvList.DataSource = dataView
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dataView As DataView = dt.AsDataView()
            dataView.Sort = Convert.ToString(ViewState("SortExpression")) + " " + SortDirection
            gvList.DataSource = dataView
        Else
            gvList.DataSource = dt
        End If

        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Only data rows get the hover highlight; header and pager rows are left alone.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The first cell's text is taken as the record id, so this relies on the id being the
        ' grid's first column.
        Dim id As String = gvList.SelectedRow.Cells(0).Text

        Session("id") = id

        Response.Redirect("ServiceIteneraryForm.aspx")
    End Sub

    ''' <summary>
    ''' Empties Session("id") before opening the same form that a row selection opens with an id.
    ''' </summary>
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("id") = ""
        Response.Redirect("ServiceIteneraryForm.aspx")
    End Sub

    ''' <summary>
    ''' The page index is set before rebinding so that the new bind shows the requested page.
    ''' </summary>
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)

        gvList.PageIndex = e.NewPageIndex
        PopulateList()

    End Sub
    ''' <summary>
    ''' Rebinds with the current search text; a stored sort still applies.
    ''' </summary>
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        PopulateList()

    End Sub
End Class
