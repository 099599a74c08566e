Imports System.Data
Imports VBDBHelper.DBHelperVB
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Partial Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rebuilds the print menu from scratch. It lists active layouts for module 36 whose docType
    ''' equals the first character of the selected document type, so a value "CR" matches docType
    ''' 'C'. Each layout becomes one list item that opens PrintReportForm in a new window, passing
    ''' the layout ID and the session's transNo.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim vb As New BasePage
        Dim dtRptLayout As New DataTable
        Dim sSQL As String = ""
        Dim stritem As String = ""
        ' Clearing first keeps repeated calls from stacking duplicate menu items.
        ulPrint.Controls.Clear()

        sSQL = "SELECT layoutID, " & _
        "        layoutName " & _
        "FROM RPTLOUT " & _
        "Where isActive=1 " & _
        "     and moduleID = '36' " & _
        "     and docType = '" & Mid(cboDocType.SelectedValue, 1, 1) & "' "

        dtRptLayout = vb.GetSQLQuery(sSQL, Session("dbName"))

        ' When no layout matches, the loop adds nothing and the menu stays empty.
        For Each drl As DataRow In dtRptLayout.Rows
            ' The onclick ends with "return false" so the browser does not also follow the '#'
            ' href after opening the report window.
            stritem = "<li style='padding-6'>" & _
                      "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=36&l=" & drl.Item("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " & _
                      "         <div class='dropdown-message small'>" & drl.Item("layoutName") & "</div> " & _
                      "       </a> " & _
                      "       <div class='dropdown-divider'></div>  " & _
                      " </li> "
            ulPrint.Controls.Add(New LiteralControl(stritem))
        Next

    End Sub

    ''' <summary>
    ''' Builds the header and line user-defined field controls during Init, so they exist before
    ''' view state and posted values are loaded on postback. When the session has no database name,
    ''' nothing is built.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub

    ''' <summary>
    ''' Builds one form-group div per active header custom field, each holding a label and an input.
    ''' When the table has no active fields, the main cell is widened to 100% and the custom-field
    ''' cell is hidden instead. Control IDs are built from aliasID with the prefixes myDiv, lblU_,
    ''' txtU_ and cboU_, so code that reads the values back must use the same prefixes.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim stritem As String = ""

        Dim dtUDF As New DataTable
        dtUDF = CustomFields(g_TableName)
        If dtUDF.Rows.Count = 0 Then

            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else

            For Each dr As DataRow In dtUDF.Rows
                '    Create a new div element
                Dim divElem As HtmlGenericControl = New HtmlGenericControl("div")
                divElem.ID = "myDiv" & dr.Item("aliasID")
                divElem.Attributes.Add("class", "form-group")
                'Create a new Label control
                Dim lblS As Label = New Label
                lblS.ID = "lblU_" & dr.Item("aliasID") & ""
                lblS.Text = dr.Item("descr")
                lblS.Attributes.Add("for", "txtU_" & dr.Item("aliasID"))
                divElem.Controls.Add(lblS)
                ' A validationType of "N" gives a free-entry text box and "V" gives a dropdown of
                ' predefined values. Any other code leaves the div with only its label.
                Select Case dr.Item("validationType")
                    Case "N"
                        Dim txtS As TextBox = New TextBox
                        txtS.ID = "txtU_" & dr.Item("aliasID") & ""
                        txtS.CssClass = "form-control"
                        txtS.Text = ""
                        ' Maps datatype to the input kind: "A" is single-line text, "T" is
                        ' multi-line, "N" is an HTML number input, and "D" is a date or time input
                        ' chosen by structuretype, with date as the fallback. An unmatched
                        ' datatype keeps the TextBox default of single-line.
                        Select Case dr.Item("datatype")
                            Case "A"
                                txtS.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtS.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtS.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr.Item("structuretype")
                                    Case "D"
                                        txtS.Attributes.Add("type", "date")
                                    Case "T"
                                        txtS.Attributes.Add("type", "time")
                                    Case Else
                                        txtS.Attributes.Add("type", "date")
                                End Select
                        End Select
                        divElem.Controls.Add(txtS)
                    Case "V"
                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & dr.Item("aliasID")
                        ' The options come from UDF1 rows for this field's tableID and FieldID.
                        PopulateDropDownUDF(cbo, dr.Item("tableID"), dr.Item("FieldID"))
                        cbo.CssClass = "form-control"
                        cbo.SelectedIndex = 0
                        divElem.Controls.Add(cbo)
                End Select

                ' Divs are appended in the order the query returns the fields.
                pnlUDF.Controls.Add(divElem)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Appends one TemplateField column per active line custom field, headed by the field's descr.
    ''' The column has no template, so gvlist_RowCreated fills its cells later by matching this
    ''' header text. It must run before rows are created.
    ''' </summary>
    Public Sub CreateLineUDF()
        Dim dt As New DataTable
        Dim vb As New BasePage
        Dim sSQL As String = ""


        dt = CustomFields(g_TableNameLine)
        If dt.Rows.Count > 0 Then
            For Each drl As DataRow In dt.Rows
                Dim gvc As New TemplateField
                gvc.HeaderText = drl.Item("descr")
                gvList.Columns.Add(gvc)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the active OUDF definitions for one table. Apostrophes in tableID are doubled so
    ''' they stay inside the SQL literal, e.g. O'X becomes 'O''X'. The query runs against the
    ''' database named in Session("dbName") each time it is called, including once per created grid
    ''' row.
    ''' </summary>
    Function CustomFields(ByVal tableID As String) As DataTable
        Dim dt As New DataTable
        Dim vb As New BasePage
        Dim sSQL As String = ""

        sSQL = "Select tableID, " & _
           "       fieldID, " & _
           "       aliasID, " & _
           "       descr, " & _
           "       datatype, " & _
           "       structureType, " & _
           "       typeSize, " & _
           "       validationType, " & _
           "       isActive, " & _
           "       notNull" & _
           " from OUDF " & _
           "Where isActive = 1  " & _
           "  and tableID = '" & Replace(tableID, "'", "''") & "' "

        dt = vb.GetSQLQuery(sSQL, Session("dbName"))

        Return dt

    End Function
    ''' <summary>
    ''' Replaces the dropdown's items with the value list for one field, sorted by indexID. Each
    ''' item shows descr and carries fldvalue as its value.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dt As New DataTable
        Dim vb As New BasePage
        Dim sSQL As String = ""

        sSQL = "select fldvalue, " & _
        "       descr from UDF1 where tableID='" & Replace(tableID, "'", "''") & "' " & _
        "   and fieldID = '" & Replace(fieldID, "'", "''") & "' Order by indexID "

        dt = vb.GetSQLQuery(sSQL, Session("dbName"))
        cboUDF.Items.Clear()
        For Each dr As DataRow In dt.Rows

            cboUDF.Items.Add(New ListItem(dr.Item("descr"), dr.Item("fldvalue")))
        Next

    End Sub

    ''' <summary>
    ''' For each data row, rebuilds one input per active line custom field and places it in the cell
    ''' whose header text equals the field's descr. Because RowCreated also fires when rows are
    ''' recreated on postback, the controls are rebuilt every time. The GridViewRow is a naming
    ''' container, so the repeated txtU_ and cboU_ IDs stay distinct across rows.
    ''' </summary>
    Protected Sub gvlist_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dt As New DataTable
        Dim vb As New BasePage
        Dim sSQL = ""
        Dim i As Integer
        If e.Row.RowType = DataControlRowType.DataRow Then

            dt = CustomFields(g_TableNameLine)
            For Each dr As DataRow In dt.Rows
                Select Case dr.Item("validationType")
                    Case "N"
                        ' The counter restarts at zero for each field, because the header scan
                        ' starts again at the first cell and i tracks the index of the cell being
                        ' tested.
                        i = 0
                        Dim txtS As TextBox = New TextBox
                        txtS.ID = "txtU_" & dr.Item("aliasID")
                        Select Case dr.Item("datatype")
                            Case "A"
                                txtS.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtS.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtS.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr.Item("structuretype")
                                    Case "D"
                                        txtS.Attributes.Add("type", "date")
                                    Case "T"
                                        txtS.Attributes.Add("type", "time")
                                    Case Else
                                        txtS.Attributes.Add("type", "date")
                                End Select
                        End Select


                        ' Header cells are matched by position, so e.Row.Cells(i) is the data cell
                        ' under the matching header.
                        Dim hdTxt As GridViewRow = gvList.HeaderRow
                        For Each cols As DataControlFieldCell In hdTxt.Cells
                            If cols.Text = dr.Item("descr") Then

                                e.Row.Cells(i).Controls.Add(txtS)
                            End If
                            i = i + 1
                        Next
                    Case "V"
                        ' Same header-matching placement as the text box branch, but for a
                        ' dropdown filled from the field's value list.
                        i = 0
                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & dr.Item("aliasID")
                        PopulateDropDownUDF(cbo, dr.Item("tableID"), dr.Item("FieldID"))
                        cbo.SelectedIndex = 0
                        Dim hdTxt As GridViewRow = gvList.HeaderRow
                        For Each cols As DataControlFieldCell In hdTxt.Cells
                            If cols.Text = dr.Item("descr") Then

                                e.Row.Cells(i).Controls.Add(cbo)
                            End If
                            i = i + 1
                        Next

                End Select
            Next

        End If
    End Sub

    ''' <summary>
    ''' Generates sequential serial numbers for the selected line and inserts one serialtrans row
    ''' per unit. Each serial is the txtString prefix plus a counter left-padded with zeros to the
    ''' typed width. For example, prefix "SN", number "007", quantity 2 and 3 items per unit give
    ''' six serials, SN007 through SN012. Past the width the counter simply grows, so 999 is
    ''' followed by 1000.
    ''' </summary>
    Private Sub btnAutoCreate_Click(sender As Object, e As EventArgs) Handles btnAutoCreate.Click
        Dim dt As New DataTable
        Dim vb As New BasePage
        Dim sSQL = ""

        lblSerialPopStat.Text = ""
        ' On non-numeric input the message is set and the popup is reopened through the
        ' ShowSerialPop client script, and no rows are inserted.
        If IsNumeric(txtNumber.Text) = False Then
            lblSerialPopStat.Text = "Auto Add Failed! Please enter a valid numeric combination for the numeric section."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

        Else

            ' The expiration date is optional. When it is not a valid date, exp stays Nothing and
            ' the insert writes SQL null instead of a yyyy-MM-dd literal.
            Dim exp As Date?
            If IsDate(txtExpirationDate.Text) Then
                exp = txtExpirationDate.Text
            Else
                exp = Nothing
            End If

            Dim txtCustom, itemCode As String
            txtCustom = ""

            Dim sLen As Integer
            sLen = Len(txtNumber.Text)
            Dim i As Double
            ' Converting the text to a number drops the leading zeros, so "007" becomes 7. The
            ' original width is kept in sLen for padding back.
            i = txtNumber.Text
            ' This code needs a row selected in gvList. The item code read from column 9 is used
            ' only to refresh the list, while the inserted itemCode comes from txtItemCodePop.
            itemCode = UCase(gvList.SelectedRow.Cells(9).Text)

            Dim lblWhse As Label
            Dim lblDellID As Label

            lblDellID = TryCast(gvList.SelectedRow.Cells(2).FindControl("lblDellID"), Label)
            lblWhse = TryCast(gvList.SelectedRow.Cells(2).FindControl("lblWrhse"), Label)


            ' The product is rounded by CInt using banker's rounding, so 2.5 gives 2 iterations,
            ' and a zero or negative product inserts nothing.
            For x = 1 To CInt(CDbl(txtItemQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text))
                txtCustom = txtString.Text & i.ToString.PadLeft(sLen, "0")
                ' Each serial is stored with qty and remqty of 1, active, tagged with module
                ' 'RETURN' and the session's transaction and user, and timestamped by the
                ' database's now().
                sSQL = "Insert Into serialtrans ( " & _
                                      "   fromModule, " & _
                                      "   transNo, " & _
                                      "   itemCode, " & _
                                      "   serialNo, " & _
                                      "   qty, " & _
                                      "   remqty, " & _
                                      "   expirationdate, " & _
                                      "   LID,  " & _
                                      " isActive, " & _
                                      "   addedByUser, " & _
                                      "   dtAdded " & _
                                      " ) Values ( " & _
                                      "    'RETURN', " & _
                                      "   '" & Replace(Trim(Session("transNo")), "'", "''") & "', " & _
                                      "   '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "', " & _
                                      "   '" & Replace(Trim(txtCustom), "'", "''") & "', " & _
                                      "   '1', " & _
                                      "   '1',  " & _
                                      "   " & IIf(Not IsNothing(exp), "'" & Format(exp, "yyyy-MM-dd") & "'", "null") & ", " & _
                                      "   '" & Replace(txtLineIDPop.Text, "'", "''") & "'," & _
                                      "   '1', " & _
                                      "   '" & Replace(Trim(Session("usercd")), "'", "''") & "', " & _
                                      "   now() " & _
                                      ")"
                vb.RunSQL(sSQL, Session("dbName"))
                i += 1
            Next

            ' The generator inputs are cleared after a successful run so the next batch starts
            ' blank.
            txtSerialNoPop.Text = ""
            txtString.Text = ""
            txtNumber.Text = ""

            lblSerialPopStat.Text = ""
            ' Refreshes the serial list using the line and warehouse labels from column 2 of the
            ' selected row, then reopens the popup to show the new serials.
            PopulateSerialAndBatches(txtItemCodePop.Text, Session("transNo"), itemCode, lblDellID.Text, lblWhse.Text)
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "ShowSerialPop();", True)
        End If
    End Sub

End Class
