''' <summary>
''' Runs SQL on the eSFA database through Npgsql, with the connection string named "eSFA" in the
''' program's configuration. Values go in as the parameters @p0, @p1, ... in the order given.
''' </summary>
Public Class DBManager
    ''' <summary>
    ''' Read once per instance; if the configuration has no "eSFA" connection string, the lookup
    ''' gives Nothing and creating a DBManager throws.
    ''' </summary>
    Private ReadOnly _connectionString As String = ConfigurationManager.ConnectionStrings("eSFA").ConnectionString

    Public Function ExecuteNonQuery(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        ' Each call opens and disposes its own connection, so no transaction spans two calls and a
        ' change made by several calls is not atomic.
        Using connection As New NpgsqlConnection(_connectionString)
            connection.Open()
            Using command = NewCommand(connection, sql, values)
                Return command.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Public Function GetDatatable(ByVal sql As String, ByVal isStoredProcedure As Boolean, ByVal tableName As String, ByVal ParamArray values() As Object) As DataTable
        Dim table As New DataTable(tableName)
        Using connection As New NpgsqlConnection(_connectionString)
            connection.Open()
            Using command = NewCommand(connection, sql, values)
                If isStoredProcedure Then command.CommandType = CommandType.StoredProcedure
                Using adapter As New NpgsqlDataAdapter(command)
                    ' The filled table keeps the name given as tableName, which is the name it
                    ' goes by once a caller adds it to a DataSet.
                    adapter.Fill(table)
                End Using
            End Using
        End Using
        Return table
    End Function

    Private Shared Function NewCommand(ByVal connection As NpgsqlConnection, ByVal sql As String, ByVal values() As Object) As NpgsqlCommand
        Dim command As New NpgsqlCommand(sql, connection)
        For i As Integer = 0 To values.Length - 1
            ' Values ("A", 7) become p0 = "A" and p1 = 7, matched by name to @p0 and @p1 in the
            ' SQL.
            command.Parameters.AddWithValue("p" & i, values(i))
        Next
        Return command
    End Function
End Class
