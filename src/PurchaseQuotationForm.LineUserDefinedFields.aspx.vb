' Adds user-defined field columns to the line grid and puts an input control for each field into
' every data row. CreateLineUDF reads the active field definitions for the line table through
' CustomFields and adds one template column per field, titled with its descr. As rows are created,
' gvlist_RowCreated loads the same definitions again and places a TextBox or DropDownList in the
' cell under the column whose header text matches descr. That match only finds a cell once
' CreateLineUDF has added the columns.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

    'UDF in Line
    Sub CreateLineUDF()
        Dim dt As New DataTable
        Dim BaseP As New BasePage
        Dim sql As String = ""

        ' Each active definition becomes a TemplateField, and its header text is what
        ' gvlist_RowCreated later uses to find the cell for that field's control.
        dt = CustomFields(g_TableNameLine)
        If dt.Rows.Count > 0 Then
            For Each rows In dt.Rows

                Dim tAmount As New TemplateField
                tAmount.HeaderText = rows("descr")
                gvList.Columns.Add(tAmount)

            Next
        End If
    End Sub

    Function CustomFields(ByVal tableID As String) As DataTable
        Dim dt As New DataTable
        Dim BaseP As New BasePage
        Dim sql As String = ""

        ' Single quotes in tableID are doubled so the value stays inside the SQL string literal,
        ' and only rows with isActive = 1 are returned.
        sql = "Select tableID,        fieldID,        aliasID,        descr,        datatype,        structureType,        typeSize,        validationType,        isActive,        notNull from OUDF Where isActive = 1    and tableID = '" & Replace(tableID, "'", "''") & "' "

        dt = BaseP.GetSQLQuery(sql, Session("dbName"))


        Return dt
    End Function
    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dt As New DataTable
        Dim BaseP As New BasePage
        Dim sql As String = ""

        ' Options come back in indexID order, which becomes the item order; fldvalue is each
        ' item's value and descr its visible text.
        sql = "select fldvalue,        descr from UDF1 where tableID='" & Replace(tableID, "'", "''") & "'    and fieldID = '" & Replace(fieldID, "'", "''") & "' Order by indexID "
        dt = BaseP.GetSQLQuery(sql, Session("dbName"))

        ' Clearing first means a repeated call replaces the items rather than appending to them.
        cboUDF.Items.Clear()
        For Each dtrowS In dt.Rows
            cboUDF.Items.Add(New ListItem(dtrowS("descr"), dtrowS("fldvalue")))
        Next

    End Sub
    Protected Sub gvlist_RowCreated(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dt As New DataTable
        Dim BaseP As New BasePage
        Dim sql As String = ""


        ' Header and footer rows get no controls, and the definitions are queried again for each
        ' data row.
        If e.Row.RowType = DataControlRowType.DataRow Then
            dt = CustomFields(g_TableNameLine)

            For Each dtrows In dt.Rows
                Dim validation As Object = dtrows("validationType")
                ' A validationType of N gives a free-entry TextBox and V gives a dropdown of
                ' predefined values; any other code adds no control.
                If validation = "N" Then
                    Dim i As Integer = 0
                    Dim t As New TextBox
                    t.ID = "txtU_" & dtrows("aliasID")
                    Select Case dtrows("datatype")
                        Case "A"
                            t.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            t.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            t.Attributes.Add("type", "number")
                        ' For datatype D, a structureType of T gives a time input and anything
                        ' else, D included, gives a date input.
                        Case "D"
                            Dim structureType As Object = dtrows("structuretype")
                            If structureType = "D" Then
                                t.Attributes.Add("type", "date")
                            ElseIf structureType = "T" Then
                                t.Attributes.Add("type", "time")
                            Else
                                t.Attributes.Add("type", "date")
                            End If
                    End Select

                    ' i counts header cells in step with the row's cells, so the control goes into
                    ' the data cell under the column whose header text equals descr.
                    For Each col As DataControlFieldCell In gvList.HeaderRow.Cells
                        If col.Text = dtrows("descr") Then
                            e.Row.Cells(i).Controls.Add(t)
                        End If
                        i = i + 1
                    Next

                ElseIf validation = "V" Then
                    Dim i As Integer = 0
                    Dim cboUDF As New DropDownList
                    cboUDF.ID = "cboU_" & dtrows("aliasID")
                    ' The field's own tableID and FieldID select which option list fills this
                    ' dropdown.
                    PopulateDropDownUDF(cboUDF, dtrows("tableID"), dtrows("FieldID"))
                    cboUDF.SelectedIndex = 0
                    For Each col As DataControlFieldCell In gvList.HeaderRow.Cells
                        If col.Text = dtrows("descr") Then
                            e.Row.Cells(i).Controls.Add(cboUDF)
                        End If
                        i = i + 1
                    Next
                End If

            Next


        End If
    End Sub


End Class
