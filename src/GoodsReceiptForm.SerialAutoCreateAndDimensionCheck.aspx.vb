Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Generates serial numbers for the goods-receipt line in the serial popup by joining the
    ''' prefix text to the numeric part zero-padded to the width the user typed. Each serial is
    ''' checked against osri before a row is inserted into serialtrans. The popup is shown again at
    ''' every exit so the user stays in it.
    ''' </summary>
    Protected Sub btnAutoCreate_Click(sender As Object, e As EventArgs) Handles btnAutoCreate.Click
        Dim dt As New DataTable
        Dim SBO_l As New BasePage
        Dim Sql As String = ""

        ' The numeric part is parsed with CDbl and then used as a counter, so a non-numeric entry
        ' is rejected here, before anything is read or written.
        If IsNumeric(txtNumber.Text) = False Then
            lblSerialPopStat.Text = "Auto Add Failed! Please enter a valid numeric combination for the numeric section."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' An unparsable or empty expiration date becomes Nothing, which the inserts write as SQL
        ' null; a valid date is written as yyyy-MM-dd.
        Dim expirationdate As DateTime?
        If IsDate(txtExpirationDate.Text) Then
            expirationdate = CDate(txtExpirationDate.Text)
        Else
            expirationdate = Nothing
        End If
        Dim tmpSerialNo As String = ""
        ' The typed length sets the padding width. For example, txtNumber "007" gives numLen 3 and
        ' numberCtr 7, so the first serial is prefix & "007". PadLeft never truncates, so 999
        ' followed by 1000 yields a four-digit suffix.
        Dim numLen As Integer = Len(txtNumber.Text)
        Dim numberCtr As Double = CDbl(txtNumber.Text)
        ' This value is the line id written to the lid column. It is also passed to PopulateSerial
        ' at the end to reload this line's serials.
        Dim tmpString As String = txtItemGRPOLID.Text

        ' When the quantity box is enabled, a single serial is created that carries the whole line
        ' quantity. Otherwise one serial per unit is created, each with qty and remqty of 1.
        If txtQtyPop.Enabled = True Then
            tmpSerialNo = txtString.Text & numberCtr.ToString.PadLeft(numLen, "0"c)
            ' Only serials in osri with status 0 and a remaining quantity above zero count as
            ' taken. Rows already in serialtrans are not checked here.
            Sql = "select serialno from osri where serialno='" & Replace(Trim(tmpSerialNo), "'", "''") & "' and status=0 and remqty > 0 "
            dt = SBO_l.GetSQLQuery(Sql, Session("dbname"))
            If dt.Rows.Count > 0 Then
                lblSerialPopStat.Text = "Adding Failed! Serial number already exists!"
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Exit Sub
            Else
                lblSerialPopStat.Text = ""

                ' The line quantity goes into both qty and remqty. The line id is converted with
                ' CDbl, so a non-numeric line id raises an error at this point.
                Sql = "Insert Into serialtrans " &
                              "(    fromModule,    transNo,    itemCode,    serialNo,    lid,   " &
                                "qty,    remqty,    expirationdate,    isActive,    addedByUser,    dtAdded  ) " &
                            "Values (     'GR',    '" & Trim(Session("transNo")) & "',    '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "'," &
                                "    '" & Replace(Trim(tmpSerialNo), "'", "''") & "',    '" & CDbl(tmpString) & "',    '" & CDbl(txtItemQtyPop.Text) & "'," &
                                "    '" & CDbl(txtItemQtyPop.Text) & "',     " & IIf(Not IsNothing(expirationdate), "'" & Format(expirationdate, "yyyy-MM-dd") & "'", "null") & ", " &
                                "   '1', " &
                              "   '" & Trim(Session("usercd")) & "', " &
                              "   now() " &
                              ")"

                SBO_l.RunSQL(Sql, Session("dbName"))
            End If
        Else
            ' The string is converted to Integer implicitly, so it must be numeric. A value of 0
            ' or less makes the loop run zero times.
            Dim qtyLvl As Integer = txtItemQtyPop.Text
            For i As Integer = 1 To qtyLvl
                ' The counter starts at the typed number and rises by one per unit. With prefix
                ' "SN", number "07" and quantity 3, the serials are SN07, SN08 and SN09.
                tmpSerialNo = txtString.Text & numberCtr.ToString.PadLeft(numLen, "0"c)
                Sql = "select serialno from osri where serialno='" & Replace(Trim(tmpSerialNo), "'", "''") & "' and status=0 and remqty > 0 "
                dt = SBO_l.GetSQLQuery(Sql, Session("dbname"))
                ' Exiting on a clash leaves any serials already inserted in earlier iterations in
                ' serialtrans, and the input fields are not cleared.
                If dt.Rows.Count > 0 Then
                    lblSerialPopStat.Text = "Adding Failed! Serial number already exists!"
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                    Exit Sub
                Else
                    lblSerialPopStat.Text = ""

                    ' In this branch the line id is written as escaped text rather than converted
                    ' with CDbl.
                    Sql = "Insert Into serialtrans " &
                          "(    fromModule,    transNo,    itemCode,    serialNo,    lid,    " &
                            "qty,    remqty,    expirationdate,    isActive,    addedByUser,    dtAdded  ) " &
                        "Values (     'GR',    '" & Trim(Session("transNo")) & "',    '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "'," &
                            "    '" & Replace(Trim(tmpSerialNo), "'", "''") & "',    '" & Replace(tmpString, "'", "''") & "',    '1'," &
                            "    '1',     " & IIf(Not IsNothing(expirationdate), "'" & Format(expirationdate, "yyyy-MM-dd") & "'", "null") & ", " &
                          "   '1', " &
                          "   '" & Trim(Session("usercd")) & "', " &
                          "   now() " &
                          ")"

                    SBO_l.RunSQL(Sql, Session("dbName"))
                    ' The counter only advances after a successful insert, so the next iteration
                    ' builds the next consecutive serial.
                    numberCtr += 1
                End If
            Next
        End If

        ' The inputs are cleared only after every serial has been inserted, so a new batch starts
        ' from empty fields.
        txtSerialNoPop.Text = ""
        txtString.Text = ""
        txtNumber.Text = ""

        ' Reloads the serial list for this transaction, item and line so the new rows show before
        ' the popup reopens.
        PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text), tmpString)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)
    End Sub

    Protected Sub EditRecord(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Closes the serial popup only when no transaction number is in session. If both the selected
    ''' total and the required quantity are numeric, they must be equal before the session is saved.
    ''' </summary>
    Protected Sub btnSerialPopClose_Click(sender As Object, e As EventArgs) Handles btnSerialPopClose.Click
        If Trim(Session("transNo")) = "" Then
            ' If either value is not numeric, the quantity comparison is skipped and the close
            ' goes ahead.
            If IsNumeric(lblTotalSelected.Text) And IsNumeric(txtItemQtyPop.Text) Then
                If CDbl(lblTotalSelected.Text) <> CDbl(txtItemQtyPop.Text) Then
                    lblSerialPopStat.Text = "The applied quantity does not match with the required quantity."
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                    Exit Sub
                Else
                    SaveSession()
                    ' Redirecting to the same URL reloads the page after SaveSession has stored
                    ' its state.
                    Response.Redirect(Request.Url.AbsoluteUri)
                End If
            Else
                SaveSession()
                Response.Redirect(Request.Url.AbsoluteUri)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels the popup only while no transaction number is in session. It removes the GR serial
    ''' rows this user added for the item, then saves the session and reloads the page.
    ''' </summary>
    Protected Sub btnSerialPopCancel_Click(sender As Object, e As EventArgs) Handles btnSerialPopCancel.Click
        If Trim(Session("transNo")) = "" Then
            Dim Sql As String = ""
            Dim SBO_l As New BasePage

            ' The transno filter uses the session value, which the guard above requires to be
            ' blank after trimming.
            Sql = "Delete From serialtrans Where itemcode='" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "' " &
                  "      and fromModule='GR'" &
                  "      and transno='" & Session("transNo") & "'" &
                  "      and addedByUser = '" & Session("usercd") & "' "
            SBO_l.RunSQL(Sql, Session("dbName"))

            SaveSession()
            Response.Redirect(Request.Url.AbsoluteUri)
        End If
    End Sub

    ''' <summary>
    ''' For data rows, builds the editors for the line's user-defined fields from the field
    ''' definitions. For the header row, it hands off to ShowAndHideDimension for the list grid.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim SBO_l As New BasePage
        Dim Sql As String = ""

        If (e.Row.RowType = DataControlRowType.DataRow) Then
            Dim dtFMS As New DataTable
            dtFMS = Nothing
            ' CustomFields returns one definition row per user-defined field of the line table.
            ' The controls found below use its aliasID with a "txtU_" or "cboU_" prefix.
            dtFMS = CustomFields(g_TableNameLine)

            For Each dr In dtFMS.Rows
                ' Validation type "N" means a free-entry text box. Its current value comes from
                ' the bound row's "U_" & aliasID column.
                If dr("validationType") = "N" Then
                    Dim txtOther As TextBox = e.Row.FindControl("txtU_" & dr("aliasID"))
                    txtOther.Text = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dr("aliasID")).ToString()
                    txtOther.CssClass = "gvTextEdit"
                    ' Datatype picks the input form: A is single-line, T is multi-line, and N is
                    ' an HTML number input. D uses structuretype to choose between a date and a
                    ' time input, and falls back to date.
                    Select Case dr("datatype")
                        Case "A"
                            txtOther.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txtOther.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txtOther.Attributes.Add("type", "number")
                        Case "D"
                            Select Case dr("structuretype")
                                Case "D"
                                    txtOther.Attributes.Add("type", "date")
                                Case "T"
                                    txtOther.Attributes.Add("type", "time")
                                Case Else
                                    txtOther.Attributes.Add("type", "date")
                            End Select
                    End Select
                ElseIf dr("validationType") = "V" Then
                    ' Validation type "V" uses a drop-down filled from the field's tableID and
                    ' FieldID. The list is populated before the bound value is selected so that
                    ' the value exists among the items.
                    Dim ddlOther As DropDownList = e.Row.FindControl("cboU_" & dr("aliasID"))
                    PopulateDropDownUDF(ddlOther, dr("tableID"), dr("FieldID"))
                    ddlOther.SelectedValue = TryCast(e.Row.DataItem, DataRowView).Row.Item("U_" & dr("aliasID")).ToString()
                    ddlOther.CssClass = "gvTextEdit"
                End If
            Next
        ElseIf (e.Row.RowType = DataControlRowType.Header) Then
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub

    ''' <summary>
    ''' Returns False with mMessage naming the dimension's description when an active dimension's
    ''' code box in gvRow is blank. Otherwise it returns True.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim dt As New DataTable
        Dim SBO_l As New BasePage
        Dim Sql As String = ""
        Dim dim1Active As String = ""
        Dim dim2Active As String = ""
        Dim dim3Active As String = ""
        Dim dim4Active As String = ""
        Dim dim5Active As String = ""
        Dim dim1Desc As String = ""
        Dim dim2Desc As String = ""
        Dim dim3Desc As String = ""
        Dim dim4Desc As String = ""
        Dim dim5Desc As String = ""

        Dim ocrCode1 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim ocrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim ocrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim ocrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim ocrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' One query loads every dimension's active flag and description. Null flags become 0 and
        ' null descriptions become empty text.
        Sql = "Select dimName, " &
               "      ifnull(dimActive,0) as dimActive, " &
               "      ifnull(DimDesc,'') as DimDesc " &
               "From dimension " &
               "Order by dimcode "

        dt = SBO_l.GetSQLQuery(Sql, Session("dbName"))
        ' Rows are matched by their exact name, "Dimension 1" through "Dimension 5". Any other
        ' name is ignored, so its flag stays "" and counts as inactive.
        For Each dr1 In dt.Rows
            If dr1("dimName") = "Dimension 1" Then
                dim1Active = dr1("dimActive")
                dim1Desc = dr1("DimDesc")
            ElseIf dr1("dimName") = "Dimension 2" Then
                dim2Active = dr1("dimActive")
                dim2Desc = dr1("DimDesc")
            ElseIf dr1("dimName") = "Dimension 3" Then
                dim3Active = dr1("dimActive")
                dim3Desc = dr1("DimDesc")
            ElseIf dr1("dimName") = "Dimension 4" Then
                dim4Active = dr1("dimActive")
                dim4Desc = dr1("DimDesc")
            ElseIf dr1("dimName") = "Dimension 5" Then
                dim5Active = dr1("dimActive")
                dim5Desc = dr1("DimDesc")
            End If
        Next

        ' Only the grid's columns are examined, not the contents of the rows. Because of the Exit
        ' For below, the column scan runs once and checks the text boxes of gvRow.
        For Each row As GridViewRow In gv.Rows
            For i As Integer = 0 To gv.Columns.Count - 1
                Dim cellContent As String = gv.Columns(i).HeaderText
                ' A dimension is checked only when the grid has a column whose header text is
                ' exactly its name and its flag reads "1".
                Select Case (cellContent)
                    Case "Dimension 1"
                        If dim1Active = "1" Then
                            If Trim(ocrCode1.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dim1Desc & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                    Case "Dimension 2"
                        If dim2Active = "1" Then
                            If Trim(ocrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dim2Desc & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                    Case "Dimension 3"
                        If dim3Active = "1" Then
                            If Trim(ocrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dim3Desc & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                    Case "Dimension 4"
                        If dim4Active = "1" Then
                            If Trim(ocrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dim4Desc & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                    Case "Dimension 5"
                        If dim5Active = "1" Then
                            If Trim(ocrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & dim5Desc & "."
                                ValidateDimension = False
                                Exit Function
                            End If
                        End If
                End Select
            Next
            ' Stops after the first pass so the column check is not repeated for every grid row.
            Exit For
        Next

        ' Reached only when no active dimension shown in the grid has a blank code.
        Return True
    End Function
End Class
