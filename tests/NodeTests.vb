''' <summary>
''' Checks node creation, lookup, editing, deletion and value formatting on fresh sources against
''' the live database. Nodes are created from ids, from a Guid and from a Node object, and a parent
''' can be created with sub nodes in one call. The unit tests set a unit by id and read the scale,
''' display format and formatted texts back. The last test calls FormatNodeValue directly on Node
''' objects without touching the database.
''' </summary>
Public Class NodeTests

    <Fact>
    Sub NodesAreCreatedThreeWaysAndFound()
        Connect()
        Dim guid As Guid
        Dim sourceId = NewSource(guid)
        ' The "N" format makes the name unique across runs, which matters because
        ' GetSourceId(name) looks through every source.
        Dim nodeName = "n" & guid.ToString("N")
        Dim idA = DataInterface.CreateNode(sourceId, nodeName, "C", "by id", LogValueTypes.Integer, NodeTypes.ValueNode)
        Dim idB = DataInterface.CreateNode(guid, "b", "A", "by guid", LogValueTypes.Float, NodeTypes.ValueNode)
        Dim idC = DataInterface.CreateNode(New Node(sourceId, "c", "B", "from node", NodeTypes.StateNode, LogValueTypes.String))

        Assert.Equal(idA, DataInterface.GetNodeId(sourceId, nodeName))
        Assert.Equal(idC, DataInterface.GetNodeId(sourceId, "c"))
        Dim ids = DataInterface.GetNodes(sourceId).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("NodeId")))
        ' The order follows the display names "A", "B", "C", not creation order, which would give
        ' idA, idB, idC.
        Assert.Equal({idB, idC, idA}, ids)
        Assert.Equal(3, DataInterface.GetNodesCount(sourceId))
        ' Looking up by node name returns a row, not an id, and Nothing when no node has that
        ' name.
        Assert.Equal(sourceId, CInt(DataInterface.GetSourceId(nodeName)("SourceId")))
        Assert.Null(DataInterface.GetSourceId("no such node " & guid.ToString))
    End Sub

    <Fact>
    Sub SubNodesAreCreatedWithTheirParentOrNotAtAll()
        Connect()
        Dim guid As Guid
        Dim sourceId = NewSource(guid)
        Dim subNodes As New List(Of Node) From {
            New Node(sourceId, 0, "s1", "S1", "first sub", NodeTypes.ValueNode),
            New Node(sourceId, 0, "s2", "S2", "second sub", NodeTypes.ValueNode)}
        ' The sub nodes go in with NodeId 0; the next assertion needs CreateNode to write the new
        ' ids back into these same Node objects.
        Dim parentId = DataInterface.CreateNode(sourceId, "p", "P", "parent", LogValueTypes.Integer, NodeTypes.ValueNode, subNodes)

        Dim rows = DataInterface.GetSubNodes(sourceId, parentId).Rows.Cast(Of DataRow).ToList()
        Assert.Equal(subNodes.Select(Function(n) n.NodeId), rows.Select(Function(r) CInt(r("NodeId"))))
        Assert.Equal({"first sub", "second sub"}, rows.Select(Function(r) CStr(r("Description"))))

        ' A sub node with no name makes its insert fail.
        Dim failing As New List(Of Node) From {New Node(sourceId, 0, Nothing, "X", "no name", NodeTypes.ValueNode)}
        Assert.ThrowsAny(Of Exception)(Function() DataInterface.CreateNode(sourceId, "q", "Q", "rolled back", LogValueTypes.Integer, NodeTypes.ValueNode, failing))
        ' Three nodes are p, s1 and s2 only: neither q nor its sub node was kept, so a parent and
        ' its sub nodes are created all or nothing.
        Assert.Equal(3, DataInterface.GetNodesCount(sourceId))
    End Sub

    <Fact>
    Sub NodeIsEditedAndDeleted()
        Connect()
        Dim guid As Guid
        Dim sourceId = NewSource(guid)
        Dim nodeId = DataInterface.CreateNode(sourceId, "e", "E", "before", LogValueTypes.Integer, NodeTypes.ValueNode)
        ' The argument order here is name, display name, description, node type, value type,
        ' unlike the Node constructor, which takes the node type before the value type.
        DataInterface.SetNodeInfo(sourceId, nodeId, "e2", "E2", "after", NodeTypes.StateNode, LogValueTypes.String)

        Dim node = DataInterface.GetNodeInfo(sourceId, nodeId)
        Assert.Equal({"e2", "E2", "after"}, {node.Name, node.DisplayName, node.Description})
        Assert.Equal(NodeTypes.StateNode, node.NodeType)
        Assert.Equal(LogValueTypes.String, node.ValueType)
        DataInterface.DeleteNode(sourceId, nodeId)
        Assert.Null(DataInterface.GetNodeInfo(sourceId, nodeId))
    End Sub

    <Fact>
    Sub NodeUnitGivesFormattedValues()
        ' The invariant culture makes N2 print a dot, so "2.50" matches on any machine.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Connect()
        Dim guid As Guid
        Dim sourceId = NewSource(guid)
        Dim nodeId = DataInterface.CreateNode(sourceId, "u", "U", "pressure", LogValueTypes.Integer, NodeTypes.ValueNode)
        ' Unit 3 brings the unit texts "bar"/"Bar", format N2 and scale 0.1, so a raw value of 25
        ' becomes 25 × 0.1 = 2.5 and prints as "2.50 bar".
        DataInterface.SetNodeUnit(guid, nodeId, 3)

        Dim node = DataInterface.GetNodeInfo(sourceId, nodeId)
        Assert.Equal({"bar", "Bar", "N2"}, {node.Unit, node.UnitLong, node.ValueDisplayFormat})
        Assert.Equal(0.1D, node.Scale.Value)
        node.Value = 25
        Assert.Equal("2.50 bar", node.NodeValueFormattedShort)
        Assert.Equal("2.50 Bar", node.NodeValueFormattedLong)
        Dim listed = DataInterface.GetNodesInfo(sourceId).Single()
        Assert.Equal({"bar", "Bar", "N2"}, {listed.Unit, listed.UnitLong, listed.ValueDisplayFormat})
        Assert.Equal(0.1D, listed.Scale.Value)

        Dim unscaledId = DataInterface.CreateNode(sourceId, "t", "T", "unit without scale", LogValueTypes.Float, NodeTypes.ValueNode)
        ' Unit 1 carries no scale, so Scale stays Nothing and 21.5 is shown unscaled.
        DataInterface.SetNodeUnit(guid, unscaledId, 1)
        Dim unscaled = DataInterface.GetNodeInfo(sourceId, unscaledId)
        Assert.Null(unscaled.Scale)
        Assert.Null(DataInterface.GetNodesInfo(sourceId).Last().Scale)
        unscaled.Value = 21.5
        Assert.Equal("21.5 °C", unscaled.NodeValueFormattedShort)
    End Sub

    <Fact>
    Sub FormatNodeValueFollowsTypeScaleFormatAndUnit()
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Dim node As New Node(1, "f", "F", "", NodeTypes.ValueNode) With {.Unit = "°C", .UnitLong = "Grad Celsius", .Scale = 0.5D, .ValueDisplayFormat = "N1"}
        ' 21 × 0.5 = 10.5, formatted with N1; False picks the short unit text.
        Assert.Equal("10.5 °C", node.FormatNodeValue(21, LogValueTypes.Integer, False))
        ' True picks UnitLong instead of Unit.
        Assert.Equal("1.2 Grad Celsius", node.FormatNodeValue(2.5F, LogValueTypes.Float, True))

        Dim plain As New Node(1, "p", "P", "", NodeTypes.ValueNode)
        ' With no format or scale set, the float still comes out with two decimals.
        Assert.Equal("3.14", plain.FormatNodeValue(3.14159, LogValueTypes.Float, False))
        Assert.Equal("Ja", plain.FormatNodeValue(True, LogValueTypes.Bool, False))
        ' Bool values print as "Ja"/"Nein", and a numeric 0 counts as false.
        Assert.Equal("Nein", plain.FormatNodeValue(0, LogValueTypes.Bool, True))
        Assert.Equal("offen", plain.FormatNodeValue("offen", LogValueTypes.String, False))
    End Sub

End Class
