''' <summary>
''' MsgBox for the pages: a message box cannot open on the web server, so the message goes to the browser
''' through the master page's AlertMessage, and the answer is the box's default button. It stands in the
''' root namespace, so the pages' MsgBox calls bind here before Microsoft.VisualBasic's.
''' </summary>
Public Module WebMsgBox
    Public Function MsgBox(prompt As String, Optional buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional title As String = "") As MsgBoxResult
        ScriptManager.RegisterClientScriptBlock(CType(HttpContext.Current.Handler, Page), GetType(Page), "MsgBox", "AlertMessage(" & HttpUtility.JavaScriptStringEncode(Replace(prompt, vbCrLf, "<br>"), True) & ", " & HttpUtility.JavaScriptStringEncode(title, True) & ");", True)
        If (buttons And MsgBoxStyle.YesNo) = MsgBoxStyle.YesNo Then Return If((buttons And MsgBoxStyle.DefaultButton2) <> 0, MsgBoxResult.No, MsgBoxResult.Yes)
        Return MsgBoxResult.Ok
    End Function
End Module
