Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports QCore.QAccess

Public Class GoodsReceiptPurchaseOrderListForm
    Inherits System.Web.UI.Page

    '   ACCESS MODULE
    Private mModuleAccess As UserAccess.AccessType
    Private QUserAccess As New QCore.QAccess.UserAccess

    Public Function DisplayQty(ByVal iValue As String) As String
        Dim StrValue As String = ""
        If (VB.IsNumeric(iValue)) Then
            StrValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return StrValue
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim StrValue As String = ""
        If (VB.IsNumeric(iValue)) Then
            StrValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return StrValue
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim StrValue As String = ""
        If (VB.IsNumeric(iValue)) Then
            StrValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return StrValue
    End Function
    '   INITIALIZE
    '   LAST UPDATE : APR 09, 2013
    Private Sub GoodsReceiptPurchaseOrderListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Goods Receipt Purchase Order List")
        CheckUserAccess()
    End Sub

    '   USER ACCESS/ AUTHORITY
    Sub CheckUserAccess()
        '   Do not edit
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.GoodsReceiptPurchaseOrder, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else

            '   ADDITIONAL PRIVILEGES
            CreateButtons()
        End If
    End Sub


    '   CREATE UI BUTTONS
    Sub CreateButtons()
        Dim btn As Button = New Button
        btn.ID = "btnNewBranch"
        btn.Text = "Create New"
        btn.Style("background") = "#1565c0"
        btn.ForeColor = Drawing.Color.White
        btn.Font.Bold = True
        AddHandler btn.Click, AddressOf btnNewBranch_Click
        ActionPanel.Controls.Add(btn)
    End Sub

    '   INITIALIZE FORM
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim label As New Label
        label = Page.Master.FindControl("lblName")
        label.Text = Session("usernm")

        label = Page.Master.FindControl("lblBranch")
        label.Text = Session("brnme")

        label = Page.Master.FindControl("lblDepartment")
        label.Text = Session("departmentName")

        label = Page.Master.FindControl("lblModule")
        label.Text = mTitle
    End Sub

    '   INITIAL POPULATION OF LISTS/DROPDOWNLIST
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Session("grpotransNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then
            If mModuleAccess = UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If

            PopulateList()
        End If
    End Sub

    Sub DisableButtons()
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnNewBranch"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
    End Sub

    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ViewState("SortExpression") = e.SortExpression
        Call PopulateList(e.SortExpression)
    End Sub

    '   POPULATE LIST
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)
        Dim obj As New BasePage
        Dim dt As New DataTable
        Dim str As String = ""
        Dim strsrch As String = ""

        gvList.PageIndex = Session("pagesession")

        If Not Session("Searchcode") = "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        Dim srchText As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")
        If Not Trim(txtSearch.Text) = "" Then
            strsrch = "    (p.transNo like '%" & srchText & "%' " & _
                      "      or       p.draftNo like '%" & srchText & "%' " & _
                      "      or       v.code like '%" & srchText & "%' " & _
                      "      or       v.vendorname like '%" & srchText & "%' " & _
                      "      or       p.vendorrefno like '%" & srchText & "%' " & _
                      "      or       p.remarks LIKE '%" & srchText & "%'" & _
                      "      ) "
        End If

        str = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo, " & _
                "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
                "       ifnull(p.doctype,'') as doctype, " & _
                "       ifnull(v.vendorName,'') as supplier, " & _
                "       format(ifnull(sum(l.qty),0), 2) as qty, " & _
                "       ifnull(p.`status`,'') as `status`, " & _
                "       ifNUll((Case p.approvalStat " & _
                "               when 1 then 'Pending' " & _
                "               when 2 then 'Approved' " & _
                "               when 3 then 'Rejected' when 4 then 'For Edit' " & _
                "               Else '' " & _
                "               End),'') as approvalStat " & _
                "From grpoh p " & _
                           "Left Join grpol l on p.transNo = l.transNo " & _
                           "Left Join vendor V on p.vendorcode = V.code " & _
                "Where p.brcode='" & Session("brcode") & "'" & _
                "   and ( " & _
                "           (p.`status` = 'Open') " & _
                "               or " & _
                "           (p.`status`= 'Draft' and (ifnull(p.approvalStat,0) = 0 or ifnull(p.approvalStat,0) = 4) and p.addedByUser='" & Session("usercd") & "')      " & _
                "               or " & _
                "           (p.`status`= 'Draft' and ifnull(p.approvalStat,0) > 0 and ifnull(p.approvalStat,0) <> 4)      " & _
                IIf(Trim(txtSearch.Text) = "", "", " or ((p.`status`= 'Closed' or p.`status`= 'Draft') and " & strsrch & ") ") & _
                "       ) " & IIf(Trim(txtSearch.Text) = "", "", " and " & strsrch & " ") & _
                "Group by p.transNo " & _
                "Order by p.dtAdded desc "

        dt = obj.GetSQLQuery(str, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            SortDirection = IIf(SortDirection = "ASC", "DESC", "ASC")
            dv.Sort = sortExpression & " " & SortDirection
            gvList.DataSource = dv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            dv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dt
        End If

        gvList.DataBind()
    End Sub



    '   DATA ROW
    '   LAST UPDATE: APR 09, 2013
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    '   ROW SELECTION
    '   LAST UPDATE: APR 09, 2013
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim index As String = gvList.SelectedRow.Cells(1).Text
        Dim r As String = gvList.SelectedRow.Cells(6).Text
        Session("Searchcode") = txtSearch.Text
        Session("grpotransNo") = index
        Session("stat") = r
        Session("EditMode") = ""
        Response.Redirect("GoodsReceiptPurchaseOrderForm.aspx")

    End Sub

    '   NEW RECORD BUTTON
    '   LAST UPDATE: APR 09, 2013
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs)
        Session("grpotransNo") = ""
        Session("stat") = ""
        Session("EditMode") = ""

        Response.Redirect("GoodsReceiptPurchaseOrderForm.aspx")
    End Sub



    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Session("pagesession") = e.NewPageIndex
        PopulateList()

    End Sub

    '   SEARCH BUTTON
    '   LAST UPDATE: Apr 09, 2013
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Session("pagesession") = 0
        PopulateList()
    End Sub

End Class
