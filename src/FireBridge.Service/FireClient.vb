' Links one configured database entry to a Firebase realtime database tree, with every node it
' uses built under the root node, then "database", then DatabaseKey. The constructor hands itself
' to its helper services and then subscribes a CommandObserver to the "requests" child, so
' incoming commands reach the observer. Paths are templates whose tags, such as "{client_id}", are
' replaced by ExpandPath before GetNodeByPath turns the slash-separated result into a query. For
' script definitions, GetTagMap first reads OutParams values from the database to make more tags,
' which then fill parameter paths and target paths.
Imports FireBridge.Shared
Imports Firebase.Database
Imports Firebase.Database.Query
Imports Firebase.Database.Streaming

Public Class FireClient

    Private ReadOnly Log As ILog = Logger.GetLogger(Of FireClient)()
    ''' <summary>
    ''' Holds the subscription made by StartObserver; ReConnect and StopObserver act on it.
    ''' </summary>
    Private Observable As IDisposable
    Private ReadOnly Client As FirebaseClient

    Public ReadOnly Property DatabaseKey As String
        Get
            Return LanbetixConfig.Key
        End Get
    End Property

    Public Property LanbetixConfig As DatabaseConfigInfo
    Public DbClient As Database

    Public ReadOnly Manager As FireClientManager
    Public ReadOnly Notifications As NotificationService
    Public ReadOnly Loader As DataLoader
    Public ReadOnly Importer As ImportWorker

    Public Sub New(pManager As FireClientManager, pDatabaseConfig As DatabaseConfigInfo)
        Manager = pManager
        Client = Manager.Client

        DbClient = New Database(Me, pDatabaseConfig)
        Notifications = New NotificationService(Me)
        Loader = New DataLoader(Me)
        Importer = New ImportWorker(Me)
        ' The config must be set before StartObserver, because RequestNode reads DatabaseKey from
        ' LanbetixConfig.Key.
        LanbetixConfig = pDatabaseConfig
        StartObserver()
    End Sub

    Public Function IsOwnCommand(serviceId As String) As Boolean
        ' Compares case-insensitively, so "SVC1" and "svc1" count as the same service.
        Return (Manager.ServiceID.ToLower = serviceId.ToLower)
    End Function

    Public Sub ReConnect()
        Log.Trace("Reconnecting")
        ' Releases the current subscription before a new one is made, so only the new subscription
        ' feeds commands to a CommandObserver.
        Utils.Release(Observable)
        StartObserver()
    End Sub

    Public Sub StopObserver()
        Try
            ' Any error from disposing is ignored.
            Observable.Dispose()
        Catch
        End Try
    End Sub

    Public Sub StartObserver()
        Try
            Log.Trace("Observer started")

            Observable = RequestNode _
                        .AsObservable(Of Command)() _
                        .Subscribe(New CommandObserver(Me))
        Catch ex As Exception
            Log.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unwraps a single key holding a single JSON-named entry: {"r": {"jsonBody": X}} returns X;
    ''' any other shape, or Nothing, returns Nothing.
    ''' </summary>
    Public Function GetJsonResult(map As Dictionary(Of String, Object)) As Object
        If map IsNot Nothing AndAlso map.Keys.Count = 1 Then
            Dim first = map.Values.FirstOrDefault
            If TypeOf first Is Dictionary(Of String, Object) Then
                Dim child = CType(first, Dictionary(Of String, Object))
                Dim key = child.Keys.FirstOrDefault
                If key Is Nothing Then key = ""
                ' The check is case-insensitive and also matches names that only contain "json",
                ' such as "rawJson".
                If child.Keys.Count = 1 AndAlso key.ToLower.Contains("json") Then
                    Return child.Values.FirstOrDefault
                End If
            End If
        End If
        Return Nothing
    End Function

    Public Function FindScript(name As String) As ScriptPlatformDefinition
        Return Manager.ScriptManager.FindScript(name)
    End Function

    Public ReadOnly Property RootNode As ChildQuery
        Get
            Return Client.Child(RootNodeName)
        End Get
    End Property

    Public ReadOnly Property NotificationsNode As ChildQuery
        Get
            Return DatabaseNode.Child("notifications")
        End Get
    End Property

    Public ReadOnly Property RequestNode As ChildQuery
        Get
            Return DatabaseNode.Child("requests")
        End Get
    End Property

    Public ReadOnly Property ResponseNode As ChildQuery
        Get
            Return DatabaseNode.Child("responses")
        End Get
    End Property

    Public Function GetNodeByPath(path As String) As ChildQuery
        Dim target As ChildQuery = Nothing
        ' The first segment starts from the client root and each later segment is chained: "a/b/c"
        ' becomes Client.Child("a").Child("b").Child("c").
        Dim parts = path.Split("/"c)
        For Each part In parts
            If target Is Nothing Then
                target = Client.Child(part)
            Else
                target = target.Child(part)
            End If
        Next
        Return target
    End Function


    Public Function ExpandPath(path As String, map As Dictionary(Of String, String)) As String
        For Each kvp In map
            ' Plain text replacement of every occurrence, applied in the map's enumeration order.
            path = path.Replace(kvp.Key, kvp.Value)
        Next
        Return path
    End Function

    Public Function GetNodeByPath(cmd As Command) As ChildQuery
        Dim map As New Dictionary(Of String, String) From {
            {"{client_id}", DatabaseKey}
            }
        If cmd.Params IsNot Nothing Then
            For Each param In cmd.Params
                ' Each command parameter becomes a tag: with TargetNode
                ' "items/{client_id}/{param_id}" and Params id=7, the path is
                ' "items/<DatabaseKey>/7".
                map.Add("{param_" & param.Key & "}", param.Value.ToString)
            Next
        End If

        Dim path = ExpandPath(cmd.TargetNode, map)

        Return GetNodeByPath(path)
    End Function

    Public ReadOnly Property DatabaseNode As ChildQuery
        Get
            Return RootNode.Child("database").Child(DatabaseKey)
        End Get
    End Property

    Public Sub DeleteTableChanges()
        Try
            DbClient.DeleteTableChages()
        Catch ex As Exception
            Log.Exception(ex)
        End Try
    End Sub

    Public Sub UpdateActivity()
        Dim status As New ServiceStatusOutbound()
        ' Writes a fresh status under services/ServiceID of this database, and the same status
        ' object is also passed to the admin instance.
        DatabaseNode.Child("services") _
            .Child(Manager.ServiceID) _
            .PatchAsync(status)

        FirebridgeAdmin.Instance.UpdateActivity(Manager, status)
    End Sub

    Public Sub ExecuteUpgradeSteps()
        Try
            Dim steps As List(Of ScriptPlatformDefinition) = Manager.ScriptManager.GetUpgradeSteps()
            ' Steps are installed in the order returned; an exception stops the remaining steps
            ' and is only logged.
            For Each step_ In steps
                DbClient.InstallScript(step_.ScriptName, step_)
            Next
        Catch ex As Exception
            Log.Exception(ex)
        End Try
    End Sub

    Public Async Function GetNodeValue(path As String, map As Dictionary(Of String, String)) As Task(Of Object)
        ' An empty path gives Nothing, which lets GetCommandParameters keep its default.
        If String.IsNullOrEmpty(path) Then Return Nothing

        path = ExpandPath(path, map)
        Dim node = GetNodeByPath(path)
        Dim value = Await node.OnceSingleAsync(Of Object)
        Return value
    End Function

    Public Async Function GetTagMap(scriptDef As ScriptPlatformDefinition) As Task(Of Dictionary(Of String, String))
        Dim map As New Dictionary(Of String, String) From {
            {"{client_id}", DatabaseKey}
        }
        If scriptDef.OutParams IsNot Nothing Then
            For Each vkvp In scriptDef.OutParams
                ' Only "{client_id}" is expanded in out-parameter paths; each value read is stored
                ' under "{Key}" for later expansion.
                Dim path As String = vkvp.Value.Path.Replace("{client_id}", DatabaseKey)
                Dim node = GetNodeByPath(path)
                Dim value = Await node.OnceSingleAsync(Of String)
                ' Dictionary.Add throws if two out-parameters give the same tag, or if a key makes
                ' "{client_id}" again.
                map.Add("{" & vkvp.Key & "}", value)
            Next
        End If
        Return map
    End Function

    Public Async Function GetCommandParameters(scriptDef As ScriptPlatformDefinition) As Task(Of Dictionary(Of String, Object))
        Dim tagMap = Await GetTagMap(scriptDef)
        Dim params As New Dictionary(Of String, Object)
        If scriptDef.Params IsNot Nothing Then
            For Each vkvp In scriptDef.Params
                ' "@id" becomes "id"; the default is stored first and replaced only when the node
                ' at the expanded path holds a value.
                Dim key As String = vkvp.Key.Replace("@", "")
                params(key) = vkvp.Value.DefaultValue
                Dim value = Await GetNodeValue(vkvp.Value.Path, tagMap)
                If value IsNot Nothing Then params(key) = value
            Next
        End If
        Return params
    End Function

    Public Async Function GetNodeByPath(scriptDef As ScriptPlatformDefinition) As Task(Of ChildQuery)
        Dim tagMap = Await GetTagMap(scriptDef)
        ' Uses Options.Target, while GetTestNodeByPath resolves Options.TestTarget with the same
        ' tag map.
        Dim targetPath = ExpandPath(scriptDef.Options.Target, tagMap)
        Dim target = GetNodeByPath(targetPath)
        Return target
    End Function

    Public Async Function GetTestNodeByPath(scriptDef As ScriptPlatformDefinition) As Task(Of ChildQuery)
        Dim tagMap = Await GetTagMap(scriptDef)
        Dim targetPath = ExpandPath(scriptDef.Options.TestTarget, tagMap)
        Dim target = GetNodeByPath(targetPath)
        Return target
    End Function

End Class
