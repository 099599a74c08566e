' Manages the line-item grid gvList: it switches each line's inputs between editable and
' read-only, fills each line's warehouse list and user-defined field controls as rows bind, and
' looks up cost-center dimension codes through a popup. The Edit button calls
' EnableDisableGvList(True). Row binding reads values from the bound DataRowView. The dimension
' search binds gvDimensionList, and choosing a result writes the code back into one of the five
' OcrCode boxes of the line that started the search. User-defined line fields come from
' CustomFields(g_TableNameLine), and their controls are found by the names txtU_ or cboU_ followed
' by each field's aliasID. Queries are built as MySQL text with values passed through
' SqlLiteralText, then run by BasePage.GetSQLQuery against the database named in
' Session("dbName").
Imports Newtonsoft
Imports QCore
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Switches every gvList row between edit and read-only mode. The first pass sets Enabled on
    ''' each user-defined field control, using text boxes for N fields and dropdowns for V fields.
    ''' The second pass sets Enabled on the quantity, the five OcrCode boxes and the warehouse
    ''' dropdown, and swaps the CSS class between gvTextEdit and gvText. Every row must contain the
    ''' controls for every current field definition, because FindControl results are used without a
    ''' Nothing check.
    ''' </summary>
    Public Sub EnableDisableGvList(mEnable As Boolean)
        Dim UDFLine As New DataTable

        For Each gvRow In gvList.Rows
            ' UDFLine is fetched again for each row. After the loop it holds the definitions used
            ' by the styling passes below. With no rows it stays an empty table, and those passes
            ' have no rows to visit either.
            UDFLine = CustomFields(g_TableNameLine)
            For Each row In UDFLine.Rows
                Select Case row("validationType")
                    Case "N"
                        Dim gTxt As TextBox = gvRow.FindControl("txtU_" & row("aliasID"))
                        gTxt.Enabled = mEnable
                    Case "V"
                        Dim gCbo As DropDownList = gvRow.FindControl("cboU_" & row("aliasID"))
                        gCbo.Enabled = mEnable
                End Select
            Next
        Next
        If mEnable = True Then
            For Each gvRow In gvList.Rows
                Dim txtOrderQty As TextBox = TryCast(gvRow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim cboWh As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                txtOcrCode.Enabled = True
                txtOcrCode2.Enabled = True
                txtOcrCode3.Enabled = True
                txtOcrCode4.Enabled = True
                txtOcrCode5.Enabled = True
                cboWh.Enabled = True


                txtOrderQty.Enabled = True


                ' Normalizes the displayed quantity to at most six decimals, no trailing zeros and
                ' thousands separators, so 1234.5 becomes 1,234.5 and 2 stays 2. CDbl needs
                ' numeric text, so a blank quantity raises an exception here.
                txtOrderQty.Text = String.Format("{0:###,##0.######}", CDbl(txtOrderQty.Text))
                txtDiscount.Text = String.Format("{0:###,##0.######}", CDbl(txtDiscount.Text))


                txtOrderQty.CssClass = "gvTextEdit"
                txtOrderQty.CssClass = "gvTextEdit"
                txtDiscount.CssClass = "gvTextEdit"
                txtOcrCode.CssClass = "gvTextEdit"
                txtOcrCode2.CssClass = "gvTextEdit"
                txtOcrCode3.CssClass = "gvTextEdit"
                txtOcrCode4.CssClass = "gvTextEdit"
                txtOcrCode5.CssClass = "gvTextEdit"

                txtUoM.CssClass = "gvTextEdit"
                cboWh.CssClass = "gvTextEdit"

                For Each row In UDFLine.Rows
                    Select Case row("validationType")
                        Case "N"

                            Dim gTxt As TextBox = gvRow.FindControl("txtU_" & row("aliasID"))
                            gTxt.CssClass = "gvTextEdit"
                        Case "V"
                            Dim gCbo As DropDownList = gvRow.FindControl("cboU_" & row("aliasID"))
                            gCbo.CssClass = "gvTextEdit"
                    End Select
                Next
            Next

            ' Column 8 of the grid and the Add Item button are shown only in edit mode, and the
            ' else branch hides them again.
            gvList.Columns(8).Visible = True
            btnAddItem.Visible = True
        Else


            ' In read-only mode the first loop has already disabled the user-defined field
            ' controls, so this pass only disables the fixed line inputs and applies the gvText
            ' style.
            For Each gvRow In gvList.Rows
                Dim txtOrderQty As TextBox = TryCast(gvRow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim cboWh As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                txtOcrCode.Enabled = False
                txtOcrCode2.Enabled = False
                txtOcrCode3.Enabled = False
                txtOcrCode4.Enabled = False
                txtOcrCode5.Enabled = False
                cboWh.Enabled = False
                txtOrderQty.Enabled = False

                txtOrderQty.CssClass = "gvText"
                txtOrderQty.CssClass = "gvText"
                txtDiscount.CssClass = "gvText"
                txtOcrCode.CssClass = "gvText"
                txtOcrCode2.CssClass = "gvText"
                txtOcrCode3.CssClass = "gvText"
                txtOcrCode4.CssClass = "gvText"
                txtOcrCode5.CssClass = "gvText"

                txtUoM.CssClass = "gvText"
                cboWh.CssClass = "gvText"

                For Each row In UDFLine.Rows
                    Select Case row("validationType")
                        Case "N"

                            Dim gTxt As TextBox = gvRow.FindControl("txtU_" & row("aliasID"))
                            gTxt.CssClass = "gvText"
                        Case "V"
                            Dim gCbo As DropDownList = gvRow.FindControl("cboU_" & row("aliasID"))
                            gCbo.CssClass = "gvText"
                    End Select
                Next
            Next

            gvList.Columns(8).Visible = False
            btnAddItem.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Returns text to place inside a single-quoted MySQL literal. Nothing becomes an empty string,
    ''' and any other value goes through MySqlHelper.EscapeString, which escapes quote and backslash
    ''' characters.
    ''' </summary>
    Private Shared Function SqlLiteralText(value As String) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value)
    End Function

    ''' <summary>
    ''' Puts the line grid into edit mode, then disables the Edit button and enables Apply Changes,
    ''' so only one of the two can be used at a time.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        Session("EnableEdit") = "False"
        EnableDisableGvList(True)

        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True

    End Sub

    ''' <summary>
    ''' Runs the dimension lookup behind the popup. txtRow and txtDimCode identify the grid line and
    ''' the dimension number being edited. txtRow is copied into every result row as column iRow, so
    ''' the grid line can be found again after a result is chosen. Codes match by prefix and names
    ''' match by substring, results are limited to the requested dimension, and they are sorted by
    ''' name.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt1 = New DataTable
        Dim bp As New BasePage
        Dim mSqlStr As String = ""
        ' Backslashes are doubled before escaping because a backslash is the escape character in
        ' MySQL LIKE patterns. A search for a\b becomes a\\\\b in the SQL text, which is the
        ' literal value a\\b, so the pattern matches a literal a\b.
        mSqlStr = "select prcCode as prcCode, " & _
                  "       prcName, " & _
                  "       dimcode, " & _
                  "        '" & SqlLiteralText(txtRow.Text) & "' as iRow " & _
                  " From costcenter " & _
                  " where (prcCode like '" & SqlLiteralText(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " & _
                  "   or prcName like '%" & SqlLiteralText(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%')" & _
                  "    and dimcode='" & SqlLiteralText(txtDimCode.Text) & "'" & _
                  " Order by prcName "
        dt1 = bp.GetSQLQuery(mSqlStr, Session("dbName"))
        gvDimensionList.DataSource = dt1
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' Registers ShowSearchDimension() to run in the browser after this postback, so the popup
        ' opens again showing the bound results.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Writes the chosen dimension code back into the grid line the search started from. The target
    ''' row index is read from the lblGvRow label and the dimension number from lblGvDimcoded. The
    ''' code itself is the text of the first cell.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim bCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lblGvDimcoded As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblGvRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        Dim gvRow As GridViewRow = Me.gvList.Rows(lblGvRow.Text)

        Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' The label text is compared with the numbers 1 to 5: 1 selects txtOcrCode and any other N
        ' selects txtOcrCodeN. A dimension number outside that range leaves all five boxes
        ' unchanged.
        Select Case lblGvDimcoded.Text
            Case 1
                txtOcrCode.Text = bCode
            Case 2
                txtOcrCode2.Text = bCode
            Case 3
                txtOcrCode3.Text = bCode
            Case 4
                txtOcrCode4.Text = bCode
            Case 5
                txtOcrCode5.Text = bCode
        End Select

        ' Clears and hides the result grid and closes the popup in the browser, so the next search
        ' starts from an empty list.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub


    ''' <summary>
    ''' Prepares each line as it is bound. Data rows get their warehouse dropdown and user-defined
    ''' field controls filled, and the header row is passed to ShowAndHideDimension together with
    ''' gvList.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt1 = New DataTable
        Dim bp As New BasePage
        Dim mSqlStr As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim cboWarehouse As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim txtItemQty As TextBox = DirectCast(e.Row.FindControl("txtItemQty"), TextBox)

            ' A line with a negative quantity gets a disabled warehouse dropdown holding only an
            ' empty, selected item, and its user-defined field controls are not filled in this
            ' branch. The comparison converts the text to a number, so the quantity text must be
            ' numeric.
            If txtItemQty.Text < 0 Then
                cboWarehouse.Enabled = False
                cboWarehouse.Items.Add(New ListItem("", ""))
                cboWarehouse.Items.FindByValue("").Selected = True
            Else

                Dim dtW As New DataTable
                Dim whseStr As String = ""

                ' Warehouses are limited to those listed for the current user in active warehouse
                ' control records only when both session flags Q_FilterWHSE and U_FilterWHSE are
                ' Y. Otherwise every active warehouse qualifies.
                If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
                    whseStr &= "   and warehousecode in (" & _
                                        "SELECT l.whsecode" & _
                                        "                        FROM warehousecontroll l " & _
                                        "                        Left Join warehousecontrolh h on l.code=h.code " & _
                                        "                        Where h.isActive = 1 " & _
                                        "                         and h.username = '" & SqlLiteralText(CStr(Session("usernm"))) & "') "
                End If
                ' Warehouses whose name contains variance are always excluded. The rest are sorted
                ' with main warehouses first, then by code.
                mSqlStr = "select ucase(warehouseCode) as warehouseCode from warehouse where isactive=1 " & _
                          "   and (not warehousename like '%variance%' ) " & whseStr & "Order by isMain desc, warehouseCode "
                dtW = bp.GetSQLQuery(mSqlStr, Session("dbName"))

                cboWarehouse.DataSource = dtW
                cboWarehouse.DataTextField = "warehouseCode"
                cboWarehouse.DataValueField = "warehouseCode"
                cboWarehouse.DataBind()
                dtW = Nothing

                Dim UDFLine As DataTable
                UDFLine = CustomFields(g_TableNameLine)
                ' Fills each user-defined field control from the bound row's column named U_ plus
                ' the field's aliasID, so the data source needs one such column for every
                ' definition.
                For Each row In UDFLine.Rows

                    Select Case row("validationType")
                        Case "N"
                            Dim gTxt As TextBox = e.Row.FindControl("txtU_" & row("aliasID"))
                            gTxt.Text = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & row("aliasID")).ToString
                            With gTxt
                                .CssClass = "gvTextEdit"
                                ' The field's data type sets the kind of input: A is single-line,
                                ' T is multi-line, N is an HTML number input, and D is a date or
                                ' time input chosen by structuretype, with date as the default.
                                ' Any other data type keeps the text box's existing mode.
                                Select Case row("datatype")
                                    Case "A"
                                        .TextMode = TextBoxMode.SingleLine
                                    Case "T"
                                        .TextMode = TextBoxMode.MultiLine
                                    Case "N"
                                        .Attributes.Add("type", "number")
                                    Case "D"
                                        Select Case row("structuretype")
                                            Case "D"
                                                .Attributes.Add("type", "date")
                                            Case "T"
                                                .Attributes.Add("type", "time")
                                            Case Else
                                                .Attributes.Add("type", "date")
                                        End Select
                                End Select
                            End With
                        Case "V"
                            Dim gCbo As DropDownList = e.Row.FindControl("cboU_" & row("aliasID"))
                            ' The dropdown is filled from the field's tableID and FieldID before
                            ' the line's stored value is selected in it.
                            PopulateDropDownUDF(gCbo, row("tableID"), row("FieldID"))
                            gCbo.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & row("aliasID")).ToString
                            gCbo.CssClass = "gvTextEdit"
                    End Select
                Next
                ' The stored code is upper-cased to match the upper-cased list. A code that is not
                ' among the bound items is added to the list so the line keeps its warehouse.
                Dim sWrhse As String = UCase(CType(e.Row.FindControl("lblWrhse"), Label).Text)
                If cboWarehouse.Items.FindByValue(sWrhse) Is Nothing Then
                    cboWarehouse.Items.Add(New ListItem(sWrhse, sWrhse))
                End If
                cboWarehouse.SelectedValue = sWrhse
            End If
        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ShowAndHideDimension(e.Row, gvList)
        End If

    End Sub

End Class
