' Sets up the purchase request page from session values: it checks the login, fills the master
' page labels, and sets fields and buttons for a new request, a stored draft or any other stored
' request. LoadData chooses one of those modes from Session("transNo") and a draft lookup, then
' calls PopulateItems to fill the line grid. Binding that grid fills each data row's warehouse,
' tax and user-defined field controls from fresh queries against Session("dbName"), and the header
' row hides or relabels dimension columns. Sorting sends the grid's sort expression back to
' PopulateItems, and the sort direction is kept in view state.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Imports VB = Microsoft.VisualBasic
Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Without a "usercd" session value the user is sent to the login page, and Response.Redirect
    ''' ends the response there, so the label code never runs for them.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblMaster As New Label
        ' The master page must contain labels with these four IDs; FindControl returns Nothing for
        ' a missing ID and the following Text assignment would throw.
        lblMaster = Page.Master.FindControl("lblName")
        lblMaster.Text = Session("usernm")
        lblMaster = Page.Master.FindControl("lblBranch")
        lblMaster.Text = Session("brnme")
        lblMaster = Page.Master.FindControl("lblDepartment")
        lblMaster.Text = Session("departmentName")
        lblMaster = Page.Master.FindControl("lblModule")
        lblMaster.Text = mTitle
    End Sub

    Sub LoadData()
        ' An empty transNo means a brand new request; any other value names a stored request to
        ' display.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)

            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            ' DateAdd with a month interval keeps the day number but clamps it to the target
            ' month's length, so a request made on the 31st of a long month expires on the last
            ' day of a shorter next month.
            txtValidUntil.Text = Format(DateAdd(DateInterval.Month, 1, Now), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            lnkSearchUser.Style("display") = "inline"

            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = False
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = True

            txtUserCode.Text = Session("Usercd")
            txtUserName.Text = Session("Usernm")

        Else

            Dim gData As New BasePage
            Dim dt As New DataTable
            Dim mQuery As String = ""

            Dim sTransNo As String = Session("transNo")
            ' Backslashes are doubled and single quotes doubled so the number stays one string
            ' literal; for example A'B is sent as A''B and C:\x as C:\\x.
            mQuery = "Select id From purchaserequesth Where transNo = '" & sTransNo.Replace("\", "\\").Replace("'", "''") & "' And status = 'Draft' "

            dt = gData.GetSQLQuery(mQuery, Session("dbName"))
            ' A returned row means the request exists and is still Draft, so Post stays visible
            ' but printing and copying do not.
            If dt.Rows.Count > 0 Then

                EnableFields(False)

                txtTransNo.Text = Session("transNo")
                txtTransNo.Enabled = False

                txtTransDate.Enabled = False
                lnkSearchUser.Style("display") = "none"

                InitializeSession()
                ViewData()
                btnPost.Visible = True
                btnCancel.Visible = False
                btnPrint.Visible = False
                btnClose.Visible = False
                btnCopyFrom.Visible = False
                btnAddNew.Visible = False

                btnAddNew.Visible = True

                If lblStatus.Text = "Closed" Then
                    btnClose.Visible = False
                End If

                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                lnkSearchUser.Style("display") = "none"
                btnCopyFrom.Enabled = False
            Else
                ' This branch covers every stored request not found as Draft; it is read-only,
                ' with Print and Close offered instead of Post.
                EnableFields(False)

                txtTransNo.Text = Session("transNo")
                txtTransNo.Enabled = False

                txtTransDate.Enabled = False
                lnkSearchUser.Style("display") = "none"

                InitializeSession()
                ViewData()

                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = True
                btnClose.Visible = True
                btnAddNew.Visible = True


                ' A request already closed cannot be closed again, so its Close button is hidden.
                If lblStatus.Text = "Closed" Then
                    btnClose.Visible = False
                End If

                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                lnkSearchUser.Style("display") = "none"
                btnCopyFrom.Enabled = False
            End If

        End If

        ' The grid is filled in all three modes; Nothing means no sort expression is applied.
        PopulateItems(Nothing)

        ' For a new request, an "EnableEdit" value of "True" locks the grid and Apply; otherwise
        ' the grid is editable. Stored requests always get a locked grid.
        If Session("transNo") = "" Then
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
            Else
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                btnEditList.Enabled = False
            End If
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Runs once per grid row, so every data row repeats the warehouse, custom field and tax
    ''' queries.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim gData As New BasePage
        Dim sqlString As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim dlwh As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim dtwh As New DataTable
            ' The blank first entry lets a row without a warehouse show empty; inactive warehouses
            ' and names containing "variance" are left out, main warehouses come first, and each
            ' entry shows its code and name joined by a hyphen.
            sqlString = "(select '' as warehouseCode, '' as warehouseName) UNION " _
                        & "(select warehouseCode, concat(warehouseCode,'-',warehousename) as warehousename from warehouse " _
                        & "where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode) "
            dtwh = gData.GetSQLQuery(sqlString, Session("dbName"))
            dlwh.DataSource = dtwh
            dlwh.DataTextField = "warehouseName"
            dlwh.DataValueField = "warehouseCode"
            dlwh.DataBind()
            dtwh = Nothing

            ' Each returned row describes one user-defined line field, giving its validationType,
            ' aliasID, datatype, structuretype, tableID and FieldID.
            dtwh = CustomFields(g_TableNameLine)

            For Each drwh In dtwh.Rows
                ' "N" fields are edited in the row's txtU_<alias> text box and "V" fields in its
                ' cboU_<alias> list, each loaded from column U_<alias> of the bound row; any other
                ' validation type is left as it is.
                Select Case drwh("validationType")

                    Case "N"
                        Dim mTextBox As TextBox = CType(e.Row.FindControl("txtU_" & drwh("aliasID")), TextBox)
                        mTextBox.Text = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & drwh("aliasID")).ToString
                        mTextBox.CssClass = "gvTextEdit"
                        ' The datatype sets the browser input kind: for example datatype D with
                        ' structuretype T becomes type="time", and any other D becomes a date.
                        ' Datatypes other than A, T, N and D keep the default text mode.
                        Select Case drwh("datatype")
                            Case "A"
                                mTextBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                mTextBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                mTextBox.Attributes.Add("type", "number")
                            Case "D"
                                Select Case drwh("structuretype")
                                    Case "D"
                                        mTextBox.Attributes.Add("type", "date")
                                    Case "T"
                                        mTextBox.Attributes.Add("type", "time")
                                    Case Else
                                        mTextBox.Attributes.Add("type", "date")
                                End Select
                        End Select

                    Case "V"
                        Dim mDropDownList As DropDownList = CType(e.Row.FindControl("cboU_" & drwh("aliasID")), DropDownList)
                        PopulateDropDownUDF(mDropDownList, drwh("tableID"), drwh("FieldID"))
                        mDropDownList.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & drwh("aliasID")).ToString
                        mDropDownList.CssClass = "gvTextEdit"

                End Select

            Next

            Dim strwh = CType(e.Row.FindControl("lblWrhse"), Label).Text
            ' The stored warehouse code is normally one of the listed codes: an active warehouse whose
            ' name has no "variance", or blank. Any other stored code is added to the list so it
            ' can still be selected.
            If dlwh.Items.FindByValue(strwh) Is Nothing Then dlwh.Items.Add(New ListItem(strwh, strwh))
            ' After the add above, this lookup always finds an item, so the stored code is the one
            ' shown.
            dlwh.Items.FindByValue(strwh).Selected = True

            'tax
            Dim ddlTax As DropDownList = CType(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim dtTax As New DataTable
            ' The tax list holds a blank entry plus active codes of category 'I', ordered by code.
            sqlString = "(select '' as code) Union " _
                        & "(select code from taxgroup " _
                        & "where isactive=1 and category='I') Order by Code "
            dtTax = gData.GetSQLQuery(sqlString, Session("dbName"))
            ddlTax.DataSource = dtTax
            ddlTax.DataTextField = "code"
            ddlTax.DataValueField = "code"
            ddlTax.DataBind()

            Dim strTax = CType(e.Row.FindControl("lblTaxCode"), Label).Text
            ' As with warehouses, a stored tax code outside the list is appended so it stays
            ' selectable.
            If ddlTax.Items.FindByValue(strTax) Is Nothing Then ddlTax.Items.Add(New ListItem(strTax, strTax))
            ddlTax.Items.FindByValue(strTax).Selected = True

        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ' Header cells hold the column titles, which is where the dimension columns are
            ' recognised.
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub

    ''' <summary>
    ''' Reads dimension settings once and applies them to header cells whose text is exactly
    ''' "Dimension 1" to "Dimension 5"; other cells are untouched.
    ''' </summary>
    Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dt As New DataTable
        Dim gData As New BasePage
        Dim sqlString As String = ""

        Dim strDimactive1 As String = ""
        Dim strDimactive2 As String = ""
        Dim strDimactive3 As String = ""
        Dim strDimactive4 As String = ""
        Dim strDimactive5 As String = ""

        Dim strDimdesc1 As String = ""
        Dim strDimdesc2 As String = ""
        Dim strDimdesc3 As String = ""
        Dim strDimdesc4 As String = ""
        Dim strDimdesc5 As String = ""


        'Get The Dimension Description
        sqlString = "Select dimName, " _
                    & "      ifnull(dimActive,0) as dimActive, " _
                    & "      ifnull(DimDesc,'') as DimDesc " _
                    & "From dimension Order by dimcode "
        ' ifnull turns a missing flag into 0 and a missing description into an empty string.
        dt = gData.GetSQLQuery(sqlString, Session("dbName"))

        ' Rows with any other dimName are ignored; a dimension absent from the table keeps an
        ' empty flag, so its column is hidden below.
        For Each dr In dt.Rows
            Select Case dr("dimName")
                Case "Dimension 1"
                    strDimactive1 = dr("dimActive")
                    strDimdesc1 = dr("DimDesc")
                Case "Dimension 2"
                    strDimactive2 = dr("dimActive")
                    strDimdesc2 = dr("DimDesc")
                Case "Dimension 3"
                    strDimactive3 = dr("dimActive")
                    strDimdesc3 = dr("DimDesc")
                Case "Dimension 4"
                    strDimactive4 = dr("dimActive")
                    strDimdesc4 = dr("DimDesc")
                Case "Dimension 5"
                    strDimactive5 = dr("dimActive")
                    strDimdesc5 = dr("DimDesc")
            End Select
        Next

        Dim i = 0
        ' The counter i assumes header cell i belongs to grid column i; for example, if "Dimension
        ' 3" is the eighth cell and its flag is not "1", gv.Columns(7) is hidden.
        For Each col As DataControlFieldCell In gvRow.Cells
            Select Case col.Text
                Case "Dimension 1"
                    ' Only a flag equal to "1" keeps the column, and its header then shows the
                    ' description in place of the generic title.
                    If strDimactive1 = "1" Then
                        col.Text = strDimdesc1
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 2"
                    If strDimactive2 = "1" Then
                        col.Text = strDimdesc2
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 3"
                    If strDimactive3 = "1" Then
                        col.Text = strDimdesc3
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 4"
                    If strDimactive4 = "1" Then
                        col.Text = strDimdesc4
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 5"
                    If strDimactive5 = "1" Then
                        col.Text = strDimdesc5
                    Else
                        gv.Columns(i).Visible = False
                    End If
            End Select
            i = i + 1
        Next

    End Sub

    ''' <summary>
    ''' Defaults to "ASC" until a value is stored; view state keeps the value across postbacks of
    ''' this page.
    ''' </summary>
    Private Property SortDirection() As String
        Get
            Return IIf(ViewState("SortDirection") IsNot Nothing, Convert.ToString(ViewState("SortDirection")), "ASC")
        End Get
        Set(value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    ''' <summary>
    ''' The column's sort expression goes straight to PopulateItems, which rebuilds the grid in that
    ''' order.
    ''' </summary>
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        PopulateItems(e.SortExpression)
    End Sub


End Class
