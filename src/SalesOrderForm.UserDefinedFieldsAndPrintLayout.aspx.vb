Imports System.Data
Imports MySql.Data.MySqlClient
Imports QCore
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports System.Globalization

Partial Public Class SalesOrderForm : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles a pick from the dimension search grid. Cell 0 of the chosen row holds the code.
    ''' Hidden labels in cell 2 carry which of the five dimension slots the search was opened for
    ''' and which gvList line to write into. The code is copied into that line's matching txtOcrCode
    ''' box. The search grid is then emptied and hidden, and client script closes the popup.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim code As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim groupcode As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        ' The label text is converted to an integer row index, so it must hold a valid gvList row
        ' number. For example, "2" selects the third line.
        Dim row As GridViewRow = gvList.Rows(lblRow.Text)
        Dim txtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' The label text is compared with the integers 1 to 5, so "3" fills txtOcrCode3. Any other
        ' value matches no case and leaves every box unchanged, but the grid is still cleared and
        ' hidden below.
        Select Case groupcode.Text
            Case 1
                txtOcrCode.Text = code
            Case 2
                txtOcrCode2.Text = code

            Case 3
                txtOcrCode3.Text = code

            Case 4
                txtOcrCode4.Text = code
            Case 5
                txtOcrCode5.Text = code
        End Select
        ' Unbinding and hiding the grid means the next search must bind it again before anything
        ' shows.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub


    ''' <summary>
    ''' Follows the same pattern as the dimension pick, but the target line comes from the
    ''' page-level txtRow box rather than a label in the grid. The cell text is HTML-decoded so
    ''' entities such as "&amp;amp;" become "&amp;" before the value is copied.
    ''' </summary>
    Protected Sub OnSelectedWarrantyIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvWarranty.SelectedIndexChanged
        Dim code As String = HttpUtility.HtmlDecode(gvWarranty.SelectedRow.Cells(0).Text)

        Dim row As GridViewRow = gvList.Rows(txtRow.Text)
        Dim txtWarranty As TextBox = TryCast(row.Cells(0).FindControl("txtWarranty"), TextBox)

        txtWarranty.Text = code
        gvWarranty.DataSource = Nothing
        gvWarranty.DataBind()
        gvWarranty.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchWarranty();", True)
    End Sub

    ''' <summary>
    ''' Fills the close-document grid with this order's lines that still have open quantity, sorted
    ''' by item name. Lines with openQty of 0 or less are left out, so an order with nothing open
    ''' binds an empty grid. The transaction number is trimmed and escaped before it is embedded.
    ''' </summary>
    Public Sub PopulateForClosing()
        Dim dtForClosing As New DataTable
        Dim db As New BasePage
        Dim strSQL As String = ""

        strSQL = "select itemcd, " & _
                 "       itemnm, " & _
                 "       solID, " & _
                 "       openQty " & _
                 "from SalesOrderl Where transno = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' " & _
                 "   and openQty > 0 Order by itemnm "
        dtForClosing = db.GetSQLQuery(strSQL, Session("dbName"))

        gvCloseDocumentList.DataSource = dtForClosing
        gvCloseDocumentList.DataBind()
    End Sub

    ''' <summary>
    ''' Runs once per row of the close-document grid and fills only data rows, skipping header and
    ''' footer rows. The SOClosing query runs again for every data row, so five open lines mean five
    ''' identical queries.
    ''' </summary>
    Protected Sub OnRowCloseDocumentDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvCloseDocumentList.RowDataBound
        Dim dtSOClosing As New DataTable
        Dim db As New BasePage
        Dim strSQL As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim cboGvReason As DropDownList = DirectCast(e.Row.FindControl("cboGvReason"), DropDownList)

            strSQL = "select code,name from SOClosing Order by name "
            dtSOClosing = db.GetSQLQuery(strSQL, Session("dbName"))
            cboGvReason.DataSource = dtSOClosing
            ' Both the shown text and the value are the code column. The name column only decides
            ' the sort order.
            cboGvReason.DataTextField = "code"
            cboGvReason.DataValueField = "code"
            cboGvReason.DataBind()

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the Print dropdown from active report layouts for module 34 and the current
    ''' document type. Clearing ulPrint first keeps repeated calls from stacking duplicate menu
    ''' entries.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim db As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim script As String = ""

        ulPrint.Controls.Clear()

        ' Only the first character of the selected document type is compared. Mid is 1-based, so a
        ' selected value "AB" matches layouts whose docType is 'A'.
        strSQL = "SELECT layoutID, " & _
                "        layoutName FROM RPTLOUT Where isActive=1 " & _
                "     and moduleID = '" & 34 & "' " & _
                "     and docType = '" & Mid(cboDocType.SelectedValue, 1, 1) & "' "
        dt = db.GetSQLQuery(strSQL, Session("dbName"))

        For Each row In dt.Rows
            ' Each layout becomes a list item whose link opens PrintReportForm in a new window.
            ' The link passes the module as m, the layout ID as l and the trimmed transaction
            ' number as t.
            script = "<li style='padding-6'>" & _
                      "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 34 & "&l=" & row("layoutID") & "&t=" & Trim(txtTransNo.Text) & """); return false;'>  " & _
                      "         <div class='dropdown-message small'>" & row("layoutName") & "</div> " & _
                      "       </a> " & _
                      "       <div class='dropdown-divider'></div>  " & _
                      " </li> "
            ulPrint.Controls.Add(New LiteralControl(script))
        Next

    End Sub

    ''' <summary>
    ''' Runs at the panel's Init on every request, including postbacks. Dynamic controls therefore
    ''' exist before view state and posted values are loaded, which lets typed values survive round
    ''' trips.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        'Get the UDF, if with values, create a column for it in the top portion and a column in the GridView
        ' also a textbox at the end in adding record.

        If Trim(Session("dbName")) = "" Then Exit Sub
        ' Header controls are built into pnlUDF, where ViewData, ClearFields and EnableFields
        ' later find them by ID. Line controls are added as grid columns.
        CreateHeaderUDF()
        CreateLineUDF()

    End Sub

    ''' <summary>
    ''' For each active header UDF, builds a form-group div holding a label and an input, and adds
    ''' the div to pnlUDF. The input is a text box for validationType "N" or a dropdown for "V",
    ''' with the ID "txtU_" or "cboU_" followed by aliasID. When no UDFs exist, the UDF cell is
    ''' hidden and the main cell takes the full width.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim dt As DataTable = New DataTable
        Dim strSQL As String = ""
        dt = CustomFields(g_TableName)
        If dt.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each row In dt.Rows
                Dim myDiv As HtmlGenericControl = New HtmlGenericControl("div")
                myDiv.ID = "myDiv" & row("aliasID")
                myDiv.Attributes.Add("class", "form-group")

                'Create the Label and add it to the div
                Dim l As New Label
                l.ID = "lblU_" & row("aliasID") & ""
                l.Text = row("descr")
                l.Attributes.Add("for", "txtU_" & row("aliasID"))
                myDiv.Controls.Add(l)

                ' For a validationType other than "N" or "V", the div gets only its label and no
                ' input.
                Select Case row("validationType")
                    Case "N"
                        Dim t As New TextBox
                        t.ID = "txtU_" & row("aliasID") & ""
                        t.CssClass = "form-control"
                        t.Text = "" 'Use different columns for multiple UDF
                        ' datatype picks the input kind: "A" is single line, "T" is multi-line,
                        ' "N" is an HTML number input, and "D" is date or time depending on
                        ' structuretype. An unknown structuretype falls back to date, and other
                        ' datatypes keep the default single-line box.
                        Select Case row("datatype")
                            Case "A"
                                t.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                t.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                t.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        t.Attributes.Add("type", "date")
                                    Case "T"
                                        t.Attributes.Add("type", "time")
                                    Case Else
                                        t.Attributes.Add("type", "date")
                                End Select
                        End Select
                        myDiv.Controls.Add(t)
                    Case "V"
                        Dim cboUDF As New DropDownList
                        cboUDF.ID = "cboU_" & row("aliasID")
                        ' The list items come from the field's value list, and index 0 then
                        ' preselects the first entry.
                        PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))
                        cboUDF.CssClass = "form-control"
                        cboUDF.SelectedIndex = 0
                        myDiv.Controls.Add(cboUDF)
                End Select
                pnlUDF.Controls.Add(myDiv)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds one empty TemplateField column per active line UDF, with descr as the header text. That
    ''' header text is the only link gvlist_RowCreated uses to decide which cell receives each
    ''' field's control.
    ''' </summary>
    Public Sub CreateLineUDF()
        Dim dt As DataTable = New DataTable
        Dim db As BasePage = New BasePage
        Dim strSQL As String = ""
        dt = CustomFields(g_TableNameLine)
        If dt.Rows.Count > 0 Then
            For Each row In dt.Rows
                Dim col As New TemplateField
                col.HeaderText = row("descr")
                gvList.Columns.Add(col)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the active UDF definitions for one table ID. Callers pass g_TableName for header
    ''' fields and g_TableNameLine for line fields. Nothing is cached, so every call queries again.
    ''' A table with no active fields yields zero rows, which callers treat as "no UDFs".
    ''' </summary>
    Public Function CustomFields(tableID As String) As DataTable
        '*** Get the UDF, if with values, create a column for it in the top portion and a column in the GridView
        ' also a textbox at the end in adding record.
        Dim dt As DataTable = New DataTable
        Dim db As BasePage = New BasePage
        Dim strSQL As String = ""
        strSQL = "Select tableID, " & _
                 "       fieldID, " & _
                 "       aliasID, " & _
                 "       descr, " & _
                 "       datatype, " & _
                 "       structureType, " & _
                 "       typeSize, " & _
                 "       validationType, " & _
                 "       isActive, " & _
                 "       notNull " & _
                 "from OUDF Where isActive = 1 " & _
                 "   and tableID = '" & tableID & "' "
        dt = db.GetSQLQuery(strSQL, Session("dbName"))
        Return dt
    End Function

    ''' <summary>
    ''' Replaces the dropdown's items with the value list for one table and field, ordered by
    ''' indexID. descr is the shown text and fldvalue the value. Clearing first means refilling the
    ''' same list never duplicates entries.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim dt As DataTable = New DataTable
        Dim db As BasePage = New BasePage
        Dim strSQL As String = ""
        strSQL = "select fldvalue, " &
                 "       descr " &
                 "from UDF1 where tableID='" & tableID & "' " &
                 "   and fieldID = '" & fieldID & "' Order by indexID "
        dt = db.GetSQLQuery(strSQL, Session("dbName"))
        cboUDF.Items.Clear()
        For Each row In dt.Rows
            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next
    End Sub

    ''' <summary>
    ''' Runs whenever a gvList row is created, including when rows are rebuilt on postback, so the
    ''' per-line UDF controls exist before posted values load. Each field's control goes into the
    ''' cell whose position matches the header cell with the same text as descr.
    ''' </summary>
    Protected Sub gvlist_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dt As DataTable = New DataTable
        Dim db As BasePage = New BasePage
        Dim strSQL As String = ""
        If (e.Row.RowType = DataControlRowType.DataRow) Then
            dt = CustomFields(g_TableNameLine)
            For Each row In dt.Rows
                Select Case row("validationType")
                    Case "N"
                        Dim ctrlPosition As Integer = 0
                        '************************
                        '*** Line Textbox
                        '************************
                        Dim t As New TextBox
                        t.ID = "txtU_" & row("aliasID")

                        Select Case row("datatype")
                            Case "A"
                                t.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                t.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                t.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        t.Attributes.Add("type", "date")
                                    Case "T"
                                        t.Attributes.Add("type", "time")
                                    Case Else
                                        t.Attributes.Add("type", "date")
                                End Select
                        End Select
                        '************************
                        Dim row1 As GridViewRow = gvList.HeaderRow
                        ' ctrlPosition counts every header cell, so it equals the column index. If
                        ' descr matches the fourth header cell, the text box goes into
                        ' e.Row.Cells(3).
                        For Each cell As DataControlFieldCell In row1.Cells
                            If cell.Text = row("descr") Then
                                e.Row.Cells(ctrlPosition).Controls.Add(t)
                            End If
                            ctrlPosition += 1
                        Next
                    Case "V"
                        Dim ctrlPosition As Integer = 0
                        '************************
                        '*** Line Dropdown
                        '************************
                        Dim cboUDF As New DropDownList
                        cboUDF.ID = "cboU_" & row("aliasID")
                        PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))
                        cboUDF.SelectedIndex = 0
                        '************************
                        Dim row1 As GridViewRow = gvList.HeaderRow
                        ' The dropdown is placed the same way as the text box. Unlike the header
                        ' version, it gets no CSS class.
                        For Each cell As DataControlFieldCell In row1.Cells
                            If cell.Text = row("descr") Then
                                e.Row.Cells(ctrlPosition).Controls.Add(cboUDF)
                            End If
                            ctrlPosition += 1
                        Next
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles a quantity change on a line. If the line is a BOM parent (lblBomID not "0"), one
    ''' serializable transaction first rescales each component line to its per-unit BOM quantity
    ''' times the new parent quantity. It then updates the parent line, commits and reloads the
    ''' items. For other lines, the opened transaction is rolled back without any change.
    ''' </summary>
    Protected Sub OnTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim db As New BasePage

        Dim sqlconn As New MySqlConnection
        Dim sqlcmd As New MySqlCommand
        sqlconn = db.GetConnection(Session("dbName"))
        sqlconn.Open()

        Dim txn As MySqlTransaction
        txn = sqlconn.BeginTransaction(IsolationLevel.Serializable)

        With sqlcmd
            .Connection = sqlconn
            .Transaction = txn
        End With

        Dim qty = CType(sender, TextBox).Text.ToString()
        ' The line's grid row is reached through the text box's NamingContainer. The item code is
        ' read from cell 1 of that row.
        Dim row As GridViewRow = CType(CType(sender, TextBox).NamingContainer, GridViewRow)

        Dim itemcode As String = row.Cells(1).Text
        Dim bomID As String = CType(row.FindControl("lblBomID"), Label).Text.ToString()

        If bomID <> "0" Then
            Try
                ' CDbl parses the entry, and InvariantCulture formatting yields a dot-decimal
                ' literal for the SQL text. For example, an entry of "2" gives a component needing
                ' 3 per unit a childQty of 6. A non-numeric entry throws here and reaches the
                ' Catch.
                Dim qtyValue As String = CDbl(qty).ToString(CultureInfo.InvariantCulture)
                ' The WHERE clause filters on B's columns, so only components that already have an
                ' order line for this user and Session("transNo") come back. The GROUP BY leaves
                ' one row per item and BOM.
                strSQL = "SELECT (A.qty * " & qtyValue & ") AS childQty, " & _
                         "       B.itemcd, " & _
                         "       B.usercd FROM bomrawmaterials A LEFT JOIN salesorderl B ON A.itemcode = B.itemcd " & _
                         "                        AND A.bomID = B.bomID WHERE A.bomID = @bomID AND B.usercd = @usercd " & _
                         "AND B.transNo = @transNo " & _
                         "GROUP BY B.itemcd, B.bomID"
                If sqlconn.State <> ConnectionState.Open Then sqlconn.Open()
                sqlcmd.CommandText = strSQL
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@bomID", bomID)
                sqlcmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                sqlcmd.Parameters.AddWithValue("@transNo", Session("transNo"))
                Using da As New MySqlDataAdapter(sqlcmd)
                    da.Fill(dt)
                End Using
                ' Each component line is matched by item, user, transaction and BOM ID. Both qty
                ' and openQty get the new value, so the open quantity resets to the full quantity.
                For Each dr In dt.Rows
                    strSQL = "UPDATE salesorderl SET qty = @childQty, " & _
                             "    openQty = @childQty " & _
                             "WHERE itemcd = @itemcd " & _
                             "AND usercd = @usercd " & _
                             "AND transNo = @transNo " & _
                             "AND bomID = @bomID "
                    sqlcmd.CommandText = strSQL
                    sqlcmd.CommandType = CommandType.Text
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("@childQty", dr("childQty"))
                    sqlcmd.Parameters.AddWithValue("@itemcd", dr("itemcd"))
                    sqlcmd.Parameters.AddWithValue("@usercd", dr("usercd"))
                    sqlcmd.Parameters.AddWithValue("@transNo", Session("transNo"))
                    sqlcmd.Parameters.AddWithValue("@bomID", bomID)
                    sqlcmd.ExecuteNonQuery()
                Next

                'Update SalesOrderl row for the Bom table

                strSQL = "UPDATE salesorderl SET qty = @qty, " & _
                         "    openQty = @qty " & _
                         "WHERE itemcd = @itemcd " & _
                         "AND usercd = @usercd " & _
                         "AND transNo = @transNo "

                ' The parent update matches by item code, user and transaction only, and passes
                ' the quantity as the raw text from the box.
                sqlcmd.CommandText = strSQL
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@qty", qty)
                sqlcmd.Parameters.AddWithValue("@itemcd", itemcode)
                sqlcmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                sqlcmd.Parameters.AddWithValue("@transNo", Session("transNo"))
                sqlcmd.ExecuteNonQuery()
                ' The commit comes after every component and the parent are updated, so a failure
                ' at any step leaves none of the updates stored.
                txn.Commit()

                sqlcmd.Dispose()
                sqlconn.Close()

                PopulateItems(Nothing)
            Catch ex As Exception
                ' Rollback runs only while the connection is still open. After an error the grid
                ' is not reloaded and only the popup message is shown.
                If sqlconn.State = ConnectionState.Open Then txn.Rollback()
                sqlconn.Close()
                ShowPopupMessage("Error updating Child Quantity.", "Error")
                Exit Sub
            End Try
        Else
            ' A non-BOM line gets no update in this handler.
            txn.Rollback()
            sqlconn.Close()
        End If
    End Sub


    ''' <summary>
    ''' Binds the nested gvLine grid in each data row of the copy-from grid. The row's DataKey is a
    ''' quotation number, and the nested grid lists that quotation's lines with their open
    ''' quantities. This costs one query per quotation row.
    ''' </summary>
    Protected Sub OnRowDataBoundLine(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim transno As String = gvCopyFrom.DataKeys(e.Row.RowIndex).Value.ToString()

            Dim gridView As GridView = TryCast(e.Row.FindControl("gvLine"), GridView)
            gridView.DataSource = GetSQLine(String.Format("SELECT transno, " & _
                                        "       itemcd, " & _
                                        "       itemnm, " & _
                                        "       openQty, " & _
                                        "       sqlID " & _
                                        "FROM salesquotationl WHERE transno ='{0}'", MySqlHelper.EscapeString(transno)))
            gridView.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Runs a prepared query string against the session's database and returns the resulting table.
    ''' </summary>
    Public Function GetSQLine(query As String) As DataTable
        Dim db As BasePage = New BasePage
        Return db.GetSQLQuery(query, Session("dbName"))
    End Function


End Class
