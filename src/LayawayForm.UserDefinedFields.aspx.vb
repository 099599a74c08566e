' Builds user-defined field inputs for the layaway page from the OUDF field definitions. Header
' fields become labelled text boxes or drop-down lists placed in pnlUDF. Line fields become extra
' gvList columns, and each data row then receives a matching input in those columns. CustomFields
' supplies the active definitions for a table ID, and PopulateDropDownUDF fills list fields from
' UDF1. CreateLineUDF has to add the columns before data rows are created, because
' gvlist_RowCreated finds each target cell by matching header text to the field description.
Imports System.Data
Imports QCore.QFunctions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    Public Sub CreateHeaderUDF()
        Dim blnResult As Boolean
        Dim tblUDF As New DataTable
        Dim strWhere As String = ""

        ' Only definitions with isActive = 1 for the header table name come back.
        tblUDF = CustomFields(g_TableName)

        ' With no header fields, the main cell takes the full width and the UDF cell is hidden, so
        ' no empty panel is shown.
        If tblUDF.Rows.Count() = 0 Then

            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"

        Else

            For Each dr In tblUDF.Rows

                Dim divUDF As New HtmlGenericControl("div")
                ' Control IDs come from aliasID, so an aliasID of 5 gives myDiv5, lblU_5 and
                ' txtU_5 (or cboU_5 for a list).
                divUDF.ID = "myDiv" & dr("aliasID")
                divUDF.Attributes.Add("class", "form-group")

                Dim lblUDF As New Label()
                lblUDF.ID = "lblU_" & dr("aliasID") & ""
                lblUDF.Text = dr("descr")
                lblUDF.Attributes.Add("for", "txtU_" & dr("aliasID"))
                divUDF.Controls.Add(lblUDF)

                ' A validationType of N gives a free-entry text box and V gives a drop-down list.
                ' Any other value leaves the div holding only the label.
                Select Case dr("validationType")
                    Case "N"

                        Dim txt As New TextBox
                        txt.ID = "txtU_" & dr("aliasID") & ""
                        txt.CssClass = "form-control"
                        txt.Text = ""
                        ' The datatype picks the input kind: A is single-line, T is multi-line and
                        ' N is an HTML number input. D becomes a time input when structuretype is
                        ' T and a date input otherwise. Other datatypes keep the default text box.
                        Select Case dr("datatype")
                            Case "A"
                                txt.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txt.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txt.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr("structuretype")
                                    Case "D"
                                        txt.Attributes.Add("type", "date")
                                    Case "T"
                                        txt.Attributes.Add("type", "time")
                                    Case Else
                                        txt.Attributes.Add("type", "date")
                                End Select
                        End Select

                        divUDF.Controls.Add(txt)

                    Case "V"

                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & dr("aliasID")
                        ' The list is filled before index 0 is chosen, so the first UDF1 value by
                        ' indexID starts selected.
                        PopulateDropDownUDF(cbo, dr("tableID"), dr("FieldID"))
                        cbo.CssClass = "form-control"
                        cbo.SelectedIndex = 0

                        divUDF.Controls.Add(cbo)

                End Select

                ' Divs are appended in the order the query returns the rows.
                pnlUDF.Controls.Add(divUDF)

            Next
        End If

    End Sub

    Public Sub CreateLineUDF()
        Dim sql As String
        Dim tblUDF As New DataTable
        Dim clsCore As New BasePage
        Dim blnResult As Boolean
        Dim strWhere As String = ""

        tblUDF = CustomFields(g_TableNameLine)

        Dim template As TemplateField

        If tblUDF.Rows.Count > 0 Then
            For Each dr In tblUDF.Rows

                ' The column's header text is the field description, which gvlist_RowCreated later
                ' uses as the key for locating this column.
                template = New TemplateField()
                template.HeaderText = dr("descr")
                gvList.Columns.Add(template)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty table when the table ID has no active fields. Backslashes and single quotes
    ''' are doubled before the value is embedded, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Public Function CustomFields(tableID As String) As DataTable
        Dim sql As String
        Dim tblUDF As New DataTable
        Dim clsCore As New BasePage
        Dim blnResult As Boolean
        Dim strWhere As String = ""

        sql = "Select " _
                  & "tableID, " _
                  & "       fieldID, " _
                  & "       aliasID, " _
                  & "       descr, " _
                  & "       datatype, " _
                  & "       structureType, " _
                  & "       typeSize, " _
                  & "       validationType, " _
                  & "       isActive, " _
                  & "       notNull " _
                  & "from OUDF " _
                  & "Where isActive = 1   " _
                  & " and tableID = '" & Replace(Replace(tableID, "\", "\\"), "'", "''") & "' "

        ' Session("dbName") chooses the database the query runs against.
        tblUDF = clsCore.GetSQLQuery(sql, Session("dbName"))

        Return tblUDF

    End Function

    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)

        Dim sql As String
        Dim tblList As New DataTable
        Dim clsCore As New BasePage

        sql = "select fldvalue, " _
             & "       descr " _
             & "from UDF1 " _
             & "where tableID='" & Replace(Replace(tableID, "\", "\\"), "'", "''") & "' " _
             & "   and fieldID = '" & Replace(Replace(fieldID, "\", "\\"), "'", "''") & "' " _
             & "Order by indexID "

        tblList = clsCore.GetSQLQuery(sql, Session("dbName"))

        ' Clearing first keeps repeated calls from stacking duplicate items.
        cboUDF.Items.Clear()
        For Each dr In tblList.Rows
            ' Each item shows descr and posts back fldvalue.
            cboUDF.Items.Add(New ListItem(dr("descr"), dr("fldvalue")))
        Next

    End Sub

    ''' <summary>
    ''' Runs for every row the grid creates, but only data rows get inputs. The field definitions
    ''' are queried again for each data row.
    ''' </summary>
    Protected Sub gvlist_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated

        Dim tblUDF As New DataTable
        Dim clsCore As New BasePage
        Dim blnResult As Boolean
        Dim strWhere As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then

            tblUDF = CustomFields(g_TableNameLine)

            For Each dr In tblUDF.Rows

                Select Case dr("validationType")
                    Case "N"

                        ' index follows the header cell position, so a match at header cell 3 puts
                        ' the control into e.Row.Cells(3).
                        Dim index As Integer = 0
                        Dim txt As New TextBox
                        ' The same ID repeats on every row. Each GridViewRow is a naming
                        ' container, so the rendered IDs still differ per row.
                        txt.ID = "txtU_" & dr("aliasID")
                        Select Case dr("datatype")
                            Case "A"
                                txt.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txt.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txt.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr("structuretype")
                                    Case "D"
                                        txt.Attributes.Add("type", "date")
                                    Case "T"
                                        txt.Attributes.Add("type", "time")
                                    Case Else
                                        txt.Attributes.Add("type", "date")
                                End Select
                        End Select

                        'Add control to the cell of parent gridview row
                        For Each cell As DataControlFieldCell In gvList.HeaderRow.Cells
                            ' A field whose description matches no header cell gets no control in
                            ' the row.
                            If cell.Text = dr("descr") Then
                                e.Row.Cells(index).Controls.Add(txt)
                            End If
                            index += 1
                        Next

                    Case "V"

                        Dim index As Integer = 0
                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & dr("aliasID")
                        ' As in the header, the list is filled before the first entry is selected.
                        PopulateDropDownUDF(cbo, dr("tableID"), dr("FieldID"))
                        cbo.SelectedIndex = 0
                        For Each cell As DataControlFieldCell In gvList.HeaderRow.Cells
                            If cell.Text = dr("descr") Then
                                e.Row.Cells(index).Controls.Add(cbo)
                            End If
                            index += 1
                        Next

                End Select

            Next

        End If

    End Sub

End Class
