' Sets up the goods issue page and its access rules. On Init it fills the master page header,
' sends users with no session login to the login page, reads their access level for the goods
' issue module into mModuleAccess, and either redirects to the access-denied page or adds a
' runtime Add New button. On first load it fills the warehouse and type lists, loads the data and
' locks the page for read-only users. Cancel deletes this user's unsaved lines and serial records,
' then returns to the list.
Imports System.Data.SqlClient
Imports QCore.QAccess
Imports Newtonsoft.Json
Imports Newtonsoft
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls


Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric text; otherwise converts to Double and applies the
    ''' session pattern Q_FormatQty, so "12.5" becomes whatever that pattern makes of 12.5.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mReturnValue As String = ""
        If IsNumeric(iValue) Then
            mReturnValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mReturnValue
    End Function

    ''' <summary>
    ''' Formats a price with the Q_FormatPrice pattern held in session.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mReturnValue As String = ""
        If IsNumeric(iValue) Then
            mReturnValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mReturnValue
    End Function

    ''' <summary>
    ''' Formats a percentage with the Q_FormatPercent pattern held in session.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mReturnValue As String = ""
        If IsNumeric(iValue) Then
            mReturnValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mReturnValue
    End Function

    ''' <summary>
    ''' Init runs before Load, so mModuleAccess is set before Page_Load reads it. Because this runs
    ''' on every request, including postbacks, the runtime Add New button is rebuilt in time for its
    ''' Click event to fire.
    ''' </summary>
    Private Sub GoodsIssueForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        'Check if user has acess to this module
        InitiatePageDisplay("Goods Issue Details")
        CheckUserAccess(UserAccess.QObjModules.GoodsIssue)
    End Sub

    Sub CheckUserAccess(ByVal mModule As UserAccess.QObjModules)
        ' mModuleAccess is a page field shared with Page_Load.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.None Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            'Add additional header options for add new, etc...
            CreateButtons()
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Set on every request, not just the first load.
        Session("transType") = "GI"
        If Not IsPostBack Then
            PopulateWarehouse()
            PopulateType()
            LoadData()
            ' The read-only lock runs only on first load, after LoadData has set the status label
            ' that DisableButtons checks.
            If mModuleAccess = UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If
        End If
        ' Runs on postbacks too, keeping the cursor in the serial number box once a warehouse is
        ' chosen.
        If cboFromWarehouse.SelectedValue <> "" And txtItemSerialNo.Enabled = True Then
            txtItemSerialNo.Focus()
        End If
    End Sub

    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False

        ' Print stays enabled only for these four statuses; any other label text, including empty,
        ' disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        ' Looked up by ID because CreateButtons adds it at runtime; TryCast yields Nothing if it
        ' is absent, so no error is raised.
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then btn.Visible = False

        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False

    End Sub

    Sub PopulateWarehouse()
        Dim mBase As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""
        Dim dtFilter As New DataTable
        Dim mFilter As String = ""
        ' The filter applies only when both session flags are "Y". It limits the list to
        ' warehouses in active control headers for this user name, with single quotes doubled so
        ' the name stays inside the SQL literal.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            mFilter = "   and warehousecode in (" & _
                "SELECT l.whsecode " & _
                "                       FROM warehousecontroll l " & _
                "                        Left Join warehousecontrolh h on l.code=h.code " & _
                "                        Where h.isActive = 1 " & _
                "                         and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If
        mSQL = "select warehouseCode,warehouseName" & _
            " from Warehouse where isactive=1 " & _
            mFilter & _
            "Order by warehouseCode "

        dt = mBase.GetSQLQuery(mSQL, Session("dbName"))
        cboFromWarehouse.Items.Clear()
        ' A blank first entry, selected below, means no warehouse is chosen at first, so the
        ' serial-box focus in Page_Load does not fire on first load.
        cboFromWarehouse.Items.Add(New ListItem("", ""))
        For Each dRow In dt.Rows
            cboFromWarehouse.Items.Add(New ListItem(dRow("warehouseName"), dRow("warehouseCode")))
        Next
        cboFromWarehouse.SelectedIndex = 0
    End Sub

    Sub PopulateType()
        Dim mBase As New BasePage
        Dim dt As New DataTable
        Dim mSQL As String = ""

        mSQL = "select typeCode,typename" & _
            " from GoodsIssueType where isActive = 1 " & _
            " Order by typename "

        dt = mBase.GetSQLQuery(mSQL, Session("dbName"))
        cboType.Items.Clear()
        ' Same blank leading entry as the warehouse list, so no type is preselected.
        cboType.Items.Add(New ListItem("", ""))
        For Each dRow In dt.Rows
            cboType.Items.Add(New ListItem(dRow("typename"), dRow("typeCode")))
        Next

    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RemoveUnsaveLines()
    End Sub

    Sub RemoveUnsaveLines()

        Dim mSQL As String = ""
        Dim mBase As New BasePage

        ' For a draft, this deletes lines tied to the session transNo for this branch and user;
        ' otherwise it deletes this user's lines whose transNo is empty.
        If lblStatus.Text = "Draft" Then
            mSQL = "Delete from gissuel Where transNo='" & Replace(Session("transNo"), "'", "''") & "' " & _
            "       and brCode = '" & Replace(Session("brcode"), "'", "''") & "'" & _
            "       and usercd = '" & Replace(Session("usercd"), "'", "''") & "'"
            mBase.RunSQL(mSQL, Session("dbName"))
        Else
            mSQL = "Delete from gissuel Where transNo=''" & _
            "        and brCode = '" & Replace(Session("brcode"), "'", "''") & "'" & _
            "       and usercd = '" & Replace(Session("usercd"), "'", "''") & "'"
            mBase.RunSQL(mSQL, Session("dbName"))
        End If

        ' Serial records follow the same draft rule but are matched by module "GI" and
        ' addedByUser, not by branch.
        If lblStatus.Text <> "Draft" Then
            mSQL = "Delete From serialtrans Where fromModule='GI'" & _
            "      and transno=''" & _
            "      and addedByUser = '" & Replace(Session("usercd"), "'", "''") & "' "
            mBase.RunSQL(mSQL, Session("dbName"))

        Else
            mSQL = "Delete From serialtrans Where fromModule='GI'" & _
           "      and transno='" & Replace(Session("transNo"), "'", "''") & "' " & _
           "      and addedByUser = '" & Replace(Session("usercd"), "'", "''") & "' "
            mBase.RunSQL(mSQL, Session("dbName"))
        End If

        ' Session values are cleared before leaving; Response.Redirect ends the request, so
        ' nothing runs after it.
        ClearSession()
        Response.Redirect("GoodsIssueListForm.aspx")

    End Sub

    Sub CreateButtons()
        Dim btnAddNew As New Button
        btnAddNew.ID = "btnAddNew"
        btnAddNew.Text = "Add New"
        AddHandler btnAddNew.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btnAddNew)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the request, so the header labels below are never filled for a
        ' user with no session login.
        If (Session("usercd") = Nothing) Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lbl As New Label
        lbl = DirectCast(Me.Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = DirectCast(Me.Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = DirectCast(Me.Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = DirectCast(Me.Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

End Class
