' Handles each command event from a Firebase stream: it skips events with no command or an already
' processed one, runs the command, writes the outcome to the response node and then deletes the
' request. Get commands either build a built-in info dictionary or run a script looked up by
' command name through the database client, and they may write that result to a target node.
' Update commands patch a node with the query result. Failures are logged and stored in
' ErrorMessage, not rethrown.
Imports Firebase.Database
Imports Firebase.Database.Query
Imports Firebase.Database.Streaming
Imports Newtonsoft.Json

Class CommandObserver
    Implements IObserver(Of FirebaseEvent(Of Command))

    Private ReadOnly Log As ILog = Logger.GetLogger(Of CommandObserver)()
    Private mFireClient As FireClient

    Public Sub New(ByVal client As FireClient)
        mFireClient = client
    End Sub


    Public Sub OnError([error] As Exception) Implements IObserver(Of FirebaseEvent(Of Command)).OnError
        Log.Exception([error], "")
    End Sub

    Public Sub OnCompleted() Implements IObserver(Of FirebaseEvent(Of Command)).OnCompleted
    End Sub

    ''' <summary>
    ''' Because this is an Async Sub, the stream's caller does not wait for it to finish, and its
    ''' exceptions cannot reach that caller. Both phases are therefore wrapped in their own Try
    ''' blocks.
    ''' </summary>
    Public Async Sub OnNext(value As FirebaseEvent(Of Command)) Implements IObserver(Of FirebaseEvent(Of Command)).OnNext
        If value.Object Is Nothing Then
            Exit Sub
        End If
        If value.Object.Processed = True Then
            Exit Sub
        End If
        Dim cmd As Command = value.Object
        Dim dict As Dictionary(Of String, Object) = Nothing
        Dim msg As Notification = Nothing
        Try
            Select Case value.Object.CommandType
                Case ServiceCommandType.CommandGet
                    Dim cmdVal = value.Object.Command
                    Select Case cmdVal
                        Case "@GetInfo"
                            dict = New Dictionary(Of String, Object)
                            dict.Add("UtcDate", DateTime.UtcNow.ToLongDateString)
                            dict.Add("ComputerName", Utils.GetMachineName())
                            dict.Add("Version", Utils.GetAssemblyVersion())
                        Case Else
                            ' The notification made here is completed in the continuation after
                            ' the response write. For @GetInfo, msg stays Nothing when it is
                            ' passed there.
                            msg = Await mFireClient.Notifications.CreateNotification(value.Object.Command, "command")
                            Dim cmdMethod As String = Nothing
                            Dim script = mFireClient.FindScript(value.Object.Command)
                            dict = mFireClient.DbClient.Query(script, value.Object.Params)
                            cmdMethod = value.Object.GetMethod()
                            If value.Object.TargetNode IsNot Nothing Then
                                Dim node As ChildQuery = mFireClient.GetNodeByPath(value.Object)
                                Dim result As Dictionary(Of String, Object) = dict
                                ' Clearing dict sends the query result to the target node only.
                                ' The response Result then becomes "{}".
                                dict = Nothing
                                Dim payload = mFireClient.GetJsonResult(result)
                                ' If GetJsonResult gives Nothing, the raw dictionary is written
                                ' instead. IsPut chooses between replacing the node (PutAsync) and
                                ' merging into it (PatchAsync).
                                If payload IsNot Nothing Then
                                    If value.Object.IsPut = True Then
                                        Await node.PutAsync(payload)
                                    Else
                                        Await node.PatchAsync(payload)
                                    End If
                                Else
                                    If value.Object.IsPut = True Then
                                        Await node.PutAsync(result)
                                    Else
                                        Await node.PatchAsync(result)
                                    End If

                                End If

                            End If
                    End Select
                Case ServiceCommandType.CommandUpdate
                    Dim script = mFireClient.FindScript(value.Object.Command)
                    Dim jsonPath = mFireClient.GetNodeByPath(value.Object)
                    ' The update result is not kept in dict, so the response Result for updates is
                    ' "{}".
                    Dim payload = mFireClient.DbClient.Query(script, value.Object.Params)

                    Await jsonPath.PatchAsync(payload)
                Case Else
            End Select
        Catch ex As Exception
            ' If the failure comes after the query but before dict is cleared, such as in
            ' GetNodeByPath, dict still holds the result and it is serialized below.
            cmd.ErrorMessage = ex.Message
            Log.Exception(ex, "")
        End Try

        Try
            If Not dict Is Nothing Then
                cmd.Result = JsonConvert.SerializeObject(dict, Formatting.None)
            Else
                cmd.Result = "{}"
            End If
            cmd.Processed = True
            Dim task = mFireClient.ResponseNode.Child(value.Key).PatchAsync(cmd)
            ' The continuation runs whether the patch succeeded or failed, so the notification is
            ' completed and the request deleted either way. Unwrap makes this Await also wait for
            ' the async continuation.
            Await task.ContinueWith(
                Async Function(t)
                    If Not t.Exception Is Nothing Then
                        Log.Exception(t.Exception, "")
                    Else
                        Log.Trace(String.Format("Request '{0}' completed", value.Object.Command))
                    End If
                    Await mFireClient.Notifications.CompleteNotification(msg)
                    Await mFireClient.RequestNode.Child(value.Key).DeleteAsync()
                End Function).Unwrap()
        Catch ex As Exception
            cmd.ErrorMessage = ex.Message
            Log.Exception(ex, "")
        End Try
    End Sub

End Class
