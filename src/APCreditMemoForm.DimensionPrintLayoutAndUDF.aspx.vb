' Builds the page's dynamic parts. It copies a code picked in the dimension search grid into a
' line's dimension box, fills the print menu with report layouts, and creates controls for
' user-defined fields. Field definitions come from CustomFields, which queries OUDF in the
' database named by Session("dbName"). Header fields become a labelled control each in pnlUDF.
' Line fields first become empty gvList columns through CreateLineUDF, and gvlist_RowCreated later
' puts a textbox or dropdown into each data row's cell whose header text equals the field
' description, so it finds cells only once those columns exist.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports QConnectionString

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page

    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        ' Cell 0 of the picked row holds the code. Hidden labels in cell 2 carry the gvList row
        ' index that opened the search and which of the five dimension boxes to fill.
        Dim dimCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lblDimCoded As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' CInt fails if the hidden row label does not hold a number, so that label has to be
        ' filled when the search grid is bound.
        Dim lineRow As GridViewRow = gvList.Rows(CInt(lblRow.Text))
        Dim txtOcrCode As TextBox = TryCast(lineRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(lineRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(lineRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(lineRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(lineRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' For example, lblGvDimcoded "3" with code "D100" in cell 0 writes "D100" into txtOcrCode3
        ' of the stored row. Any value outside 1 to 5 leaves all five boxes unchanged.
        Select Case lblDimCoded.Text
            Case CStr(1)
                txtOcrCode.Text = dimCode
            Case CStr(2)
                txtOcrCode2.Text = dimCode
            Case CStr(3)
                txtOcrCode3.Text = dimCode
            Case CStr(4)
                txtOcrCode4.Text = dimCode
            Case CStr(5)
                txtOcrCode5.Text = dimCode
        End Select

        ' Unbinds and hides the search grid, then has the browser run HideSearchDimension to close
        ' the popup.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    Public Sub GetPrintLayout()
        Dim vbObj As BasePage
        vbObj = New BasePage
        Dim dt As New DataTable
        Dim Qry As String = ""
        Dim MenuLi As String = ""

        ' Clearing first keeps repeated calls from listing each layout twice.
        ulPrint.Controls.Clear()
        ' Module 54 is fixed, and the document type is the first character of the selected
        ' cboDocType value, with quotes doubled.
        Qry = "SELECT layoutID, " _
            & "        layoutName" _
            & " FROM RPTLOUT Where isActive=1 " _
            & "     and moduleID = '" & 54 & "' " _
            & "     and docType = '" & Replace(Mid(cboDocType.SelectedValue, 1, 1), "'", "''") & "' "
        dt = vbObj.GetSQLQuery(Qry, Session("dbName"))

        ' Each active layout becomes one menu item whose link opens the print form in a new
        ' window, passing module 54, the layout ID and the session's transNo.
        For Each dr As Object In dt.Rows
            MenuLi = "<li style='padding-6'>" _
            & "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 54 & "&l=" & dr("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " _
            & "         <div class='dropdown-message small'>" & dr("layoutName") & "</div> " _
            & "       </a> " _
            & "       <div class='dropdown-divider'></div>  " _
            & " </li> "
            ulPrint.Controls.Add(New LiteralControl(MenuLi))
        Next
    End Sub

    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        ' Controls are built only when the session holds a database name, since every field query
        ' uses it.
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub
    Public Sub CreateHeaderUDF()
        Dim udfHdrDT As New DataTable
        Dim Qry As String = ""
        udfHdrDT = CustomFields(g_TableName)
        ' With no header fields defined, the side cell is hidden and the main cell takes the full
        ' width.
        If udfHdrDT.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else

            For Each dr In udfHdrDT.Rows
                'to create the division
                Dim myDiv As New HtmlGenericControl("div")
                ' IDs come from aliasID. For example, alias "Color" gives myDivColor, lblU_Color
                ' and txtU_Color or cboU_Color, and the label's for attribute names the textbox
                ' ID.
                myDiv.ID = "myDiv" & dr("aliasID")
                myDiv.Attributes.Add("class", "form-group")

                'to create the label
                Dim myLabel As New Label()
                myLabel.ID = "lblU_" & dr("aliasID") & "" 'field name
                myLabel.Text = dr("descr")
                myLabel.Attributes.Add("for", "txtU_" & dr("aliasID"))
                myDiv.Controls.Add(myLabel)

                ' "N" fields get a textbox and "V" fields a dropdown. Any other validation type
                ' leaves only the label in the div.
                Select Case dr("validationType")
                    Case "N" 'Text Box
                        'to create the textbox

                        Dim myTextbox As New TextBox()
                        myTextbox.ID = "txtU_" & dr("aliasID") & "" 'field name
                        myTextbox.CssClass = "form-control" 'class form-control, always
                        myTextbox.Text = ""

                        ' The data type sets the input kind. "A" gives one line, "T" many lines,
                        ' "N" an HTML number input, and "D" a date or time input by structure
                        ' type, falling back to date. Other types keep a plain textbox.
                        Select Case dr("datatype")
                            Case "A" 'Alphanumerical Data
                                myTextbox.TextMode = TextBoxMode.SingleLine 'single line text box
                            Case "T" 'Long Text Data
                                myTextbox.TextMode = TextBoxMode.MultiLine 'multiline text textbox
                            Case "N" 'Numeric Data
                                myTextbox.Attributes.Add("type", "number") 'number 
                            Case "D" 'Date Data
                                Select Case dr("structuretype")
                                    Case "D" 'Date
                                        myTextbox.Attributes.Add("type", "date") 'date 
                                    Case "T" 'Time
                                        myTextbox.Attributes.Add("type", "time") 'Time
                                    Case Else
                                        myTextbox.Attributes.Add("type", "date") 'date 
                                End Select
                        End Select
                        myDiv.Controls.Add(myTextbox)
                    Case "V"
                        'to create dropdownist 
                        Dim mycbo As New DropDownList()
                        mycbo.ID = "cboU_" & dr("aliasID") 'field name
                        ' Options are loaded before the first one is selected.
                        PopulateDropDownUDF(mycbo, dr("tableID"), dr("FieldID"))
                        mycbo.CssClass = "form-control" 'class form-control, always
                        mycbo.SelectedIndex = 0
                        myDiv.Controls.Add(mycbo)
                End Select

                ' Divs are appended in the order the query returns the fields.
                pnlUDF.Controls.Add(myDiv)
            Next
        End If
    End Sub
    Public Sub CreateLineUDF()
        Dim udfLineDT As New DataTable
        Dim vbObj As New BasePage
        Dim Qry As String = ""
        udfLineDT = CustomFields(g_TableNameLine)
        If udfLineDT.Rows.Count > 0 Then

            For Each dr In udfLineDT.Rows
                ' Only the header text is set and the column has no template. The row handler
                ' later matches this text against the field description to find where each control
                ' goes.
                Dim TempField = New TemplateField()
                TempField.HeaderText = dr("descr")
                gvList.Columns.Add(TempField)
            Next

        End If


    End Sub
    ''' <summary>
    ''' Returns the active field definitions for one table ID, with any quote in the ID doubled.
    ''' Callers pass g_TableName for header fields and g_TableNameLine for line fields.
    ''' </summary>
    Public Function CustomFields(tableID As String) As DataTable
        Dim udfHdrDT As New DataTable
        Dim vbObj As New BasePage
        Dim Qry As String = ""
        Qry = "Select tableID," _
& "        fieldID," _
& "        aliasID," _
& "        descr," _
& "        datatype," _
& "        structureType," _
& "        typeSize," _
& "        validationType," _
& "        isActive," _
& "        notNull" _
& " from OUDF Where isActive = 1  " _
& "  and tableID = '" & Replace(tableID, "'", "''") & "' "
        udfHdrDT = vbObj.GetSQLQuery(Qry, Session("dbName"))

        Return udfHdrDT
    End Function

    ''' <summary>
    ''' Replaces the list's items with the UDF1 values for one table and field, in indexID order.
    ''' Each item shows descr and carries fldvalue as its value.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim DT As New DataTable
        Dim vbObj As New BasePage
        Dim Qry As String = ""
        Qry = "select fldvalue," _
& "        descr from UDF1 where tableID='" & Replace(tableID, "'", "''") & "' " _
& "   and fieldID = '" & Replace(fieldID, "'", "''") & "' Order by indexID "
        DT = vbObj.GetSQLQuery(Qry, Session("dbName"))

        cboUDF.Items.Clear()
        For Each dr As Object In DT.Rows
            cboUDF.Items.Add(New ListItem(dr("descr"), dr("fldvalue")))
        Next
    End Sub
    Protected Sub gvlist_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowCreated
        Dim udfDT As New DataTable
        Dim vbObj As New BasePage
        Dim Qry As String = ""

        ' Header and footer rows are skipped. For each data row the line field definitions are
        ' queried again, so the work grows with the number of rows.
        If e.Row.RowType = DataControlRowType.DataRow Then
            udfDT = CustomFields(g_TableNameLine)
            For Each dr As Object In udfDT.Rows

                Select Case dr("validationType")
                    Case "N" 'Text Box
                        ' Tracks the column position while walking the header cells, so a match
                        ' gives the cell index in this row.
                        Dim index As Integer = 0
                        'to create the textbox
                        Dim myTextbox As New TextBox()
                        myTextbox.ID = "txtU_" & dr("aliasID") 'field name

                        Select Case dr("datatype")
                            Case "A" 'Alphanumerical Data
                                myTextbox.TextMode = TextBoxMode.SingleLine 'single line text box
                            Case "T" 'Long Text Data
                                myTextbox.TextMode = TextBoxMode.MultiLine 'multiline text textbox
                            Case "N" 'Numeric Data
                                myTextbox.Attributes.Add("type", "number") 'number 
                            Case "D" 'Date Data
                                Select Case dr("structuretype")
                                    Case "D" 'Date
                                        myTextbox.Attributes.Add("type", "date") 'date 
                                    Case "T" 'Time
                                        myTextbox.Attributes.Add("type", "time") 'Time
                                    Case Else
                                        myTextbox.Attributes.Add("type", "date") 'date 
                                End Select
                        End Select

                        ' For example, a field with descr "Color" whose header is the fourth cell
                        ' gives index 3, so the textbox goes into cell 3 of this row. With no
                        ' matching header the control is not added.
                        For Each x As DataControlFieldCell In gvList.HeaderRow.Cells
                            If x.Text = dr("descr") Then
                                e.Row.Cells(index).Controls.Add(myTextbox)
                            End If
                            index += 1
                        Next

                    ' Dropdown fields follow the same matching and get the UDF1 options for this
                    ' table and field.
                    Case "V"
                        Dim index As Integer = 0
                        'to create dropdownist 
                        Dim mycbo As New DropDownList()
                        mycbo.ID = "cboU_" & dr("aliasID") 'field name
                        PopulateDropDownUDF(mycbo, dr("tableID"), dr("FieldID"))
                        mycbo.SelectedIndex = 0

                        ' Same header-text match as for textboxes, putting the dropdown into the
                        ' cell under the field's column.
                        For Each x As DataControlFieldCell In gvList.HeaderRow.Cells
                            If x.Text = dr("descr") Then
                                e.Row.Cells(index).Controls.Add(mycbo)
                            End If
                            index += 1
                        Next

                End Select
            Next
        End If

    End Sub


End Class
