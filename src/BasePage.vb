Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore
Imports VBDBHelper
Imports System.Data
Imports MySql.Data.MySqlClient

''' <summary>
''' Pages here create BasePage instances with New to reach its query helpers, rather than inheriting
''' from it.
''' </summary>
Public Class BasePage
    Inherits System.Web.UI.Page

    Dim QObJCommon As New QCommon

    Public Function GetSQLQuery(ByVal sSQLQuery As String, ByVal dbName As String) As DataTable
        ' Any query whose text contains one of these substrings is dropped without running and
        ' Nothing is returned. The check is a case-sensitive substring match over the whole text,
        ' so a literal or alias containing these words is refused too.
        If sSQLQuery.Contains("INFORMATION.SCHEMA") Or sSQLQuery.Contains("TABLE_NAME") Or sSQLQuery.Contains("COLUMN_NAME") Then
            Return Nothing

        Else
            Return QObJCommon.GetSQLQuery(sSQLQuery, dbName)

        End If
    End Function

    Public Sub RunSQL(ByVal sSQLQuery As String, dbName As String)
        ' RunSQL uses the same filter as GetSQLQuery, but a refused statement just returns, with
        ' nothing reported to the caller.
        If sSQLQuery.Contains("INFORMATION.SCHEMA") Or sSQLQuery.Contains("TABLE_NAME") Or sSQLQuery.Contains("COLUMN_NAME") Then
            Return
        Else
            QObJCommon.RunSQL(sSQLQuery, dbName)

        End If
    End Sub

    Public Function GetConnection(dbName As String) As MySqlConnection
        Return QObJCommon.GetConnection(dbName)
    End Function

    ''' <summary>True when an uploaded file name has a ':' or a server-executable extension (trailing dots and spaces ignored).</summary>
    Public Shared Function IsBlockedUpload(ByVal fileName As String) As Boolean
        ' For example, "up/shell.aspx. " becomes "shell.aspx", so trailing dots or spaces do not
        ' change the extension that is checked.
        Dim uploadName As String = System.IO.Path.GetFileName(fileName).TrimEnd("."c, " "c)
        Dim blockedExtensions() As String = {".aspx", ".asp", ".ashx", ".asmx", ".ascx", ".asax", ".axd", ".svc", ".soap", ".rem", ".xamlx", ".config", ".master", ".cshtml", ".vbhtml", ".shtml", ".shtm", ".stm", ".cer", ".cs", ".vb", ".dll", ".exe", ".bat", ".cmd", ".php", ".jsp"}
        ' GetExtension looks only at the last extension, and lowercasing lets ".ASPX" match.
        ' "a.aspx.txt" yields ".txt", which is not in the list.
        Return uploadName.Contains(":") OrElse Array.IndexOf(blockedExtensions, System.IO.Path.GetExtension(uploadName).ToLowerInvariant()) >= 0
    End Function

End Class
