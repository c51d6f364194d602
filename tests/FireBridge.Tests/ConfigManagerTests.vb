''' <summary>
''' Tests ConfigManager's file handling in a temp folder named with a new Guid. xUnit builds a new
''' class instance for each test, so every test gets its own folder. A config that is saved comes
''' back through FindAllConfigurations with a generated ServiceID, a lower-cased platform and its
''' XML-special password characters unchanged; a file renamed after saving is left out.
''' GetInstanceConfig gives a config without a ServiceID an ID and returns that same ID on later
''' reads.
''' </summary>
Public Class ConfigManagerTests
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "firebridge-" & Guid.NewGuid().ToString("N"))

    Private Function Sample() As ConfigInfo
        Return New ConfigInfo With {
            .Firebase = New FirebaseConfigInfo With {.Url = "http://127.0.0.1:1", .ApiKey = "k", .Email = "a@b.c", .Password = "p<&>"},
            .Database = New DatabaseConfigInfo With {.Key = "key", .Platform = "Demo", .DatabaseType = "mysql", .Server = "s", .Database = "d", .Username = "u", .Password = "pw"}}
    End Function

    <Fact>
    Public Sub ASavedConfigIsFoundAndReadBackWithANewServiceID()
        Dim manager As New ConfigManager(Folder)
        manager.SaveConfig(Sample(), "Shop1")
        manager.SaveConfig(Sample(), "skipped")
        ' Only the file name changes here, not its contents. Only Shop1 is expected afterwards.
        IO.File.Move(IO.Path.Combine(Folder, "Config", "skipped.xml"), IO.Path.Combine(Folder, "Config", "not-plain.xml"))

        Dim found = manager.FindAllConfigurations()

        Dim config = Assert.Single(found)
        Assert.Equal("Shop1", config.Name)
        Assert.StartsWith("Service{", config.ServiceID)
        Assert.Equal("p<&>", config.Firebase.Password)
        Assert.Equal("demo", config.Database.Platform)
        Assert.Equal("mysql", config.Database.DatabaseType)
        Assert.Equal("pw", config.Database.Password)
    End Sub

    <Fact>
    Public Sub AnInstanceConfigWithoutServiceIDGetsOneAndKeepsIt()
        Dim manager As New ConfigManager(Folder)
        IO.Directory.CreateDirectory(manager.ConfigurationPath)
        IO.File.WriteAllText(IO.Path.Combine(manager.ConfigurationPath, "Shop2.xml"), manager.GetConfig(New ConfigInfo With {.Name = "Shop2"}))

        Dim first = manager.GetInstanceConfig("Shop2")

        Assert.False(String.IsNullOrEmpty(first.ServiceID))
        Assert.Equal(first.ServiceID, manager.GetInstanceConfig("Shop2").ServiceID)

        ' Shop3.xml stores the Name "Other", which does not match its file name.
        IO.File.WriteAllText(IO.Path.Combine(manager.ConfigurationPath, "Shop3.xml"), manager.GetConfig(New ConfigInfo With {.Name = "Other"}))
        Assert.Equal(manager.GetInstanceConfig("Shop3").ServiceID, manager.GetInstanceConfig("Shop3").ServiceID)
        ' The ID stays stable without any file being written under the stored name.
        Assert.False(IO.File.Exists(IO.Path.Combine(manager.ConfigurationPath, "Other.xml")))
    End Sub
End Class
