' Wraps one shared data source in static methods that read and write a logging schema of sources,
' nodes, timestamped log values and HID assignments. Most calls go through stored procedures in
' the ade schema; a few use inline SELECT statements. One of the InitDataSource overloads must run
' first, and most other methods throw "Datasource not initialized" while the shared source is
' still Nothing. Convenience overloads turn a source GUID and a node name into integer ids through
' GetSourceId and GetNodeId, then call the id-based overload. Bulk loading runs as
' BeginBulkInsert, then BulkCreateTable, BulkCreateRow and BulkInsert, then EndBulkInsert, with
' per-node start sequences kept in a shared dictionary between those calls.
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Public Class DataInterface
    Public Const DOX_COLUMVALUE_NAME As String = "DOX_COLUMVALUE_"
    ''' <summary>
    ''' The single data source every method uses. It is shared by all callers in the process and
    ''' replaced wholesale by each InitDataSource call.
    ''' </summary>
    Private Shared m_ds As TORTERIO.XMLStructure.TORTERIODataSource = Nothing
    ''' <summary>
    ''' Becomes True only after the probe in CheckDatasource succeeds, and nothing in this class
    ''' sets it back to False. After one success, a later InitDataSource whose probe fails still
    ''' reports True while m_ds points at the new source.
    ''' </summary>
    Private Shared m_Initialized As Boolean = False
    Public Shared ReadOnly Property Initialized As Boolean
        Get
            Return m_Initialized
        End Get
    End Property

    ''' <summary>
    ''' Takes an already built data source and keeps it in m_ds even when the probe fails. Only the
    ''' probe decides whether Initialized turns True.
    ''' </summary>
    Public Shared Sub InitDataSource(Ds As TORTERIO.XMLStructure.TORTERIODataSource)
        m_ds = Ds
        CheckDatasource()
    End Sub

    ''' <summary>
    ''' Builds a SQL Server data source from the four connection values and probes it the same way.
    ''' A wrong server or password does not throw here; it leaves Initialized False.
    ''' </summary>
    Public Shared Sub InitDataSource(server As String, database As String, user As String, passwd As String)
        m_ds = New TORTERIO.XMLStructure.TORTERIOSqlServerDS(server, database, user, passwd)
        CheckDatasource()
    End Sub

    ''' <summary>
    ''' Runs GetSources as a round trip to test the connection and discards the returned table. Any
    ''' exception from it is caught and dropped, so callers learn of a failure only through
    ''' Initialized.
    ''' </summary>
    Private Shared Sub CheckDatasource()
        Try
            If m_ds IsNot Nothing Then
                GetSources()
                m_Initialized = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the scalar from ade.spGetSourceId as an Integer. The GUID-based overloads throughout
    ''' this class use it as their first lookup.
    ''' </summary>
    Public Shared Function GetSourceId(SourceGUID As Guid) As Integer
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.ExcecuteProcedureSkalar("ade.spGetSourceId", m_ds.GetNewParameter("@sourceguid", SourceGUID))
    End Function

    Public Shared Function GetSourceInfo(SourceId As Integer) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        ' Rows(0) throws IndexOutOfRangeException when no LogSource row has this id. Only the
        ' digits of the Integer id are concatenated into the query.
        Return m_ds.RunQuery("SELECT * FROM ade.LogSource WHERE SourceId=" & SourceId).Rows(0)
    End Function

    Public Shared Function GetSources() As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.RunQuery("SELECT * FROM ade.LogSource order by Name")
    End Function

    Public Shared Function GetNodeId(sourceId As Integer, nodeName As String) As Integer
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.ExcecuteProcedureSkalar("ade.spGetNodeId", m_ds.GetNewParameter("@sourceid", sourceId), m_ds.GetNewParameter("@nodename", nodeName))
    End Function

    ''' <summary>
    ''' The four values go to ade.spCreateLogSource as named parameters, and the procedure's scalar
    ''' result is returned. The Catch only rethrows, so any database error reaches the caller with
    ''' its own exception type.
    ''' </summary>
    Public Shared Function CreateLogSource(name As String, type As LogValueTypes, comment As String, guid As Guid) As Integer
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Try
            Dim Param(3) As DbParameter
            Param(0) = m_ds.GetNewParameter("@name", name)
            Param(1) = m_ds.GetNewParameter("@type", type)
            Param(2) = m_ds.GetNewParameter("@comment", comment)
            Param(3) = m_ds.GetNewParameter("@guid", guid)

            Return m_ds.ExcecuteProcedureSkalar("ade.spCreateLogSource", Param)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function CreateNode(sourceGuid As Guid, Name As String, DisplayName As String, Description As String, valueType As LogValueTypes, nodeType As NodeTypes) As Integer
        ' Costs one extra round trip to turn the GUID into a source id before the node is created.
        Return CreateNode(GetSourceId(sourceGuid), Name, DisplayName, Description, valueType, nodeType)
    End Function

    Public Shared Function CreateNode(Node As Node) As Integer
        ' The id returned by the procedure is not written back into Node.NodeId, so a caller that
        ' keeps the Node must assign it.
        Return CreateNode(Node.SourceId, Node.Name, Node.DisplayName, Node.Description, Node.ValueType, Node.NodeType)
    End Function
    Public Shared Function CreateNode(sourceId As Integer, Name As String, DisplayName As String, Description As String, valueType As LogValueTypes, nodeType As NodeTypes) As Integer
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Try
            Dim Param(5) As DbParameter
            Param(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            Param(1) = m_ds.GetNewParameter("@name", Name)
            Param(2) = m_ds.GetNewParameter("@displayname", DisplayName)
            Param(3) = m_ds.GetNewParameter("@description", Description)
            Param(4) = m_ds.GetNewParameter("@valuetype", valueType)
            Param(5) = m_ds.GetNewParameter("@nodetype", nodeType)

            Return m_ds.ExcecuteProcedureSkalar("ade.spCreateNode", Param)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Creates a parent node and all its sub-nodes in one transaction, so afterwards either every
    ''' row exists or none does. subNodes must not be Nothing: the For Each would throw, and the
    ''' Catch would then roll back the parent as well.
    ''' </summary>
    Public Shared Function CreateNode(sourceId As Integer, Name As String, DisplayName As String, Description As String, valueType As LogValueTypes, nodeType As NodeTypes, subNodes As List(Of Node)) As Integer
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim newId As Integer
        Dim transaction As DbTransaction = Nothing

        Try
            Dim Param(5) As DbParameter
            Param(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            Param(1) = m_ds.GetNewParameter("@name", Name)
            Param(2) = m_ds.GetNewParameter("@displayname", DisplayName)
            Param(3) = m_ds.GetNewParameter("@description", Description)
            Param(4) = m_ds.GetNewParameter("@valuetype", valueType)
            Param(5) = m_ds.GetNewParameter("@nodetype", nodeType)
            m_ds.OpenConnection()
            ' The transaction is taken from the data source's connection, so each procedure call
            ' below must receive it explicitly to run inside it.
            transaction = m_ds.Connection.BeginTransaction()

            ' newId must exist before the loop because every sub-node is linked to it through
            ' @parentid.
            newId = m_ds.ExcecuteProcedureSkalar("ade.spCreateNode", transaction, Param)

            ' Seven slots, indices 0 to 6, reused by every iteration. Each slot gets a fresh
            ' parameter before each call, so no value carries over from one sub-node to the next.
            Dim paramSub(6) As DbParameter
            For Each sub_Node In subNodes
                paramSub(0) = m_ds.GetNewParameter("@sourceId", sub_Node.SourceId)
                paramSub(1) = m_ds.GetNewParameter("@parentid", newId)
                paramSub(2) = m_ds.GetNewParameter("@name", sub_Node.Name)
                paramSub(3) = m_ds.GetNewParameter("@displayname", sub_Node.DisplayName)
                paramSub(4) = m_ds.GetNewParameter("@description", sub_Node.Description)
                paramSub(5) = m_ds.GetNewParameter("@valuetype", sub_Node.ValueType)
                paramSub(6) = m_ds.GetNewParameter("@nodetype", sub_Node.NodeType)

                ' Each sub-node's NodeId is set as soon as its row is created. If a later sub-node
                ' fails, the rollback removes the rows, but ids already written into earlier Node
                ' objects remain.
                sub_Node.NodeId = m_ds.ExcecuteProcedureSkalar("ade.spCreateSubNode", transaction, paramSub)

            Next
            ' Reached only after the parent and every sub-node were created; up to here nothing is
            ' visible outside the transaction.
            transaction.Commit()
            transaction.Dispose()


        Catch ex As Exception
            ' transaction is still Nothing when the failure came from building parameters,
            ' OpenConnection or BeginTransaction. In that case there is nothing to roll back and
            ' the error is only rethrown.
            If transaction IsNot Nothing Then
                transaction.Rollback()
                transaction.Dispose()
            End If
            Throw ex
        End Try
        Return newId

    End Function

    ''' <summary>
    ''' The signature lists nodeType before valueType, the reverse of CreateNode, so positional
    ''' callers must swap them. The single procedure call still runs in an explicit transaction with
    ''' the same rollback-and-rethrow handling as the other writers.
    ''' </summary>
    Public Shared Sub SetNodeInfo(sourceId As Integer, nodeId As Integer, Name As String, DisplayName As String, Description As String, nodeType As NodeTypes, valueType As LogValueTypes)

        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim transaction As DbTransaction = Nothing
        Try
            Dim Param(6) As DbParameter
            Param(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            Param(1) = m_ds.GetNewParameter("@nodeid", nodeId)
            Param(2) = m_ds.GetNewParameter("@name", Name)
            Param(3) = m_ds.GetNewParameter("@displayname", DisplayName)
            Param(4) = m_ds.GetNewParameter("@description", Description)
            Param(5) = m_ds.GetNewParameter("@valuetype", valueType)
            Param(6) = m_ds.GetNewParameter("@nodetype", nodeType)
            m_ds.OpenConnection()
            transaction = m_ds.Connection.BeginTransaction()
            m_ds.ExcecuteProcedureSkalar("ade.spSetNodeInfo", transaction, Param)
            transaction.Commit()
            transaction.Dispose()
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
                transaction.Dispose()
            End If
            Throw ex
        End Try
    End Sub


    Public Shared Sub SetNodeUnit(sourceGuid As Guid, nodeId As Integer, UnitId As Integer)
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        ' The GUID lookup runs outside the Try, so a failure there is thrown before any
        ' transaction exists.
        Dim sourceId As Integer = GetSourceId(sourceGuid)
        Dim transaction As DbTransaction = Nothing
        Try
            Dim Param(2) As DbParameter
            Param(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            Param(1) = m_ds.GetNewParameter("@nodeid", nodeId)
            Param(2) = m_ds.GetNewParameter("@UnitId", UnitId)
            m_ds.OpenConnection()
            transaction = m_ds.Connection.BeginTransaction()
            m_ds.ExcecuteProcedureSkalar("ade.spSetNodeUnit", transaction, Param)
            transaction.Commit()
            transaction.Dispose()
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
                transaction.Dispose()
            End If
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs ade.spDeleteNode inside its own transaction. Whatever else the procedure removes along
    ''' with the node is decided there, not here.
    ''' </summary>
    Public Shared Sub DeleteNode(sourceId As Integer, nodeId As Integer)
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim transaction As DbTransaction = Nothing
        Try
            Dim Param(1) As DbParameter
            Param(0) = m_ds.GetNewParameter("@sourceId", sourceId)
            Param(1) = m_ds.GetNewParameter("@nodeid", nodeId)
            m_ds.OpenConnection()
            transaction = m_ds.Connection.BeginTransaction()
            m_ds.ExcecuteProcedureSkalar("ade.spDeleteNode", transaction, Param)
            transaction.Commit()
            transaction.Dispose()

        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
                transaction.Dispose()
            End If

            Throw ex

        End Try
    End Sub


    ''' <summary>
    ''' Two lookups turn the GUID and node name into ids. The id-based overload then writes the
    ''' value with no sub-nodes and no explicit time.
    ''' </summary>
    Public Shared Sub SetNodeValue(sourceGUID As Guid, nodeName As String, valueType As LogValueTypes, value As Object)
        Dim sourceId As Integer = GetSourceId(sourceGUID)
        Dim nodeId As Integer = GetNodeId(sourceId, nodeName)
        SetNodeValue(sourceId, nodeId, valueType, value)
    End Sub

    Public Shared Sub SetNodeValue(sourceId As Integer, nodeId As Integer, valueType As LogValueTypes, value As Object)
        SetNodeValue(sourceId, nodeId, valueType, value, Nothing)
    End Sub
    Public Shared Sub SetNodeValue(sourceId As Integer, nodeId As Integer, valueType As LogValueTypes, value As Object, subNodes As List(Of Node))
        SetNodeValue(sourceId, nodeId, valueType, value, subNodes, Nothing)

    End Sub

    ''' <summary>
    ''' The full writer. It stores one value for the node, then optionally one value per sub-node,
    ''' all in one transaction.
    ''' </summary>
    Public Shared Sub SetNodeValue(sourceId As Integer, nodeId As Integer, valueType As LogValueTypes, value As Object, subNodes As List(Of Node), valueTime As DateTime?)
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim transaction As DbTransaction = Nothing
        Try
            Dim Params As New List(Of DbParameter)
            Params.Add(m_ds.GetNewParameter("@sourceId", sourceId))
            Params.Add(m_ds.GetNewParameter("@nodeid", nodeId))
            Params.Add(m_ds.GetNewParameter("@valuetype", valueType))
            ' Exactly one of the three typed parameters carries the value, chosen by valueType,
            ' and the other two are DBNull. For example, valueType Float with value 3.5 sends
            ' @valint DBNull, @valfloat 3.5 and @valstr DBNull. For any valueType other than
            ' Integer, Float or String, all three are DBNull.
            Params.Add(m_ds.GetNewParameter("@valint", If(valueType = LogValueTypes.Integer, value, DBNull.Value)))
            Params.Add(m_ds.GetNewParameter("@valfloat", If(valueType = LogValueTypes.Float, value, DBNull.Value)))
            Params.Add(m_ds.GetNewParameter("@valstr", If(valueType = LogValueTypes.String, value, DBNull.Value)))
            ' @valtime is added only when a time is given. With Nothing, the procedure is called
            ' without that parameter at all.
            If valueTime.HasValue Then
                Params.Add(m_ds.GetNewParameter("@valtime", valueTime))
            End If
            m_ds.OpenConnection()
            transaction = m_ds.Connection.BeginTransaction()
            ' The parent's value is written first; the sub-node calls below run in the same
            ' transaction.
            m_ds.ExcecuteProcedure("ade.spSetNodeValue", transaction, Params.ToArray)

            ' Params is cleared and rebuilt for each sub-node. A sub-node uses its own SourceId,
            ' NodeId, ValueType and Value but the time passed to this call, so every row written
            ' here shares one @valtime or none.
            If subNodes IsNot Nothing Then
                For Each sub_Node In subNodes
                    Params.Clear()
                    Params.Add(m_ds.GetNewParameter("@sourceId", sub_Node.SourceId))
                    Params.Add(m_ds.GetNewParameter("@nodeid", sub_Node.NodeId))
                    Params.Add(m_ds.GetNewParameter("@valuetype", sub_Node.ValueType))
                    Params.Add(m_ds.GetNewParameter("@valint", If(sub_Node.ValueType = LogValueTypes.Integer, sub_Node.Value, DBNull.Value)))
                    Params.Add(m_ds.GetNewParameter("@valfloat", If(sub_Node.ValueType = LogValueTypes.Float, sub_Node.Value, DBNull.Value)))
                    Params.Add(m_ds.GetNewParameter("@valstr", If(sub_Node.ValueType = LogValueTypes.String, sub_Node.Value, DBNull.Value)))
                    If valueTime.HasValue Then
                        Params.Add(m_ds.GetNewParameter("@valtime", valueTime))
                    End If
                    m_ds.ExcecuteProcedure("ade.spSetNodeValue", transaction, Params.ToArray)
                Next
            End If
            transaction.Commit()
            transaction.Dispose()

        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
                transaction.Dispose()
            End If

            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' Writes every entry of Node.LogValues with its own ValueTime, one procedure call each,
    ''' without a transaction. If one call fails, the values written before it remain. An empty
    ''' LogValues list still opens the connection but writes nothing.
    ''' </summary>
    Public Shared Sub SetNodeValue(Node As Node)
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        m_ds.OpenConnection()
        Try

            For Each value In Node.LogValues
                Dim Params As New List(Of DbParameter)
                Params.Add(m_ds.GetNewParameter("@sourceId", Node.SourceId))
                Params.Add(m_ds.GetNewParameter("@nodeid", Node.NodeId))
                Params.Add(m_ds.GetNewParameter("@valuetype", value.ValueType))
                Params.Add(m_ds.GetNewParameter("@valint", If(value.ValueType = LogValueTypes.Integer, value.Value, DBNull.Value)))
                Params.Add(m_ds.GetNewParameter("@valfloat", If(value.ValueType = LogValueTypes.Float, value.Value, DBNull.Value)))
                Params.Add(m_ds.GetNewParameter("@valstr", If(value.ValueType = LogValueTypes.String, value.Value, DBNull.Value)))
                Params.Add(m_ds.GetNewParameter("@valtime", value.ValueTime))
                ' This ExcecuteProcedure call gets no transaction, unlike the calls in the
                ' multi-row SetNodeValue overload.
                m_ds.ExcecuteProcedure("ade.spSetNodeValue", Params.ToArray)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Create entrys for bulk insert, ready to call bulk insert
    ''' </summary>
    Public Shared Function BeginBulkInsert(nodes As IEnumerable(Of Node)) As Dictionary(Of Node, BulkNodeInfo)
        ' m_ds must be set before calling, because this method has no initialization guard. The
        ' flag is set before any node is read, so it is already True if the loop throws.
        m_BulkActive = True
        m_StartSequences.Clear()
        For Each node In nodes
            Dim bn As New BulkNodeInfo
            ' Reads the highest existing sequence for the node, or 0 when it has no values yet.
            ' For example, a node whose values reach sequence 42 gets 42. Only the Integer
            ' SourceId and NodeId are concatenated into the query.
            bn.Sequence = m_ds.GetValue("select isnull(max(sequence),0) from ade.LogValues where SourceId=" & node.SourceId & " and NodeId=" & node.NodeId)
            ' The dictionary is keyed by the Node objects. Passing the same node twice makes Add
            ' throw ArgumentException.
            m_StartSequences.Add(node, bn)
        Next
        ' Runs only after every start sequence has been read; the scalar helper is used and its
        ' result discarded.
        m_ds.ExcecuteProcedureSkalar("ade.spCreateTempLogValuesTable")
        ' Returns the shared dictionary itself, not a copy. The caller's reference is therefore
        ' emptied by EndBulkInsert or by the next BeginBulkInsert.
        Return m_StartSequences
    End Function

    ''' <summary>
    ''' Clears the shared start sequences, which also empties the dictionary that BeginBulkInsert
    ''' returned, then runs ade.spFinishImport. Like BeginBulkInsert, it has no initialization
    ''' guard.
    ''' </summary>
    Public Shared Sub EndBulkInsert()
        m_BulkActive = False
        m_StartSequences.Clear()
        m_ds.ExcecuteProcedureSkalar("ade.spFinishImport")
    End Sub

    Public Shared Sub BulkInsert(TableName As String, Table As DataTable)

        ' Uses the data source's existing connection with a table lock and no external
        ' transaction. No column mappings are set, so SqlBulkCopy maps columns by position, and
        ' the DataTable's column order must match the destination table.
        Using BulkCopy As New Data.SqlClient.SqlBulkCopy(m_ds.Connection, SqlClient.SqlBulkCopyOptions.TableLock, Nothing)
            BulkCopy.DestinationTableName = TableName
            BulkCopy.WriteToServer(Table)
        End Using

    End Sub

    Public Shared Sub BulkInsert(TableName As String, reader As IDataReader)
        ' Same copy as the DataTable overload, but rows are streamed from the reader. The reader's
        ' field order must therefore match the destination table's columns.
        Using BulkCopy As New Data.SqlClient.SqlBulkCopy(m_ds.Connection, SqlClient.SqlBulkCopyOptions.TableLock, Nothing)
            BulkCopy.DestinationTableName = TableName
            BulkCopy.WriteToServer(reader)
        End Using
    End Sub

    ''' <summary>
    ''' Builds an empty table with columns in the order the positional bulk copy relies on:
    ''' SourceId, NodeId, Sequence, ValueType, ValueInt, ValueFloat, ValueBool, ValueString,
    ''' LogTime. Reordering or inserting columns here shifts every later column in BulkInsert.
    ''' </summary>
    Public Shared Function BulkCreateTable() As DataTable
        ' This is only the DataTable's own name; BulkInsert writes to whatever TableName it is
        ' given.
        Dim ret As New DataTable("ade.TempLogValues")
        Dim col As New DataColumn("SourceId")
        col.DataType = Type.GetType("System.Int32")
        ret.Columns.Add(col)
        col = New DataColumn("NodeId")
        col.DataType = Type.GetType("System.Int32")
        ret.Columns.Add(col)
        col = New DataColumn("Sequence")
        col.DataType = Type.GetType("System.Int32")
        ret.Columns.Add(col)
        col = New DataColumn("ValueType")
        col.DataType = Type.GetType("System.Int32")
        ret.Columns.Add(col)
        col = New DataColumn("ValueInt")
        col.DataType = Type.GetType("System.Int32")
        ret.Columns.Add(col)
        col = New DataColumn("ValueFloat")
        col.DataType = Type.GetType("System.Single")
        ret.Columns.Add(col)
        col = New DataColumn("ValueBool")
        col.DataType = Type.GetType("System.Boolean")
        ret.Columns.Add(col)
        col = New DataColumn("ValueString")
        col.DataType = Type.GetType("System.String")
        ret.Columns.Add(col)
        col = New DataColumn("LogTime")
        col.DataType = Type.GetType("System.DateTime")
        ret.Columns.Add(col)

        Return ret
    End Function

    ''' <summary>
    ''' Creates the row and also adds it to Table before returning it. Callers must not add it
    ''' again, because Rows.Add throws for a row that already belongs to the table.
    ''' </summary>
    Public Shared Function BulkCreateRow(Table As DataTable, SourceId As Integer, NodeId As Integer, sequence As Integer, Value As Single, LogTime As DateTime) As DataRow
        Dim row As DataRow = Table.NewRow()
        row("SourceId") = SourceId
        row("NodeId") = NodeId
        row("Sequence") = sequence
        ' Every row gets ValueType Float and only ValueFloat is filled. ValueInt, ValueBool and
        ' ValueString stay DBNull.
        row("ValueType") = LogValueTypes.Float
        row("ValueFloat") = Value
        row("LogTime") = LogTime
        Table.Rows.Add(row)
        Return row
    End Function

    ''' <summary>
    ''' Resolves ids with two lookups, then returns whatever scalar ade.spGetNodeValue yields. The
    ''' result is typed Object because the value's column depends on the node's type.
    ''' </summary>
    Public Shared Function GetNodeValue(SourceGUID As Guid, NodeName As String) As Object
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim sourceId As Integer = DataInterface.GetSourceId(SourceGUID)
        Dim nodeId As Integer = DataInterface.GetNodeId(sourceId, NodeName)
        Return DataInterface.GetNodeValue(sourceId, nodeId)
    End Function


    ''' <summary>
    ''' Takes ids directly and returns the procedure's scalar unchanged.
    ''' </summary>
    Public Shared Function GetNodeValue(SourceId As Integer, NodeId As Integer) As Object
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(1) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Return m_ds.ExcecuteProcedureSkalar("ade.spGetNodeValue", Params)
    End Function

    Public Shared Function GetSubNodes(SourceId As Integer, ParentNodeId As Integer) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim Params(1) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        Params(1) = m_ds.GetNewParameter("@parentid", ParentNodeId)
        Return m_ds.ExcecuteProcedureQuery("ade.spGetSubNodes", Params)
    End Function

    ''' <summary>
    ''' This overload has no guard of its own; the guard in GetSourceId throws first when m_ds is
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetNodeValueTime(SourceGUID As Guid, NodeName As String) As DateTime
        Dim sourceId As Integer = DataInterface.GetSourceId(SourceGUID)
        Dim nodeId As Integer = DataInterface.GetNodeId(sourceId, NodeName)
        Return DataInterface.GetNodeValueTime(sourceId, nodeId)
    End Function


    Public Shared Function GetNodeValueTime(SourceId As Integer, NodeId As Integer) As DateTime
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(1) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Return m_ds.ExcecuteProcedureSkalar("ade.spGetNodeValueTime", Params)
    End Function

    ''' <summary>
    ''' Each short overload fills one filter and passes Nothing for the others, which the full
    ''' overload then sends as DBNull.
    ''' </summary>
    Public Shared Function GetNodeHistory(SourceId As Integer, NodeId As Integer, startSequence As Integer) As DataTable
        Return GetNodeHistory(SourceId, NodeId, startSequence, Nothing, Nothing)
    End Function

    Public Shared Function GetNodeHistory(SourceId As Integer, NodeId As Integer, startDate As DateTime) As DataTable
        Return GetNodeHistory(SourceId, NodeId, Nothing, startDate, Nothing)
    End Function

    Public Shared Function GetNodeHistory(SourceId As Integer, NodeId As Integer, startDate As DateTime, EndDate As DateTime) As DataTable
        Return GetNodeHistory(SourceId, NodeId, Nothing, startDate, EndDate)
    End Function

    Public Shared Function GetNodeHistory(SourceId As Integer, NodeId As Integer, startSequence As Integer?, startDate As DateTime?, endDate As DateTime?) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(4) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Params(2) = m_ds.GetNewParameter("@startsequence", If(startSequence.HasValue, startSequence, DBNull.Value))
        Params(3) = m_ds.GetNewParameter("@startlogtime", If(startDate.HasValue, startDate, DBNull.Value))
        Params(4) = m_ds.GetNewParameter("@endlogtime", If(endDate.HasValue, endDate, DBNull.Value))
        Return m_ds.ExcecuteProcedureQuery("ade.spGetNodeHistory", Params)

    End Function

    ''' <summary>
    ''' The start time is required here, and there is no end bound.
    ''' </summary>
    Public Shared Function GetSourceHistory(sourceId As Integer, startDate As DateTime) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim Params(1) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", sourceId)
        Params(1) = m_ds.GetNewParameter("@startlogtime", startDate)
        Return m_ds.ExcecuteProcedureQuery("ade.spGetSourceHistory", Params)
    End Function

    Public Shared Function GetHistory(startDate As DateTime) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(0) As DbParameter
        Params(0) = m_ds.GetNewParameter("@startlogtime", startDate)
        Return m_ds.ExcecuteProcedureQuery("ade.spGetHistory", Params)
    End Function

    ''' <summary>
    ''' Returns the rows ade.spGetLogValue finds for one exact log time of the node.
    ''' </summary>
    Public Shared Function GetLogValue(SourceId As Integer, NodeId As Integer, LogTime As DateTime) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params As New List(Of DbParameter)
        Params.Add(m_ds.GetNewParameter("@sourceId", SourceId))
        Params.Add(m_ds.GetNewParameter("@nodeid", NodeId))
        Params.Add(m_ds.GetNewParameter("@logtime", LogTime))
        Return m_ds.ExcecuteProcedureQuery("ade.spGetLogValue", Params.ToArray)
    End Function

    ''' <summary>
    ''' Same procedure call as the id-based overload, after two lookups. It checks m_ds itself
    ''' before those lookups.
    ''' </summary>
    Public Shared Function GetNewestLogValue(SourceGUID As Guid, NodeName As String) As Object
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim sourceId As Integer = GetSourceId(SourceGUID)
        Dim nodeId As Integer = GetNodeId(sourceId, NodeName)

        Dim Params(1) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", sourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", nodeId)
        Return m_ds.ExcecuteProcedureSkalar("ade.spGetNewestLogValue", Params)
    End Function

    Public Shared Function GetNewestLogValue(SourceId As Integer, NodeId As Integer) As Object
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(1) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Return m_ds.ExcecuteProcedureSkalar("ade.spGetNewestLogValue", Params)
    End Function


    ''' <summary>
    ''' Returns Nothing when ade.spGetNodeInfo yields no row; otherwise only the first row is read.
    ''' </summary>
    Public Shared Function GetNodeInfo(SourceId As Integer, NodeId As Integer) As Node
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim Param(1) As DbParameter
        Param(0) = m_ds.GetNewParameter("@sourceid", SourceId)
        Param(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Dim tbl As DataTable = m_ds.ExcecuteProcedureQuery("ade.spGetNodeInfo", Param)
        Dim ret As Node = Nothing
        If tbl.Rows.Count > 0 Then
            Dim row As DataRow = tbl.Rows(0)
            ' DisplayName and Description go through ToString, so a DBNull in either becomes an
            ' empty string. Name and NodeType are passed as the raw row values.
            ret = New Node(SourceId, row("Name"), row("DisplayName").ToString, row("Description").ToString, row("NodeType"))
            ret.NodeId = NodeId
            ' A DBNull parent is skipped, so ParentNodeId keeps the Node's own default for a root
            ' node.
            If Not IsDBNull(row("ParentNodeId")) Then
                ret.ParentNodeId = row("ParentNodeId")
            End If
            ' ValueTime and ValueType are assigned without a DBNull check, so the procedure must
            ' return them non-null.
            ret.ValueTime = row("ValueTime")
            ret.ValueType = row("ValueType")
            ret.Unit = If(IsDBNull(row("Unit")), "", row("Unit").ToString)
            ret.UnitLong = If(IsDBNull(row("Unit_Long")), "", row("Unit_Long").ToString)
            ret.ValueDisplayFormat = If(IsDBNull(row("ValueFormat")), "", row("ValueFormat").ToString)
            ' Scale becomes Nothing on DBNull, while Unit, UnitLong and ValueDisplayFormat become
            ' empty strings.
            ret.Scale = If(IsDBNull(row("Scale")), Nothing, CType(row("Scale"), Decimal?))


            ' Value comes from the one column that matches ValueType and is Nothing when that
            ' column is DBNull. For any other ValueType, Value is not assigned at all.
            Select Case ret.ValueType

                Case LogValueTypes.Integer
                    ret.Value = If(IsDBNull(row("ValueInt")), Nothing, row("ValueInt"))
                Case LogValueTypes.Float
                    ret.Value = If(IsDBNull(row("ValueFloat")), Nothing, row("ValueFloat"))
                Case LogValueTypes.String
                    ret.Value = If(IsDBNull(row("ValueString")), Nothing, row("ValueString"))
            End Select
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Applies the GetNodeInfo mapping to each row and also reads NodeId and HID from the row. No
    ''' rows give an empty array rather than Nothing.
    ''' </summary>
    Public Shared Function GetNodesInfo(SourceId As Integer) As Node()
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Param(0) As DbParameter
        Param(0) = m_ds.GetNewParameter("@sourceid", SourceId)
        Dim tbl As DataTable = m_ds.ExcecuteProcedureQuery("ade.spGetNodesInfo", Param)

        Dim ret As New List(Of Node)

        For Each row As DataRow In tbl.Rows
            Dim node As New Node(SourceId, row("Name"), row("DisplayName").ToString, row("Description").ToString, row("NodeType"))
            node.NodeId = row("NodeId")
            If Not IsDBNull(row("ParentNodeId")) Then
                node.ParentNodeId = row("ParentNodeId")
            End If
            node.ValueTime = row("ValueTime")
            node.ValueType = row("ValueType")
            node.Unit = If(IsDBNull(row("Unit")), "", row("Unit").ToString)
            node.UnitLong = If(IsDBNull(row("Unit_Long")), "", row("Unit_Long").ToString)
            node.ValueDisplayFormat = If(IsDBNull(row("ValueFormat")), "", row("ValueFormat").ToString)
            node.Scale = If(IsDBNull(row("Scale")), Nothing, CType(row("Scale"), Decimal?))

            Select Case node.ValueType

                Case LogValueTypes.Integer
                    node.Value = If(IsDBNull(row("ValueInt")), Nothing, row("ValueInt"))
                Case LogValueTypes.Float
                    node.Value = If(IsDBNull(row("ValueFloat")), Nothing, row("ValueFloat"))
                Case LogValueTypes.String
                    node.Value = If(IsDBNull(row("ValueString")), Nothing, row("ValueString"))
            End Select
            ' HID is set only when the row has one; otherwise it keeps the Node's default.
            If Not IsDBNull(row("HID")) Then
                node.HID = row("HID").ToString
            End If
            ret.Add(node)
        Next

        Return ret.ToArray
    End Function

    Public Shared Function GetNodeStateText(state As NodeStates) As String
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim Params(0) As DbParameter
        Params(0) = m_ds.GetNewParameter("@state", state)
        ' Rows(0) throws when the state has no text row.
        Return m_ds.ExcecuteProcedureQuery("ade.spGetNodeStateText", Params).Rows(0)("Text")

    End Function

    Public Shared Function GetStateProperties(state As NodeStates) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim Params(0) As DbParameter
        Params(0) = m_ds.GetNewParameter("@state", state)
        Return m_ds.ExcecuteProcedureQuery("ade.spGetStateProperties", Params)
    End Function

    ''' <summary>
    ''' Passes Nothing as assignType to the full overload.
    ''' </summary>
    Public Shared Sub AssignNodeToHID(SourceGUID As Guid, NodeName As String, HID As String)
        AssignNodeToHID(SourceGUID, NodeName, HID, Nothing)
    End Sub

    Public Shared Sub AssignNodeToHID(SourceGUID As Guid, NodeName As String, HID As String, assignType As String)
        Dim sourceId As Integer = GetSourceId(SourceGUID)
        Dim nodeId As Integer = GetNodeId(sourceId, NodeName)

        AssignNodeToHID(sourceId, nodeId, HID, assignType)
    End Sub

    Public Shared Sub AssignNodeToHID(SourceId As Integer, NodeId As Integer, HID As String)
        AssignNodeToHID(SourceId, NodeId, HID, Nothing)
    End Sub
    ''' <summary>
    ''' Every AssignNodeToHID overload ends here in a single procedure call without a transaction.
    ''' </summary>
    Public Shared Sub AssignNodeToHID(SourceId As Integer, NodeId As Integer, HID As String, assignType As String)
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(3) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Params(2) = m_ds.GetNewParameter("@hid", HID)
        Params(3) = m_ds.GetNewParameter("@ASSIGN_TYPE", assignType)
        m_ds.ExcecuteProcedure("ade.spAssignNodeToHID", Params)
    End Sub

    ''' <summary>
    ''' Returns the assignments for the HID across all sources. GetAssignedNode filters this same
    ''' result in memory.
    ''' </summary>
    Public Shared Function GetAssignedNodes(HID As String) As DataTable

        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(0) As DbParameter
        Params(0) = m_ds.GetNewParameter("@hid", HID)
        Return m_ds.ExcecuteProcedureQuery("ade.spGetAssignedNodes", Params)
    End Function

    ''' <summary>
    ''' Returns the node of this source that is assigned to hid with exactly this assignType, or
    ''' Nothing when there is none.
    ''' </summary>
    Public Shared Function GetAssignedNode(sourceId As Integer, hid As String, assignType As String) As Node

        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(0) As DbParameter
        Dim ret As Node = Nothing
        Params(0) = m_ds.GetNewParameter("@hid", hid)
        Dim tbl = m_ds.ExcecuteProcedureQuery("ade.spGetAssignedNodes", Params)

        ' When tbl is Nothing, the ?. makes the comparison Nothing, which If treats as False.
        If tbl?.Rows.Count > 0 Then
            ' Filters with DataTable.Select. Single quotes in assignType are doubled so the filter
            ' literal stays intact; for example, a'b becomes 'a''b'. A Nothing assignType is
            ' compared as an empty string, which does not match rows whose ASSIGN_TYPE is DBNull.
            Dim rows = tbl.Select($"sourceId = {sourceId} and ASSIGN_TYPE = '{If(assignType, "").Replace("'", "''")}'")
            If rows.Count > 0 Then
                ' Only the first matching row is used. The result is whatever GetNodeInfo returns,
                ' so it can still be Nothing.
                ret = GetNodeInfo(sourceId, rows(0)("NodeId"))
            End If
        End If

        Return ret
    End Function


    Public Shared Function GetAssignedHIDs(sourceId As Integer, nodeId As Integer) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(1) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceid", sourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", nodeId)
        Return m_ds.ExcecuteProcedureQuery("ade.spGetAssignedHIDs", Params)
    End Function


    ''' <summary>
    ''' Resolves ids, then removes the one assignment for this HID; DeleteNodeToAssigns removes all
    ''' of a node's assignments.
    ''' </summary>
    Public Shared Sub DeleteNodeToAssign(SourceGUID As Guid, NodeName As String, HID As String)
        Dim sourceId As Integer = GetSourceId(SourceGUID)
        Dim nodeId As Integer = GetNodeId(sourceId, NodeName)

        DeleteNodeToAssign(sourceId, nodeId, HID)
    End Sub

    Public Shared Sub DeleteNodeToAssign(SourceId As Integer, NodeId As Integer, HID As String)
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(2) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        Params(2) = m_ds.GetNewParameter("@hid", HID)
        m_ds.ExcecuteProcedure("ade.spDeleteNodeToHIDAssign", Params)
    End Sub

    Public Shared Sub DeleteNodeToAssigns(SourceId As Integer, NodeId As Integer)
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If

        Dim Params(1) As DbParameter
        Params(0) = m_ds.GetNewParameter("@sourceId", SourceId)
        Params(1) = m_ds.GetNewParameter("@nodeid", NodeId)
        m_ds.ExcecuteProcedure("ade.spDeleteNodeToHIDAssigns", Params)
    End Sub


    ''' <summary>
    ''' An aggregate without GROUP BY returns one row even when the node has no values, so Rows(0)
    ''' exists and Max and Min are then DBNull.
    ''' </summary>
    Public Shared Function GetNodeLogTimeMinMax(SourceId As Integer, NodeId As Integer) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.RunQuery("SELECT Max(LogTime) as 'Max', Min(LogTime) as 'Min' FROM ade.LogValues WHERE SourceId=" & SourceId & " and NodeId=" & NodeId).Rows(0)
    End Function

    Public Shared Function GetNodeLogTimeMax(SourceId As Integer, NodeId As Integer) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.RunQuery("SELECT Max(LogTime) as 'Max' FROM ade.LogValues WHERE SourceId=" & SourceId & " and NodeId=" & NodeId).Rows(0)
    End Function

    ''' <summary>
    ''' Without NodeId, the maximum spans all nodes of the source.
    ''' </summary>
    Public Shared Function GetNodeLogTimeMax(SourceId As Integer) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.RunQuery("SELECT Max(LogTime) as 'Max' FROM ade.LogValues WHERE SourceId=" & SourceId).Rows(0)
    End Function

    Public Shared Function GetNodeLogTimeMin(SourceId As Integer, NodeId As Integer) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.RunQuery("SELECT Min(LogTime) as 'Min' FROM ade.LogValues WHERE SourceId=" & SourceId & " and NodeId=" & NodeId).Rows(0)
    End Function

    Public Shared Function GetNodeLogTimeMin(SourceId As Integer) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.RunQuery("SELECT Min(LogTime) as 'Min' FROM ade.LogValues WHERE SourceId=" & SourceId).Rows(0)
    End Function
    ''' <summary>
    ''' Only ValueFloat is aggregated, and the column has no alias, so callers read it by index 0.
    ''' It is DBNull when the source has no float values.
    ''' </summary>
    Public Shared Function GetLogValuesMax(SourceId As Integer) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.RunQuery("SELECT Max(ValueFloat) FROM ade.LogValues WHERE SourceId=" & SourceId).Rows(0)
    End Function

    Public Shared Function GetLogValuesMin(SourceId As Integer) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Return m_ds.RunQuery("SELECT Min(ValueFloat) FROM ade.LogValues WHERE SourceId=" & SourceId).Rows(0)
    End Function

    ''' <summary>
    ''' Differs from the GUID overload only by parameter type. It searches ade.Nodes by name across
    ''' all sources and returns the first row, or Nothing if none matches. There is no ORDER BY, so
    ''' the database decides which row comes first when several sources share the name.
    ''' </summary>
    Public Shared Function GetSourceId(NodeName As String) As DataRow
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        ' A Nothing name is treated as an empty string, and quotes are doubled so the literal
        ' stays intact.
        Dim tbl As DataTable = m_ds.RunQuery("SELECT SourceId FROM ade.Nodes WHERE Name='" & If(NodeName, "").Replace("'", "''") & "'")
        If tbl.Rows.Count > 0 Then
            Return tbl.Rows(0)
        End If
        Return Nothing
    End Function

    Public Shared Function GetNodes(SourceId As Integer) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        ' Returns every column of the source's nodes, sorted by DisplayName.
        Return m_ds.RunQuery("SELECT * FROM ade.Nodes where SourceId = " & SourceId & " order by DisplayName")
    End Function

    ''' <summary>
    ''' Gibt die Nodes mit entsprechender Anzal der Werte zurück.
    ''' </summary>
    Public Shared Function GetStatisticsNodes(SourceId As Integer) As DataTable
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        ' The left joins keep every node of the source. Nodes without log values get ValueCount 0
        ' through isnull and NULL MinDate and MaxDate. Nodes without a matching Units row get NULL
        ' unit and unit_long.
        Dim sql As String = "SELECT nn.*,isnull(x.ValueCount,0) as ValueCount,x.MinDate,x.MaxDate,un.unit,un.unit_long" & vbCrLf
        sql &= "FROM ade.Nodes as nn" & vbCrLf
        sql &= "left join " & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "SELECT n.*, vc.ValueCount, vc.MinDate , vc.MaxDate  " & vbCrLf
        sql &= "FROM ade.Nodes as n" & vbCrLf
        sql &= "inner join " & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "select SourceId, NodeId, count(*) as ValueCount, MIN(LogTime) as MinDate, MAX(LogTime) as MaxDate from [ade].[LogValues]" & vbCrLf
        sql &= "group by SourceId, NodeId" & vbCrLf
        sql &= ") as vc on n.SourceId = vc.SourceId and n.NodeId = vc.NodeId" & vbCrLf
        ' This filter limits the joined counts to the source; the filter near the end limits the
        ' node list itself.
        sql &= "where n.SourceId = " & SourceId & vbCrLf
        sql &= ") as x on nn.NodeId=x.NodeId and nn.SourceId=x.SourceId " & vbCrLf
        sql &= "left join ade.Units as un on un.id =  nn.UnitId" & vbCrLf
        sql &= "where nn.SourceId = " & SourceId & vbCrLf
        sql &= "order by nn.DisplayName" & vbCrLf
        Return m_ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Returns 0 when the query gives no table or no rows; otherwise it returns the single count.
    ''' </summary>
    Public Shared Function GetNodeLogValueCount(SourceId As Integer, NodeId As Integer) As Integer
        Dim res As Integer = 0
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim tbl As DataTable = m_ds.RunQuery("SELECT count(*) as Anzahl FROM ade.[LogValues] where SourceId = " & SourceId & " and NodeId = " & NodeId)
        If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
            res = tbl(0)(0)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Counts every LogSource row, with the same 0 fallback.
    ''' </summary>
    Public Shared Function GetSourcesCount() As Integer
        Dim res As Integer = 0
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim tbl As DataTable = m_ds.RunQuery("SELECT count(*) as Anzahl FROM ade.[LogSource]")
        If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
            res = tbl(0)(0)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Counts the nodes of one source, with the same 0 fallback.
    ''' </summary>
    Public Shared Function GetNodesCount(SourceId As Integer) As Integer
        Dim res As Integer = 0
        If m_ds Is Nothing Then
            Throw New Exception("Datasource not initialized")
        End If
        Dim tbl As DataTable = m_ds.RunQuery("SELECT count(*) as Anzahl FROM ade.[Nodes] where SourceId = " & SourceId)
        If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
            res = tbl(0)(0)
        End If
        Return res
    End Function


    ''' <summary>
    ''' Set True by BeginBulkInsert and False by EndBulkInsert.
    ''' </summary>
    Private Shared m_BulkActive As Boolean = False
    ''' <summary>
    ''' Shared across the process and handed out by BeginBulkInsert. Two bulk imports running at
    ''' once would share and clear the same dictionary.
    ''' </summary>
    Private Shared m_StartSequences As New Dictionary(Of Node, BulkNodeInfo)

    ''' <summary>
    ''' Per-node state for one bulk import, created in BeginBulkInsert.
    ''' </summary>
    Public Class BulkNodeInfo
        ''' <summary>
        ''' The highest sequence stored for the node when BeginBulkInsert ran, or 0 if the node had
        ''' none.
        ''' </summary>
        Public Sequence As Integer
        Public Command As DbCommand
    End Class
End Class
