''' <summary>
''' One service instance, saved and started the way the ConfigApp and the host do it, against the
''' stub server and MariaDB. The seed's upgrade steps get two more, to show their order.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Server As New StubServer()
    Public ReadOnly Config As ConfigInfo
    Public ReadOnly Service As Global.FireBridge.Topshelf.ServiceWrapper

    Public Sub New()
        Sql("DROP TABLE IF EXISTS items, tbl_firebridgelog, tbl_firebridgeupdatelog")
        Server.Send("PATCH", "subscriptions/platforms/demo/Steps",
            "{""step_10"":{""Versions"":{""default"":{""Sql"":""SELECT 10""}}},""step_2"":{""Versions"":{""default"":{""Sql"":""SELECT 2""}}}}")
        Config = New ConfigInfo With {.Database = DbConfig(),
            .Firebase = New FirebaseConfigInfo With {.Url = Server.Url, .ApiKey = "test", .Email = "test@example.com", .Password = "secret"}}
        Dim manager As New ConfigManager(AppContext.BaseDirectory)
        Config.Database.DatabaseType = manager.GetPlatformDriver(Config).Result
        manager.SaveConfig(Config, "test")
        Service = New Global.FireBridge.Topshelf.ServiceWrapper("test")
        Service.Start()
        ' The change-log cursor starts one pass after the first import.
        WaitFor(Function() Server.GetJson(Node & "/data/items"), Function(v) v.HasValues)
        Threading.Thread.Sleep(6000)
    End Sub

    Public ReadOnly Property Node As String
        Get
            Return "subscriptions/database/" & Config.Database.Key
        End Get
    End Property

    ''' <summary>
    ''' Posts a request and waits for its response.
    ''' </summary>
    Public Function Request(json As String) As JToken
        Dim key = Server.Send("POST", Node & "/requests", json)("name").ToString()
        Return WaitFor(Function() Server.GetJson(Node & "/responses/" & key), Function(v) v.HasValues)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.StopService()
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
