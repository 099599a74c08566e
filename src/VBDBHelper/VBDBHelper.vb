Imports System.Data
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Namespace Global.VBDBHelper

    ''' <summary>
    ''' Runs a query or stored procedure with the parameters added before it, on the connection
    ''' made by CreateDBObjects. GetDataSet opens the connection when it is closed and closes it
    ''' afterwards, so callers may open it first or not; the parameters are cleared after each call.
    ''' </summary>
    Public Class VBDBHelper

        Public Enum DbProviders
            MySql
        End Enum

        Private ReadOnly parameters As New List(Of MySqlParameter)

        Public Property connection As DbConnection

        Public Sub CreateDBObjects(ByVal connectionString As String, ByVal provider As DbProviders)
            connection = New MySqlConnection(connectionString)
            parameters.Clear()
        End Sub

        Public Sub AddParameter(ByVal name As String, ByVal value As Object)
            parameters.Add(New MySqlParameter(name, value))
        End Sub

        ''' <summary>
        ''' connState is the state the caller hands the connection in; it is opened here
        ''' when it is in fact closed.
        ''' </summary>
        Public Function GetDataSet(ByVal query As String, ByVal cmdType As CommandType, ByVal connState As ConnectionState) As DataSet
            Dim ds As New DataSet

            Try
                If connection.State <> ConnectionState.Open Then connection.Open()

                Using cmd As New MySqlCommand(query, CType(connection, MySqlConnection))
                    cmd.CommandType = cmdType
                    cmd.Parameters.AddRange(parameters.ToArray())
                    Using adapter As New MySqlDataAdapter(cmd)
                        adapter.Fill(ds)
                    End Using
                End Using
            Finally
                parameters.Clear()
                connection.Close()
            End Try

            Return ds
        End Function

    End Class

End Namespace
