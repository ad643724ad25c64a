Namespace Passwordstate

    ''' <summary>
    ''' Runs SQL against the database of the PasswordstateConnectionString setting, through the factory
    ''' of its providerName. Values are passed as name and value pairs and bound as parameters.
    ''' </summary>
    Friend Module Database

        ''' <summary>
        ''' Both are read once, when the module is first used, and every call shares them. The
        ''' factory comes from the entry's providerName, so the same code serves whichever provider
        ''' the setting names.
        ''' </summary>
        Private ReadOnly Setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("PasswordstateConnectionString")
        Private ReadOnly Factory As DbProviderFactory = DbProviderFactories.GetFactory(Setting.ProviderName)

        Private Function NewCommand(sql As String, parameters As Object()) As DbCommand
            Dim connection = Factory.CreateConnection()
            connection.ConnectionString = Setting.ConnectionString
            Dim command = connection.CreateCommand()
            command.CommandText = sql
            For index = 0 To parameters.Length - 1 Step 2
                Dim parameter = command.CreateParameter()
                parameter.ParameterName = parameters(index)
                parameter.Value = If(parameters(index + 1), DBNull.Value)
                command.Parameters.Add(parameter)
            Next
            Return command
        End Function

        Public Function Query(sql As String, ParamArray parameters As Object()) As DataTable
            Dim table As New DataTable()
            ' DataAdapter.Fill opens the closed connection itself and closes it again, so Query
            ' never opens it.
            Using command = NewCommand(sql, parameters), adapter = Factory.CreateDataAdapter()
                adapter.SelectCommand = command
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Function Execute(sql As String, ParamArray parameters As Object()) As Integer
            ' Execute opens the connection itself and returns the number of affected rows, which
            ' GridSetting reads to choose between an update and an insert.
            Using command = NewCommand(sql, parameters), connection = command.Connection
                connection.Open()
                Return command.ExecuteNonQuery()
            End Using
        End Function

    End Module

End Namespace
