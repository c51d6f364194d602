''' <summary>
''' Concrete tasks that choose the data source and the write mode. Partial and full syncs replace
''' the script's node with Put, while ChangeSyncTask patches it with only the ids named in its
''' changes. Each passes its own name when its notification is created.
''' </summary>
Friend Class PartialSyncTask
    Inherits AbstractTask

    Public Overrides Property NotificationName As String = "partial-import"

    Public Sub New(client As FireClient, script As ScriptPlatformDefinition)
        MyBase.New(client, script)
    End Sub

    Public Overrides Function GetData() As Task(Of Object)
        ' The data is loaded synchronously on the calling thread; the Task only wraps the finished
        ' result.
        Return Task.FromResult(Of Object)(Client.Loader.LoadPartialData(Script))
    End Function

End Class


Friend Class FullSyncTask
    Inherits AbstractTask

    Public Overrides Property NotificationName As String = "full-import"

    Public Sub New(client As FireClient, script As ScriptPlatformDefinition)
        MyBase.New(client, script)
    End Sub

    Public Overrides Async Function GetData() As Task(Of Object)

        ' The parameters are fetched from the client before the query runs.
        Dim parameters = Await Client.GetCommandParameters(Script)

        Return Client.DbClient.Query(Script, parameters)

    End Function
End Class

Public Class ChangeSyncTask
    Inherits AbstractTask

    Public Overrides Property NotificationName As String = "sync"
    ''' <summary>
    ''' A Patch writes only the ids present in the loaded dictionary and leaves the node's other
    ''' children unchanged.
    ''' </summary>
    Public Overrides ReadOnly Property UpdateMode As UpdateEnum = UpdateEnum.Patch


    Private ReadOnly pendingChanges As List(Of TableChange)

    Public Sub New(client As FireClient, script As ScriptPlatformDefinition, changes As List(Of TableChange))
        MyBase.New(client, script)
        Me.pendingChanges = changes
    End Sub

    Public Overrides Function GetData() As Task(Of Object)
        Dim result = Client.Loader.Load(Script, pendingChanges)

        Return Task.FromResult(Of Object)(result)
    End Function

End Class
