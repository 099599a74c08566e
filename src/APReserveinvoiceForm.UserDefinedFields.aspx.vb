' Builds input controls for user-defined fields from the OUDF and UDF1 tables, both for the page
' header and for each line of the gvList grid. CustomFields supplies the active field definitions
' for a table, and PopulateDropDownUDF fills the value lists. CreateHeaderUDF puts a labelled
' input for each header field into pnlUDF. For lines, CreateLineUDF must add one template column
' per field first, because gvlist_RowCreated finds each field's cell by matching the header text
' to the field's descr.
Imports QCore
Imports System.Data
Imports DBHelper
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.Script.Serialization
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MySql.Data.MySqlClient

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page

    Public Sub CreateHeaderUDF()
        Dim oTable As New DataTable
        Dim udfWhere = ""
        oTable = CustomFields(g_TableName)
        ' With no active header fields, the main cell takes the full width and the UDF cell is
        ' hidden.
        If oTable.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else

            For Each r In oTable.Rows
                Dim iDiv As New HtmlGenericControl("div")
                ' The div, label and input IDs all end in aliasID, so each field gets its own IDs
                ' and they stay the same on every rebuild.
                iDiv.ID = "myDiv" & r("aliasID")

                iDiv.Attributes.Add("class", "form-group")

                ' Create the instance of Label
                Dim oLabel As New Label()
                ' Set the id for newly created Label
                oLabel.ID = "lblU_" & r("aliasID") & ""
                ' Set the Text of newly created Label
                oLabel.Text = r("descr")
                oLabel.Attributes.Add("for", "txtU_" & r("aliasID"))
                ' Adding newly created Label control to the div
                iDiv.Controls.Add(oLabel)

                ' Only validation types "N" and "V" get an input; for any other type the div holds
                ' just the label.
                Select Case r("validationType")
                    Case "N" 'None
                        ' Create the instance of textbox
                        Dim oTextBox As New TextBox()
                        ' Set the id for newly created TextBox
                        oTextBox.ID = "txtU_" & r("aliasID") & ""
                        ' Set the CSS class value
                        oTextBox.CssClass = "form-control"

                        ' Set the value for newly created TextBox
                        oTextBox.Text = ""

                        ' datatype picks the input: "A" is one line, "T" is multi-line, "N" is an
                        ' HTML number input, and "D" is a date or time input chosen by
                        ' structuretype. Any other datatype leaves a plain single-line textbox.
                        Select Case r("datatype")
                            Case "A"
                                oTextBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                oTextBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                oTextBox.Attributes.Add("type", "number")
                            Case "D" 'Date
                                ' For dates, structuretype "T" gives a time picker, and "D" or any
                                ' other value gives a date picker.
                                Select Case r("structuretype")
                                    Case "D"
                                        oTextBox.Attributes.Add("type", "date")
                                    Case "T"
                                        oTextBox.Attributes.Add("type", "time")
                                    Case Else
                                        oTextBox.Attributes.Add("type", "date")
                                End Select
                        End Select

                        iDiv.Controls.Add(oTextBox)
                    Case "V" 'valid values
                        ' Valid values 
                        Dim oDropdown As New DropDownList()
                        oDropdown.ID = "cboU_" & r("aliasID")
                        ' The dropdown's items come from UDF1 rows that match this field's tableID
                        ' and fieldID.
                        PopulateDropDownUDF(oDropdown, r("tableID"), r("FieldID"))
                        ' Set the CSS class value
                        oDropdown.CssClass = "form-control"
                        oDropdown.SelectedIndex = 0
                        iDiv.Controls.Add(oDropdown)

                End Select
                pnlUDF.Controls.Add(iDiv)

            Next


        End If
    End Sub
    Public Sub CreateLineUDF()
        Dim oTable As New DataTable
        Dim oBasePage As New BasePage
        Dim udfWhere = ""
        ' The new columns are added after any columns gvList already has, so a field's column
        ' index depends on how many columns come before it.
        oTable = CustomFields(g_TableNameLine)
        If oTable.Rows.Count > 0 Then

            For Each r In oTable.Rows
                ' Display the Template in a column
                Dim tField As New TemplateField
                ' The header text must equal descr, because gvlist_RowCreated uses it to find the
                ' cell for each field's control.
                tField.HeaderText = r("descr")
                gvList.Columns.Add(tField)
            Next


        End If
    End Sub
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim oTable As New DataTable
        Dim oBasePage As New BasePage
        Dim sSQL = ""

        ' Only active fields (isActive = 1) are returned, so an inactive field gets no column and
        ' no input.
        sSQL = "Select tableID, " & _
                    "       fieldID, " & _
                    "       aliasID, " & _
                    "       descr, " & _
                    "       datatype, " & _
                    "       structureType, " & _
                    "       typeSize, " & _
                    "       validationType, " & _
                    "       isActive, " & _
                    "       notNull from OUDF Where isActive = 1 " & _
                    "   and tableID = '" & EscapeSqlValue(tableID) & "' "
        oTable = oBasePage.GetSQLQuery(sSQL, Session("dbName"))
        Return oTable
    End Function
    ''' <summary>
    ''' Existing items are cleared first. Each UDF1 row becomes an item that shows descr and posts
    ''' fldvalue, in indexID order.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim oTable As New DataTable
        Dim oBasePage As New BasePage
        Dim sSQL = ""
        sSQL = "select fldvalue, " & _
                "       descr from UDF1 where tableID='" & EscapeSqlValue(tableID) & "' " & _
                "   and fieldID = '" & EscapeSqlValue(fieldID) & "' Order by indexID "
        oTable = oBasePage.GetSQLQuery(sSQL, Session("dbName"))
        cboUDF.Items.Clear()
        For Each r In oTable.Rows
            cboUDF.Items.Add(New ListItem(r("descr"), r("fldvalue")))

        Next
    End Sub
    ''' <summary>
    ''' Escapes a value with MySqlHelper.EscapeString before it goes between single quotes in SQL; a
    ''' Nothing value becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeSqlValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value)
    End Function
    Protected Sub gvlist_RowCreated(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowCreated
        Dim oTable As New DataTable
        Dim oBasePage As New BasePage
        Dim udfWhere = ""

        ' Header, footer and pager rows get no controls; only data rows do.
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The field definitions are queried again for each data row, so every row gets a full
            ' set of controls.
            oTable = CustomFields(g_TableNameLine)

            For Each r In oTable.Rows
                Select Case r("validationType")
                    Case "N" 'None
                        ' Create the instance of textbox
                        Dim oIndex As Integer = 0
                        Dim oTextBox As New TextBox()
                        ' Set the id for newly created TextBox
                        oTextBox.ID = "txtU_" & r("aliasID")
                        Select Case r("datatype")
                            Case "A"
                                oTextBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                oTextBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                oTextBox.Attributes.Add("type", "number")
                            Case "D" 'Date
                                Select Case r("structuretype")
                                    Case "D"
                                        oTextBox.Attributes.Add("type", "date")
                                    Case "T"
                                        oTextBox.Attributes.Add("type", "time")
                                    Case Else
                                        oTextBox.Attributes.Add("type", "date")
                                End Select
                        End Select
                        ' Walks the header cells and counts positions. For example, headers
                        ' "Item", "Qty", "Color" with descr "Color" put the textbox in cell 2 of
                        ' this row.
                        For Each cell As DataControlFieldCell In gvList.HeaderRow.Cells
                            If cell.Text = r("descr") Then
                                e.Row.Cells(oIndex).Controls.Add(oTextBox)
                            End If
                            oIndex = oIndex + 1
                        Next

                    Case "V" 'valid values
                        ' Valid values 
                        Dim oIndex As Integer = 0
                        Dim oDropdown As New DropDownList()
                        oDropdown.ID = "cboU_" & r("aliasID")
                        ' Gets the same UDF1 value list as the matching header dropdown, so header
                        ' and line fields offer the same choices.
                        PopulateDropDownUDF(oDropdown, r("tableID"), r("FieldID"))
                        oDropdown.SelectedIndex = 0
                        ' The dropdown goes into the cell whose header text equals descr, found
                        ' the same way as the textbox column above.
                        For Each cell As DataControlFieldCell In gvList.HeaderRow.Cells
                            If cell.Text = r("descr") Then
                                e.Row.Cells(oIndex).Controls.Add(oDropdown)
                            End If
                            oIndex = oIndex + 1
                        Next

                End Select

            Next

        End If
    End Sub
End Class
