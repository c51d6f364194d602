''' <summary>
''' What the ConfigApp's connection tests and save rest on, through ConfigManager as its
''' ServiceManager calls it.
''' </summary>
<Collection("service")>
Public Class ConfigAppTests
    ''' <summary>
    ''' The fixture is shared through the "service" collection, so these tests use the same stub
    ''' server as the running service.
    ''' </summary>
    Private ReadOnly F As ServiceFixture

    Public Sub New(fixture As ServiceFixture)
        F = fixture
    End Sub

    Private Function NewConfig(password As String) As ConfigInfo
        Return New ConfigInfo With {.Database = DbConfig(),
            .Firebase = New FirebaseConfigInfo With {.Url = F.Server.Url, .ApiKey = "key", .Email = "app@example.com", .Password = password}}
    End Function

    <Fact>
    Public Sub FirebaseConnectionTestNeedsCredentials()
        Dim manager As New ConfigManager(AppContext.BaseDirectory)
        ' Identical settings succeed with a password and fail with an empty one. Result blocks
        ' until the test's task finishes.
        Assert.True(manager.TestFirebaseConnection(NewConfig("secret")).Result)
        Assert.False(manager.TestFirebaseConnection(NewConfig("")).Result)
    End Sub

    <Fact>
    Public Sub DatabaseConnectionTestNeedsAWorkingLogin()
        Dim manager As New ConfigManager(AppContext.BaseDirectory)
        ' Only the database password differs between the two calls, so the second result depends
        ' on the login alone.
        Assert.True(manager.TestDatabaseConnection(NewConfig("secret")))
        Dim wrong = NewConfig("secret")
        wrong.Database.Password = "wrong"
        Assert.False(manager.TestDatabaseConnection(wrong))
    End Sub

    <Fact>
    Public Sub GetPlatformDriverReadsThePlatformsDriverAndFillsTheKey()
        Dim manager As New ConfigManager(AppContext.BaseDirectory)
        Dim config = NewConfig("secret")
        Assert.Equal("mysql", manager.GetPlatformDriver(config).Result)
        ' GetPlatformDriver fills Database.Key as a side effect, besides returning the driver
        ' name.
        Assert.False(String.IsNullOrEmpty(config.Database.Key))

        Dim other = NewConfig("secret")
        other.Firebase.Email = "other@example.com"
        Assert.Equal("mysql", manager.GetPlatformDriver(other).Result)
        Assert.False(String.IsNullOrEmpty(other.Database.Key))
        ' The two configs differ only in their email, and that is enough to give them different
        ' keys.
        Assert.NotEqual(config.Database.Key, other.Database.Key)
    End Sub
End Class
