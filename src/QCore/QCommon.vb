Imports System.Configuration
Imports System.Data
Imports MySql.Data.MySqlClient

Namespace Global.QCore

    ''' <summary>
    ''' Runs SQL on a MySQL database named by the caller: "QCommon" for the company list, or the
    ''' company database held in Session("dbName"). Server, port, user and password come from the
    ''' appSettings MySQLServer, MySQLPort, MySQLUser and MySQLPassword of web.config.
    ''' </summary>
    Public Class QCommon

        Public Function MySQLConnectionString(ByVal dbName As String) As String
            Dim settings = ConfigurationManager.AppSettings
            Dim builder As New MySqlConnectionStringBuilder()

            builder.Server = settings("MySQLServer")
            If Not String.IsNullOrEmpty(settings("MySQLPort")) Then
                builder.Port = CUInt(settings("MySQLPort"))
            End If
            builder.UserID = settings("MySQLUser")
            builder.Password = settings("MySQLPassword")
            builder.Database = dbName
            builder.SslMode = MySqlSslMode.None
            builder.ConvertZeroDateTime = True

            Return builder.ConnectionString
        End Function

        ''' <summary>
        ''' A new connection, not yet open: the callers open and close it themselves.
        ''' </summary>
        Public Function GetConnection(ByVal dbName As String) As MySqlConnection
            Return New MySqlConnection(MySQLConnectionString(dbName))
        End Function

        Public Function GetSQLQuery(ByVal sSQLQuery As String, ByVal dbName As String) As DataTable
            Dim dt As New DataTable

            Using conn As MySqlConnection = GetConnection(dbName)
                Using adapter As New MySqlDataAdapter(sSQLQuery, conn)
                    adapter.Fill(dt)
                End Using
            End Using

            Return dt
        End Function

        Public Sub RunSQL(ByVal sSQLQuery As String, ByVal dbName As String)
            Using conn As MySqlConnection = GetConnection(dbName)
                conn.Open()
                Using cmd As New MySqlCommand(sSQLQuery, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Namespace
