Namespace Global.Utility
    ''' <summary>
    ''' What a DataLayer call returns: the DataTable, or the text of the first column of the first row.
    ''' </summary>
    Public Class DataResult(Of T)
        Public Value As T
        Public Sub New(value As T)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Runs the SQL it is given through ADO.NET. The calling program hands it the provider and the
    ''' connection string with SetConnection before the first call.
    ''' </summary>
    Public Class DataLayer
        Private Shared ReadOnly _instance As New DataLayer()
        Private _factory As DbProviderFactory
        Private _connectionString As String
        Public Shared Function GetInstance() As DataLayer
            Return _instance
        End Function
        Public Sub SetConnection(factory As DbProviderFactory, connectionString As String)
            _factory = factory
            _connectionString = connectionString
        End Sub
        ''' <summary>
        ''' Each parameter is a name and a value, added to the command through the provider.
        ''' </summary>
        Public Function GetDataTable(sql As String, ParamArray parameters As (Ad As String, Deger As Object)()) As DataResult(Of DataTable)
            Using connection = OpenConnection(), command = CreateCommand(connection, sql, parameters), reader = command.ExecuteReader()
                Dim dt As New DataTable()
                dt.Load(reader)
                Return New DataResult(Of DataTable)(dt)
            End Using
        End Function
        Public Function GetString(sql As String) As DataResult(Of String)
            Using connection = OpenConnection(), command = CreateCommand(connection, sql)
                Return New DataResult(Of String)(Convert.ToString(command.ExecuteScalar()))
            End Using
        End Function
        Public Sub SaveRow(sql As String)
            Using connection = OpenConnection(), command = CreateCommand(connection, sql)
                command.ExecuteNonQuery()
            End Using
        End Sub
        Private Function OpenConnection() As DbConnection
            Dim connection = _factory.CreateConnection()
            connection.ConnectionString = _connectionString
            connection.Open()
            Return connection
        End Function
        Private Shared Function CreateCommand(connection As DbConnection, sql As String, ParamArray parameters As (Ad As String, Deger As Object)()) As DbCommand
            Dim command = connection.CreateCommand()
            command.CommandText = sql
            For Each p In parameters
                Dim parameter = command.CreateParameter()
                parameter.ParameterName = p.Ad
                parameter.Value = p.Deger
                command.Parameters.Add(parameter)
            Next
            Return command
        End Function
    End Class
End Namespace
