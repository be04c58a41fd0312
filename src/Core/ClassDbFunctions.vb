Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The data access that the BLLs share: PostgreSQL through Npgsql, with the
    ''' connection string "CAS" of web.config. Values go in as parameters.</summary>
    Public Class ClassDbFunctions
        ''' <summary>
        ''' Read when the instance is built; a missing "CAS" entry makes ConnectionStrings return
        ''' Nothing, so construction fails with a NullReferenceException.
        ''' </summary>
        Private ReadOnly _connectionString As String = ConfigurationManager.ConnectionStrings("CAS").ConnectionString

        ''' <summary>
        ''' The adapter opens and closes the connection itself inside Fill, and both Using blocks
        ''' dispose even when the query throws; no rows give an empty table, not Nothing.
        ''' </summary>
        Public Function GetDataTable(ByVal sql As String, ByVal ParamArray parameters() As NpgsqlParameter) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(_connectionString), cmd As New NpgsqlCommand(sql, con)
                cmd.Parameters.AddRange(parameters)
                Using adapter As New NpgsqlDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Opens the connection itself because ExecuteNonQuery needs it open; the affected-row
        ''' count is what UpdateBatchDetails compares with zero.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal sql As String, ByVal ParamArray parameters() As NpgsqlParameter) As Integer
            Using con As New NpgsqlConnection(_connectionString), cmd As New NpgsqlCommand(sql, con)
                cmd.Parameters.AddRange(parameters)
                con.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
