Imports MySql.Data.MySqlClient
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.IO
Imports System.Web.UI.HtmlControls
Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page

    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        ' Stored as the text "True", while btnEditList_Click stores "False", so readers of this
        ' flag must compare against those strings.
        Session("EnableEdit") = "True"
        Dim qry As String = ""
        Dim ogoodsreturnl As New BasePage
        '' Update Grid View 
        For Each row As GridViewRow In gvList.Rows
            ' Only data rows carry the quantity and BOM controls read below.
            If row.RowType = DataControlRowType.DataRow Then
                ' The item code is read from the second cell's text, so that column must stay in
                ' position 1.
                Dim mItemCode As String = row.Cells(1).Text
                Dim mQtyTextBox As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim mQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim mBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim mBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                ' VB converts the label text to a number for this test, so lblBomID is expected to
                ' hold a numeric ID. UCase lets "fg" count as FG. Example: BOM ID "12" with class
                ' "FG" takes this branch, while BOM ID "0" falls to the plain update below.
                If mBomID.Text > 0 And UCase(mBomClass.Text) = "FG" Then
                    ' A row whose text box still equals its label is skipped, so only edited
                    ' quantities produce updates.
                    If mQtyTextBox.Text <> mQty.Text Then
                        If Not IsNumeric(mQtyTextBox.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemCode, "'", ""), "Invalid quantity")
                            ' The first invalid quantity ends the loop. Earlier rows' updates are
                            ' already written, and the reload and grid lock at the end do not run.
                            Exit Sub
                        Else
                            If mBomID.Text > 0 And UCase(mBomClass.Text) = "FG" Then
                                qry = "Update goodsreturnl set   qty = '" & CDbl(mQtyTextBox.Text) & "' where transno='" & "" & "' " & _
                                                             "       and brcode='" & Session("brcode") & "' " & _
                                                             "       and usercd='" & Session("usercd") & "' " & _
                                                             "       and itemcd='" & Replace(Trim(mItemCode), "'", "''") & "' " & _
                                                             "       and bomID='" & mBomID.Text & "' " & _
                                                             "       and bomClass='FG' "
                                ' This first update changes only the FG line itself, filtered by
                                ' its BOM ID and class FG.
                                ogoodsreturnl.RunSQL(qry, Session("dbName"))

                                'FG Multiply Item in BOMRawmaterial with value of mQtyTextBox.Text then update to ln.qty of RM records
                                qry = "Update goodsreturnl ln JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  set   ln.qty = (" & CDbl(mQtyTextBox.Text) & " * b.qty) where ln.transno='" & "" & "' " & _
                                                           "       and ln.brcode='" & Session("brcode") & "' " & _
                                                           "       and ln.usercd='" & Session("usercd") & "' " & _
                                                           "       and ln.bomID='" & mBomID.Text & "' " & _
                                                           "       and ln.bomClass='RM' "
                                ' The second update rescales every RM line of the same BOM to the
                                ' new FG quantity times the per-unit quantity in bomrawmaterials.
                                ' Example: an FG quantity of 3 with a raw material whose b.qty is
                                ' 2.5 sets that RM line to 7.5.
                                ogoodsreturnl.RunSQL(qry, Session("dbName"))
                            ElseIf mBomID.Text = 0 Then
                                qry = "Update goodsreturnl set   qty = '" & CDbl(mQtyTextBox.Text) & "' where transno='" & "" & "' " & _
                                               "       and brcode='" & Session("brcode") & "' " & _
                                               "       and usercd='" & Session("usercd") & "' " & _
                                               "       and itemcd='" & Replace(Trim(mItemCode), "'", "''") & "' "
                                ogoodsreturnl.RunSQL(qry, Session("dbName"))
                            End If
                        End If
                    End If
                Else
                    ' This branch handles BOM ID zero or any class other than FG. With no bomID
                    ' filter, every line of that item code for this user and branch gets the same
                    ' quantity.
                    If mQtyTextBox.Text <> mQty.Text Then
                        If Not IsNumeric(mQtyTextBox.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        Else
                            qry = "Update goodsreturnl set   qty = '" & CDbl(mQtyTextBox.Text) & "' where transno='" & "" & "' " & _
                                                           "       and brcode='" & Session("brcode") & "' " & _
                                                           "       and usercd='" & Session("usercd") & "' " & _
                                                           "       and itemcd='" & Replace(Trim(mItemCode), "'", "''") & "' "
                            ogoodsreturnl.RunSQL(qry, Session("dbName"))
                        End If
                    End If
                End If
            End If
        Next
        ' Reloading from the table shows the stored quantities, including RM lines rescaled above,
        ' before the text boxes are locked.
        PopulateItems()
        EnableDisableGvList(False)


        ' EnableDisableGvList(False) turned Edit List off, so it is switched back on here to allow
        ' another round of edits.
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False

    End Sub


    ''' <summary>
    ''' Toggles the row quantity boxes and column 8 together. Both branches hide AddItemLink and
    ''' disable Edit List, so a caller that wants Edit List usable must re-enable it afterwards, as
    ''' btnApplyChanges_Click does.
    ''' </summary>
    Public Sub EnableDisableGvList(mEnable As Boolean)
        If mEnable = True Then
            For Each row As Object In gvList.Rows
                ' The TryCast result is used without a null check, so every row in gvList.Rows
                ' needs a txtItemQty control.
                Dim mItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                mItemQty.Enabled = True
            Next
            ' Column 8 is addressed by position, so adding or reordering grid columns changes
            ' which column is shown.
            gvList.Columns(8).Visible = True
            AddItemLink.Visible = False
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else
            For Each row As Object In gvList.Rows
                Dim mItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                mItemQty.Enabled = False
            Next

            gvList.Columns(8).Visible = False
            AddItemLink.Visible = False
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

        End If
    End Sub

    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        Session("EnableEdit") = "False"
        ' The next two lines set the same button state that EnableDisableGvList(True) already
        ' sets.
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True

    End Sub

    ''' <summary>
    ''' Matches layouts on the first character of the selected doc type. Example: a selected value
    ''' "AB" matches layouts with docType "A". Each link opens the report page with module 25, the
    ''' layout ID and Session("transNo") rather than the text box value.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim newLayout As New BasePage
        Dim newDT As New DataTable
        Dim qry As String = ""
        Dim str As String = ""

        ' Clearing first keeps repeated calls from stacking duplicate menu entries.
        ulPrint.Controls.Clear()

        qry = "SELECT layoutID, " &
              "        layoutName FROM RPTLOUT Where isActive=1 " &
              "     and moduleID = '" & 25 & "' " &
              "     and docType = '" & Mid(cboDocType.SelectedValue, 1, 1) & "' "
        newDT = newLayout.GetSQLQuery(qry, Session("dbName"))
        For Each dr As Object In newDT.Rows
            str = "<li style='padding-6'>" &
                      "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 25 & "&l=" & dr("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " &
                      "         <div class='dropdown-message small'>" & dr("layoutName") & "</div> " &
                      "       </a> " &
                      "       <div class='dropdown-divider'></div>  " &
                      " </li> "
            ulPrint.Controls.Add(New LiteralControl(str))
        Next
    End Sub

    Protected Sub UploadFileAttachment_Click(sender As Object, e As EventArgs)
        FileUploadAttachment()
    End Sub
    ''' <summary>
    ''' Saves the uploaded file under Uploads/&lt;branch&gt;/GoodsReturnForm/&lt;transaction
    ''' number&gt;/ and records a FileAttachment row holding the file name and a relative path. With
    ''' no file selected, nothing is saved or inserted, but the upload panel is still hidden at the
    ''' end.
    ''' </summary>
    Public Sub FileUploadAttachment()
        Dim mTransNo As String = txtTransNo.Text
        Dim mBranchCd As String = Session("brcode")
        Dim mUserCd As String = Session("usercd")
        Dim sqlQuery = ""
        Dim newSQL As New BasePage
        Dim ds As New DataTable
        Dim conn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim MytransactionScope As MySqlTransaction
        Dim sda As New MySqlDataAdapter
        Dim dtOut As New DataSet
        conn = newSQL.GetConnection(Session("dbName"))
        conn.Open()
        MytransactionScope = conn.BeginTransaction(IsolationLevel.ReadCommitted)
        With cmd
            .Connection = conn
            .Transaction = MytransactionScope
        End With
        Try
            If (FileUploadAttatchement.HasFile) Then
                Dim baseFolder As String = Path.GetFullPath(Server.MapPath("~/Uploads/" & mBranchCd & "/GoodsReturnForm/"))
                ' The trailing separator makes the prefix check below match whole folder names
                ' only, so a sibling such as "GoodsReturnForm2" cannot pass as inside the base
                ' folder.
                If Not baseFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    baseFolder &= Path.DirectorySeparatorChar
                End If
                Dim folderPath As String = Path.GetFullPath(Path.Combine(baseFolder, mTransNo))
                If Not folderPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    folderPath &= Path.DirectorySeparatorChar
                End If
                ' Path.GetFullPath has already resolved ".." segments. A transaction number such
                ' as "..\x" lands outside the base folder and is refused; case is ignored in the
                ' comparison.
                If Not folderPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("Invalid transaction number.")
                End If
                Dim blockedExtensions As String() = {".aspx", ".asp", ".ashx", ".asmx", ".ascx", ".asax", ".axd", ".svc", ".soap", ".rem", ".xamlx", ".config", ".master", ".cshtml", ".vbhtml", ".shtml", ".shtm", ".stm", ".cer", ".cs", ".vb", ".dll", ".exe", ".bat", ".cmd", ".php", ".jsp"}
                ' Trailing dots and spaces are trimmed and the extension is lower-cased before the
                ' lookup. Example: "report.ASPX. " yields ".aspx" and is refused.
                If Array.IndexOf(blockedExtensions, Path.GetExtension(Path.GetFileName(FileUploadAttatchement.FileName).TrimEnd("."c, " "c)).ToLowerInvariant()) >= 0 Then
                    Throw New InvalidOperationException("File type not allowed.")
                End If
                ' Check whether the directory (this directory) exists. 
                If Not Directory.Exists(folderPath) Then
                    ' Create directory. 
                    Directory.CreateDirectory(folderPath)
                End If
                ' Only the file name part is kept, so any client-side folder in FileName is
                ' discarded.
                FileUploadAttatchement.SaveAs(folderPath & Path.GetFileName(FileUploadAttatchement.FileName))
                Dim filename As String
                filename = Path.GetFileName(FileUploadAttatchement.FileName)
                Dim FileDir As String
                ' Uses forward slashes relative to the site root; populateFileUpload prefixes
                ' "../" when listing.
                FileDir = If("Uploads/" & mBranchCd & "/GoodsReturnForm/" & mTransNo & "/" & filename, "")


                sqlQuery = "Insert Into FileAttachment(parentModule, transNo, addedbyUser, dtAdded, file, FilePath)" &
                           "Values( 'GoodsReturnForm', '" & MySqlHelper.EscapeString(mTransNo) & "', '" & mUserCd & "', now(), '" & MySqlHelper.EscapeString(filename) & "', '" & MySqlHelper.EscapeString(FileDir) & "')"
                newSQL.RunSQL(sqlQuery, Session("dbName"))
                sda.Dispose()
                cmd.Dispose()
                conn.Close()
                ShowPopupMessage("File Successfully Saved!", "Saved!")
            End If
        Catch ex As Exception
            ' Every exception, including the two raised above, ends here with single quotes
            ' removed from the message. If it is thrown before the insert, no row is written.
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
        Finally
            ' Runs on both outcomes. Closing a connection that is already closed is allowed, so
            ' the earlier Close in the success path does no harm.
            MytransactionScope.Dispose()
            conn.Close()
        End Try

        ' Registered whatever the outcome, so the upload panel is hidden after success, failure or
        ' no file.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideclickUpload();", True)
    End Sub
    Public Sub populateFileUpload()
        Dim ds As New DataTable
        Dim newTable As New BasePage
        Dim sqlQuery As String = ""

        Dim transNo As String = txtTransNo.Text
        ' Concat prefixes "../" to the stored relative path, so links resolve one folder above the
        ' page.
        sqlQuery = "Select id,file,Concat('../',filePath) as filePath from fileattachment where parentModule = 'GoodsReturnForm'  AND transNo = '" & MySqlHelper.EscapeString(transNo) & "'"
        ds = newTable.GetSQLQuery(sqlQuery, Session("dbName"))
        gvlistFileAttachment.DataSource = ds
        gvlistFileAttachment.DataBind()
    End Sub

    Protected Sub uploadModal_Click(sender As Object, e As EventArgs)
        ' Binding happens before clickUpload is registered, so the modal opens showing the current
        ' attachment list.
        populateFileUpload()
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "clickUpload();", True)
    End Sub
End Class
