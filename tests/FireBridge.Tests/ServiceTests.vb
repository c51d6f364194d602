''' <summary>
''' The service's jobs through the running instance of ServiceFixture.
''' </summary>
<Collection("service")>
Public Class ServiceTests
    ''' <summary>
    ''' Every test here shares one running service, stub server and database, so rows and nodes
    ''' written by one test remain for the others.
    ''' </summary>
    Private ReadOnly F As ServiceFixture

    Public Sub New(fixture As ServiceFixture)
        F = fixture
    End Sub

    Private Function Items() As JToken
        Return F.Server.GetJson(F.Node & "/data/items")
    End Function

    <Fact>
    Public Sub ScriptsLoadTheDriverAndInstallStepsInVersionOrderAndRerunAChangedStep()
        ' The fixture set this from GetPlatformDriver before saving the config.
        Assert.Equal("mysql", F.Service.FirebaseManager.Config.Database.DatabaseType)
        Dim order = WaitFor(Function() Convert.ToString(Scalar("SELECT GROUP_CONCAT(ScriptName ORDER BY ID) FROM tbl_firebridgeupdatelog")),
                            Function(v) v.Contains("step_10"))
        ' step_1 and step_1_1 come from the seed, followed by the two added steps. step_2 comes
        ' before step_10, an order that is numeric, not alphabetical.
        Assert.Equal("step_1,step_1_1,step_2,step_10", order)
        Dim firstInstall = Scalar("SELECT UpdatedAt FROM tbl_firebridgeupdatelog WHERE ScriptName = 'step_2'")

        Dim changedSql = "SELECT 2 AS changed"
        ' JsonConvert.ToString quotes the SQL so the PUT body is a JSON string.
        F.Server.Send("PUT", "subscriptions/platforms/demo/Steps/step_2/Versions/default/Sql", Newtonsoft.Json.JsonConvert.ToString(changedSql))
        F.Server.Send("PUT", "subscriptions/platforms/demo/Scripts/getVersion/Versions/default/Sql", """SELECT '2.5' AS db_version""")
        ' Once the step and getVersion change, the test raises scriptLastUpdate and then waits for
        ' the new hash of step_2.
        F.Server.Send("PUT", "subscriptions/info/scriptLastUpdate", """2""")

        WaitFor(Function() Scalar("SELECT ScriptHash FROM tbl_firebridgeupdatelog WHERE ScriptName = 'step_2'"), Function(v) v.Equals(Utils.GetMD5(changedSql)))
        Assert.Equal(Utils.GetMD5(changedSql), Scalar("SELECT ScriptHash FROM tbl_firebridgeupdatelog WHERE ScriptName = 'step_2'"))
        Assert.NotEqual(firstInstall, Scalar("SELECT UpdatedAt FROM tbl_firebridgeupdatelog WHERE ScriptName = 'step_2'"))
        ' There are still four rows, so the rerun updated step_2's existing log row instead of
        ' adding one.
        Assert.Equal(4L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM tbl_firebridgeupdatelog")))
        ' A new Database reads its version through the changed getVersion script, which now
        ' returns 2.5.
        Assert.Equal(0, New Database(F.Service.FirebaseManager.FireSyncClient, DbConfig()).DatabaseVersion.CompareTo(New ScriptVersion("2.5")))
    End Sub

    <Fact>
    Public Sub ExecuteCommandPostsGetInfoThatTheServiceAnswers()
        F.Service.ExecuteCommand("@GetInfo")
        Dim response = WaitFor(Function() F.Server.GetJson(F.Node & "/responses"),
                               Function(v) v.Children(Of JProperty).Any(Function(p) p.Value("Command").ToString() = "@GetInfo"))
        Dim answer = response.Children(Of JProperty).First(Function(p) p.Value("Command").ToString() = "@GetInfo").Value
        Assert.True(answer.Value(Of Boolean)("Processed"))
        Dim result = JObject.Parse(answer("Result").ToString())
        Assert.Equal(Environment.MachineName, result("ComputerName").ToString())
        ' The request itself ends up removed from the requests node once it has been answered.
        Assert.False(WaitFor(Function() F.Server.GetJson(F.Node & "/requests"), Function(v) Not v.HasValues).HasValues)
    End Sub

    <Fact>
    Public Sub AScriptRequestIsAnsweredWithItsRowsAndNotified()
        ' CommandType 1 runs the named script with Params. Result is a JSON string keyed by row
        ' id.
        Dim answer = F.Request("{""CommandType"":1,""Command"":""getItem"",""Params"":{""id"":1}}")
        Dim result = JObject.Parse(answer("Result").ToString())
        Assert.Equal("first item", result("1")("name").ToString())
        Assert.Null(answer("ErrorMessage"))
        Dim notes = F.Server.GetJson(F.Node & "/notifications").Children(Of JProperty).Select(Function(p) p.Value)
        ' The command also leaves a notification named after it, with the type "command".
        Assert.Contains(notes, Function(n) n("Name").ToString() = "getItem" AndAlso n("Type").ToString() = "command")
    End Sub

    <Fact>
    Public Sub AMissingRequiredParameterIsAnsweredWithErrorMessageAndLogged()
        Dim answer = F.Request("{""CommandType"":1,""Command"":""getItem""}")
        Assert.Equal("Parameter: @id Meessage: Parameter is required.", answer("ErrorMessage").ToString())
        ' On failure the message goes to ErrorMessage and Result is the empty object "{}".
        Assert.Equal("{}", answer("Result").ToString())

        ' The same failure is written both to the admin database's log node and to the instance's
        ' own file, Logs/test.log.
        Dim adminLog = WaitFor(Function() F.Server.GetJson("log"), Function(v) v.ToString().Contains("Parameter is required"))
        Assert.Contains("Parameter is required", adminLog.ToString())
        Dim logFile = IO.Path.Combine(AppContext.BaseDirectory, "Logs", "test.log")
        Assert.Contains("Parameter is required", IO.File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub AfterAReconnectARequestIsAnsweredOnce()
        Dim commandNotes = Function() F.Server.GetJson(F.Node & "/notifications").Children(Of JProperty).
            Count(Function(p) p.Value("Name").ToString() = "getSummary" AndAlso p.Value("Type").ToString() = "command")
        ' After a reconnect, the request must produce exactly one new notification; a second
        ' answer would add a second one. The sleeps give the reconnect time to finish and any
        ' extra answer time to appear.
        F.Service.FirebaseManager.FireSyncClient.ReConnect()
        Threading.Thread.Sleep(2000)
        Dim before = commandNotes()
        F.Request("{""CommandType"":1,""Command"":""getSummary""}")
        Threading.Thread.Sleep(3000)
        Assert.Equal(before + 1, commandNotes())
    End Sub

    <Fact>
    Public Sub ARequestWithATargetNodeWritesThatNode()
        ' {client_id} resolves to this database's key, because the result lands under F.Node, and
        ' {param_id} resolves to the id parameter, 1. IsPut selects PUT, and the rows inside stay
        ' keyed by id, hence picked/1/1.
        F.Request("{""CommandType"":1,""Command"":""getItem"",""Params"":{""id"":1},""TargetNode"":""subscriptions/database/{client_id}/picked/{param_id}"",""IsPut"":true}")
        Assert.Equal("first item", F.Server.GetJson(F.Node & "/picked/1/1/name").ToString())
    End Sub

    <Fact>
    Public Sub ActivityIsWrittenToTheDatabaseNodeAndTheAdminDatabase()
        Dim serviceId = F.Config.ServiceID
        ' Activity goes under the database node's services/<service id>, with LastUpdated filled
        ' in by the server.
        Dim own = WaitFor(Function() F.Server.GetJson(F.Node & "/services/" & serviceId), Function(v) v.HasValues)
        Assert.True(own.Value(Of Long)("LastUpdated") > 0)
        ' In the admin database the user segment of the path is the database key, with the status
        ' under services and the account details under info.
        Dim admin = WaitFor(Function() F.Server.GetJson("services/" & F.Config.Firebase.GetProjectID() & "/" & F.Config.Database.Key), Function(v) v.HasValues)
        Assert.True(admin("services")(serviceId).Value(Of Long)("LastUpdated") > 0)
        Assert.Equal("test@example.com", admin("info")("Email").ToString())
    End Sub

    <Fact>
    Public Sub TheFirstImportPutsPartialAndFullSyncScriptsToTheirTargets()
        Assert.Equal("first item", Items()("1")("name").ToString())
        Dim summary = F.Server.GetJson(F.Node & "/data/summary")
        ' The summary has no id column, so its single row is keyed "0" and holds the row count.
        Assert.Equal(Convert.ToInt64(Scalar("SELECT COUNT(*) FROM items")), summary("0").Value(Of Long)("items"))
    End Sub

    <Fact>
    Public Sub AChangeBatchPatchesInsertedAndUpdatedRowsAndRemovesDeletedOnes()
        ' The stale key never existed in the database, so change batches must leave it alone.
        F.Server.Send("PUT", F.Node & "/data/items/stale", "{""id"":""stale""}")
        Sql("INSERT INTO items (id, name, price) VALUES (501, 'kept', 1), (502, 'dropped', 2)")
        ' The test waits for row 502 to arrive, so the insert is handled before the update and
        ' delete that follow.
        WaitFor(Function() Items(), Function(v) v("502") IsNot Nothing)
        Sql("UPDATE items SET name = 'renamed' WHERE id = 501; DELETE FROM items WHERE id = 502")

        Dim after = WaitFor(Function() Items(), Function(v) v("502") Is Nothing)
        Assert.Equal("renamed", after("501")("name").ToString())
        Assert.Null(after("502"))
        Assert.NotNull(after("stale"))
        Dim count = Convert.ToInt64(Scalar("SELECT COUNT(*) FROM items"))
        ' The summary script is run again after the batch, so its count follows the table.
        Assert.Equal(count, WaitFor(Function() F.Server.GetJson(F.Node & "/data/summary/0/items").Value(Of Long)(), Function(v) v = count))
    End Sub

    <Fact>
    Public Sub MoreThanAHundredChangesReloadTheWholeTable()
        F.Server.Send("PUT", F.Node & "/data/items/stale", "{""id"":""stale""}")
        ' 101 changes pass the limit of a hundred, so the whole table is written again. That
        ' removes the stale key, which a change batch would keep.
        Sql("INSERT INTO items (name, price) SELECT CONCAT('bulk ', seq), 1 FROM seq_1_to_101")
        Dim after = WaitFor(Function() Items(), Function(v) v("stale") Is Nothing)
        Assert.Null(after("stale"))
        Assert.Equal(Convert.ToInt32(Scalar("SELECT COUNT(*) FROM items")), after.Children.Count())
    End Sub

    <Fact>
    Public Sub DataLoaderLoadsChangedRowsAndMarksDeletedOrVanishedOnesAsNothing()
        Dim script = F.Service.FirebaseManager.ScriptManager.FindScript("getItems")
        Dim changes As New List(Of TableChange) From {
            New TableChange With {.TableName = "ITEMS", .RowID = 1, .Operation = OperationType.Insert},
            New TableChange With {.TableName = "items", .RowID = 9001, .Operation = OperationType.Update},
            New TableChange With {.TableName = "items", .RowID = 9002, .Operation = OperationType.Delete},
            New TableChange With {.TableName = "other", .RowID = 1, .Operation = OperationType.Delete}}

        Dim data = F.Service.FirebaseManager.FireSyncClient.Loader.Load(script, changes)

        ' ITEMS matches items regardless of case, and the change to the other table is ignored.
        ' Deleted rows come first, then the loaded rows. 9001 is updated but missing from the
        ' table, so it is Nothing, as is the deleted 9002.
        Assert.Equal({"9002", "1", "9001"}, data.Keys.ToArray())
        Assert.Equal("first item", data("1")("name"))
        Assert.Null(data("9001"))
        Assert.Null(data("9002"))

        Dim again = F.Service.FirebaseManager.FireSyncClient.Loader.Load(script, New List(Of TableChange) From {
            New TableChange With {.TableName = "items", .RowID = 1, .Operation = OperationType.Delete},
            New TableChange With {.TableName = "items", .RowID = 1, .Operation = OperationType.Insert}})
        ' After a delete and an insert of the same row, the row is loaded.
        Assert.Equal("first item", again("1")("name"))
    End Sub

    <Fact>
    Public Sub ATaskWhoseQueryFailsFaultsAndStillCompletesItsNotification()
        Dim script = Def("SELECT id FROM no_such_table")
        script.ScriptName = "failingSync"
        script.Options = New ScriptOptions With {.Table = "items", .Target = "subscriptions/database/{client_id}/data/failing"}
        ' The change list is empty and the query fails, yet the task must still mark its
        ' notification complete before the error reaches the caller.
        Dim task As New ChangeSyncTask(F.Service.FirebaseManager.FireSyncClient, script, New List(Of TableChange))

        Assert.ThrowsAny(Of Exception)(Sub() task.Execute().Wait())

        Dim note = F.Server.GetJson(F.Node & "/notifications").Children(Of JProperty).Single(Function(p) p.Value("Name").ToString() = "failingSync").Value
        Assert.True(note.Value(Of Long)("CompletedAt") > 0)
    End Sub

    <Fact>
    Public Sub AConfigWithoutAKeySignsInAtStartAndAnswersOnItsNode()
        ' The config has no database key. Starting signs in, fills config.Database.Key, and then
        ' answers on that node; the wait allows 20 instead of the default.
        Dim config As New ConfigInfo With {.ServiceID = ConfigManager.GenerateServiceID(), .Database = DbConfig(),
            .Firebase = New FirebaseConfigInfo With {.Url = F.Server.Url, .ApiKey = "test", .Email = "nokey@example.com", .Password = "secret"}}
        Dim manager = FireClientManager.GetInstance(config)
        manager.StartAsync()
        Try
            Dim node = "subscriptions/database/" & WaitFor(Function() config.Database.Key, Function(k) Not String.IsNullOrEmpty(k))
            Dim key = F.Server.Send("POST", node & "/requests", "{""CommandType"":1,""Command"":""@GetInfo""}")("name").ToString()
            Assert.True(WaitFor(Function() F.Server.GetJson(node & "/responses/" & key), Function(v) v.HasValues, 20).HasValues)
        Finally
            manager.StopAsync()
        End Try
    End Sub

    <Fact>
    Public Sub AFailedSignInAtStartIsLoggedToTheInstancesLog()
        ' The empty password makes the sign-in at start fail.
        Dim config As New ConfigInfo With {.Database = DbConfig(),
            .Firebase = New FirebaseConfigInfo With {.Url = F.Server.Url, .ApiKey = "test", .Email = "nopass@example.com", .Password = ""}}
        Call New ConfigManager(AppContext.BaseDirectory).SaveConfig(config, "nopass")
        Dim logFile = IO.Path.Combine(AppContext.BaseDirectory, "Logs", "nopass.log")
        ' Deleting the old log means the check only sees text from this run; File.Delete does not
        ' throw when the file is missing.
        IO.File.Delete(logFile)
        ' Logger.LogTarget is shared across the process. It is saved here and restored afterwards
        ' so that later entries go where they went before this wrapper started.
        Dim target = Logger.LogTarget
        Dim service As New Global.FireBridge.Topshelf.ServiceWrapper("nopass")
        Try
            service.Start()
            ' The file is read right after Start returns, so the failure must already have been
            ' written during Start.
            Assert.Contains("Failed to connect", IO.File.ReadAllText(logFile))
        Finally
            service.StopService()
            Logger.LogTarget = target
        End Try
    End Sub
End Class
