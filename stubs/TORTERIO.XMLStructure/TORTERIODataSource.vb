''' <summary>
''' Stand-in for the maker's TORTERIO.XMLStructure data source, which cannot be had: only the
''' members that DataInterface calls. Every command runs on Connection, opened when it is closed,
''' inside the transaction when one is passed.
''' </summary>
Public MustInherit Class TORTERIODataSource

    Public Property Connection As DbConnection

    Public MustOverride Sub OpenConnection()

    Public MustOverride Function GetNewParameter(name As String, value As Object) As DbParameter

    ''' <summary>
    ''' Builds a command on the opened connection; a subclass bridges its database's dialect here.
    ''' </summary>
    Protected Overridable Function NewCommand(text As String, type As CommandType, transaction As DbTransaction, params As DbParameter()) As DbCommand
        OpenConnection()
        Dim cmd As DbCommand = Connection.CreateCommand()
        cmd.CommandText = text
        cmd.CommandType = type
        cmd.Transaction = transaction
        cmd.Parameters.AddRange(params)
        Return cmd
    End Function

    Private Shared Function Fill(cmd As DbCommand) As DataTable
        Dim tbl As New DataTable
        Using cmd
            Using reader = cmd.ExecuteReader()
                tbl.Load(reader)
            End Using
        End Using
        Return tbl
    End Function

    Public Function RunQuery(sql As String) As DataTable
        Return Fill(NewCommand(sql, CommandType.Text, Nothing, {}))
    End Function

    Public Function GetValue(sql As String) As Object
        Using cmd = NewCommand(sql, CommandType.Text, Nothing, {})
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub ExcecuteProcedure(name As String, ParamArray params As DbParameter())
        ExcecuteProcedure(name, Nothing, params)
    End Sub

    Public Sub ExcecuteProcedure(name As String, transaction As DbTransaction, ParamArray params As DbParameter())
        Using cmd = NewCommand(name, CommandType.StoredProcedure, transaction, params)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function ExcecuteProcedureSkalar(name As String, ParamArray params As DbParameter()) As Object
        Return ExcecuteProcedureSkalar(name, Nothing, params)
    End Function

    Public Function ExcecuteProcedureSkalar(name As String, transaction As DbTransaction, ParamArray params As DbParameter()) As Object
        Using cmd = NewCommand(name, CommandType.StoredProcedure, transaction, params)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function ExcecuteProcedureQuery(name As String, ParamArray params As DbParameter()) As DataTable
        Return Fill(NewCommand(name, CommandType.StoredProcedure, Nothing, params))
    End Function

End Class
