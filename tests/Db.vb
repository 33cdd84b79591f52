<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Connects DataInterface with the settings from the environment, which default to this machine.
''' </summary>
Module Db
    Function Setting(name As String, fallback As String) As String
        Return If(Environment.GetEnvironmentVariable(name), fallback)
    End Function

    Public ReadOnly Settings As String() = {Setting("DORLELIN_DB_SERVER", "localhost"), Setting("DORLELIN_DB_NAME", "ade"),
                                     Setting("DORLELIN_DB_USER", "dorlelin"), Setting("DORLELIN_DB_PASSWORD", "dorlelin")}

    Sub Connect()
        DataInterface.InitDataSource(Settings(0), Settings(1), Settings(2), Settings(3))
    End Sub

    ''' <summary>
    ''' A new source with a unique name, so tests never see each other's rows.
    ''' </summary>
    Function NewSource(ByRef guid As Guid) As Integer
        guid = System.Guid.NewGuid()
        Return DataInterface.CreateLogSource("Test " & guid.ToString, LogValueTypes.Float, "test", guid)
    End Function
End Module
