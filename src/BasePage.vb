Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore
Imports VBDBHelper
Imports System.Data
Imports MySql.Data.MySqlClient

Public Class BasePage
    Inherits System.Web.UI.Page

    Dim QObJCommon As New QCommon

    Public Function GetSQLQuery(ByVal sSQLQuery As String, ByVal dbName As String) As DataTable
        If sSQLQuery.Contains("INFORMATION.SCHEMA") Or sSQLQuery.Contains("TABLE_NAME") Or sSQLQuery.Contains("COLUMN_NAME") Then
            Return Nothing

        Else
            Return QObJCommon.GetSQLQuery(sSQLQuery, dbName)

        End If
    End Function

    Public Sub RunSQL(ByVal sSQLQuery As String, dbName As String)
        If sSQLQuery.Contains("INFORMATION.SCHEMA") Or sSQLQuery.Contains("TABLE_NAME") Or sSQLQuery.Contains("COLUMN_NAME") Then
            Return
        Else
            QObJCommon.RunSQL(sSQLQuery, dbName)

        End If
    End Sub

    Public Function GetConnection(dbName As String) As MySqlConnection
        Return QObJCommon.GetConnection(dbName)
    End Function

End Class
