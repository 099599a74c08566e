Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VB = Microsoft.VisualBasic
Imports QCore
Imports VBDBHelper
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json.JsonConvert
Imports MySql.Data.MySqlClient

Partial Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    Protected Sub UploadFileAttachment_Click(sender As Object, e As EventArgs) Handles UploadFileAttachment.Click
        FileUploadAttachment()
        If txtDeliveryDate.Enabled = True Then
            btnPost.Enabled = True
        Else
            btnPost.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Saves the posted file under Uploads/&lt;branch&gt;/GRPO/&lt;transNo&gt;/ and records it in
    ''' FileAttachment. Any exception is caught and shown as a popup, so control always returns to
    ''' the caller. The row itself is written by oBase.RunSQL, not through myCommand.
    ''' </summary>
    Sub FileUploadAttachment()
        Dim transNo As String = txtTransNo.Text
        Dim brCode As String = Session("brcode")
        Dim referenceCode As String = Session("usercd")
        Dim sSQLcmd As String = ""
        Dim oBase As New BasePage
        Dim dt As New DataTable
        Dim myConnection As New MySqlConnection
        Dim myCommand As New MySqlCommand
        Dim myTrans As MySqlTransaction
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        myConnection = oBase.GetConnection(Session("dbName"))
        myConnection.Open()
        myTrans = myConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        With myCommand
            .Connection = myConnection
            .Transaction = myTrans
        End With
        ' Read straight from the posted form field, not from a server control. The value ends up
        ' in the file column of the attachment row.
        Dim txtreference As String = Request.Form("txtUploadFile")

        Try

            If FileUploadAttatchement.HasFile = True Then
                ' Blocked names are rejected before any folder or file is touched. The exception
                ' is reported by the Catch block as a "Not Saved!" popup.
                If BasePage.IsBlockedUpload(FileUploadAttatchement.FileName) Then
                    Throw New InvalidOperationException("File type not allowed.")
                End If
                ' transNo comes from a text box, so it may contain path segments. GetFullPath
                ' resolves them, and the prefix check below then confirms the folder is still
                ' under the module root.
                Dim pathCreation As String = Server.MapPath("~/Uploads/" & brCode & "/GRPO/" & transNo & "/")
                Dim moduleRoot As String = System.IO.Path.GetFullPath(Server.MapPath("~/Uploads/" & brCode & "/GRPO/"))
                ' A trailing separator is added to both paths so the prefix test compares whole
                ' folder names. For example, ".../GRPO2\" does not start with ".../GRPO\".
                If Not moduleRoot.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                    moduleRoot &= System.IO.Path.DirectorySeparatorChar
                End If
                Dim pathCreationReal As String = System.IO.Path.GetFullPath(pathCreation)
                If Not pathCreationReal.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                    pathCreationReal &= System.IO.Path.DirectorySeparatorChar
                End If
                ' The comparison ignores case. A transNo that climbs out of GRPO, such as "..\x",
                ' resolves outside the root and is refused here.
                If Not pathCreationReal.StartsWith(moduleRoot, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("Invalid transaction number.")
                End If
                If Not System.IO.Directory.Exists(pathCreationReal) Then
                    System.IO.Directory.CreateDirectory(pathCreationReal)
                End If
                ' GetFileName keeps only the name part of the client-supplied file name. The same
                ' value is reused on the next lines for the database row.
                FileUploadAttatchement.SaveAs(pathCreationReal & System.IO.Path.GetFileName(FileUploadAttatchement.FileName))

                Dim filename As String = System.IO.Path.GetFileName(FileUploadAttatchement.FileName)
                ' Stored with forward slashes and no leading "../". populateFileUpload adds that
                ' prefix when it lists the files.
                Dim savedfilename As String = "Uploads/" & brCode & "/GRPO/" & transNo & "/" & filename & ""

                sSQLcmd = "Insert Into FileAttachment(parentModule, transNo, addedbyUser, dtAdded, file, FilePath)" & _
                   "Values( 'GRPO', '" & MySqlHelper.EscapeString(If(transNo, "")) & "', '" & MySqlHelper.EscapeString(If(referenceCode, "")) & "', now(), '" & MySqlHelper.EscapeString(If(txtreference, "")) & "', '" & MySqlHelper.EscapeString(If(savedfilename, "")) & "')"
                oBase.RunSQL(sSQLcmd, Session("dbName"))
                da.Dispose()
                myCommand.Dispose()
                myConnection.Close()
                ShowPopupMessage("File Successfully Saved!", "Saved!")

            Else
                myCommand.Dispose()
                myConnection.Close()
                ShowPopupMessage("Please choose a file first.", "No File!")
            End If

        Catch ex As Exception
            ' Single quotes are stripped from the error text before it is passed to the popup.
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", "") & "", "Not Saved!")

        Finally
            myTrans.Dispose()
            myConnection.Close()
        End Try

        ' Registered on every path, after a success, a refusal or an error alike.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideclickUpload();", True)


    End Sub

    ''' <summary>
    ''' Lists every attachment for the transaction number currently in txtTransNo. filePath gets a
    ''' "../" prefix for the grid's links.
    ''' </summary>
    Sub populateFileUpload()
        Dim dt As New DataTable
        Dim oBase As New BasePage
        Dim sSQLcmd As String = ""
        Dim transNo As String = txtTransNo.Text
        sSQLcmd = "Select id,file,Concat('../',filePath) as filePath from fileattachment where parentModule = 'GRPO' " & _
                   " AND transNo = '" & MySqlHelper.EscapeString(If(transNo, "")) & "'"

        dt = oBase.GetSQLQuery(sSQLcmd, Session("dbName"))
        gvlistFileAttachment.DataSource = dt
        gvlistFileAttachment.DataBind()

    End Sub

    ''' <summary>
    ''' The grid is rebound before the client script opens the upload dialog, so the list reflects
    ''' the latest saves.
    ''' </summary>
    Protected Sub uploadModal_Click(sender As Object, e As EventArgs)

        populateFileUpload()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "clickUpload();", True)

    End Sub

    Private Sub btnChoose_Click(sender As Object, e As EventArgs) Handles btnChoose.Click

        ' hdnSelected holds entries separated by "@", each with four "|" fields. The trailing "@"
        ' is trimmed so no empty last entry appears. For example, "P1|a|b|c@P2|d|e|f@" gives two
        ' entries.
        Dim arrSelected() As String = hdnSelected.Value.TrimEnd("@").Split("@")

        Dim currTagValue() As String
        For i As Integer = 0 To arrSelected.Length - 1

            currTagValue = arrSelected(i).Split("|")

            ' Skips entries whose first field is empty, such as the single empty entry produced
            ' when hdnSelected is empty.
            If currTagValue(0).ToString <> "" Then
                SaveMultiplePO(currTagValue(0).ToString, currTagValue(1).ToString, currTagValue(2).ToString, currTagValue(3).ToString)
            End If

        Next

        ' Session state is saved first because the redirect below reloads the page from scratch.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

End Class
