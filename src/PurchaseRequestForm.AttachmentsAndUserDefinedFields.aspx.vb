Imports System.Data
Imports System.EventArgs
Imports Controls_WebUtilities
Imports System.IO
Imports System.Drawing
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class PurchaseRequestForm
     Inherits System.Web.UI.Page

#Region "DimensionList"



    ''' <summary>
    ''' Copies the code of the picked dimension into one of five dimension boxes on a row of gvList.
    ''' The label lblGvDimcoded says which box (1 to 5), and lblGvRow gives the gvList row index.
    ''' For example, a dimension number of "3" and a row of "2" put Code into txtOcrCode3 of
    ''' gvList.Rows(2).
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim Code As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim DimensionN As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim RowNum As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)


        Dim txtDimensionCode As TextBox
        Dim txtDimensionCode2 As TextBox
        Dim txtDimensionCode3 As TextBox
        Dim txtDimensionCode4 As TextBox
        Dim txtDimensionCode5 As TextBox


        ' RowNum.Text must parse to a valid index into gvList.Rows, or this line throws before any
        ' box changes.
        Dim gridRow As GridViewRow = gvList.Rows(CInt(RowNum.Text))
        txtDimensionCode = TryCast(gridRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        txtDimensionCode2 = TryCast(gridRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        txtDimensionCode3 = TryCast(gridRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        txtDimensionCode4 = TryCast(gridRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        txtDimensionCode5 = TryCast(gridRow.Cells(0).FindControl("txtOcrCode5"), TextBox)


        ' Any dimension number other than 1 to 5 matches no case, so every box is left as it was.
        Select Case DimensionN.Text
            Case 1
                txtDimensionCode.Text = Code
            Case 2
                txtDimensionCode2.Text = Code
            Case 3
                txtDimensionCode3.Text = Code
            Case 4
                txtDimensionCode4.Text = Code
            Case 5
                txtDimensionCode5.Text = Code
        End Select

        ' Binding to Nothing empties the search grid before it is hidden, so stale results are
        ' gone the next time it opens; the client script then closes the dimension popup.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

#End Region

#Region "File UPLOAD"
    ''' <summary>
    ''' The button handler only delegates, so the upload logic can run apart from the click event.
    ''' </summary>
    Protected Sub UploadFileAttachment_Click(sender As Object, e As EventArgs)
        FileUploadAttachment()
    End Sub

    ''' <summary>
    ''' Saves the posted file under Uploads/&lt;brcode&gt;/PurchaseRequestForm/&lt;transNo&gt;/ and
    ''' records it in FileAttachment. Any exception, including the two raised here, ends in the
    ''' Catch popup. The HideclickUpload script is registered whether the upload succeeds, fails or
    ''' no file was posted.
    ''' </summary>
    Sub FileUploadAttachment()
        Dim transNo As String = txtTransNo.Text

        Dim brcode As String = CType(Session("brcode"), String)
        Dim usercd As String = CType(Session("usercd"), String)
        Dim strSQL As String = ""
        Dim baseP As New BasePage

        Dim dtSigCount As New DataTable

        Dim cn As New MySql.Data.MySqlClient.MySqlConnection
        Dim Cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim Traanssaction As MySql.Data.MySqlClient.MySqlTransaction
        Dim mydata As New MySql.Data.MySqlClient.MySqlDataAdapter
        Dim data As New DataSet

        ' The connection and its transaction are attached to Cmd. The insert below goes through
        ' baseP.RunSQL with the database name, not through Cmd.
        cn = baseP.GetConnection(Session("dbName"))
        cn.Open()
        Traanssaction = cn.BeginTransaction(IsolationLevel.ReadCommitted)

        With Cmd
            .Connection = cn
            .Transaction = Traanssaction
        End With
        Try

            ' With no posted file nothing is saved and no message appears, but the Finally block
            ' and the hide script still run.
            If FileUploadAttatchement.HasFile Then
                ' A blocked file name throws, so the user sees "Error:File type not allowed." and
                ' nothing is written to disk.
                If BasePage.IsBlockedUpload(FileUploadAttatchement.FileName) Then
                    Throw New InvalidOperationException("File type not allowed.")
                End If
                Dim ModulePath As String = Server.MapPath("~/Uploads/" & brcode & "/PurchaseRequestForm/")
                Dim UserPath As String = Server.MapPath("~/Uploads/" & brcode & "/PurchaseRequestForm/" & transNo & "/")
                Dim DirPath = UserPath

                ' Both the folder and the final file path must resolve inside the module folder.
                ' This runs before any directory is created. For example, a transNo of "..\x"
                ' resolves beside PurchaseRequestForm, not inside it, and is rejected as an
                ' invalid transaction number.
                If Not IsPathInsideFolder(DirPath, ModulePath) OrElse
                   Not IsPathInsideFolder(DirPath + System.IO.Path.GetFileName(FileUploadAttatchement.FileName), ModulePath) Then
                    Throw New ArgumentException("Invalid transaction number.")
                End If

                If Not System.IO.Directory.Exists(DirPath) Then
                    System.IO.Directory.CreateDirectory(DirPath)
                End If

                ' Path.GetFileName drops any directory part the browser sent with the name, so the
                ' file always lands directly in DirPath.
                FileUploadAttatchement.SaveAs(DirPath + System.IO.Path.GetFileName(FileUploadAttatchement.FileName))
                Dim FileName = System.IO.Path.GetFileName(FileUploadAttatchement.FileName)

                Dim FilePath As String = Nothing
                ' The stored path is relative and uses forward slashes; populateFileUpload adds
                ' '../' in front of it when listing.
                FilePath = "Uploads/" & brcode & "/PurchaseRequestForm/" & transNo & "/" & FileName

                ' Each text value is escaped before it is put inside single quotes, and now()
                ' takes the timestamp from the database server.
                strSQL = "Insert Into FileAttachment(parentModule, " + "transNo, " + "addedbyUser, " + "dtAdded, " + "file, " + "FilePath)" +
                         "" + "Values( 'PurchaseRequestForm', " + "'" & EscapeSqlValue(transNo) & "', " + "'" & EscapeSqlValue(usercd) & "', " + "now(), " + "'" & EscapeSqlValue(FileName) & "', " + "'" & EscapeSqlValue(FilePath) & "')"
                baseP.RunSQL(strSQL, Session("dbName"))

                mydata.Dispose()
                Cmd.Dispose()
                cn.Close()
                ShowPopupMessage("File Successfully Saved!", "Saved!")
            End If

        Catch ex As Exception
            ' Single quotes are removed from the exception text before it is passed to the popup.
            ShowPopupMessage("Error:" + Replace(ex.Message, "'", ""), "Not Saved!")
        Finally
            ' The Finally block runs on both success and failure, so the connection is closed even
            ' when an exception skipped the closes in the Try block.
            Traanssaction.Dispose()
            cn.Close()
        End Try
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideclickUpload();", True)
    End Sub
    ''' <summary>
    ''' Loads the attachments recorded for the current transNo into the attachment grid. The query
    ''' adds '../' in front of each stored relative path.
    ''' </summary>
    Sub populateFileUpload()
        Dim dt As New DataTable
        Dim baseP As New BasePage
        Dim strSQL As String = ""
        Dim transNo As String = txtTransNo.Text

        strSQL = "Select id,file,Concat('../',filePath) as filePath from fileattachment where parentModule = 'PurchaseRequestForm'  AND transNo = '" & EscapeSqlValue(transNo) & "'"
        dt = baseP.GetSQLQuery(strSQL, Session("dbName"))

        gvlistFileAttachmentPOForm.DataSource = dt
        gvlistFileAttachmentPOForm.DataBind()

    End Sub
    ''' <summary>
    ''' Refreshes the list first, so the modal that clickUpload opens shows the current attachments.
    ''' </summary>
    Protected Sub uploadModal_Click(sender As Object, e As EventArgs)
        populateFileUpload()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "clickUpload();", True)
    End Sub
#End Region

#Region "UDF"


    ''' <summary>
    ''' Dynamic controls must exist again on every request before postback data is loaded, so the
    ''' UDF controls are built during Init. They are skipped when the session has no database name.
    ''' </summary>
    Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If

    End Sub
    ''' <summary>
    ''' Builds one form-group div per active header field of g_TableName, holding a label and either
    ''' a textbox (validationType "N") or a dropdown ("V"). Any other validationType gives a div
    ''' with only the label. With no fields, the UDF cell is hidden and the main cell takes the full
    ''' width.
    ''' </summary>
    Sub CreateHeaderUDF()
        Dim tbl As New DataTable
        Dim strSQL As String = ""

        tbl = CustomFields(g_TableName)

        If tbl.Rows.Count = 0 Then
            tdMain.Style.Item("Width") = "100%"
            tdUDF.Style.Item("display") = "none"
            Exit Sub
        End If

        For Each row In tbl.Rows
            Dim div As New HtmlGenericControl("div")
            ' Control IDs are built from aliasID with the prefixes myDiv, lblU_, txtU_ and cboU_,
            ' so any code that reads the values back must use the same prefixes.
            div.ID = "myDiv" & row("aliasID")
            div.Attributes.Add("class", "form-group")

            Dim lbl As New Label
            lbl.ID = "lblU_" & row("aliasID") & ""
            lbl.Text = row("descr")
            lbl.Attributes.Add("for", "txtU_" & row("aliasID"))
            div.Controls.Add(lbl)


            Select Case row("validationType")
                Case "N" 'User Input
                    Dim txt As New TextBox
                    txt.ID = "txtU_" & row("aliasID") & ""
                    txt.CssClass = "form-control"
                    txt.Text = ""
                    ' "A" gives a single-line box and "T" a multi-line one. "N" and "D" set the
                    ' HTML input type, where "D" becomes time only when structuretype is "T" and
                    ' date otherwise. An unknown datatype leaves a plain textbox.
                    Select Case row("datatype")
                        Case "A" 'Alpha
                            txt.TextMode = TextBoxMode.SingleLine
                        Case "T" 'Alphanumirc
                            txt.TextMode = TextBoxMode.MultiLine
                        Case "N" 'Numeric
                            txt.Attributes.Add("type", "number")
                        Case "D" 'DateTime
                            Select Case row("structuretype")
                                Case "D"
                                    txt.Attributes.Add("type", "date")
                                Case "T"
                                    txt.Attributes.Add("type", "time")
                                Case Else
                                    txt.Attributes.Add("type", "date")
                            End Select
                    End Select
                    div.Controls.Add(txt)
                Case "V"
                    Dim cbo As New DropDownList
                    cbo.ID = "cboU_" & row("aliasID")
                    PopulateDropDownUDF(cbo, row("tableID"), row("FieldID"))
                    cbo.CssClass = "form-control"
                    cbo.SelectedIndex = 0
                    div.Controls.Add(cbo)
            End Select

            pnlUDF.Controls.Add(div)
        Next row
    End Sub
    ''' <summary>
    ''' Adds one empty TemplateField per active line field to gvList, with descr as the header.
    ''' gvlist_RowCreated later finds these columns by that header text.
    ''' </summary>
    Sub CreateLineUDF()
        Dim tbl As New DataTable
        Dim baseP As New BasePage
        Dim strSQL As String = ""

        tbl = CustomFields(g_TableNameLine)

        If tbl.Rows.Count > 0 Then
            For Each row In tbl.Rows
                Dim TempField As New TemplateField
                TempField.HeaderText = row("descr")
                gvList.Columns.Add(TempField)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Returns the active OUDF definitions for one table, with the columns the UDF builders read:
    ''' aliasID, descr, datatype, structureType, validationType, tableID and fieldID.
    ''' </summary>
    Function CustomFields(ByVal tableID As String) As DataTable
        Dim tbl As New DataTable
        Dim baseP As New BasePage

        Dim strSQL As String = ""

        strSQL = "Select tableID,        fieldID,        aliasID,        descr,        datatype,        structureType,        typeSize,        validationType,        isActive,        notNull from OUDF Where isActive = 1    and tableID = '" & EscapeSqlValue(tableID) & "' "
        tbl = baseP.GetSQLQuery(strSQL, Session("dbName"))

        Return tbl
    End Function

    ''' <summary>
    ''' Fills the list from UDF1 in indexID order, with descr shown and fldvalue as the value.
    ''' Clearing the items first means a repeated call does not add duplicates.
    ''' </summary>
    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim tbl As New DataTable
        Dim baseP As New BasePage

        Dim strSQL As String = ""

        strSQL = "select fldvalue,        descr from UDF1 where tableID='" & EscapeSqlValue(tableID) & "'    and fieldID = '" & EscapeSqlValue(fieldID) & "' Order by indexID "
        tbl = baseP.GetSQLQuery(strSQL, Session("dbName"))

        cboUDF.Items.Clear()
        For Each row In tbl.Rows
            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next

    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath, so segments such as '..' are resolved before the
    ''' comparison. Exactly one separator is forced onto the end of the base, so a sibling such as
    ''' PurchaseRequestForm2 fails the prefix test. The comparison ignores case.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal fullPath As String, ByVal baseFolder As String) As Boolean
        Dim basePath As String = System.IO.Path.GetFullPath(baseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim targetPath As String = System.IO.Path.GetFullPath(fullPath)
        Return targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string. Other values go through MySqlHelper.EscapeString so they
    ''' can be placed inside a single-quoted SQL literal.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)
    End Function

    ''' <summary>
    ''' For each data row, queries the line field definitions again and puts a fresh textbox or
    ''' dropdown into the column whose header text equals the field's descr. This means one OUDF
    ''' query per row, plus one UDF1 query per dropdown field.
    ''' </summary>
    Protected Sub gvlist_RowCreated(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowCreated
        Dim tbl As New DataTable
        Dim baseP As New BasePage
        Dim strSQL As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            tbl = CustomFields(g_TableNameLine)
            For Each row In tbl.Rows

                Select Case row("validationType")
                    Case "N" 'User Input
                        ' RowI counts header cells from zero, so it stays aligned with the index
                        ' into e.Row.Cells.
                        Dim RowI As Integer = 0
                        Dim txt As New TextBox
                        txt.ID = "txtU_" & row("aliasID")
                        Select Case row("datatype")
                            Case "A" 'Alpha
                                txt.TextMode = TextBoxMode.SingleLine
                            Case "T" 'Alphanumirc
                                txt.TextMode = TextBoxMode.MultiLine
                            Case "N" 'Numeric
                                txt.Attributes.Add("type", "number")
                            Case "D" 'DateTime
                                Select Case row("structuretype")
                                    Case "D"
                                        txt.Attributes.Add("type", "date")
                                    Case "T"
                                        txt.Attributes.Add("type", "time")
                                    Case Else
                                        txt.Attributes.Add("type", "date")
                                End Select
                        End Select

                        ' The match depends on CreateLineUDF having set HeaderText to descr. A
                        ' field with no matching header gets a control that is never added to the
                        ' row.
                        For Each colheader As DataControlFieldCell In gvList.HeaderRow.Cells
                            If colheader.Text = row("descr") Then
                                e.Row.Cells(RowI).Controls.Add(txt)
                            End If
                            RowI += 1
                        Next

                    Case "V"
                        Dim RowI As Integer = 0
                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & row("aliasID")

                        ' The dropdown gets the same UDF1 items as its header-level counterpart,
                        ' and its first item is selected.
                        PopulateDropDownUDF(cbo, row("tableID"), row("FieldID"))
                        cbo.SelectedIndex = 0
                        For Each colheader As DataControlFieldCell In gvList.HeaderRow.Cells
                            If colheader.Text = row("descr") Then
                                e.Row.Cells(RowI).Controls.Add(cbo)
                            End If
                            RowI += 1
                        Next

                End Select

            Next
        End If


    End Sub
#End Region

End Class
