''' <summary>
''' Records each task under FireClient.NotificationsNode: when it was created, how long its data
''' took and when it completed.
''' </summary>
Public Class NotificationService
    Private ReadOnly Client As FireClient

    Public Sub New(client As FireClient)
        Me.Client = client
    End Sub

    Public Async Function CreateNotification(name As String, type As String) As Task(Of Notification)
        Dim n As New Notification With {.Key = Guid.NewGuid().ToString("N"), .Name = name, .Type = type, .CreatedAt = Utils.GetUnixTimestamp()}
        Await Client.NotificationsNode.Child(n.Key).PutAsync(n)
        Return n
    End Function

    ''' <summary>
    ''' Nothing is accepted, for commands that make no notification.
    ''' </summary>
    Public Async Function CompleteNotification(n As Notification) As Task
        If n Is Nothing Then Return
        n.CompletedAt = Utils.GetUnixTimestamp()
        Await Client.NotificationsNode.Child(n.Key).PatchAsync(n)
    End Function
End Class

Public Class Notification
    Public Property Key As String
    Public Property Name As String
    Public Property Type As String
    Public Property CreatedAt As Long
    Public Property ExecutionTime As Long
    Public Property CompletedAt As Long

    ''' <summary>
    ''' Milliseconds from creation until the task's data was ready.
    ''' </summary>
    Public Sub UpdateExecutionTime()
        ExecutionTime = Utils.GetUnixTimestamp() - CreatedAt
    End Sub
End Class
