Imports System.Data
Imports MySql.Data.MySqlClient

Partial Public Class Utilities

    ''' <summary>
    ''' Runs numbering queries on one database for Utilities. It is nested here so that the
    ''' MySqlHelper.EscapeString calls of the pages keep binding to MySql.Data's MySqlHelper.
    ''' </summary>
    Private Class MySqlHelper

        Private ReadOnly connectionString As String

        Public Sub New(ByVal connectionString As String)
            Me.connectionString = connectionString
        End Sub

        ''' <summary>
        ''' The first row of the result, or Nothing when there is none.
        ''' </summary>
        Public Function SelectFirstRow(ByVal sql As String) As DataRow
            Dim dt As New DataTable
            Using conn As New MySqlConnection(connectionString)
                Using adapter As New MySqlDataAdapter(sql, conn)
                    adapter.Fill(dt)
                End Using
            End Using
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Function

        ''' <summary>
        ''' The first column of the first row, or Nothing when there is no row. Unset (Nothing)
        ''' entries of the parameter array are left out.
        ''' </summary>
        Public Function GetSingleValue(ByVal sql As String, Optional ByVal params As MySqlParameter() = Nothing) As Object
            Using conn As New MySqlConnection(connectionString)
                conn.Open()
                Using cmd As New MySqlCommand(sql, conn)
                    If params IsNot Nothing Then
                        For Each p As MySqlParameter In params
                            If p IsNot Nothing Then cmd.Parameters.Add(p)
                        Next
                    End If
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function

        Public Sub Execute(ByVal sql As String)
            Using conn As New MySqlConnection(connectionString)
                conn.Open()
                Using cmd As New MySqlCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Class
