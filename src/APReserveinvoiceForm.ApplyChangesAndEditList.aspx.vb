' Edits invoice lines in the grid and writes them back to the apinvoicel table. Edit List unlocks
' the grid. Apply Changes walks every grid row, builds a SET fragment from the line's custom user
' fields, checks quantity and price, and sends UPDATE statements through BasePage.RunSQL to the
' database named in the session. Every update is limited to rows with an empty transno for the
' session's branch and user code. Finished-good BOM lines also rescale the quantities of their
' raw-material children and save each child's price from a nested grid, and once all rows pass,
' the grid is reloaded and locked again.
Imports System.Data
Imports System.Data.OleDb
Imports QCore.DBHelper
Imports QCore.BasePage
Imports System.Net.NetworkInformation
Imports System
Imports System.Runtime
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

#Region "Line Sub routines"

    ''' <summary>
    ''' Rows are handled in grid order, and each row's updates are sent as soon as it passes its
    ''' checks. A popup followed by Exit Sub therefore leaves earlier rows already sent, skips later
    ''' rows, and never reaches the reload at the end, so the grid stays in edit mode.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim strSQLQuery As String = ""
        Dim objBasePage As New BasePage

        For Each row As GridViewRow In gvList.Rows
            If (row.RowType = DataControlRowType.DataRow) Then
                ' The item code comes from the second cell's text. The editors, and the labels
                ' holding the bound values, are all looked up inside the first cell's template.
                Dim Itemcode As String = row.Cells(1).Text
                Dim txtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomId As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                ' Collects "U_alias = 'value'," pairs. Each pair ends with a comma because the
                ' fragment is spliced into a SET clause between other assignments, e.g. "unitprice
                ' = '5', U_Color = 'Red', qty = '2'".
                Dim strUserFieldUpdate As String = ""
                Dim dtCustomFields As New DataTable
                ' Field definitions are fetched again for every grid row. Each definition supplies
                ' dataType, validationType, aliasID and descr, and the matching control is named
                ' txtU_ or cboU_ plus aliasID.
                dtCustomFields = CustomFields(g_TableNameLine)
                For Each dr In dtCustomFields.Rows
                    If dr("dataType") = "A" Then
                        ' Validation type N reads a text box and V reads a drop-down's selected
                        ' value. Alphanumeric values are trimmed and passed through SqlText before
                        ' being quoted.
                        Select Case dr("validationType")
                            Case "N"
                                Dim txtAlpha As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & dr("aliasID")), TextBox)
                                If Trim(strUserFieldUpdate) = "" Then
                                    strUserFieldUpdate = "U_" & dr("aliasID") & " = '" & SqlText(Trim(txtAlpha.Text)) & "',"
                                Else
                                    strUserFieldUpdate += "U_" & dr("aliasID") & " = '" & SqlText(Trim(txtAlpha.Text)) & "',"
                                End If
                            Case "V"
                                Dim cboAlpha As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If Trim(strUserFieldUpdate) = "" Then
                                    strUserFieldUpdate = "U_" & dr("aliasID") & " = '" & SqlText(Trim(cboAlpha.SelectedValue)) & "',"
                                Else
                                    strUserFieldUpdate += "U_" & dr("aliasID") & " = '" & SqlText(Trim(cboAlpha.SelectedValue)) & "',"
                                End If
                        End Select
                    ElseIf dr("dataType") = "N" Then
                        Select Case dr("validationType")
                            Case "N"
                                Dim txtNumeric As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & dr("aliasID")), TextBox)
                                ' A numeric field must pass IsNumeric. One bad value stops the
                                ' whole apply, and the popup names the field by its descr with
                                ' apostrophes removed.
                                If IsNumeric(txtNumeric.Text) Then
                                    If Trim(strUserFieldUpdate) = "" Then
                                        ' CDbl normalises the entry before it is concatenated, so
                                        ' " 12.50 " is written as 12.5.
                                        strUserFieldUpdate = "U_" & dr("aliasID") & " = '" & CDbl(txtNumeric.Text) & "',"
                                    Else
                                        strUserFieldUpdate += "U_" & dr("aliasID") & " = '" & CDbl(txtNumeric.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"
                                Dim cboNumeric As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & dr("aliasID")), DropDownList)
                                ' A numeric drop-down gets the same IsNumeric check as a text box,
                                ' so a non-numeric selected value also stops the apply.
                                If IsNumeric(cboNumeric.SelectedValue) Then
                                    If Trim(strUserFieldUpdate) = "" Then
                                        strUserFieldUpdate = "U_" & dr("aliasID") & " = '" & CDbl(cboNumeric.SelectedValue) & "', "
                                    Else
                                        strUserFieldUpdate += "U_" & dr("aliasID") & " = '" & CDbl(cboNumeric.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select
                    End If
                Next

                Dim txtRMUnitPrice As TextBox

                ' A positive BOM ID with class FG marks a finished good whose raw-material lines
                ' are edited in a nested grid. Every other line takes the single update in the
                ' Else branch.
                If CDbl(lblBomId.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then

                    ' The parent line is written when quantity or price differs from the
                    ' label holding the bound value, or when there are custom field values to save.
                    ' Custom field values are saved only as part of that update.
                    If lblItemQty.Text <> txtItemQty.Text Or lblUnitPrice.Text <> txtUnitPrice.Text Or strUserFieldUpdate <> "" Then
                        ' These checks run only after a change is detected, so an unchanged row
                        ' holding invalid text is never checked.
                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(Itemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(Itemcode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        Dim my_unitPrice As Double = 0
                        ' The text is converted to Double implicitly; IsNumeric above has already
                        ' accepted it.
                        my_unitPrice = txtUnitPrice.Text

                        If CDbl(lblBomId.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then
                            'update Parents
                            strSQLQuery = "Update apinvoicel set" & _
                            "   unitprice = '" & my_unitPrice & "', " & strUserFieldUpdate & _
                            "   qty = '" & CDbl(txtItemQty.Text) & "' " & _
                            "where transno='' " & _
                            "       and brcode='" & SqlText(Session("brcode")) & "' " & _
                            "       and usercd='" & SqlText(Session("usercd")) & "' " & _
                            "       and itemcd='" & SqlText(Trim(Itemcode)) & "' " & _
                            "       and bomID='" & SqlText(lblBomId.Text) & "' " & _
                            "       and bomClass='FG' "
                            ' The parent update matches item code, BOM ID and class FG, so only
                            ' the finished-good line changes. The statement that follows joins
                            ' each RM line to its bomrawmaterials row by BOM ID and item code and
                            ' sets its qty to the parent quantity times the per-unit qty. For
                            ' example, a parent of 3 with b.qty 2 gives 6.
                            objBasePage.RunSQL(strSQLQuery, Session("dbName"))

                            'update children

                            strSQLQuery = "Update apinvoicel ln JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode " & _
                            " set   ln.qty = (" & CDbl(txtItemQty.Text) & " * b.qty) " & _
                            "where ln.transno='' " & _
                            "       and ln.brcode='" & SqlText(Session("brcode")) & "' " & _
                            "       and ln.usercd='" & SqlText(Session("usercd")) & "' " & _
                            "       and ln.bomID='" & SqlText(lblBomId.Text) & "' " & _
                            "       and ln.bomClass='RM' "
                            objBasePage.RunSQL(strSQLQuery, Session("dbName"))

                        ElseIf CDbl(lblBomId.Text) = 0 Then
                            'update general item
                            strSQLQuery = "Update apinvoicel set" & _
                            "   unitprice = '" & my_unitPrice & "', " & strUserFieldUpdate & _
                            "   qty = '" & CDbl(txtItemQty.Text) & "' " & _
                            "where transno='' " & _
                            "       and brcode='" & SqlText(Session("brcode")) & "' " & _
                            "       and usercd='" & SqlText(Session("usercd")) & "' " & _
                            "       and itemcd='" & SqlText(Trim(Itemcode)) & "' "

                            objBasePage.RunSQL(strSQLQuery, Session("dbName"))
                        End If
                    End If
                    ' Raw-material rows are processed for every FG line, whether or not the parent
                    ' changed, so each child price is checked and rewritten on every apply.
                    Dim gvInner As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                    For Each rowInner As GridViewRow In gvInner.Rows
                        If (rowInner.RowType = DataControlRowType.DataRow) Then
                            Dim rmItemCode As String = rowInner.Cells(0).Text
                            ' The child's price box is found through the sixth cell, and its item
                            ' code is the first cell's text.
                            txtRMUnitPrice = DirectCast(rowInner.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                            Dim strUnitPrice As String = ""
                            strUnitPrice = txtRMUnitPrice.Text
                            ' One invalid child price stops the apply. The parent and its rescaled
                            ' child quantities have already been sent by then.
                            If Not IsNumeric(strUnitPrice) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(rmItemCode, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            Dim my_unitRMPrice As Double = 0
                            my_unitRMPrice = strUnitPrice
                            'update child
                            strSQLQuery = "Update apinvoicel set " & strUserFieldUpdate & _
                            "   unitprice = '" & my_unitRMPrice & "' " & _
                            "where transno='' " & _
                            "       and brcode='" & SqlText(Session("brcode")) & "' " & _
                            "       and usercd='" & SqlText(Session("usercd")) & "' " & _
                            "       and itemcd='" & SqlText(Trim(rmItemCode)) & "' " & _
                            "       and bomID='" & SqlText(lblBomId.Text) & "' " & _
                            "       and bomClass='RM' "
                            ' Each child also gets the parent's custom field fragment. Its
                            ' trailing comma leads straight into unitprice, and qty is left alone
                            ' here because the join update already set it.
                            objBasePage.RunSQL(strSQLQuery, Session("dbName"))
                        End If

                    Next

                Else
                    ' This uses the same change test and checks as the FG branch. The update
                    ' matches on item code alone, so every empty-transno line of this user and
                    ' branch with that item code gets the same price, quantity and custom fields.
                    If lblItemQty.Text <> txtItemQty.Text Or lblUnitPrice.Text <> txtUnitPrice.Text Or strUserFieldUpdate <> "" Then
                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(Itemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(Itemcode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        Dim my_unitPrice As Double = 0
                        my_unitPrice = txtUnitPrice.Text
                        strSQLQuery = "Update apinvoicel set" & _
                        "   unitprice = '" & my_unitPrice & "', " & strUserFieldUpdate & _
                        "   qty = '" & CDbl(txtItemQty.Text) & "' " & _
                        "where transno='' " & _
                        "       and brcode='" & SqlText(Session("brcode")) & "' " & _
                        "       and usercd='" & SqlText(Session("usercd")) & "' " & _
                        "       and itemcd='" & SqlText(Trim(Itemcode)) & "' "
                        objBasePage.RunSQL(strSQLQuery, Session("dbName"))
                    End If

                End If

            End If
        Next

        ' Reached only when every row passed its checks. The lines are reloaded from the database
        ' so the labels hold the new bound values, then the grid is locked and the two buttons
        ' swap which one is enabled.
        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
    End Sub


#End Region

    ''' <summary>
    ''' Unlocks the grid editors and the exchange rate box. The apply handler locks the grid again
    ''' but does not disable the exchange rate box.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If
End Class
