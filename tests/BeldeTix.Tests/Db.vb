Imports MySql.Data.MySqlClient

''' <summary>
''' The company database the site runs on, for a test's fixture rows and its checks of what a job wrote.
''' Connection from BELDETIX_DB (a MySQL connection string); by default the site's own settings on 127.0.0.1.
''' </summary>
Public Module Db
    Public ReadOnly Property ConnectionString As String
        Get
            Dim cs = Environment.GetEnvironmentVariable("BELDETIX_DB")
            If String.IsNullOrEmpty(cs) Then cs = "Server=127.0.0.1;Port=3306;User ID=beldetix;Password=beldetix;Database=beldetix;SslMode=None;ConvertZeroDateTime=True"
            Return cs
        End Get
    End Property

    ''' <summary>Runs SQL with @p0, @p1 … bound to the values given.</summary>
    Public Function Execute(sql As String, ParamArray values() As Object) As Integer
        Using conn As New MySqlConnection(ConnectionString), cmd = Command(conn, sql, values)
            conn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using conn As New MySqlConnection(ConnectionString), cmd = Command(conn, sql, values)
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Table(sql As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using conn As New MySqlConnection(ConnectionString), cmd = Command(conn, sql, values)
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Private Function Command(conn As MySqlConnection, sql As String, values() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, conn)
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function
End Module
