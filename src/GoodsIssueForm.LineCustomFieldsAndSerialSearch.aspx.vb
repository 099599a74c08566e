' Adds user-defined line fields and a serial/batch lookup to the goods issue grid. As each data
' row of gvList is created, the line table's custom field definitions decide whether a text box or
' a drop-down is placed in the column whose header text matches the field description. Drop-downs
' are filled from UDF1. The search button loads serials and batches for the selected line of the
' current transaction, then opens the serial popup in the browser.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic

Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dt As New DataTable
        Dim ObjBase As New BasePage
        Dim sSQL As String = ""

        ' Single quotes in both IDs are doubled before being put into the SQL text, and rows come
        ' back in indexID order.
        sSQL = "select fldvalue,        descr from UDF1 where tableID='" & Replace(tableID, "'", "''") & "'    and fieldID = '" & Replace(fieldID, "'", "''") & "' Order by indexID "

        dt = ObjBase.GetSQLQuery(sSQL, Session("dbName"))
        ' Existing items are cleared, so the list holds only this query's rows, each showing descr
        ' with fldvalue as its value.
        cboUDF.Items.Clear()
        For Each dr In dt.Rows
            cboUDF.Items.Add(New ListItem(dr("descr"), dr("fldvalue")))
        Next
    End Sub

    Protected Sub gvlist_RowCreated(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dt As New DataTable
        Dim ObjBase As New BasePage

        Dim sSQL As String = ""

        ''-----allow user to put UDF in line level only----------------
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Field definitions are read again for every data row; header and footer rows get no
            ' controls.
            dt = CustomFields(g_TableNameLine)

            For Each dr In dt.Rows
                ' A validationType of N means free entry and V means a choice from a list; any
                ' other type adds nothing.
                Select Case dr("validationType")
                    Case "N"
                        Dim k As Integer = 0
                        Dim txt As New TextBox
                        txt.ID = "txtU_" & dr("aliasID")

                        ' For datatype D, a time input is used only when structuretype is T and a
                        ' date input otherwise; an unknown datatype leaves a plain text box.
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

                        ' k counts header cells, so a header whose text equals descr gives the
                        ' column position; with no match, the control is never placed.
                        For Each cell As DataControlFieldCell In gvList.HeaderRow.Cells
                            'get index of gridview of the UDF
                            If cell.Text = dr("descr") Then
                                e.Row.Cells(k).Controls.Add(txt)
                            End If
                            k = k + 1
                        Next

                    Case "V"
                        Dim k As Integer = 0
                        Dim cboU As New DropDownList
                        cboU.ID = "cboU_" & dr("aliasID")
                        ' Items come from UDF1 for this field's table and field IDs, and the first
                        ' item is selected.
                        PopulateDropDownUDF(cboU, dr("tableID"), dr("FieldID"))
                        cboU.SelectedIndex = 0
                        For Each cell As DataControlFieldCell In gvList.HeaderRow.Cells
                            'get index of gridview of the UDF
                            If cell.Text = dr("descr") Then
                                e.Row.Cells(k).Controls.Add(cboU)
                            End If
                            k = k + 1
                        Next

                End Select
            Next

        End If


    End Sub
    ''' <summary>
    ''' This needs a selected row, and it reads fixed positions (cells 0, 1 and 9), so reordering
    ''' the columns breaks it.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As System.EventArgs) Handles btnSearch.Click
        If gvList.SelectedRow Is Nothing Then Exit Sub
        Dim objectName As String = gvList.SelectedRow.Cells(1).Text
        Dim batch_control As String = UCase(gvList.SelectedRow.Cells(9).Text)
        Dim LineID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblLineID"), Label)
        Dim linenum As String = LineID.Text
        PopulateSerialAndBatches(objectName, Session("transNo"), batch_control, linenum)
        ' ShowSerialPop runs on the client once this postback renders, showing the serials and
        ' batches loaded above.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

End Class
