''' <summary>
''' Checks the data source setup and the lookups of log sources. Passing Nothing to InitDataSource
''' clears the data source, after which calls throw until a data source object or the four settings
''' are passed again. The second test creates two sources and finds them by Guid, reads their info,
''' and checks the listing order and the count.
''' </summary>
Public Class SourceTests

    <Fact>
    Sub ConnectSetsInitializedAndNoDataSourceThrows()
        ' The next call must throw a plain Exception with exactly this message.
        DataInterface.InitDataSource(Nothing)
        Dim ex = Assert.Throws(Of Exception)(Function() DataInterface.GetSources())
        Assert.Equal("Datasource not initialized", ex.Message)
        DataInterface.InitDataSource(New TORTERIOSqlServerDS(Settings(0), Settings(1), Settings(2), Settings(3)))
        Assert.True(DataInterface.Initialized)
        Assert.NotNull(DataInterface.GetSources())
        Connect()
        Assert.True(DataInterface.Initialized)
        Assert.NotNull(DataInterface.GetSources())
    End Sub

    <Fact>
    Sub LogSourcesAreFoundByGuidInfoNameAndCount()
        Connect()
        Dim before = DataInterface.GetSourcesCount()
        Dim guidB = Guid.NewGuid(), guidA = Guid.NewGuid()
        Dim idB = DataInterface.CreateLogSource("zz " & guidB.ToString, LogValueTypes.Integer, "second", guidB)
        ' This name also uses guidB; "zy" sorts before "zz" and A is created second, so the order
        ' checked below cannot come from creation order.
        Dim idA = DataInterface.CreateLogSource("zy " & guidB.ToString, LogValueTypes.Float, "first", guidA)

        Assert.Equal(idB, DataInterface.GetSourceId(guidB))
        Assert.Equal(idA, DataInterface.GetSourceId(guidA))
        Dim info = DataInterface.GetSourceInfo(idB)
        Assert.Equal("second", CStr(info("Comment")))
        Assert.Equal(guidB, CType(info("Guid"), Guid))
        Dim ids = DataInterface.GetSources().Rows.Cast(Of DataRow).Select(Function(r) CInt(r("SourceId"))).ToList()
        Assert.True(ids.IndexOf(idA) < ids.IndexOf(idB))
        ' Counting against the earlier total keeps the check valid while other sources already
        ' exist.
        Assert.Equal(before + 2, DataInterface.GetSourcesCount())
    End Sub

End Class
