''' <summary>
''' Checks state texts and the assignment of nodes to HIDs against the database that Connect opens.
''' The second test puts three integer nodes on a fresh source and assigns them to one HID. It uses
''' both overloads, by Guid and node name and by source and node ids, with and without a text ("in",
''' "out"), and gives node A a second HID. It then removes assignments one at a time and finally all
''' of A's at once, asserting the counts after each step.
''' </summary>
Public Class AssignTests

    <Fact>
    Sub StatesHaveTextsAndProperties()
        Connect()
        Assert.Equal("Voralarm", DataInterface.GetNodeStateText(NodeStates.ALARM_VORALARM))
        Assert.Equal("Störung", DataInterface.GetNodeStateText(NodeStates.STOERUNG))
        For Each state As NodeStates In [Enum].GetValues(GetType(NodeStates))
            Assert.NotEmpty(DataInterface.GetNodeStateText(state))
            ' Every enum value must have exactly one properties row.
            Assert.Equal(1, DataInterface.GetStateProperties(state).Rows.Count)
        Next
    End Sub

    <Fact>
    Sub NodesAreAssignedToHIDsAndRemoved()
        Connect()
        Dim guid As Guid
        Dim sourceId = NewSource(guid)
        Dim hid = "HID " & guid.ToString
        Dim nodeA = DataInterface.CreateNode(sourceId, "a", "A", "", LogValueTypes.Integer, NodeTypes.ValueNode)
        Dim nodeB = DataInterface.CreateNode(sourceId, "b", "B", "", LogValueTypes.Integer, NodeTypes.ValueNode)
        Dim nodeC = DataInterface.CreateNode(sourceId, "c", "C", "", LogValueTypes.Integer, NodeTypes.ValueNode)
        DataInterface.AssignNodeToHID(guid, "a", hid)
        DataInterface.AssignNodeToHID(guid, "b", hid, "in")
        DataInterface.AssignNodeToHID(sourceId, nodeC, hid, "out")
        DataInterface.AssignNodeToHID(sourceId, nodeA, hid & "-2")

        Assert.Equal(3, DataInterface.GetAssignedNodes(hid).Rows.Count)
        ' Nothing as the text finds the node assigned without one, so A is found, not B or C.
        Assert.Equal(nodeA, DataInterface.GetAssignedNode(sourceId, hid, Nothing).NodeId)
        Assert.Equal(nodeB, DataInterface.GetAssignedNode(sourceId, hid, "in").NodeId)
        Assert.Null(DataInterface.GetAssignedNode(sourceId, hid, "unknown"))
        Assert.Equal(2, DataInterface.GetAssignedHIDs(sourceId, nodeA).Rows.Count)
        ' A also has the second HID, yet each node reports hid.
        Assert.Equal({hid, hid, hid}, DataInterface.GetNodesInfo(sourceId).Select(Function(n) n.HID))

        DataInterface.DeleteNodeToAssign(guid, "b", hid)
        DataInterface.DeleteNodeToAssign(sourceId, nodeC, hid)
        Assert.Equal(1, DataInterface.GetAssignedNodes(hid).Rows.Count)
        ' This removes every assignment of A, the second HID included, as the zero count below
        ' shows.
        DataInterface.DeleteNodeToAssigns(sourceId, nodeA)
        Assert.Equal(0, DataInterface.GetAssignedNodes(hid).Rows.Count)
        Assert.Equal(0, DataInterface.GetAssignedHIDs(sourceId, nodeA).Rows.Count)
    End Sub

End Class
