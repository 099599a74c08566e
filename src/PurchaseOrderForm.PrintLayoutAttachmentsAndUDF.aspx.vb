Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Copies the code picked in the dimension search grid into one of the five dimension boxes on
    ''' the item line that opened the search, then clears and hides the search grid.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim dimCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim dimensionCode = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblGvRow = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' The hidden lblGvRow label holds the index of the gvList row being edited, so CInt("3")
        ' selects gvList.Rows(3); text that is not a whole number throws here.
        Dim currentRow As GridViewRow = gvList.Rows(CInt(lblGvRow.Text))

        Dim txtOcrCode = TryCast(currentRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 = TryCast(currentRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 = TryCast(currentRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 = TryCast(currentRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 = TryCast(currentRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' The label text is compared with the numeric cases, so "1" to "5" choose a box; any other
        ' number changes no box.
        Select Case dimensionCode.Text
            Case 1
                txtOcrCode.Text = dimCode
            Case 2
                txtOcrCode2.Text = dimCode
            Case 3
                txtOcrCode3.Text = dimCode
            Case 4
                txtOcrCode4.Text = dimCode
            Case 5
                txtOcrCode5.Text = dimCode
        End Select

        ' Binding to Nothing empties the search grid so old results are not shown the next time it
        ' opens.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False

        ' Registered under the "Pop" key, which other handlers here also use; in one request only
        ' the first script block registered with a given type and key is written to the page.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Both paths go through GetFullPath, which resolves "." and ".." segments, and the root gets
    ''' exactly one trailing separator. For example, root "C:\Up\B1\PurchaseOrderForm" becomes
    ''' "C:\Up\B1\PurchaseOrderForm\", so a sibling such as "C:\Up\B1\PurchaseOrderFormX\a.pdf" does
    ''' not match, while "...\PurchaseOrderForm\T1\a.pdf" does. The comparison ignores case.
    ''' </summary>
    Private Function IsInsideFolder(baseFolder As String, target As String) As Boolean
        Dim root As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(target)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string. Other text is escaped for a MySQL string literal, so the
    ''' result must still be wrapped in single quotes by the caller.
    ''' </summary>
    Private Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)
    End Function

    ''' <summary>
    ''' Rebuilds the print drop-down with one entry per active layout for module 23 and the first
    ''' character of the selected document type.
    ''' </summary>
    Sub GetPrintLayout()
        Dim SL As New BasePage
        Dim oTbl As New DataTable
        Dim mySQL As String = ""
        Dim myHTML As String = ""

        ' Clearing first keeps repeated calls from stacking duplicate entries.
        ulPrint.Controls.Clear()

        mySQL = "SELECT layoutID, " _
              & "        layoutName" _
              & " FROM RPTLOUT " _
              & "Where isActive=1 " _
              & "     and moduleID = '" & 23 & "' " _
              & "     and docType = '" & SqlText(Mid(cboDocType.SelectedValue, 1, 1)) & "' "
        oTbl = SL.GetSQLQuery(mySQL, Session("dbName"))

        For Each p In oTbl.Rows
            ' Each entry opens PrintReportForm in a new window with m (module), l (layout ID) and
            ' t (trimmed transaction number) in the query string; "return false" stops the "#"
            ' link from navigating.
            myHTML = "<li style='padding-6'>" _
                   & "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 23 & "&l=" & p.Item("layoutID") & "&t=" & Trim(txtTransNo.Text) & """); return false;'>  " _
                   & "         <div class='dropdown-message small'>" & p.Item("layoutName") & "</div> " _
                   & "       </a> " _
                   & "       <div class='dropdown-divider'></div>  " _
                   & " </li> "
            ulPrint.Controls.Add(New LiteralControl(myHTML))
        Next

    End Sub

    Protected Sub UploadFileAttachment_Click(sender As Object, e As EventArgs)
        FileUploadAttachment()
    End Sub
    ''' <summary>
    ''' Saves the uploaded file under Uploads/&lt;branch&gt;/PurchaseOrderForm/&lt;transaction
    ''' number&gt;/ and records it in FileAttachment. When no file was chosen, nothing is saved and
    ''' no message is shown, but the upload dialog is still hidden.
    ''' </summary>
    Sub FileUploadAttachment()
        Dim myTransNo As String = txtTransNo.Text
        Dim brCode As String = Session("brcode")
        Dim mUserCD As String = Session("usercd")
        Dim mySQL As String = ""

        Dim SL As New BasePage
        Dim oTbl As New DataTable
        Dim sqlConn As New MySql.Data.MySqlClient.MySqlConnection
        Dim sqlComm As New MySql.Data.MySqlClient.MySqlCommand
        Dim sqlTrans As MySql.Data.MySqlClient.MySqlTransaction
        Dim sqlDA As New MySql.Data.MySqlClient.MySqlDataAdapter
        Dim objDS As New DataSet

        'Magic Open Connection
        sqlConn = SL.GetConnection(Session("dbName"))
        sqlConn.Open()
        sqlTrans = sqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        'Magic Open Connection

        With sqlComm
            .Connection = sqlConn
            .Transaction = sqlTrans
        End With
        Try
            If FileUploadAttatchement.HasFile Then
                ' The file type is checked before any folder is created or file written.
                If BasePage.IsBlockedUpload(FileUploadAttatchement.FileName) Then
                    Throw New InvalidOperationException("File type not allowed.")
                End If
                Dim saveLocation As String
                Dim mPath As String

                saveLocation = Server.MapPath("~/Uploads/" & brCode & "/PurchaseOrderForm/" & myTransNo & "/")

                mPath = saveLocation
                ' The check uses the final file path, so a transaction number whose segments
                ' resolve outside the module folder is refused before any folder is created.
                ' Path.GetFileName drops any folder part sent with the file name.
                If Not IsInsideFolder(Server.MapPath("~/Uploads/" & brCode & "/PurchaseOrderForm/"), mPath & Path.GetFileName(FileUploadAttatchement.FileName)) Then
                    Throw New InvalidOperationException("Invalid transaction number.")
                End If
                If Not Directory.Exists(mPath) Then
                    Directory.CreateDirectory(mPath)
                End If

                FileUploadAttatchement.SaveAs(mPath & Path.GetFileName(FileUploadAttatchement.FileName))
                Dim mFileName As String
                Dim myFilePath As String
                mFileName = Path.GetFileName(FileUploadAttatchement.FileName)
                myFilePath = "Uploads/" & brCode & "/PurchaseOrderForm/" & myTransNo & "/" & mFileName & ""

                ' The stored path has no "~/" or leading slash; populateFileUpload adds "../" when
                ' listing it.
                mySQL = "Insert Into FileAttachment(parentModule, " _
                      & "transNo, " _
                      & "addedbyUser, " _
                      & "dtAdded, " _
                      & "file, " _
                      & "FilePath)" _
                      & "Values( " _
                      & "'PurchaseOrderForm', " _
                      & "'" & SqlText(myTransNo) & "', " _
                      & "'" & SqlText(mUserCD) & "', " _
                      & "now(), " _
                      & "'" & SqlText(mFileName) & "', " _
                      & "'" & SqlText(myFilePath) & "')"
                ' RunSQL is given only the SQL and database name, not sqlComm, so this insert is
                ' not sent through sqlTrans.
                SL.RunSQL(mySQL, Session("dbName"))

                sqlDA.Dispose()
                sqlComm.Dispose()
                sqlConn.Close()

                ShowPopupMessage("File Successfully Saved!", "Saved!")

            End If
        Catch ex As Exception
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
        Finally
            ' Runs on success and failure alike; closing the connection again after the close in
            ' the Try block is allowed.
            sqlTrans.Dispose()
            sqlConn.Close()
        End Try
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideclickUpload();", True)

    End Sub

    ''' <summary>
    ''' Loads the attachments of the current transaction number into the attachment grid.
    ''' </summary>
    Sub populateFileUpload()

        Dim oTbl As New DataTable
        Dim SL As New BasePage
        Dim mySQL As String = ""
        Dim myTranNo As String = txtTransNo.Text

        ' For example, the stored value "Uploads/B1/PurchaseOrderForm/T1/a.pdf" is returned as
        ' "../Uploads/B1/PurchaseOrderForm/T1/a.pdf".
        mySQL = "Select id,file,Concat('../',filePath) as filePath from fileattachment where parentModule = 'PurchaseOrderForm' " _
               & " AND transNo = '" & SqlText(myTranNo) & "'"
        oTbl = SL.GetSQLQuery(mySQL, Session("dbName"))

        gvlistFileAttachment.DataSource = oTbl
        gvlistFileAttachment.DataBind()

    End Sub
    ''' <summary>
    ''' The grid is filled on the server first, then clickUpload opens the dialog in the browser.
    ''' </summary>
    Protected Sub uploadModal_Click(sender As Object, e As EventArgs)
        populateFileUpload()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "clickUpload();", True)
    End Sub
    ''' <summary>
    ''' The custom-field controls are built during Init on every request, so they exist before view
    ''' state and posted values are loaded; the save code then finds them with FindControl and reads
    ''' what the user entered. Nothing is built when no database name is in the session.
    ''' </summary>
    Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub
    Sub CreateHeaderUDF()
        Dim oTbl As New DataTable
        Dim mySQL As String = ""

        ' With no active header fields, the main cell takes the full width and the custom-field
        ' cell is hidden.
        oTbl = CustomFields(g_TableName)
        If oTbl.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each row In oTbl.Rows
                Dim myDiv As New HtmlGenericControl("div")
                ' The IDs "txtU_" and "cboU_" plus aliasID are the names the save code looks up,
                ' so they must stay in step with it.
                myDiv.ID = "myDiv" & row.Item("aliasID")
                myDiv.Attributes.Add("class", "form-group")

                Dim myLabel As New Label
                myLabel.ID = "lblU_" & row.Item("aliasID") & ""
                myLabel.Text = row.Item("descr")
                myLabel.Attributes.Add("for", "txtU_" & row.Item("aliasID"))
                myDiv.Controls.Add(myLabel)

                ' Validation type "N" gives a text box and "V" a drop-down; any other type adds
                ' only the label.
                Select Case row.Item("validationType")
                    Case "N"
                        Dim myControl As New TextBox
                        myControl.ID = "txtU_" & row.Item("aliasID") & ""
                        myControl.CssClass = "form-control"
                        myControl.Text = ""

                        ' Data type "D" becomes a time input only for structure type "T" and a
                        ' date input otherwise. Data types other than A, T, N and D keep a plain
                        ' single-line box.
                        Select Case row.Item("datatype")
                            Case "A" : myControl.TextMode = TextBoxMode.SingleLine
                            Case "T" : myControl.TextMode = TextBoxMode.MultiLine
                            Case "N" : myControl.Attributes.Add("type", "number")
                            Case "D"
                                ' DataRow column lookup falls back to a case-insensitive match, so
                                ' "structuretype" reads the structureType column.
                                Select Case row.Item("structuretype")
                                    Case "D" : myControl.Attributes.Add("type", "date")
                                    Case "T" : myControl.Attributes.Add("type", "time")
                                    Case Else : myControl.Attributes.Add("type", "date")
                                End Select
                        End Select

                        myDiv.Controls.Add(myControl)

                    Case "V"
                        'cbo
                        Dim myDDL As New DropDownList
                        myDDL.ID = "cboU_" & row.Item("aliasID")
                        PopulateDropDownUDF(myDDL, row.Item("tableID"), row.Item("FieldID"))
                        myDDL.CssClass = "form-control"
                        myDDL.SelectedIndex = 0

                        myDiv.Controls.Add(myDDL)
                End Select

                pnlUDF.Controls.Add(myDiv)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds one empty template column per active line-level field, titled with its description.
    ''' gvlist_RowCreated later places the input controls by matching these titles.
    ''' </summary>
    Sub CreateLineUDF()
        Dim oTbl As New DataTable
        Dim SL As New BasePage
        Dim mySQL As String = ""
        Dim colfield As TemplateField

        oTbl = CustomFields(g_TableNameLine)

        If oTbl.Rows.Count > 0 Then
            For Each row In oTbl.Rows
                colfield = New TemplateField()
                colfield.HeaderText = row.Item("descr")
                gvList.Columns.Add(colfield)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the active field definitions for one table ID; the table has no rows when none are
    ''' defined.
    ''' </summary>
    Function CustomFields(tableID As String) As DataTable
        Dim oTbl As New DataTable
        Dim SL As New BasePage
        Dim mySQL As String = ""

        mySQL = "Select tableID, " _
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
              & " and tableID = '" & SqlText(tableID) & "' "
        oTbl = SL.GetSQLQuery(mySQL, Session("dbName"))

        Return oTbl
    End Function
    ''' <summary>
    ''' Replaces the list items with the value rows in indexID order, showing descr and posting
    ''' fldvalue.
    ''' </summary>
    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim oTbl As New DataTable
        Dim SL As New BasePage
        Dim mySQL As String = ""

        mySQL = "select fldvalue, " _
              & "       descr from UDF1 " _
              & "where tableID='" & SqlText(tableID) & "' " _
              & "   and fieldID = '" & SqlText(fieldID) & "' " _
              & "Order by indexID "
        oTbl = SL.GetSQLQuery(mySQL, Session("dbName"))

        cboUDF.Items.Clear()
        For Each row In oTbl.Rows
            cboUDF.Items.Add(New System.Web.UI.WebControls.ListItem(row.Item("descr"), row.Item("fldvalue")))
        Next
    End Sub


    ''' <summary>
    ''' For each data row, the line-level field definitions are read again, and every "V" field runs
    ''' its own query for the drop-down values.
    ''' </summary>
    Protected Sub gvlist_RowCreated(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated
        Dim myTbl As New DataTable
        Dim SL As New BasePage
        Dim mySQL As String = ""

        If (e.Row.RowType = DataControlRowType.DataRow) Then
            myTbl = CustomFields(g_TableNameLine)
            For Each row In myTbl.Rows
                Dim txtID As Integer

                Select Case row.Item("validationType")
                    Case "N"
                        txtID = 0
                        Dim myControl As New TextBox
                        myControl.ID = "txtU_" & row.Item("aliasID")
                        Select Case row.Item("datatype")
                            Case "A" : myControl.TextMode = TextBoxMode.SingleLine
                            Case "T" : myControl.TextMode = TextBoxMode.MultiLine
                            Case "N" : myControl.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row.Item("structuretype")
                                    Case "D" : myControl.Attributes.Add("type", "date")
                                    Case "T" : myControl.Attributes.Add("type", "time")
                                    Case Else : myControl.Attributes.Add("type", "date")
                                End Select
                        End Select
                        ' The column is found by walking the header cells and counting positions
                        ' until a header's text equals the field description. For example, with
                        ' headers "Item", "Qty", "Color" and descr "Color", the index reaches 2
                        ' and the control goes into e.Row.Cells(2). A description that matches no
                        ' header adds no control.
                        Dim gvRow As GridViewRow = gvList.HeaderRow
                        For Each tField As DataControlFieldCell In gvRow.Cells
                            If tField.Text = row.Item("descr") Then
                                e.Row.Cells(txtID).Controls.Add(myControl)
                            End If
                            txtID += 1
                        Next

                    ' Same placement rule as the text box case, using a drop-down filled from the
                    ' field's value list.
                    Case "V"
                        'cbo
                        Dim cboID As Integer
                        cboID = 0
                        Dim myDDL As New DropDownList
                        myDDL.ID = "cboU_" & row.Item("aliasID")
                        PopulateDropDownUDF(myDDL, row.Item("tableID"), row.Item("FieldID"))
                        myDDL.SelectedIndex = 0
                        Dim gvRow As GridViewRow = gvList.HeaderRow
                        For Each tField As DataControlFieldCell In gvRow.Cells
                            If tField.Text = row.Item("descr") Then
                                e.Row.Cells(cboID).Controls.Add(myDDL)
                            End If
                            cboID += 1
                        Next

                End Select
            Next

        End If
    End Sub
End Class
