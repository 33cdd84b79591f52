''' <summary>
''' Uses the library as a caller does: connect, create a source with a node, log three values and
''' read them back.
''' </summary>
Module Program
    ''' <summary>
    ''' Gives the environment variable's value, or the fallback only when the variable is not set at
    ''' all.
    ''' </summary>
    Function Setting(name As String, fallback As String) As String
        Return If(Environment.GetEnvironmentVariable(name), fallback)
    End Function

    Sub Main()
        ' Must run before any other DataInterface call; the four settings go in the order server,
        ' database, user, password, as the tests' Connect passes them.
        DataInterface.InitDataSource(Setting("DORLELIN_DB_SERVER", "localhost"), Setting("DORLELIN_DB_NAME", "ade"),
                                     Setting("DORLELIN_DB_USER", "dorlelin"), Setting("DORLELIN_DB_PASSWORD", "dorlelin"))
        Console.WriteLine("Initialized: " & DataInterface.Initialized)

        Dim sourceGuid = Guid.NewGuid()
        ' The one Guid both names the source and identifies it, so SetNodeUnit below can reach the
        ' source by Guid.
        Dim sourceId = DataInterface.CreateLogSource("Example " & sourceGuid.ToString, LogValueTypes.Float, "example", sourceGuid)
        Dim nodeId = DataInterface.CreateNode(sourceId, "boiler", "Boiler", "Kesseltemperatur", LogValueTypes.Float, NodeTypes.ValueNode)
        DataInterface.SetNodeUnit(sourceGuid, nodeId, 1)
        For Each value In {61.5, 63.25, 64.0}
            DataInterface.SetNodeValue(sourceId, nodeId, LogValueTypes.Float, value)
        Next

        Console.WriteLine("Boiler: " & DataInterface.GetNodeInfo(sourceId, nodeId).NodeValueFormattedLong)
        ' Starting at sequence 1 returns every value written above, numbered 1, 2 and 3 on this
        ' new node.
        For Each row As DataRow In DataInterface.GetNodeHistory(sourceId, nodeId, 1).Rows
            Console.WriteLine($"{row("Sequence")}  {row("LogTime"):yyyy-MM-dd HH:mm:ss.fff}  {row("ValueFloat")}")
        Next
    End Sub
End Module
