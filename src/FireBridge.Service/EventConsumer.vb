' Runs synchronization work in the background. Each AbstractTask opens a notification, builds its
' data, resolves the target Firebase node from its script, and writes the data there with Put or
' Patch, completing the notification once the write ends. EventConsumer holds pushed tasks in a
' concurrent queue, and a single background thread drains it every five seconds, at most ten at a
' time. It runs each batch concurrently and waits for the whole batch before sleeping again. Task
' failures are logged rather than thrown, so one bad task does not stop the loop.
Imports System.Collections.Concurrent
Imports System.Threading
Imports Firebase.Database.Query

Public MustInherit Class AbstractTask

    Public MustOverride Function GetData() As Task(Of Object)

    Public FailCount As Integer

    Public Readonly Client As FireClient

    Public Readonly Script As ScriptPlatformDefinition

    Public Overridable Property NotificationName As String

    Public Overridable ReadOnly Property UpdateMode As UpdateEnum = UpdateEnum.Put

    Public Sub New(client As FireClient, script As ScriptPlatformDefinition)
        Me.Client = client
        Me.Script = script
    End Sub

    ''' <summary>
    ''' Two tasks are equal, and hash alike, when their scripts share a ScriptName, whatever their
    ''' subclass or data.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Script.ScriptName.GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        Dim other = TryCast(obj, AbstractTask)

        If other IsNot Nothing Then
            Return other.Script.ScriptName.Equals(Script.ScriptName)
        End If

        Return False
    End Function

    Public Async Function Execute() As Task

        Dim currentNotification As Notification

        ' The lambda captures the variable rather than its value, so it sees the notification
        ' assigned below even though the lambda is built first.
        Dim ntFunc As Func(Of Task, Task) =
            Async Function(t)
                Await Client.Notifications.CompleteNotification(currentNotification)
            End Function


        ' If creating the notification fails, Execute faults before any data is loaded, and there
        ' is no notification to complete.
        currentNotification = Await Client.Notifications.CreateNotification(Script.ScriptName, NotificationName)

        Dim data As Object = Nothing
        Dim fbc As ChildQuery = Nothing
        Try
            data = Await GetData()

            currentNotification.UpdateExecutionTime()

            fbc = Await Client.GetNodeByPath(Script)
        Catch
            ' A task that fails before its write still completes its notification.
            Client.Notifications.CompleteNotification(currentNotification).Wait()
            Throw
        End Try

        Dim updateTask As Task = Nothing

        Select Case UpdateMode
            Case UpdateEnum.Put
                updateTask = fbc.PutAsync(data)

            Case UpdateEnum.Patch
                updateTask = fbc.PatchAsync(data)

        End Select

        ' If UpdateMode is neither Put nor Patch, nothing is written and the notification is never
        ' completed.
        ' A failed write faults Execute after the notification is completed, so the consumer logs it.
        If updateTask IsNot Nothing Then
            ' ContinueWith runs ntFunc after both success and failure. Unwrap makes this await
            ' wait until CompleteNotification itself has finished.
            Await updateTask.ContinueWith(ntFunc).Unwrap()
            Await updateTask
        End If

    End Function

End Class

Public Class EventConsumer

    Private ReadOnly Log As ILog = Logger.GetLogger(Of FireClient)

    Private queue As New ConcurrentQueue(Of AbstractTask)
    Private workerThread As Thread
    ''' <summary>
    ''' The largest number of tasks taken from the queue for one batch.
    ''' </summary>
    Private Const TaskSize As Integer = 10

    Sub New()
        ' A background thread, so this endless loop does not keep the process alive once the host ends.
        workerThread = New Thread(AddressOf Process) With {.IsBackground = True}
        workerThread.Start()
    End Sub

    Public Sub Push(task As AbstractTask)
        queue.Enqueue(task)
    End Sub

    Private Function GetTasks() As List(Of AbstractTask)
        Dim item As AbstractTask = Nothing

        Dim tasks = New List(Of AbstractTask)

        ' Tasks pushed while a batch runs stay queued until a later cycle. With 23 queued, three
        ' cycles take 10, 10 and 3.
        While queue.Any AndAlso tasks.Count < TaskSize

            If queue.TryDequeue(item) Then
                tasks.Add(item)
            End If
        End While

        Return tasks
    End Function

    Private Sub ErrorHandler(t As Task)

        If t.IsFaulted AndAlso t.Exception IsNot Nothing Then
            Log.Exception(t.Exception, "")
        End If

    End Sub

    ''' <summary>
    ''' Because the sleep comes before each batch, a pushed task waits up to five seconds, plus the
    ''' time of any batch already running, before it starts.
    ''' </summary>
    Private Sub Process()

        While True

            Try
                Thread.Sleep(TimeSpan.FromSeconds(5))

                Dim tasks = GetTasks()

                If tasks.Count > 0 Then

                    Dim resultTasks As New List(Of Task)

                    For Each queuedTask In tasks

                        ' The ErrorHandler continuation completes normally even when Execute
                        ' faults. WaitAll therefore never sees a task's failure; each failure is
                        ' logged on its own instead.
                        Dim ta As Task = queuedTask.Execute().ContinueWith(AddressOf ErrorHandler)
                        resultTasks.Add(ta)

                    Next

                    ' Blocks the worker thread until the whole batch finishes, so one slow task
                    ' holds back the next batch.
                    Task.WaitAll(resultTasks.ToArray)

                    Log.Trace($"Completed {resultTasks.Count} tasks")
                End If

            Catch ex As Exception
                ' Catches anything else thrown during the cycle, so the loop keeps running.
                Log.Exception(ex, "")
            End Try

        End While

    End Sub

End Class
