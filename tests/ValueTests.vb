''' <summary>
''' Checks writing and reading node values on fresh sources. NewLoggedSource prepares a source whose
''' integer node a holds 10, 11 and 12 at t0, t0+1s and t0+2s, with sequences 1 to 3. The tests use
''' it to check history filters, time ranges, statistics and bulk import. Reads are compared with
''' the exact boxed types: Integer for integer nodes, Single for float nodes and String for string
''' nodes. Failed writes must leave no trace, and a bulk import must continue each node's sequence
''' from its last logged value.
''' </summary>
Public Class ValueTests

    ''' <summary>
    ''' The milliseconds are set so that the equality checks on read-back times prove they keep
    ''' millisecond precision.
    ''' </summary>
    Private ReadOnly t0 As New DateTime(2030, 5, 6, 7, 8, 9, 123)

    ''' <summary>
    ''' A new source with an Integer node "a" logged at t0, t0+1s and t0+2s and a Float node "b".
    ''' </summary>
    Private Function NewLoggedSource(ByRef guid As Guid, ByRef nodeA As Integer, ByRef nodeB As Integer) As Integer
        Connect()
        Dim sourceId = NewSource(guid)
        nodeA = DataInterface.CreateNode(sourceId, "a", "A", "", LogValueTypes.Integer, NodeTypes.ValueNode)
        nodeB = DataInterface.CreateNode(sourceId, "b", "B", "", LogValueTypes.Float, NodeTypes.ValueNode)
        For i = 0 To 2
            DataInterface.SetNodeValue(sourceId, nodeA, LogValueTypes.Integer, 10 + i, Nothing, t0.AddSeconds(i))
        Next
        Return sourceId
    End Function

    ''' <summary>
    ''' Returns one column's values in row order, so arrays can be compared directly.
    ''' </summary>
    Private Shared Function Column(tbl As DataTable, name As String) As Object()
        Return tbl.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function

    <Fact>
    Sub ValuesAreWrittenEveryWay()
        Connect()
        Dim guid As Guid
        Dim sourceId = NewSource(guid)
        Dim nodeId = DataInterface.CreateNode(sourceId, "w", "W", "", LogValueTypes.Integer, NodeTypes.ValueNode)
        Dim subId = DataInterface.CreateNode(sourceId, "s", "S", "", LogValueTypes.Float, NodeTypes.ValueNode)
        ' Writes by Guid and name, then by ids, then by ids with sub nodes and an explicit time.
        DataInterface.SetNodeValue(guid, "w", LogValueTypes.Integer, 1)
        DataInterface.SetNodeValue(sourceId, nodeId, LogValueTypes.Integer, 2)
        Dim subNodes As New List(Of Node) From {New Node(sourceId, "s", "S", "", NodeTypes.ValueNode, LogValueTypes.Float) With {.NodeId = subId, .Value = 1.5}}
        DataInterface.SetNodeValue(sourceId, nodeId, LogValueTypes.Integer, 3, subNodes, t0)

        Dim history = DataInterface.GetNodeHistory(sourceId, nodeId, 1)
        Assert.Equal(New Object() {1, 2, 3}, Column(history, "ValueInt"))
        ' Sequences start at 1 for each node and rise by one per write.
        Assert.Equal(New Object() {1, 2, 3}, Column(history, "Sequence"))
        ' The explicit time t0 is stored for the node and for its sub node alike.
        Assert.Equal(t0, DataInterface.GetNodeValueTime(sourceId, nodeId))
        Assert.Equal(1.5F, DataInterface.GetNodeValue(sourceId, subId))
        Assert.Equal(t0, DataInterface.GetNodeValueTime(sourceId, subId))

        ' An Object cannot be stored as a value, so the whole call must fail.
        subNodes(0).Value = New Object()
        Assert.ThrowsAny(Of Exception)(Sub() DataInterface.SetNodeValue(sourceId, nodeId, LogValueTypes.Integer, 4, subNodes, t0.AddDays(1)))
        ' Neither the value 4 nor a fourth log row was kept, so the node and its sub nodes are
        ' written together or not at all.
        Assert.Equal(3, DataInterface.GetNodeValue(sourceId, nodeId))
        Assert.Equal(3, DataInterface.GetNodeLogValueCount(sourceId, nodeId))

        Dim node = DataInterface.GetNodeInfo(sourceId, nodeId)
        ' Queued LogValues are written by SetNodeValue(node), each at its own time.
        node.LogValues.Add(New LogValues(LogValueTypes.Integer, 20, t0.AddHours(1)))
        node.LogValues.Add(New LogValues(LogValueTypes.Integer, 21, t0.AddHours(2)))
        DataInterface.SetNodeValue(node)
        Assert.Equal(New Object() {20}, Column(DataInterface.GetLogValue(sourceId, nodeId, t0.AddHours(1)), "ValueInt"))
        Assert.Equal(New Object() {21}, Column(DataInterface.GetLogValue(sourceId, nodeId, t0.AddHours(2)), "ValueInt"))
    End Sub

    <Fact>
    Sub CurrentValuesAreReadWithTheirTypes()
        Dim guid As Guid, nodeA, nodeB As Integer
        Dim sourceId = NewLoggedSource(guid, nodeA, nodeB)
        Dim nodeC = DataInterface.CreateNode(sourceId, "c", "C", "", LogValueTypes.String, NodeTypes.StateNode)
        ' 2.25 is exact in Single, so it later equals 2.25F.
        DataInterface.SetNodeValue(sourceId, nodeB, LogValueTypes.Float, 2.25)
        DataInterface.SetNodeValue(guid, "c", LogValueTypes.String, "offen")

        ' Equal(Of Object) compares boxed values, so the type must match as well as the value.
        Assert.Equal(Of Object)(12, DataInterface.GetNodeValue(sourceId, nodeA))
        Assert.Equal(Of Object)(2.25F, DataInterface.GetNodeValue(guid, "b"))
        Assert.Equal(Of Object)("offen", DataInterface.GetNodeValue(sourceId, nodeC))
        Assert.Equal(t0.AddSeconds(2), DataInterface.GetNodeValueTime(guid, "a"))
        Assert.Equal(Of Object)(12, DataInterface.GetNewestLogValue(sourceId, nodeA))
        Assert.Equal(Of Object)("offen", DataInterface.GetNewestLogValue(guid, "c"))
        Assert.Equal(Of Object)(12, DataInterface.GetNodeInfo(sourceId, nodeA).Value)
        Assert.Equal(Of Object)(2.25F, DataInterface.GetNodeInfo(sourceId, nodeB).Value)
        Assert.Equal(Of Object)("offen", DataInterface.GetNodeInfo(sourceId, nodeC).Value)
    End Sub

    <Fact>
    Sub HistoryIsFilteredBySequenceAndTime()
        Dim guid As Guid, nodeA, nodeB As Integer
        Dim sourceId = NewLoggedSource(guid, nodeA, nodeB)
        DataInterface.SetNodeValue(sourceId, nodeB, LogValueTypes.Float, 0.5, Nothing, t0.AddSeconds(1))

        ' An integer argument gives the rows from that sequence on: 2 selects sequences 2 and 3,
        ' the values 11 and 12.
        Assert.Equal(New Object() {11, 12}, Column(DataInterface.GetNodeHistory(sourceId, nodeA, 2), "ValueInt"))
        ' A single time gives the rows from that time on, that time included.
        Assert.Equal(New Object() {11, 12}, Column(DataInterface.GetNodeHistory(sourceId, nodeA, t0.AddSeconds(1)), "ValueInt"))
        ' Both ends count: t0 to t0+1s gives 10 and 11.
        Assert.Equal(New Object() {10, 11}, Column(DataInterface.GetNodeHistory(sourceId, nodeA, t0, t0.AddSeconds(1)), "ValueInt"))
        Dim sourceRows = DataInterface.GetSourceHistory(sourceId, t0.AddSeconds(1))
        ' The rows run in time order across nodes; at the tie at t0+1s, a comes before b.
        Assert.Equal(New Object() {nodeA, nodeB, nodeA}, Column(sourceRows, "NodeId"))
        Assert.Equal(New Object() {t0.AddSeconds(1), t0.AddSeconds(1), t0.AddSeconds(2)}, Column(sourceRows, "LogTime"))
        ' GetHistory spans all sources, so the rows are narrowed to this source; only a's 12 at
        ' t0+2s remains.
        Dim all = DataInterface.GetHistory(t0.AddSeconds(2)).Select("SourceId = " & sourceId)
        Assert.Equal(12, all.Single()("ValueInt"))
        ' GetLogValue matches the exact time given.
        Assert.Equal(New Object() {11}, Column(DataInterface.GetLogValue(sourceId, nodeA, t0.AddSeconds(1)), "ValueInt"))
    End Sub

    <Fact>
    Sub RangesAndStatisticsCoverTheLoggedValues()
        Dim guid As Guid, nodeA, nodeB As Integer
        Dim sourceId = NewLoggedSource(guid, nodeA, nodeB)
        ' b is logged a day before t0, so the source's minimum time comes from b and its maximum
        ' from a.
        DataInterface.SetNodeValue(sourceId, nodeB, LogValueTypes.Float, 0.5, Nothing, t0.AddDays(-1))
        DataInterface.SetNodeValue(sourceId, nodeB, LogValueTypes.Float, 7.5, Nothing, t0)
        Dim nodeC = DataInterface.CreateNode(sourceId, "c", "C", "", LogValueTypes.Integer, NodeTypes.ValueNode)

        Dim minMax = DataInterface.GetNodeLogTimeMinMax(sourceId, nodeA)
        Assert.Equal({t0, t0.AddSeconds(2)}, {CDate(minMax("Min")), CDate(minMax("Max"))})
        Assert.Equal(t0.AddSeconds(2), DataInterface.GetNodeLogTimeMax(sourceId, nodeA)("Max"))
        Assert.Equal(t0, DataInterface.GetNodeLogTimeMin(sourceId, nodeA)("Min"))
        Assert.Equal(t0.AddSeconds(2), DataInterface.GetNodeLogTimeMax(sourceId)("Max"))
        Assert.Equal(t0.AddDays(-1), DataInterface.GetNodeLogTimeMin(sourceId)("Min"))
        ' A node with no values gives DBNull, not Nothing or an exception.
        Assert.True(IsDBNull(DataInterface.GetNodeLogTimeMinMax(sourceId, nodeC)("Max")))
        ' Column 0 is 7.5 although a logged 10 to 12 as integers, so these figures cover b's float
        ' values only.
        Assert.Equal(7.5F, DataInterface.GetLogValuesMax(sourceId)(0))
        Assert.Equal(0.5F, DataInterface.GetLogValuesMin(sourceId)(0))

        Dim stats = DataInterface.GetStatisticsNodes(sourceId)
        ' One row per node, in the order a, b, c; counts come back as Long, and c without values
        ' has count 0 and DBNull dates.
        Assert.Equal(New Object() {3L, 2L, 0L}, Column(stats, "ValueCount"))
        Assert.Equal(New Object() {t0, t0.AddDays(-1), DBNull.Value}, Column(stats, "MinDate"))
        Assert.Equal(New Object() {t0.AddSeconds(2), t0, DBNull.Value}, Column(stats, "MaxDate"))
        Assert.Equal(3, DataInterface.GetNodeLogValueCount(sourceId, nodeA))
        Assert.Equal(0, DataInterface.GetNodeLogValueCount(sourceId, nodeC))
    End Sub

    <Fact>
    Sub BulkImportContinuesTheSequences()
        Dim guid As Guid, nodeA, nodeB As Integer
        Dim sourceId = NewLoggedSource(guid, nodeA, nodeB)
        Dim nodes = DataInterface.GetNodesInfo(sourceId)
        ' Keyed by each Node object, the result holds each node's last sequence: 3 for a, 0 for b.
        Dim starts = DataInterface.BeginBulkInsert(nodes)
        Assert.Equal({3, 0}, nodes.Select(Function(n) starts(n).Sequence))

        Dim tbl = DataInterface.BulkCreateTable()
        For Each n In nodes
            For i = 1 To 2
                ' Each row continues its node's numbering: a gets 4 and 5, b gets 1 and 2, with
                ' values 1.5 and 3.0 at t0+1min and t0+2min.
                DataInterface.BulkCreateRow(tbl, sourceId, n.NodeId, starts(n).Sequence + i, i * 1.5F, t0.AddMinutes(i))
            Next
        Next
        ' BulkInsert needs SQL Server's SqlBulkCopy; these INSERTs copy the rows by ordinal as it does.
        Dim ds As New TORTERIOSqlServerDS(Settings(0), Settings(1), Settings(2), Settings(3))
        ds.OpenConnection()
        For Each row As DataRow In tbl.Rows
            Using cmd = ds.Connection.CreateCommand()
                ' The nine parameters follow BulkCreateTable's column order.
                cmd.CommandText = "INSERT INTO ade.TempLogValues VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)"
                For i = 0 To tbl.Columns.Count - 1
                    cmd.Parameters.Add(ds.GetNewParameter("@p" & i, row(i)))
                Next
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' EndBulkInsert must move the rows into the log, empty the start table and empty
        ' ade.TempLogValues, as the assertions below check.
        DataInterface.EndBulkInsert()

        Assert.Empty(starts)
        Dim history = DataInterface.GetNodeHistory(sourceId, nodeA, 4)
        Assert.Equal(New Object() {4, 5}, Column(history, "Sequence"))
        Assert.Equal(New Object() {1.5F, 3.0F}, Column(history, "ValueFloat"))
        Assert.Equal(New Object() {1, 2}, Column(DataInterface.GetNodeHistory(sourceId, nodeB, 1), "Sequence"))
        Dim imported = DataInterface.GetNodeInfo(sourceId, nodeB)
        ' b's current value and time become those of its last imported row: 3.0 at t0+2min.
        Assert.Equal(3.0F, imported.Value)
        Assert.Equal(t0.AddMinutes(2), imported.ValueTime)
        Assert.Equal(0L, ds.GetValue("SELECT count(*) FROM ade.TempLogValues"))
    End Sub

End Class
