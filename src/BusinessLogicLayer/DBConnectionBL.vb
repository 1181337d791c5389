Imports MySqlConnector

Namespace BusinessLogicLayer
    ' Holds the connection string that the data classes use; the page sets it for each request.
    Public Class DBConnectionBL
        Private Shared _connectionString As String

        Public Shared WriteOnly Property SetConnectionString As String
            Set(ByVal value As String)
                _connectionString = value
            End Set
        End Property

        Friend Shared Function OpenConnection() As MySqlConnection
            Dim connection As New MySqlConnection(_connectionString)
            connection.Open()
            Return connection
        End Function

        ' Runs a stored procedure with the given parameters and returns all its result sets.
        Friend Shared Function ExecuteProcedure(ByVal procedureName As String, ByVal parameters As IDictionary) As DataSet
            Dim ds As New DataSet()
            Using connection As MySqlConnection = OpenConnection(), command As New MySqlCommand(procedureName, connection)
                command.CommandType = CommandType.StoredProcedure
                For Each entry As DictionaryEntry In parameters
                    command.Parameters.AddWithValue(CStr(entry.Key), entry.Value)
                Next
                Using adapter As New MySqlDataAdapter(command)
                    adapter.Fill(ds)
                End Using
            End Using
            Return ds
        End Function
    End Class
End Namespace
