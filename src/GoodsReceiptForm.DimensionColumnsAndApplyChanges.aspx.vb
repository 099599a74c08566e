' Adapts a goods-receipt line grid to the configured dimensions and writes edited lines back to
' the MySQL database named by Session("dbName"). ShowAndHideDimension reads the dimension table
' and, for the row it is given, relabels or hides each column whose cell text is one of "Dimension
' 1" to "Dimension 5". btnEditList_Click puts the grid into edit mode. btnApplyChanges_Click then
' checks each data row, builds user-defined field assignments from CustomFields, validates
' quantity, price and dimensions, and updates each line with a positive quantity. Finally it
' reloads the items and returns the grid to read-only.
Imports System.Data
Imports System.Web.UI
Imports Newtonsoft.Json
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Cells are matched by their text, so a cell already relabeled with its description no longer
    ''' matches on a second call. The column index is the cell's position in the row, which must
    ''' line up one-to-one with gv.Columns.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dtDim As New DataTable
        Dim dbTask As BasePage = New BasePage

        Dim varQueryString As String = ""
        Dim varDim1 As String = ""
        Dim varDim2 As String = ""
        Dim varDim3 As String = ""
        Dim varDim4 As String = ""
        Dim varDim5 As String = ""
        Dim varDim1Text As String = ""
        Dim varDim2Text As String = ""
        Dim varDim3Text As String = ""
        Dim varDim4Text As String = ""
        Dim varDim5Text As String = ""

        ' A null dimActive becomes 0, which hides the column, and a null description becomes an
        ' empty label rather than a DBNull.
        varQueryString = "Select dimName, " & _
                            "      ifnull(dimActive,0) as dimActive, " & _
                            "      ifnull(DimDesc,'') as DimDesc " & _
                            "From dimension " & _
                            "Order by dimcode "

        dtDim = dbTask.GetSQLQuery(varQueryString, Session("dbName"))

        ' Only the five exact names are used; any other dimName is ignored. A dimension with no
        ' row keeps "" as its flag, so its column is hidden below. If a name repeats, the row that
        ' comes last in dimcode order wins.
        For Each dr In dtDim.Rows
            If dr("dimName") = "Dimension 1" Then
                ' The active flag is stored as text and compared with "1" later, so every value
                ' other than one that converts to "1" hides the column.
                varDim1 = dr("dimActive")
                varDim1Text = dr("DimDesc")
            ElseIf dr("dimName") = "Dimension 2" Then
                varDim2 = dr("dimActive")
                varDim2Text = dr("DimDesc")
            ElseIf dr("dimName") = "Dimension 3" Then
                varDim3 = dr("dimActive")
                varDim3Text = dr("DimDesc")
            ElseIf dr("dimName") = "Dimension 4" Then
                varDim4 = dr("dimActive")
                varDim4Text = dr("DimDesc")
            ElseIf dr("dimName") = "Dimension 5" Then
                varDim5 = dr("dimActive")
                varDim5Text = dr("DimDesc")
            End If
        Next dr

        Dim intCell As Integer = 0
        ' intCell advances once per cell, whether or not the cell matched, so it stays equal to
        ' the column index of the current cell.
        For Each cell As DataControlFieldCell In gvRow.Cells

            Select Case cell.Text
                Case "Dimension 1"
                    If varDim1 = "1" Then
                        cell.Text = varDim1Text
                    Else
                        ' Hiding the grid column hides it for every row, not just the row passed
                        ' in.
                        gv.Columns(intCell).Visible = False
                    End If
                Case "Dimension 2"
                    If varDim2 = "1" Then
                        cell.Text = varDim2Text
                    Else
                        gv.Columns(intCell).Visible = False
                    End If
                Case "Dimension 3"
                    If varDim3 = "1" Then
                        cell.Text = varDim3Text
                    Else
                        gv.Columns(intCell).Visible = False
                    End If
                Case "Dimension 4"
                    If varDim4 = "1" Then
                        cell.Text = varDim4Text
                    Else
                        gv.Columns(intCell).Visible = False
                    End If
                Case "Dimension 5"
                    If varDim5 = "1" Then
                        cell.Text = varDim5Text
                    Else
                        gv.Columns(intCell).Visible = False
                    End If
            End Select
            intCell = intCell + 1
        Next

    End Sub

    ''' <summary>
    ''' Returning early on the first invalid row leaves earlier rows already updated and skips the
    ''' reload and the button reset at the end, so the grid stays editable for a correction.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim strSQL As String = ""
        Dim appTask As New BasePage
        For Each gvRow As GridViewRow In gvList.Rows
            'for every row in your gridvew
            If gvRow.RowType = DataControlRowType.DataRow Then
                ' The item code is read from the second cell and used only in error messages, with
                ' quotes stripped so they cannot break the popup text.
                Dim strItemCode As String = gvRow.Cells(1).Text
                ' Every editor and label is looked up in the first cell, so the template must
                ' place all of them there. A missing control gives Nothing, and reading its Text
                ' raises an exception.
                Dim txtItemQty As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtItemQty"), System.Web.UI.WebControls.TextBox)
                Dim lblItemQty As System.Web.UI.WebControls.Label = TryCast(gvRow.Cells(0).FindControl("lblItemQty"), System.Web.UI.WebControls.Label)
                Dim lblLineID As System.Web.UI.WebControls.Label = TryCast(gvRow.Cells(0).FindControl("lblLineID"), System.Web.UI.WebControls.Label)
                Dim strLineID As String = lblLineID.Text

                Dim txtUnitPrice As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtUnitPrice"), System.Web.UI.WebControls.TextBox)
                Dim txtGlAccount As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtGlAccount"), System.Web.UI.WebControls.TextBox)
                Dim txtOcrCode As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), System.Web.UI.WebControls.TextBox)
                Dim txtOcrCode2 As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), System.Web.UI.WebControls.TextBox)
                Dim txtOcrCode3 As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), System.Web.UI.WebControls.TextBox)
                Dim txtOcrCode4 As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), System.Web.UI.WebControls.TextBox)
                Dim txtOcrCode5 As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), System.Web.UI.WebControls.TextBox)
                ' The labels are compared with the matching textboxes in the change test below.
                Dim lblOcrCode As System.Web.UI.WebControls.Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode"), System.Web.UI.WebControls.Label)
                Dim lblOcrCode2 As System.Web.UI.WebControls.Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode2"), System.Web.UI.WebControls.Label)
                Dim lblOcrCode3 As System.Web.UI.WebControls.Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode3"), System.Web.UI.WebControls.Label)
                Dim lblOcrCode4 As System.Web.UI.WebControls.Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode4"), System.Web.UI.WebControls.Label)
                Dim lblOcrCode5 As System.Web.UI.WebControls.Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode5"), System.Web.UI.WebControls.Label)

                ' Collects fragments of the form "U_alias = 'value'," for the UPDATE. Each
                ' fragment ends with a comma because the text is spliced between the ocrCode3 and
                ' ocrCode4 assignments. Example: aliasID Color with text " red " gives "U_Color =
                ' 'red',".
                Dim vStrUDF As String = ""

                Dim dtFields As DataTable = New DataTable
                ' The field definitions are fetched again for every grid row.
                dtFields = CustomFields(g_TableNameLine)
                For Each rowField In dtFields.Rows
                    ' Type "A" values are trimmed and escaped as text, and type "N" values must
                    ' pass IsNumeric and go through CDbl. Validation type "N" reads a txtU_
                    ' textbox and "V" reads a cboU_ dropdown. Any other type is left out of the
                    ' update.
                    If rowField("dataType") = "A" Then
                        Select Case rowField("validationType")
                            Case "N"
                                Dim txtUDF As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtU_" & rowField("aliasID")), System.Web.UI.WebControls.TextBox)
                                ' Both branches append the same fragment, so the result is the
                                ' same whether or not vStrUDF is already empty.
                                If Trim(vStrUDF) = "" Then
                                    vStrUDF = "U_" & rowField("aliasID") & " = '" & MySqlHelper.EscapeString(Trim(txtUDF.Text)) & "',"
                                Else
                                    vStrUDF = vStrUDF + "U_" & rowField("aliasID") & " = '" & MySqlHelper.EscapeString(Trim(txtUDF.Text)) & "',"
                                End If
                            Case "V"
                                Dim cboUDF As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboU_" & rowField("aliasID")), DropDownList)
                                If Trim(vStrUDF) = "" Then
                                    vStrUDF = "U_" & rowField("aliasID") & " = '" & MySqlHelper.EscapeString(Trim(cboUDF.SelectedValue)) & "',"
                                Else
                                    vStrUDF = vStrUDF + "U_" & rowField("aliasID") & " = '" & MySqlHelper.EscapeString(Trim(cboUDF.SelectedValue)) & "',"
                                End If
                        End Select

                    ElseIf rowField("dataType") = "N" Then
                        Select Case rowField("validationType")
                            Case "N"
                                Dim txtUDF As System.Web.UI.WebControls.TextBox = TryCast(gvRow.Cells(0).FindControl("txtU_" & rowField("aliasID")), System.Web.UI.WebControls.TextBox)
                                If IsNumeric(txtUDF.Text) Then
                                    If Trim(vStrUDF) = "" Then
                                        vStrUDF = "U_" & rowField("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    Else
                                        vStrUDF = vStrUDF + "U_" & rowField("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    End If
                                Else
                                    ' An invalid numeric field only shows a message. The loop goes
                                    ' on, the field is left out of the SQL, and the row can still
                                    ' be saved.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowField("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"

                                Dim cboUDF As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboU_" & rowField("aliasID")), DropDownList)
                                If IsNumeric(cboUDF.SelectedValue) Then
                                    If Trim(vStrUDF) = "" Then
                                        ' The trailing space after the comma is harmless in the
                                        ' SQL.
                                        vStrUDF = "U_" & rowField("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    Else
                                        vStrUDF = vStrUDF + "U_" & rowField("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowField("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If

                Next rowField
                ' Quantity and price are checked only after the user-defined fields have been
                ' collected. Either failure stops the whole handler at this row.
                If Not IsNumeric(txtItemQty.Text) Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(strItemCode, "'", ""), "Invalid quantity")
                    Exit Sub
                End If

                If Not IsNumeric(txtUnitPrice.Text) Then
                    ShowPopupMessage("You have entered an invalid amount for unit price of item code " & Replace(strItemCode, "'", ""), "Invalid unit price")
                    Exit Sub
                End If

                Dim dtValidation As New DataTable
                Dim strError As String = ""

                ' The popup shows whatever text strError holds after ValidateDimension, which is
                ' given the whole grid as well as the row.
                If Not ValidateDimension(gvRow, gvList, strError) Then
                    ShowPopupMessage(strError, "No Entry")
                    Exit Sub
                End If

                ' Only lines with a positive quantity are written. A zero or negative quantity
                ' leaves that line unchanged in the database.
                If CDbl(txtItemQty.Text) > 0 Then
                    If txtItemQty.Text <> lblItemQty.Text Or _
                       txtOcrCode.Text <> lblOcrCode.Text Or _
                       txtOcrCode2.Text <> lblOcrCode2.Text Or _
                       txtOcrCode3.Text <> lblOcrCode3.Text Or _
                       txtOcrCode4.Text <> lblOcrCode4.Text Or _
                       txtOcrCode5.Text <> lblOcrCode5.Text Or _
                       IsNumeric(txtUnitPrice.Text) Or _
                       CDbl(txtItemQty.Text) > 0 Then

                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(strItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If

                        ' Numeric columns go through CDbl, so only validated numbers reach the
                        ' SQL. Text columns are trimmed and escaped. The line is found by its ID,
                        ' read from lblLineID.
                        strSQL = "Update gReceiptL set " & _
                                "   qty  = '" & CDbl(txtItemQty.Text) & "', " & _
                                "   unitPrice  = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                "   glaccount = '" & MySqlHelper.EscapeString(Trim(txtGlAccount.Text)) & "', " & _
                                "  ocrCode = '" & MySqlHelper.EscapeString(Trim(txtOcrCode.Text)) & "', " & _
                                "  ocrCode2 = '" & MySqlHelper.EscapeString(Trim(txtOcrCode2.Text)) & "', " & _
                                "  ocrCode3 = '" & MySqlHelper.EscapeString(Trim(txtOcrCode3.Text)) & "'," & vStrUDF & _
                                "   ocrCode4 = '" & MySqlHelper.EscapeString(Trim(txtOcrCode4.Text)) & "', " & _
                                "  ocrCode5 = '" & MySqlHelper.EscapeString(Trim(txtOcrCode5.Text)) & "' " & _
                                "Where gReceiptlID = '" & MySqlHelper.EscapeString(strLineID) & "'"

                        ' Each qualifying row is sent as its own statement as the loop reaches it.
                        appTask.RunSQL(strSQL, Session("dbName"))

                    End If
                End If
            End If
        Next
        ' Reloads the grid from the database and then reverses every setting btnEditList_Click
        ' made, so the two handlers toggle between edit and view mode.
        PopulateItems()


        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        btnAddItem.Visible = False
    End Sub

    ''' <summary>
    ''' Turns on grid editing and shows the add-item button. Apply Changes becomes available only in
    ''' this mode, and Edit List stays disabled until changes are applied.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        btnAddItem.Visible = True
    End Sub


End Class
