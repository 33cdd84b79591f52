''' <summary>
''' Stand-in for the maker's SQL Server data source. SQL Server cannot run on these machines, so
''' this opens MariaDB with the same four settings, in the session's sql_mode MSSQL, which takes
''' DataInterface's T-SQL as it stands. It bridges the two differences left: T-SQL's isnull( runs
''' as ifnull(, and a procedure parameter that a call leaves out is sent as NULL, where SQL Server
''' would take the procedure's default.
''' </summary>
Public Class TORTERIOSqlServerDS
    Inherits TORTERIODataSource

    Public Sub New(server As String, database As String, user As String, passwd As String)
        Dim csb As New MySqlConnectionStringBuilder With {.Server = server, .Database = database, .UserID = user, .Password = passwd}
        Connection = New MySqlConnection(csb.ConnectionString)
    End Sub

    Public Overrides Sub OpenConnection()
        If Connection.State <> ConnectionState.Open Then
            Connection.Open()
            Using cmd = Connection.CreateCommand()
                cmd.CommandText = "SET SESSION sql_mode = 'MSSQL'"
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    Public Overrides Function GetNewParameter(name As String, value As Object) As DbParameter
        Return New MySqlParameter(name, value)
    End Function

    Protected Overrides Function NewCommand(text As String, type As CommandType, transaction As DbTransaction, params As DbParameter()) As DbCommand
        If type = CommandType.Text Then
            Return MyBase.NewCommand(Regex.Replace(text, "\bisnull\(", "ifnull(", RegexOptions.IgnoreCase), type, transaction, params)
        End If
        Dim cmd = MyBase.NewCommand(text, type, transaction, {})
        MySqlCommandBuilder.DeriveParameters(cmd)
        Dim missing = cmd.Parameters.Cast(Of DbParameter).Where(Function(d) Not params.Any(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), d.ParameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))).ToList()
        cmd.Parameters.Clear()
        cmd.Parameters.AddRange(params)
        For Each d In missing
            d.Value = DBNull.Value
            cmd.Parameters.Add(d)
        Next
        Return cmd
    End Function

End Class
