' Builds and edits a monthly consumption forecast. Each forecast is a header row in q_mch, keyed
' by a main group and an item group, plus one q_mcl line per item holding forecast, lead time and
' order interval. Session("Id") decides the mode. When it is empty, the user picks groups,
' searches to load matching items from the item table, and saves. When it is set, the saved lines
' are shown and can be edited. Saving inserts the header and lines, or updates the lines, inside
' one serializable transaction. Delete only flags the header inactive.
Imports QCore
Imports Newtonsoft
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports CrystalDecisions.Web

Public Class MonthlyConsumptionForecastForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ShowPopupMessage accepts one of these values but does not use it when building the script.
    ''' </summary>
    Public Enum PopupMessageType
        [Error] = 0
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

    Private Sub MonthlyConsumptionForecastForm_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Runs at Init, before Page_Load, so a request without a logged-in user is redirected
        ' before any data is queried.
        InitiatePageDisplay("Currency Details")
    End Sub

    ''' <summary>
    ''' Returns an empty string for non-numeric text. Otherwise the session format string decides
    ''' the output; with a format such as "{0:N2}", "1234.5" becomes "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim iFormat As String = ""
        If IsNumeric(iValue) Then
            iFormat = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return iFormat
    End Function

    ''' <summary>
    ''' Formats with the per-session price pattern held in Q_FormatPrice.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim iFormat As String = ""
        If IsNumeric(iValue) Then
            iFormat = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return iFormat
    End Function

    ''' <summary>
    ''' Formats with the per-session percent pattern held in Q_FormatPercent.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim iFormat As String = ""
        If IsNumeric(iValue) Then
            iFormat = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return iFormat
    End Function


    ''' <summary>
    ''' Both lists are filled before LoadData because PopulateList assigns SelectedValue from the
    ''' saved header, which needs the items to exist. On postbacks, the lists and grid come back
    ''' from view state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateMainGroup()
            PopulateItemGroup()
            LoadData()

        End If
    End Sub

    Sub PopulateMainGroup()
        Dim ds As New DataTable
        Dim gen As New BasePage
        Dim sqlString As String = ""

        ' A main group with a null name is listed under its code.
        sqlString = " select code,IFNULL(name,code) name from q_maingroup;"

        ds = gen.GetSQLQuery(sqlString, Session("dbName"))
        cboMainGroup.Items.Clear()
        ' The "All" entry has an empty value. PopulateList treats that as no filter, and save
        ' stores it unchanged in the header.
        cboMainGroup.Items.Add(New ListItem("All", ""))
        For Each dr In ds.Rows
            cboMainGroup.Items.Add(New ListItem(dr("name"), dr("code")))
        Next
    End Sub

    Sub PopulateItemGroup()
        Dim ds As New DataTable
        Dim gen As New BasePage
        Dim sqlString As String = ""

        ' Only active item groups are offered.
        sqlString = "select code,IFNULL(shortName,code) shortName from itemgroup where isActive = 1;"

        ds = gen.GetSQLQuery(sqlString, Session("dbName"))
        cboItemGroup.Items.Clear()
        cboItemGroup.Items.Add(New ListItem("All", ""))
        For Each dr In ds.Rows
            cboItemGroup.Items.Add(New ListItem(dr("shortName"), dr("code")))
        Next
    End Sub
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Redirect("MonthlyConsumptionForecastListForm.aspx")
    End Sub

    ''' <summary>
    ''' Response.Redirect ends the response by default, so the master-page labels are filled only
    ''' when a user is in session.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If


        Dim lblName As New Label
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")

        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")

        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle

    End Sub


    ''' <summary>
    ''' New mode starts with Save and Edit List disabled. Search enables Save and locks the group
    ''' lists, and Edit List reverses that. This keeps the saved header groups matching the items in
    ''' the grid.
    ''' </summary>
    Sub LoadData()
        If Session("Id") = "" Then
            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnSave.Enabled = False
            btnCancel.Visible = True
            btnSearch.Visible = True
            btnSearch.Enabled = True
            btnEditList.Visible = True
            btnEditList.Enabled = False
            cboMainGroup.Enabled = True
            cboItemGroup.Enabled = True
        Else
            EnableFields(False)
            txtId.Text = Session("Id")
            ViewData()
        End If

    End Sub

    ''' <summary>
    ''' Group lists stay locked because a saved header's groups cannot change. The grid itself stays
    ''' disabled until Edit is clicked.
    ''' </summary>
    Sub ViewData()
        btnAddNew.Visible = True
        btnDelete.Visible = True
        btnEdit.Visible = True
        btnSave.Visible = False
        btnCancel.Visible = True
        btnSearch.Visible = False
        btnEditList.Visible = False
        cboMainGroup.Enabled = False
        cboItemGroup.Enabled = False
        PopulateList()
    End Sub

    ''' <summary>
    ''' New mode lists every matching item with forecast 0 and the item group's lead time and order
    ''' interval as defaults, with ml_id 0. Edit mode first restores the header's groups into the
    ''' lists, then loads its saved lines.
    ''' </summary>
    Sub PopulateList(Optional ByVal sortExpression As String = Nothing)

        Dim gen As New BasePage
        Dim ds As New DataTable
        Dim sqlString As String = ""

        If Session("Id") = "" Then
            ' The "where 1 = 1" lets each optional filter be appended with a leading And.
            sqlString = "select 0 ml_id,i.itmsgrpcod,i.U_MainGroup,ig.shortName,mg.`name`,   i.itmcode, i.itmnme, i.purchasingUoM, i.U_APN1, i.U_APN2,   0 forecast ,ifnull(ig.U_leadtime,0) leadtime ,ifnull(ig.U_orderinterval,0)  orderinterval                   From item i                                                 Left Join itemgroup ig on i.itmsgrpcod = ig.`code`          Left Join q_maingroup mg on i.U_MainGroup = mg.`code`       where 1 = 1   "

            If cboMainGroup.SelectedValue <> "" Then
                sqlString = sqlString & " And i.U_MainGroup = '" & SqlEscape(cboMainGroup.SelectedValue) & "' "
            End If

            If cboItemGroup.SelectedValue <> "" Then
                sqlString = sqlString & "   and i.itmsgrpcod = '" & SqlEscape(cboItemGroup.SelectedValue) & "' "
            End If
            sqlString += " order by i.itmcode "

        Else
            sqlString = " select id,IFNULL(maingroup,'') maingroup, IFNULL(itmgroup,'') itmgroup  from q_mch where id = ' " & SqlEscape(Session("Id")) & "'; "
            ds = gen.GetSQLQuery(sqlString, Session("dbName"))


            ' Setting SelectedValue to a code missing from the list raises an error. That includes
            ' an item group made inactive after the header was saved, since inactive groups are
            ' not loaded into cboItemGroup.
            For Each dr In ds.Rows
                cboMainGroup.SelectedValue = dr("maingroup")
                cboItemGroup.SelectedValue = dr("itmgroup")
            Next
            ' Headers flagged inactive return no lines, so a deleted forecast shows an empty grid.
            sqlString = "select ml.id ml_id,mg.`name`,ig.shortName,ml.itmcode,i.itmnme,ml.purchasingUoM, ml.U_APN1, ml.U_APN2, ml.forecast, ml.leadtime, ml.orderinterval    From q_mch mh                                                       Left Join q_maingroup mg on mh.maingroup = mg.`code`                Left Join itemgroup ig on mh.itmgroup = ig.`code`                   inner Join q_mcl ml on mh.id = ml.mch_id                            Left Join item i on ml.itmcode = i.itmcode                          where mh.inactive = 0 And mh.id = '" & SqlEscape(Session("Id")) & "' order by ml.id,ml.itmcode ; "

        End If
        ds = gen.GetSQLQuery(sqlString, Session("dbName"))
        ' The sort, for example "forecast DESC", is applied to the in-memory DataView. Because the
        ' data is re-read from the database first, values typed into the grid are replaced.
        If Not String.IsNullOrEmpty(sortExpression) Then
            ds.DefaultView.Sort = sortExpression
        End If

        gvList.DataSource = ds.DefaultView
        gvList.DataBind()
    End Sub

    Sub ClearFields()
        ' Index 0 is the "All" entry added by the populate routines.
        cboMainGroup.SelectedIndex = 0
        cboItemGroup.SelectedIndex = 0

    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        ' Disabling the GridView also disables its template text boxes, so the values are
        ' read-only in view mode.
        gvList.Enabled = mEnable
    End Sub

    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        ' Save then takes the update path because Session("Id") is already set.
        EnableFields(True)
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
        btnSearch.Enabled = False
        btnSave.Enabled = True
        btnEditList.Enabled = True
        cboMainGroup.Enabled = False
        cboItemGroup.Enabled = False
    End Sub

    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        btnSearch.Enabled = True
        btnSave.Enabled = False
        btnEditList.Enabled = False
        cboMainGroup.Enabled = True
        cboItemGroup.Enabled = True
    End Sub

    ''' <summary>
    ''' The connection and transaction are opened before validation, so every outcome must roll back
    ''' or commit and then close the connection. New records insert the header and then one line per
    ''' grid row. Existing records only update the three editable numbers on each line.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim strSQL As String = ""
        ' Here is the SQL Command insert which will be used by the Data Adapter.
        Dim gen As New BasePage
        Dim trans As MySqlTransaction
        Dim conn As New MySqlConnection            ' Create instance of MySqlConnection
        Dim insCmd As New MySqlCommand           ' Create instance of MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet


        ' Make connection to DB.
        conn = gen.GetConnection(Session("dbName"))
        conn.Open()

        ' Under Serializable, InnoDB reads of max(id) take shared locks. A concurrent new save
        ' therefore conflicts instead of silently reading the same maximum.
        trans = conn.BeginTransaction(IsolationLevel.Serializable)

        With insCmd
            .Connection = conn
            .Transaction = trans
        End With


        If ValidateFields() Then

            Try


                If Session("Id") = "" Then

                    Dim ds1 As New DataSet
                    Dim dt As New DataTable

                    ' With ids 1 to 7 present this returns 8; on an empty table, IFNULL(NULL,0)+1
                    ' gives 1.
                    strSQL = "Select IFNULL(max(id),0) + 1 MaxTrans from q_mch"
                    insCmd.CommandText = strSQL
                    insCmd.CommandTimeout = 6 * 60
                    da = New MySqlDataAdapter(insCmd)
                    da.Fill(ds1)

                    dt = ds1.Tables(0)

                    For Each drc In dt.Rows
                        ' The new id is kept in txtId so both the line inserts and Session("Id")
                        ' use it after commit.
                        txtId.Text = drc("MaxTrans")
                        Exit For
                    Next

                    ' The insert is positional: id, main group, item group, creation time, user,
                    ' inactive flag 0. The q_mch column order must match this.
                    strSQL = " insert into q_mch Select '" & SqlEscape(txtId.Text) & "' ,'" & SqlEscape(cboMainGroup.SelectedValue) & "', '" & SqlEscape(cboItemGroup.SelectedValue) & "' ,now(),' " & SqlEscape(Session("usercd")) & "',0"
                    insCmd.CommandText = strSQL
                    insCmd.CommandType = CommandType.Text
                    insCmd.ExecuteNonQuery()


                    ' GridView.Rows holds only the rows currently rendered. Cells 3, 5, 6 and 7
                    ' must line up with the grid's item code, unit, APN1 and APN2 columns.
                    For Each dr As GridViewRow In gvList.Rows
                        Dim itmcode As String = dr.Cells(3).Text.Trim

                        Dim purchasinguom As String = dr.Cells(5).Text.Trim
                        Dim apn1 As String = dr.Cells(6).Text.Trim
                        Dim apn2 As String = dr.Cells(7).Text.Trim
                        ' FindControl on a cell searches the row's naming container, so template
                        ' boxes in any column are found through Cells(0).
                        Dim forecast As String = TryCast(dr.Cells(0).FindControl("txtForecast"), TextBox).Text.Trim
                        Dim leadTime As String = TryCast(dr.Cells(0).FindControl("txtLeadTime"), TextBox).Text.Trim
                        Dim orderInterval As String = TryCast(dr.Cells(0).FindControl("txtOrderInterval"), TextBox).Text.Trim
                        strSQL = "Insert Into q_mcl (  mch_id       , " & _
                                             " itmcode       , " & _
                                             " forecast      , " & _
                                             " leadtime      , " & _
                                             " orderinterval , " & _
                                             " purchasinguom , " & _
                                             " U_APN1        , " & _
                                             " U_APN2   )  " & _
                                             " Values (  @mch_id, " & _
                                             " @itmcode, " & _
                                             " @forecast, " & _
                                             " @leadtime, " & _
                                             " @orderinterval, " & _
                                             " @purchasinguom, " & _
                                             " @apn1, " & _
                                             " @apn2 ) "



                        insCmd.CommandText = strSQL
                        insCmd.CommandType = CommandType.Text
                        ' The command is reused for every row, so earlier parameters are cleared
                        ' before the same names are added again.
                        insCmd.Parameters.Clear()
                        insCmd.Parameters.AddWithValue("@mch_id", Trim(txtId.Text))
                        insCmd.Parameters.AddWithValue("@itmcode", Trim(itmcode))
                        ' CDbl throws on blank or non-numeric text. The Catch then rolls back the
                        ' header and every line already inserted, so nothing is saved.
                        insCmd.Parameters.AddWithValue("@forecast", CDbl(Trim(forecast)))
                        insCmd.Parameters.AddWithValue("@leadtime", CDbl(Trim(leadTime)))
                        insCmd.Parameters.AddWithValue("@orderinterval", CDbl(Trim(orderInterval)))
                        insCmd.Parameters.AddWithValue("@purchasinguom", Trim(purchasinguom))
                        insCmd.Parameters.AddWithValue("@apn1", Trim(apn1))
                        insCmd.Parameters.AddWithValue("@apn2", Trim(apn2))
                        insCmd.ExecuteNonQuery()
                    Next
                    insCmd.Parameters.Clear()
                Else

                    ' Only forecast, lead time and order interval change; item, unit and APN
                    ' values stay as first saved.
                    For Each dr As GridViewRow In gvList.Rows

                        ' lblId carries the q_mcl id that the edit-mode query returns as ml_id.
                        Dim lineId As String = TryCast(dr.Cells(0).FindControl("lblId"), Label).Text.Trim
                        Dim forecast As String = TryCast(dr.Cells(0).FindControl("txtForecast"), TextBox).Text.Trim
                        Dim leadTime As String = TryCast(dr.Cells(0).FindControl("txtLeadTime"), TextBox).Text.Trim
                        Dim orderInterval As String = TryCast(dr.Cells(0).FindControl("txtOrderInterval"), TextBox).Text.Trim

                        strSQL = "update q_mcl set forecast = '" & CDbl(forecast) & "', " & _
                                        "leadtime =  '" & CDbl(leadTime) & "', " & _
                                        "orderinterval =  '" & CDbl(orderInterval) & "' where id = '" & CDbl(lineId) & "'"
                        insCmd.CommandText = strSQL
                        insCmd.CommandType = CommandType.Text
                        insCmd.ExecuteNonQuery()


                    Next

                End If

                ' Commit comes first; the session and page are updated only after the data is
                ' durable.
                trans.Commit()
                da.Dispose()
                insCmd.Dispose()
                conn.Close()


                ' In edit mode, txtId already holds the id that LoadData copied from the session.
                ' Setting it here moves a new record into view mode, and LoadData reloads it from
                ' the database.
                Session("Id") = txtId.Text
                LoadData()
                EnableFields(False)


            Catch ex As Exception
                ' Rollback discards the header and any lines inserted before the failure.
                trans.Rollback()
                da.Dispose()
                insCmd.Dispose()
                conn.Close()

                ' Single quotes are removed because the text is placed inside a JavaScript string
                ' literal.
                Dim sMessage As String = "Error:" + Replace(ex.Message, "'", "")
                ShowPopupMessage(sMessage, "Not Saved!", PopupMessageType.Message)

            End Try

        Else
            trans.Rollback()
            insCmd.Dispose()
            conn.Close()
        End If

    End Sub

    ''' <summary>
    ''' Checks only new records: at most one active header per main group and item group pair per
    ''' calendar day. For example, an active header for groups A and B added earlier today blocks a
    ''' second A/B save until the next day. "All" is stored as an empty value and is matched the
    ''' same way. The query runs on its own connection, outside the save transaction.
    ''' </summary>
    Function ValidateFields() As Boolean

        Dim ds As New DataTable
        Dim gen As New BasePage

        Dim sqlString As String = ""

        If Session("Id") = "" Then
            Dim maingroup As String = Me.cboMainGroup.SelectedValue
            Dim itmgroup As String = Me.cboItemGroup.SelectedValue

            sqlString = " select 1 from q_mch " & _
                 "  where DATE_FORMAT(dtAdded, '%m/%d/%Y') = DATE_FORMAT(now(), '%m/%d/%Y')  and maingroup = '" & SqlEscape(maingroup) & "' and itmgroup = '" & SqlEscape(itmgroup) & "' and inactive = 0"


            ds = gen.GetSQLQuery(sqlString, Session("dbName"))

            If ds.Rows.Count > 0 Then

                Dim sMessage As String = "Warning:" + Replace("Record for maingroup and itemgroup is already existing for the current day", "'", "")
                ShowPopupMessage(sMessage, "Not Saved!", PopupMessageType.Message)
                Return False
            End If
        End If
        Return True
    End Function

    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddNew.Click
        ' Clearing the id makes LoadData switch to new mode; the grid is then emptied until Search
        ' is clicked.
        Session("Id") = ""
        txtId.Text = ""
        LoadData()
        gvList.DataSource = Nothing
        gvList.DataBind()
    End Sub

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        ' Message and heading are inserted into single-quoted script literals, so callers must
        ' strip single quotes. The AlertMessage function must exist in the page's client script.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    Private Function SqlEscape(ByVal value As Object) As String
        ' MySqlHelper.EscapeString escapes quotes and backslashes so the value can be embedded in
        ' a single-quoted SQL literal.
        Return MySqlHelper.EscapeString(CStr(value) & "")
    End Function


    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ' This only starts the client-side confirmation; the record changes only in
        ' btnConfirmDelete_Click.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Confirm", "ShowDeleteMch()", True)
    End Sub

    Protected Sub btnConfirmDelete_Click(sender As Object, e As EventArgs) Handles btnConfirmDelete.Click

        Dim strSQL As String = ""
        Dim gen As New BasePage
        ' A soft delete: the header is flagged inactive and its lines stay. PopulateList and
        ' ValidateFields both skip inactive headers. The statement is built before Session("Id")
        ' is cleared, because it reads that id.
        strSQL = " update q_mch set inactive = 1 where id = '" & SqlEscape(Session("Id")) & "'; "
        Session("Id") = ""
        gen.RunSQL(strSQL, Session("dbName"))

        Response.Redirect("MonthlyConsumptionForecastListForm.aspx")

    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex

    End Sub
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        ' Sorting re-runs the full query through PopulateList rather than reordering the bound
        ' rows.
        PopulateList(e.SortExpression)
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Computes max(id) + 1 outside any transaction. btnSave_Click gets its new id with its own
    ''' query inside the save transaction instead.
    ''' </summary>
    Function GenerateNewId() As String
        Dim ds As New DataTable
        Dim sqlString As String = ""
        Dim newId As Long = 0
        Dim gen As New BasePage
        sqlString = "select max(IFNULL(id,0)) + 1 id from q_mch;"
        ds = gen.GetSQLQuery(sqlString, Session("dbName"))

        For Each dr In ds.Rows
            newId = CLng(dr("id"))
            Exit For
        Next

        Return newId.ToString

    End Function


End Class
