Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Runs the business classes' SQL on the PostgreSQL database that the "CAS" connection string
    ''' names. The values are handed over as the parameters @p0, @p1, ... in their order.
    ''' </summary>
    Friend Module Database

        Friend Function GetDataTable(sSql As String, ParamArray values As Object()) As DataTable
            Dim _dt As New DataTable
            Using connection As NpgsqlConnection = Connect(), adapter As New NpgsqlDataAdapter(CreateCommand(connection, sSql, values))
                adapter.Fill(_dt)
            End Using
            Return _dt
        End Function

        Friend Function Execute(sSql As String, ParamArray values As Object()) As Integer
            Using connection As NpgsqlConnection = Connect()
                connection.Open()
                Return CreateCommand(connection, sSql, values).ExecuteNonQuery()
            End Using
        End Function

        Private Function Connect() As NpgsqlConnection
            Return New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
        End Function

        Private Function CreateCommand(connection As NpgsqlConnection, sSql As String, values As Object()) As NpgsqlCommand
            Dim command As New NpgsqlCommand(sSql, connection)
            For nIndex As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & nIndex, values(nIndex))
            Next
            Return command
        End Function
    End Module
End Namespace
