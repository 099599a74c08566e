' Drives the editable item grid of a goods issue page: it relabels or hides the five dimension
' columns using the dimension table, and writes edited line values back to gIssueL.
' btnEditList_Click unlocks the grid and shows the add-item button. btnApplyChanges_Click checks
' each data row's quantity, unit price, dimensions and stock on hand, builds an update that
' includes user-defined fields, then reloads the items and locks the grid again. After either
' handler runs, one of the edit and apply buttons is enabled and the other disabled. Both handlers
' use the session keys dbName and brcode and page members such as gvList, PopulateItems and
' EnableDisableGvList.
Imports System
Imports System.Data
Imports System.Net.Mime.MediaTypeNames
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Linq
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports MySql.Data.MySqlClient

Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Expects gvRow to hold cells whose text is a placeholder such as "Dimension 1". Active
    ''' dimensions get their configured description as the cell text. Inactive ones get the whole
    ''' column hidden in gv.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dtDimension As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        ' The flags stay "" when the dimension table has no row for that dimension, so the
        ' matching column is hidden further down.
        Dim IsActive1 As String = ""
        Dim IsActive2 As String = ""
        Dim IsActive3 As String = ""
        Dim IsActive4 As String = ""
        Dim IsActive5 As String = ""
        Dim DimName1 As String = ""
        Dim DimName2 As String = ""
        Dim DimName3 As String = ""
        Dim DimName4 As String = ""
        Dim DimName5 As String = ""

        ' ifnull makes a null dimActive read as 0 and a null DimDesc as an empty string, so every
        ' row yields usable values.
        strSQL = "Select dimName, " &
                 "      ifnull(dimActive,0) as dimActive, " &
                 "      ifnull(DimDesc,'') as DimDesc " &
                 "From dimension Order by dimcode "
        dtDimension = bp.GetSQLQuery(strSQL, Session("dbName"))
        ' Rows whose dimName matches none of the five names are skipped. If two rows share a name,
        ' the later one in dimcode order wins.
        For Each dr As Object In dtDimension.Rows

            If dr("dimName") = "Dimension 1" Then

                IsActive1 = dr("dimActive")
                DimName1 = dr("DimDesc")

            ElseIf dr("dimName") = "Dimension 2" Then

                IsActive2 = dr("dimActive")
                DimName2 = dr("DimDesc")

            ElseIf dr("dimName") = "Dimension 3" Then

                IsActive3 = dr("dimActive")
                DimName3 = dr("DimDesc")

            ElseIf dr("dimName") = "Dimension 4" Then

                IsActive4 = dr("dimActive")
                DimName4 = dr("DimDesc")

            ElseIf dr("dimName") = "Dimension 5" Then

                IsActive5 = dr("dimActive")
                DimName5 = dr("DimDesc")

            End If

        Next
        ' ctr tracks the cell's position and is used as the column index. This assumes each cell
        ' in gvRow lines up with gv.Columns at the same index.
        Dim ctr As Integer = 0
        For Each cell As DataControlFieldCell In gvRow.Cells
            Select Case cell.Text
                Case "Dimension 1"
                    ' Only a flag of exactly "1" counts as active. A value of 0, the ifnull
                    ' default or a missing row hides the column.
                    If IsActive1 = "1" Then
                        cell.Text = DimName1
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
                Case "Dimension 2"
                    If IsActive2 = "1" Then
                        cell.Text = DimName2
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
                Case "Dimension 3"
                    If IsActive3 = "1" Then
                        cell.Text = DimName3
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
                Case "Dimension 4"
                    If IsActive4 = "1" Then
                        cell.Text = DimName4
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
                Case "Dimension 5"
                    If IsActive5 = "1" Then
                        cell.Text = DimName5
                    Else
                        gv.Columns(ctr).Visible = False
                    End If
            End Select
            ' The counter advances for every cell, including those that match no dimension, so the
            ' indexes stay aligned.
            ctr += 1
        Next
    End Sub
    ''' <summary>
    ''' Rows are validated and saved one by one. An Exit Sub on a later row leaves the updates
    ''' already run for earlier rows in place. It also skips the reload and the button reset at the
    ''' end, so the grid stays in edit mode.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim strSQL As String = ""
        Dim bp As New BasePage
        For Each gvRow As GridViewRow In gvList.Rows
            If gvRow.RowType = DataControlRowType.DataRow Then
                ' Cell 1 holds the item code as plain text. It is used in lookups and in messages,
                ' where single quotes are stripped before display.
                Dim itemcode As String = gvRow.Cells(1).Text
                Dim txtItemQty As TextBox = TryCast(gvRow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(gvRow.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblLineID As Label = TryCast(gvRow.Cells(0).FindControl("lblLineID"), Label)
                ' The database line key comes from a label in the row. It is the only thing the
                ' UPDATE's Where clause matches on.
                Dim LineID As String = lblLineID.Text
                Dim txtUnitPrice As TextBox = TryCast(gvRow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtGlAccount As TextBox = TryCast(gvRow.Cells(0).FindControl("txtGlAccount"), TextBox)
                Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim lblOcrCode As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode5"), Label)

                '>> UDF ------------------------ BEGIN
                Dim strUDF As String = ""

                ' CustomFields supplies one row per user-defined line field. Each row's aliasID
                ' names both the control (txtU_ or cboU_ prefix) and the column (U_ prefix).
                Dim dtCustomFields As New DataTable
                dtCustomFields = CustomFields(g_TableNameLine)
                For Each dr As Object In dtCustomFields.Rows
                    ' Alphanumeric fields are escaped and quoted. Each entry ends in a comma so
                    ' the next SET item can follow it directly.
                    If dr("dataType") = "A" Then
                        Select Case dr("validationType")
                            Case "N"
                                Dim udfValue As TextBox = TryCast(gvRow.Cells(0).FindControl("txtU_" & dr("aliasID")), TextBox)
                                If Trim(strUDF) = "" Then
                                    ' For example, aliasID "Ref" with text "A1" gives U_Ref =
                                    ' 'A1', and the next entry is appended after it.
                                    strUDF = "U_" & dr("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(udfValue.Text)) & "',"
                                Else
                                    strUDF = strUDF & "U_" & dr("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(udfValue.Text)) & "',"
                                End If
                            Case "V"
                                Dim udfValue As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If Trim(strUDF) = "" Then
                                    strUDF = "U_" & dr("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(udfValue.SelectedValue)) & "',"
                                Else
                                    strUDF = strUDF & "U_" & dr("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(udfValue.SelectedValue)) & "',"
                                End If
                        End Select
                    ElseIf dr("dataType") = "N" Then
                        Select Case dr("validationType")
                            Case "N"
                                Dim udfValue As TextBox = TryCast(gvRow.Cells(0).FindControl("txtU_" & dr("aliasID")), TextBox)
                                ' Numeric values pass through CDbl before they are quoted. A
                                ' non-numeric entry shows a popup, but the loop goes on and that
                                ' field is left out of the SET list.
                                If IsNumeric(udfValue.Text) Then
                                    If Trim(strUDF) = "" Then
                                        strUDF = "U_" & dr("aliasID") & " = '" & CDbl(udfValue.Text) & "',"
                                    Else
                                        strUDF = strUDF & "U_" & dr("aliasID") & " = '" & CDbl(udfValue.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim udfValue As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If IsNumeric(udfValue.SelectedValue) Then
                                    If Trim(strUDF) = "" Then
                                        strUDF = "U_" & dr("aliasID") & " = '" & CDbl(udfValue.SelectedValue) & "', "
                                    Else
                                        strUDF = strUDF & "U_" & dr("aliasID") & " = '" & CDbl(udfValue.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next
                '>> UDF ------------------------ END

                If Not IsNumeric(txtItemQty.Text) Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                    Exit Sub
                End If
                ' When the session setting Q_GoodsIssueShowPriceGlaccount is "N", a non-numeric
                ' price is replaced by 0 and the GL account is cleared rather than rejected. Any
                ' other setting rejects the row.
                If Not IsNumeric(txtUnitPrice.Text) Then
                    If Session("Q_GoodsIssueShowPriceGlaccount") = "N" Then
                        txtUnitPrice.Text = 0
                        txtGlAccount.Text = ""
                    Else
                        ShowPopupMessage("You have entered an invalid amount for unit price of item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                        Exit Sub
                    End If
                End If
                ' ValidateDimension fills strError with the text shown in the popup when the row's
                ' dimension entries fail.
                Dim strError As String = ""
                If Not ValidateDimension(gvRow, gvList, strError) Then
                    ShowPopupMessage(strError, "No Entry")
                    Exit Sub
                End If
                '------Check OnHand ----------
                Dim dtOnHand As New DataTable
                Dim Onhand As Double = 0
                ' Stock is read for the item in the session branch and the selected source
                ' warehouse. ifnull turns a null onhand into 0.
                strSQL = "SELECT ifnull(i.onhand,0) as onhand" &
                        " FROM itemBranch i Where i.itemcode = '" & MySqlHelper.EscapeString(itemcode) & "' " &
                        "   and i.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode"))) & "' " &
                        "   and i.warehouse='" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "' "
                dtOnHand = bp.GetSQLQuery(strSQL, Session("dbName"))
                ' Only the first row is used. If no row is returned, Onhand stays 0, so any
                ' positive quantity is rejected.
                For Each dr As Object In dtOnHand.Rows
                    Onhand = dr("onhand")
                    Exit For
                Next
                ' For example, with Onhand 5, a quantity of 6 is rejected and 5 is accepted. A
                ' quantity equal to the stock is allowed.
                If CDbl(txtItemQty.Text) > Onhand Then
                    ShowPopupMessage("The quantity that you entered for item code " & Replace(itemcode, "'", "") & " will result to a negative inventory. Remaining Qty is " & FormatQty(Onhand), "Invalid quantity")
                    Exit Sub
                End If
                ' Rows with a zero or negative quantity are not updated at all.
                If CDbl(txtItemQty.Text) > 0 Then
                    ' The last term repeats the outer test that the quantity is above 0. So every
                    ' row reaching here is updated, whether or not its quantity or dimension codes
                    ' differ from the label values.
                    If txtItemQty.Text <> lblItemQty.Text Or
                       txtOcrCode.Text <> lblOcrCode.Text Or
                       txtOcrCode2.Text <> lblOcrCode2.Text Or
                       txtOcrCode3.Text <> lblOcrCode3.Text Or
                       txtOcrCode4.Text <> lblOcrCode4.Text Or
                       txtOcrCode5.Text <> lblOcrCode5.Text Or
                        CDbl(txtItemQty.Text) > 0 Then
                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        ' strUDF is spliced in after ocrCode3. Because each UDF entry ends in a
                        ' comma, ocrCode4 follows it correctly, and an empty strUDF leaves just
                        ' the comma after ocrCode3.
                        strSQL = "Update gIssueL set " &
                                 "   qty  = '" & CDbl(txtItemQty.Text) & "', " &
                                 "   unitPrice  = '" & CDbl(txtUnitPrice.Text) & "', " &
                                 "   glaccount = '" & Trim(MySqlHelper.EscapeString(txtGlAccount.Text)) & "', " &
                                 "  ocrCode = '" & Trim(MySqlHelper.EscapeString(txtOcrCode.Text)) & "', " &
                                 "  ocrCode2 = '" & Trim(MySqlHelper.EscapeString(txtOcrCode2.Text)) & "', " &
                                 "  ocrCode3 = '" & Trim(MySqlHelper.EscapeString(txtOcrCode3.Text)) & "'," & strUDF & " " &
                                 "  ocrCode4 = '" & Trim(MySqlHelper.EscapeString(txtOcrCode4.Text)) & "', " &
                                 "  ocrCode5 = '" & Trim(MySqlHelper.EscapeString(txtOcrCode5.Text)) & "' " &
                                 "Where gissuelID = '" & MySqlHelper.EscapeString(LineID) & "'"
                        bp.RunSQL(strSQL, Session("dbName"))
                    End If
                End If
            End If
        Next
        ' Reloading the items rebuilds gvList from the saved lines before the grid is locked and
        ' the buttons are reset to view mode.
        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        btnAddItem.Visible = False
    End Sub

    ''' <summary>
    ''' Puts the grid into edit mode and enables apply changes, the reverse of the reset at the end
    ''' of btnApplyChanges_Click.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        btnAddItem.Visible = True
    End Sub
End Class
