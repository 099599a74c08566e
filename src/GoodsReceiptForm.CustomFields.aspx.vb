' Builds the custom-field inputs for a goods receipt page from the active definitions in the OUDF
' table. Header fields become labeled text boxes or drop-down lists inside pnlUDF. Line fields
' become extra gvList columns, and each data row gets matching controls. CustomFields supplies the
' definitions for a table ID, and PopulateDropDownUDF fills the lists from UDF1. CreateLineUDF has
' to add its columns before rows are created, because gvlist_RowCreated places each control by
' matching header cell text to the field's descr.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    Public Sub CreateHeaderUDF()
        Dim dtUDF As New DataTable
        Dim strSQL As String = ""


        ' When there are no active header fields, the main cell takes the full width and the
        ' custom-field cell is hidden. Otherwise each field gets its own form-group div.
        dtUDF = CustomFields(g_TableName)

        If dtUDF.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        Else
            For Each row In dtUDF.Rows

                'create div object
                Dim mdiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                ' All control IDs are built from aliasID, so two fields with the same aliasID
                ' would produce duplicate IDs within the panel.
                mdiv.ID = "myDiv" & row("aliasID")
                mdiv.Attributes.Add("class", "form-group")

                Dim lbl As New Label
                lbl.ID = "lblU_" & row("aliasID") & ""
                lbl.Text = row("descr")
                lbl.Attributes.Add("for", "txtU_" & row("aliasID"))
                mdiv.Controls.Add(lbl)


                ' Only validationType "N" (text box) and "V" (drop-down) add an input. Any other
                ' value leaves the div with just its label.
                Select Case row("validationType")
                    Case "N"
                        Dim txtBox As New TextBox

                        txtBox.ID = "txtU_" & row("aliasID") & ""
                        txtBox.CssClass = "form-control"
                        txtBox.Text = ""

                        ' Datatype "A" gives a single-line box, "T" a multiline box and "N" an
                        ' HTML number input. "D" gives a time input when structuretype is "T" and
                        ' a date input otherwise. Any other datatype keeps the default single-line
                        ' box.
                        Select Case row("datatype")
                            Case "A"
                                txtBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtBox.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        txtBox.Attributes.Add("type", "date")
                                    Case "T"
                                        txtBox.Attributes.Add("type", "time")
                                    Case Else
                                        txtBox.Attributes.Add("type", "date")
                                End Select

                        End Select

                        mdiv.Controls.Add(txtBox)
                    ' The list's values come from UDF1 rows keyed by this field's tableID and
                    ' FieldID.
                    Case "V"

                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & row("aliasID")

                        PopulateDropDownUDF(cbo, row("tableID"), row("FieldID"))
                        cbo.CssClass = "form-control"
                        cbo.SelectedIndex = 0

                        mdiv.Controls.Add(cbo)

                End Select


                pnlUDF.Controls.Add(mdiv)
            Next
        End If


    End Sub
    Public Sub CreateLineUDF()
        Dim dtUDF As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""

        dtUDF = CustomFields(g_TableNameLine)

        If dtUDF.Rows.Count > 0 Then
            For Each row In dtUDF.Rows

                ' Each active line field becomes an empty TemplateField column. Its HeaderText is
                ' the key gvlist_RowCreated later uses to find where to put the field's control.
                Dim myTfield As New System.Web.UI.WebControls.TemplateField
                myTfield.HeaderText = row("descr")

                gvList.Columns.Add(myTfield)

            Next
        End If

    End Sub
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim dt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""


        ' Only rows with isActive = 1 and the given tableID are returned. A Nothing tableID is
        ' turned into an empty string before MySqlHelper.EscapeString quotes it for the literal.
        strSQL = "Select tableID, " &
                "       fieldID, " &
                "       aliasID, " &
                "       descr, " &
                "       datatype, " &
                "       structureType, " &
                "       typeSize, " &
                "       validationType, " &
                "       isActive, " &
                "       notNull from OUDF Where isActive = 1 " &
                "   and tableID = '" & MySqlHelper.EscapeString(If(tableID, "")) & "' "

        ' The database name is read from the user's session, so the same page serves whichever
        ' database that session points at.
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        Return dt

    End Function
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""


        ' The items follow the order of indexID, so the first item, which callers select, is the
        ' one with the lowest indexID.
        strSQL = "select fldvalue, " &
                 "       descr from UDF1 where tableID='" & MySqlHelper.EscapeString(If(tableID, "")) & "' " &
                 "   and fieldID = '" & MySqlHelper.EscapeString(If(fieldID, "")) & "' Order by indexID "

        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))


        ' The list is cleared first, so repeated calls don't stack duplicate items. Each row
        ' becomes an item with descr as its text and fldvalue as its value.
        cboUDF.Items.Clear()

        For Each row In dt.Rows
            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next

    End Sub

    Protected Sub gvlist_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dtUDF As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""

        ' Only data rows get controls; header and footer rows are left as they are. The field
        ' definitions are queried again for every data row.
        If e.Row.RowType = DataControlRowType.DataRow Then
            dtUDF = CustomFields(g_TableNameLine)

            For Each row In dtUDF.Rows
                Select Case row("validationType")
                    Case "N"

                        Dim myCtr As Integer = 0

                        Dim txtBox As New TextBox

                        txtBox.ID = "txtU_" & row("aliasID")


                        Select Case row("datatype")
                            Case "A"
                                txtBox.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtBox.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtBox.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        txtBox.Attributes.Add("type", "date")
                                    Case "T"
                                        txtBox.Attributes.Add("type", "time")
                                    Case Else
                                        txtBox.Attributes.Add("type", "date")
                                End Select

                        End Select

                        ' The header cells are scanned in order, and myCtr keeps their index. The
                        ' control goes into the data cell at the index whose header text equals
                        ' descr. For example, with headers "Item", "Qty", "Lot" and descr "Lot",
                        ' the loop reaches myCtr = 2 and adds the box to e.Row.Cells(2). If no
                        ' header matches, the control is not added.
                        Dim hRow As GridViewRow = gvList.HeaderRow

                        For Each hCell As DataControlFieldCell In hRow.Cells
                            If hCell.Text = row("descr") Then
                                e.Row.Cells(myCtr).Controls.Add(txtBox)
                            End If
                            myCtr = myCtr + 1
                        Next

                    Case "V"

                        Dim myCtr As Integer = 0

                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & row("aliasID")

                        ' This is filled the same way as the header list, but here no CssClass is
                        ' set.
                        PopulateDropDownUDF(cbo, row("tableID"), row("FieldID"))
                        cbo.SelectedIndex = 0

                        Dim hRow As GridViewRow = gvList.HeaderRow

                        ' The column is located with the same header-text match as the text box
                        ' case above.
                        For Each hCell As DataControlFieldCell In hRow.Cells
                            If hCell.Text = row("descr") Then
                                e.Row.Cells(myCtr).Controls.Add(cbo)
                            End If
                            myCtr = myCtr + 1
                        Next
                End Select

            Next

        End If

    End Sub


End Class
