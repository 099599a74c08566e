Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web

Partial Public Class InventoryTransferForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills gvSerial with the serial or batch rows for one item line and pre-ticks what is already
    ''' allocated. If mTransNo is blank, rows come from OSRI stock in the source warehouse and can
    ''' be edited. Otherwise they come from the serialtrans rows already stored for that transaction
    ''' and line, and they are read-only. Afterwards each row's selected qty is totalled into
    ''' lblTotalSelected.
    ''' </summary>
    Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy, lineID)

        Dim dt As New DataTable
        Dim dm As New BasePage
        Dim sqlstr, strSearch As String

        sqlstr = ""
        strSearch = ""
        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        ' Backslashes are doubled before EscapeString because LIKE uses backslash as its escape
        ' character. For example, a\b becomes a\\b, then a\\\\b in the literal, which LIKE matches
        ' as the text a\b.
        If txtSearch.Text <> "" Then
            strSearch = "AND serialNo LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' "
        Else
            strSearch = ""
        End If

        If Trim(mTransNo) = "" Then

            ' Available qty is the stock remqty minus what other unsaved IT lines (different lid,
            ' transNo '') have reserved for the same serial. For example, remqty 10 with 3
            ' reserved elsewhere shows 7. The qty column is this line's own unsaved reservation,
            ' such as 2. Only status '0' rows with positive remqty are listed, earliest expiration
            ' first.
            sqlstr =
                    "select serialNo, " & _
                    "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                    "       (ifNull(remqty, 0) - ifnull((Select sum(qty) " & _
                    "               From serialtrans  " & _
                    "               where itemCode = O.itemCode " & _
                    "                  and serialNo = O.serialNo " & _
                    "                  and isActive = '1' " & _
                    "                  and fromModule = 'IT' " & _
                    "                  and transNo = '' " & _
                    "                  and lid <> '" & Replace(lineID, "'", "''") & "' " & _
                    "              ),0)) as remqty, " & _
                    "       ifNull((Select sum(qty) " & _
                    "               From serialtrans  " & _
                    "               where lid = '" & Replace(lineID, "'", "''") & "'" & _
                    "                  and itemCode = O.itemCode " & _
                    "                  and serialNo = O.serialNo " & _
                    "                  and isActive = '1' " & _
                    "                  and fromModule = 'IT' " & _
                    "                  and transNo = '' " & _
                    "              ), 0) as qty" & _
                    " From OSRI O" & _
                    " where itemcode = '" & Replace(mItemCode, "'", "''") & "' " & _
                    "   and `warehousecode` = '" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "' " & _
                    "   and `status` = '0' " & _
                    "   and  ifNull(remqty, 0) > 0 " & strSearch & _
                    "Order by expirationdate, dtAdded"

            ' Unsaved lines can still change their allocation, so the grid and its add button stay
            ' active.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True

        Else

            ' For a saved transaction, the grid shows the remqty and qty values that were stored
            ' on each serialtrans row when it was written, not live stock.
            sqlstr = "select serialNo, " & _
                    "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                    "       ifNull(remqty, 0) as remqty, " & _
                    "       ifNull(qty, 0) as qty " & _
                    "From serialtrans " & _
                    " where LID = '" & Replace(lineID, "'", "''") & "' " & _
                    "   and isActive = '1' " & _
                    "   and fromModule = 'IT' " & _
                    "   and transNo = '" & MySqlHelper.EscapeString(Trim(mTransNo)) & "' " & strSearch & _
                    "Order by serialNo, dtAdded"

            ' Saved allocations are display-only: the button that rewrites serialtrans is hidden
            ' and the grid is disabled.
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False

        End If

        dt = dm.GetSQLQuery(sqlstr, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        ' The bound qty appears in txtSelected in cell 4. Rows with a positive value are ticked
        ' and summed, so reopening the popup shows the current allocation and its total.
        Dim totQty As Double = 0
        For Each gvSRow As GridViewRow In gvSerial.Rows
            If gvSRow.RowType = DataControlRowType.DataRow Then

                Dim selQty As String = CType(gvSRow.Cells(4).FindControl("txtSelected"), TextBox).Text
                If CDbl(selQty) > 0 Then
                    Dim myCheckBox As CheckBox = CType(gvSRow.Cells(0).FindControl("chkRow"), CheckBox)
                    myCheckBox.Checked = True
                    totQty += CDbl(selQty)
                End If
                Dim exp As TextBox = CType(gvSRow.Cells(4).FindControl("txtSelected"), TextBox)

                ' Serial-managed items lock the qty box because the apply handler counts each
                ' ticked row of a disabled box as exactly 1. Batch items allow a typed qty. Any
                ' other value leaves the box as the template set it.
                Select Case UCase(mManageItemBy)
                    Case "SERIAL"
                        exp.Enabled = False
                    Case Else
                        Select Case UCase(mManageItemBy)
                            Case "BATCH"
                                exp.Enabled = True
                        End Select
                End Select


                'ListBox
                If Not ListBox1.Items.Count = 0 Then
                    For I = 0 To ListBox1.Items.Count - 1
                        Dim ListBoxValue As String = ListBox1.Items(I).ToString()
                        If ListBoxValue = gvSRow.Cells(1).Text Then
                            Dim myCheckBox As CheckBox = CType(gvSRow.Cells(0).FindControl("chkRow"), CheckBox)
                            myCheckBox.Checked = True
                        End If
                    Next
                End If

            End If
        Next

        ' Six decimals matches the rounding the apply handler uses when it compares totals.
        lblTotalSelected.Text = FormatNumber(totQty, 6)

    End Sub

    ''' <summary>
    ''' Validates the ticked rows of gvSerial against the required qty, then replaces this user's
    ''' unsaved reservations for the line with the new selection. Every check runs before anything
    ''' is deleted. A rejected selection leaves the previous reservations untouched and reopens the
    ''' popup with a message.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""
        txtSearch.Text = ""

        ' The two loops below read gvSerial as it stands after searchSerialv has run with an empty
        ' search text.
        Call searchSerialv()

        Dim totQty As Double = 0
        For Each gvSRow As GridViewRow In gvSerial.Rows
            If gvSRow.RowType = DataControlRowType.DataRow Then

                Dim myCheckBox As CheckBox = CType(gvSRow.Cells(0).FindControl("chkRow"), CheckBox)
                If myCheckBox.Checked Then
                    Dim mSerialNo As String = gvSRow.Cells(1).Text
                    Dim mRemQty As String = gvSRow.Cells(3).Text
                    Dim txtSelected As TextBox = CType(gvSRow.Cells(4).FindControl("txtSelected"), TextBox)
                    Dim mSelectedQty As String = ""
                    ' A disabled box marks a serial-managed item, so each ticked row contributes 1
                    ' whatever the box shows.
                    If txtSelected.Enabled = True Then
                        mSelectedQty = txtSelected.Text
                    Else
                        mSelectedQty = "1"
                    End If

                    ' The first invalid row stops the whole save. ShowSerialPop is registered so
                    ' the popup reappears on the client with lblSerialPopStat explaining which
                    ' serial failed.
                    If Not IsNumeric(mSelectedQty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerialNo
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ' The cap is the remaining qty in cell 3, which for unsaved lines already
                    ' excludes other lines' reservations. For example, remaining 7 and selected 8
                    ' is rejected.
                    If CDbl(mSelectedQty) > CDbl(mRemQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & mSerialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If
                    totQty += CDbl(mSelectedQty)
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(totQty, 6)
        ' Both sides are rounded to six places before comparing, so a float sum such as 0.1 + 0.2
        ' still equals a required 0.3.
        totQty = Math.Round(totQty, 6)

        If totQty = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' The total must equal txtItemQtyPop exactly. Over-selection and under-selection get
        ' separate messages, and a zero total is rejected before either.
        If totQty > Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        If totQty <> Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim dt As New DataTable
        Dim dm As New BasePage
        Dim sqlstr As String

        sqlstr = ""

        'Delete All serial txns first
        sqlstr = "Delete From serialtrans  " & _
                 "Where itemcode = '" & MySqlHelper.EscapeString(txtItemCodePop.Text) & "' " & _
                 "   and lid = '" & MySqlHelper.EscapeString(txtItemLineID.Text) & "' " & _
                 "   and addedByUser = '" & Session("usercd") & "' " & _
                 "   and isActive = '1' " & _
                 "   and fromModule = 'IT' " & _
                 "   and transNo = '' "

        dm.RunSQL(sqlstr, Session("dbName"))

        ' This second pass repeats the reading logic of the first. Every ticked row has already
        ' passed the numeric and range checks, so the CDbl calls here receive numeric text.
        For Each gvSRow As GridViewRow In gvSerial.Rows
            If gvSRow.RowType = DataControlRowType.DataRow Then

                Dim myCheckBox As CheckBox = CType(gvSRow.Cells(0).FindControl("chkRow"), CheckBox)
                If myCheckBox.Checked Then

                    Dim mSerialNo As String = gvSRow.Cells(1).Text
                    Dim mRemQty As String = gvSRow.Cells(3).Text
                    Dim txtSelected As TextBox = CType(gvSRow.Cells(4).FindControl("txtSelected"), TextBox)

                    Dim mSelectedQty As String = ""
                    If txtSelected.Enabled = True Then
                        mSelectedQty = txtSelected.Text
                    Else
                        mSelectedQty = "1"
                    End If

                    ' The expiration text was formatted as month/day/year by the query. A cell
                    ' that fails IsDate stores SQL null, and a valid date is rewritten as
                    ' yyyy-MM-dd for MySQL.
                    Dim mExpirationdate As Nullable(Of Date)
                    If IsDate(gvSRow.Cells(2).Text) Then
                        mExpirationdate = CDate(gvSRow.Cells(2).Text)
                    Else
                        mExpirationdate = Nothing
                    End If

                    ' The stored remQty is what remains after this selection. For example,
                    ' remaining 7 with 2 selected stores 5.
                    mRemQty = CDbl(mRemQty) - CDbl(mSelectedQty)

                    'ADD TO serialTrans
                    sqlstr = "Insert Into serialtrans ( " & _
                             "   fromModule, " & _
                             "   transNo, " & _
                             "   itemCode, " & _
                             "   serialNo, " & _
                             "   qty, " & _
                             "   lid, " & _
                             "   remQty, " & _
                             "   expirationdate, " & _
                             "   isActive, " & _
                             "   addedByUser, " & _
                             "   dtAdded " & _
                             " ) Values ( " & _
                             "    'IT', " & _
                             "   '" & Trim(Session("transNo")) & "', " & _
                             "   '" & MySqlHelper.EscapeString(Trim(txtItemCodePop.Text)) & "', " & _
                             "   '" & Replace(Trim(mSerialNo), "'", "''") & "', " & _
                             "   '" & CDbl(mSelectedQty) & "', " & _
                             "   '" & MySqlHelper.EscapeString(txtItemLineID.Text) & "', " & _
                             "   '" & CDbl(mRemQty) & "', " & _
                             "    " & IIf(Not IsNothing(mExpirationdate), "'" & Format(mExpirationdate, "yyyy-MM-dd") & "'", "null") & ", " & _
                             "   '1', " & _
                             "   '" & Trim(Session("usercd")) & "', " & _
                             "   now() " & _
                             ")"

                    dm.RunSQL(sqlstr, Session("dbName"))

                End If
            End If
        Next

        ' After writing, ListBox1 is emptied and SaveSession is called. The page then redirects to
        ' its own URL, so it reloads with a fresh GET and a browser refresh does not resubmit the
        ' click.
        ListBox1.Items.Clear()
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub


    Protected Sub EditRecord(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Data rows need no work here. The header row triggers relabelling or hiding of gvList's
    ''' dimension columns.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)

        Dim dt As New DataTable
        Dim dm As New BasePage
        Dim sqlstr As String

        sqlstr = ""

        If (e.Row.RowType = DataControlRowType.DataRow) Then

        ElseIf e.Row.RowType = DataControlRowType.Header Then

            Call ShowAndHideDimension(e.Row, gvList)

        End If

    End Sub

    ''' <summary>
    ''' Reads the dimension table into an active flag and description for each of the names
    ''' "Dimension 1" to "Dimension 5". It then walks the header cells by position: a matching
    ''' header is renamed to the description when its flag is "1", and the column at the same index
    ''' is hidden otherwise. A dimension with no row in the table keeps an empty flag, so its column
    ''' is hidden.
    ''' </summary>
    Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)

        Dim dt As New DataTable
        Dim dm As New BasePage
        Dim sqlstr As String = ""
        Dim mDim1Active As String = ""
        Dim mDim2Active As String = ""
        Dim mDim3Active As String = ""
        Dim mDim4Active As String = ""
        Dim mDim5Active As String = ""
        Dim mDim1Desc As String = ""
        Dim mDim2Desc As String = ""
        Dim mDim3Desc As String = ""
        Dim mDim4Desc As String = ""
        Dim mDim5Desc As String = ""

        sqlstr = "Select dimName, " & _
                 "      ifnull(dimActive,0) as dimActive, " & _
                 "      ifnull(DimDesc,'') as DimDesc " & _
                 "From dimension " & _
                 "Order by dimcode "

        dt = dm.GetSQLQuery(sqlstr, Session("dbName"))

        ' The query turns a null dimActive into 0, so such dimensions are hidden. If a name
        ' appears on more than one row, the last one in dimcode order wins.
        For Each dRow As Object In dt.Rows
            Select Case dRow("dimName")
                Case "Dimension 1"
                    mDim1Active = dRow("dimActive")
                    mDim1Desc = dRow("DimDesc")
                Case "Dimension 2"
                    mDim2Active = dRow("dimActive")
                    mDim2Desc = dRow("DimDesc")
                Case "Dimension 3"
                    mDim3Active = dRow("dimActive")
                    mDim3Desc = dRow("DimDesc")
                Case "Dimension 4"
                    mDim4Active = dRow("dimActive")
                    mDim4Desc = dRow("DimDesc")
                Case "Dimension 5"
                    mDim5Active = dRow("dimActive")
                    mDim5Desc = dRow("DimDesc")
            End Select
        Next

        ' iCol counts header cells from zero and assumes each cell's index equals its column's
        ' index in gv.Columns.
        Dim iCol As Integer = 0
        For Each gvCell As DataControlFieldCell In gvRow.Cells
            Select Case gvCell.Text
                Case "Dimension 1"
                    If mDim1Active = "1" Then
                        gvCell.Text = mDim1Desc
                    Else
                        gv.Columns(iCol).Visible = False
                    End If
                Case "Dimension 2"
                    If mDim2Active = "1" Then
                        gvCell.Text = mDim2Desc
                    Else
                        gv.Columns(iCol).Visible = False
                    End If
                Case "Dimension 3"
                    If mDim3Active = "1" Then
                        gvCell.Text = mDim3Desc
                    Else
                        gv.Columns(iCol).Visible = False
                    End If
                Case "Dimension 4"
                    If mDim4Active = "1" Then
                        gvCell.Text = mDim4Desc
                    Else
                        gv.Columns(iCol).Visible = False
                    End If
                Case "Dimension 5"
                    If mDim5Active = "1" Then
                        gvCell.Text = mDim5Desc
                    Else
                        gv.Columns(iCol).Visible = False
                    End If
            End Select
            iCol += 1
        Next

    End Sub


    ''' <summary>
    ''' Checks each row's typed qty: it must be numeric and not above the onhand qty in itemBranch
    ''' for the session branch and source warehouse. Each accepted positive qty is written to
    ''' InventoryTransferl by its troutln line id. Processing stops at the first failing row, but
    ''' rows earlier in the loop have already been written.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click

        Dim mSQL As String = ""

        Dim dm As New BasePage
        For Each myrow As GridViewRow In gvList.Rows
            If myrow.RowType = DataControlRowType.DataRow Then
                Dim lblItemCode As String = myrow.Cells(1).Text
                Dim txtItemQty As TextBox = CType(myrow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = CType(myrow.Cells(0).FindControl("lblItemQty"), Label)
                'lineId
                Dim lblLineID As Label = CType(myrow.Cells(0).FindControl("lblLineID"), Label)
                Dim mLineID As String = lblLineID.Text

                If IsNumeric(txtItemQty.Text) = False Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lblItemCode, "'", ""), "Invalid quantity")
                    Exit Sub
                End If
                'CHECK ONHAND QTY
                Dim dtOnHand As New DataTable
                Dim fOnHand As Double = 0
                mSQL = "SELECT ifnull(i.onhand,0) as onhand" & _
                       " FROM itemBranch i" & _
                       " Where i.itemcode = '" & Replace(lblItemCode, "'", "''") & "'" & _
                       "    and i.brcode='" & Session("brcode") & "' " & _
                       "   and i.warehouse='" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "' "

                dtOnHand = dm.GetSQLQuery(mSQL, Session("dbName"))
                ' Only the first onhand row is used. With no row, fOnHand stays 0, so any positive
                ' qty is rejected. For example, onhand 5 and qty 6 reports a remaining qty of 5.
                For Each dRow As Object In dtOnHand.Rows
                    fOnHand = dRow("onhand")
                    Exit For
                Next

                If CDbl(txtItemQty.Text) > fOnHand Then
                    ShowPopupMessage("The quantity that you entered for item code " & Replace(lblItemCode, "'", "") & " will result to a negative inventory. Remaining Qty is " & FormatQty(fOnHand), "Invalid quantity")
                    Exit Sub
                End If

                ' Zero or negative quantities pass the onhand check but are never written, so the
                ' stored qty stays as it was.
                If CDbl(txtItemQty.Text) > 0 Then
                    If Not txtItemQty.Text = lblItemQty.Text Or CDbl(txtItemQty.Text) > 0 Then

                        If IsNumeric(txtItemQty.Text) = False Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lblItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If

                        'UPDATE RECORD TO DB
                        mSQL = "Update InventoryTransferl set" & _
                               "    qty  = '" & CDbl(txtItemQty.Text) & "' " & _
                               "Where `troutln` = '" & MySqlHelper.EscapeString(mLineID) & "'"
                        dm.RunSQL(mSQL, Session("dbName"))
                        'DONE UPDATING RECORD TO DB
                    End If
                End If
            End If
        Next

        ' The items are reloaded from the database and the grid returns to view mode.
        ' btnEditList_Click reverses the qty, button and serial-entry states set here.
        Call PopulateItems()

        Call EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        btnAddItem.Visible = False

    End Sub

    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        Call EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        btnAddItem.Visible = True
    End Sub

    ''' <summary>
    ''' Toggles every row's qty box and the serial-entry controls together. Column 5 is shown only
    ''' in edit mode, and column 6 is hidden in both modes.
    ''' </summary>
    Sub EnableDisableGvList(mEnable As Boolean)

        For Each row In gvList.Rows
            Dim txtItemQty As TextBox = CType(row.Cells(0).FindControl("txtItemQty"), TextBox)
            txtItemQty.Enabled = mEnable

        Next

        gvList.Columns(5).Visible = mEnable
        gvList.Columns(6).Visible = False
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable

    End Sub

    ''' <summary>
    ''' Lists the cost centers of the dimension code in txtDimCode whose code starts with the search
    ''' text or whose name contains it. Backslashes are doubled for LIKE as in the serial search.
    ''' The txtRow value is echoed as an iRow column on every result, and the popup is reopened
    ''' through ShowSearchDimension.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim dm As New BasePage
        Dim sqlstr As String

        sqlstr = ""

        sqlstr = "select prcCode as prcCode, " & _
                 "       prcName, " & _
                 "       dimcode,  " & _
                 "       '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow " & _
                 " From costcenter " & _
                 " where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " & _
                 "   or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " & _
                 "   and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' " & _
                 "Order by prcName "

        dt = dm.GetSQLQuery(sqlstr, Session("dbName"))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()

        gvDimensionList.Visible = True

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

End Class
