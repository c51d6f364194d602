' Watches the info node stream and reloads scripts when its scriptLastUpdate child is inserted or
' updated, passing the new value as the version.
Imports Firebase.Database
Imports Firebase.Database.Query
Imports Firebase.Database.Streaming

Friend Class ScriptChangeObserver
    Implements IObserver(Of FirebaseEvent(Of String))
    Private ClientManager As FireClientManager

    Public Sub New(fireClientManager As FireClientManager)
        Me.ClientManager = fireClientManager
    End Sub

    ''' <summary>
    ''' Stream errors and completion are ignored; the hourly reconnect in FireClientManager
    ''' subscribes a new observer.
    ''' </summary>
    Public Sub OnError([error] As Exception) Implements IObserver(Of FirebaseEvent(Of String)).OnError
    End Sub

    Public Sub OnCompleted() Implements IObserver(Of FirebaseEvent(Of String)).OnCompleted
    End Sub

    ''' <summary>
    ''' An Async Sub returns to the stream at the first Await; LoadScriptsAsync logs its own
    ''' failures, so none escape here.
    ''' </summary>
    Public Async Sub OnNext(value As FirebaseEvent(Of String)) Implements IObserver(Of FirebaseEvent(Of String)).OnNext
        If value.EventType = FirebaseEventType.InsertOrUpdate Then
            If String.Equals(value.Key, "scriptLastUpdate", StringComparison.CurrentCultureIgnoreCase) Then
                Await ClientManager.LoadScriptsAsync(value.Object)
            End If
        End If
    End Sub
End Class
