Imports FireBridge.Shared
Imports Firebase.Database.Query

Public Class ImportWorker

  Const MAX_PARTIAL_SYNC_ROWS As Integer = 100

  Private ReadOnly Log As ILog = Logger.GetLogger(Of ImportWorker)()
  Private ReadOnly Client As FireClient
  Private ReadOnly Consumer As EventConsumer
  Private ReadOnly ThreadWorker As Threading.Thread

  Private Imported As Boolean = False
  Private LastChangeID As Long = 0

  Private ReadOnly NotificationIDTimer As New TimeCheck(TimeSpan.FromMinutes(30))
  Private ReadOnly FullSyncTimer As New TimeCheck(TimeSpan.FromMinutes(60))
  Private ReadOnly CheckDeletedNodesTimer As New TimeCheck(TimeSpan.FromMinutes(5))

  Public Sub New(ByVal client As FireClient)

    Me.Client = client
    Me.Consumer = New EventConsumer

    ' The thread starts in the constructor and loops forever. It is a background thread, so it
    ' does not keep the process alive once the host ends.
    Me.ThreadWorker = New Threading.Thread(AddressOf ThreadWorkerProc) With {.IsBackground = True}
    Me.ThreadWorker.Start()

  End Sub

  Private Function AnyScripts() As Boolean

    Return Me.Client.Manager.ScriptManager.AnyScripts

  End Function

  Private Sub RunTaskAndWait(ByVal task As Task)

    ' Waiting on the continuation rather than the task means a faulted import never throws here.
    ' The fault is logged, the loop carries on and Imported still becomes true.
    Dim handleWarnings = task.ContinueWith(Sub(t)
                                             If t.IsFaulted Then
                                               Log.Exception(t.Exception, "")
                                               'this is a work around to handle Dapper warnings on multiple results
                                               ' "ExecuteReader with CommandBehavior.SingleResult requires the command to have an output type
                                             End If
                                           End Sub)
    handleWarnings.Wait()

  End Sub

  Private Sub ThreadWorkerProc()

    Threading.Thread.Sleep(Timespan.FromSeconds(5))
    While True

      Try

        Threading.Thread.Sleep(Timespan.FromSeconds(5))
        If Not Me.AnyScripts() Then Continue While

        ' Only one branch runs per pass, in priority order: the first full import, then the hourly
        ' resync, then the five minute empty-target check, and only otherwise the change log.
        If Not Me.Imported Then
          Me.RunTaskAndWait(Me.ProcessImport(True))
          Me.Imported = True
          Continue While

        ElseIf Me.FullSyncTimer.IsElapsed() Then
          Log.Trace("Periodic Resync")
          Me.RunTaskAndWait(Me.ProcessImport(True))
          Continue While

        ElseIf Me.CheckDeletedNodesTimer.IsElapsed() Then
          Log.Trace("Periodic Check For Deleted Nodes")
          Me.RunTaskAndWait(Me.ProcessImport(False))
          Continue While

        Else
          Me.ProcessChanges()

        End If

      Catch ex As Exception
        Log.Exception(ex, "")

      End Try

    End While

  End Sub

  Private Function GetImportScripts() As Task(Of List(Of ScriptPlatformDefinition))

    'this is synchronous currently, but will be async when we start checking indexes on the FB side
    Dim result As List(Of ScriptPlatformDefinition) = (From s In Me.Client.Manager.ScriptManager.AllScripts
                                                       Where s.IsImport AndAlso s.Options.HasTestTarget).ToList

    Return Task.FromResult(result)

  End Function

  Private Function GetSyncScripts() As IEnumerable(Of ScriptPlatformDefinition)

    ' Later code reads Options, Table and Target without null checks, so scripts missing any of
    ' them are left out here.
    Return From s In Me.Client.Manager.ScriptManager.AllScripts
           Where s.Options IsNot Nothing AndAlso s.Options.IsAnySync AndAlso s.Options.Table IsNot Nothing AndAlso s.Options.Target IsNot Nothing
           Select s

  End Function

  Private Sub ResetLastChangeID()

    If Not Me.NotificationIDTimer.IsElapsed() Then Exit Sub

    Try

      Dim currentLastID As Integer? = Me.Client.DbClient.GetTableChangesLastID
      If currentLastID IsNot Nothing Then
        ' This handles the change table restarting below our cursor. With a cursor of 5000 and a
        ' current last ID of 120, the cursor becomes 119.
        If currentLastID < Me.LastChangeID Then Me.LastChangeID = currentLastID - 1 '-1 just to be sure we pick up changes during a check
      End If

    Catch ex As Exception
      'ignore

    Finally
      ' The check is retried 30 minutes later even when the query throws.
      Me.NotificationIDTimer.Reset()

    End Try

  End Sub

  Public Function GetRecentChanges() As List(Of TableChange)

    Me.ResetLastChangeID()

    ' A zero cursor starts at the current end of the change log, so older changes are not
    ' replayed.
    If Me.LastChangeID = 0 Then
      Dim currentTableLastID As Integer? = Me.Client.DbClient.GetTableChangesLastID
      If currentTableLastID IsNot Nothing Then Me.LastChangeID = currentTableLastID
    End If

    Dim changes As List(Of TableChange) = Me.Client.DbClient.GetTableChangesByID(Me.LastChangeID)

    If changes.Any Then
      ' The cursor advances to the highest ID returned, which is the starting point for the next
      ' poll.
      Me.LastChangeID = changes.Max(Function(e) e.ID)
    End If

    Return changes

  End Function

  Public Sub ProcessChanges()

    Dim recentChanges As List(Of TableChange) = Me.GetRecentChanges()

    If recentChanges.Any Then

      Dim changesTables As New HashSet(Of String)(From it In recentChanges Select it.TableName.ToLower)

      Dim syncScripts As IEnumerable(Of ScriptPlatformDefinition) = Me.GetSyncScripts

      Dim partialSync As List(Of ScriptPlatformDefinition) = (From s In syncScripts Where s.Options.IsPartialSync Select s).ToList
      Dim fullSync As List(Of ScriptPlatformDefinition) = (From s In syncScripts Where s.Options.IsFullSync Select s).ToList

      For Each script In partialSync

        Dim changeCount As Integer = recentChanges.Where(Function(c) c.MatchesTable(script.Options.Table)).Count
        If changeCount > 0 Then
          'rather than try to figureout what targets to update by changelist, let the partial sync task sort that out
          If changeCount > MAX_PARTIAL_SYNC_ROWS Then 'just do a full sync
            Me.Consumer.Push(New PartialSyncTask(Me.Client, script))
          Else
            Me.Consumer.Push(New ChangeSyncTask(Me.Client, script, recentChanges))
          End If
        End If

      Next

      For Each script In fullSync
        If script.ShouldUpdate(changesTables) Then
          Me.Consumer.Push(New FullSyncTask(Me.Client, script))
        End If
      Next

    End If

  End Sub

  Private Async Function GetImportScriptsWhereDataNeeded() As Task(Of List(Of ScriptPlatformDefinition))

    Dim results As New List(Of ScriptPlatformDefinition)

    Dim importScripts As List(Of ScriptPlatformDefinition) = Await Me.GetImportScripts
    For Each script In importScripts
      Dim node As Firebase.Database.Query.ChildQuery = Await Me.Client.GetTestNodeByPath(script)
      ' Reading the first child by key order returns nothing when the test node is empty. Only
      ' those scripts are queued.
      Dim firstKey As Object = Await node.OrderByKey.LimitToFirst(1).OnceSingleAsync(Of Object)
      If firstKey Is Nothing Then
        results.Add(script)
      End If
    Next

    Return results

  End Function

  Public Async Function ProcessImport(ByVal processAll As Boolean) As Task

    Dim importScripts As List(Of ScriptPlatformDefinition)

    ' When processAll is false, only targets whose test node has no data are re-imported.
    If processAll Then
      importScripts = Await Me.GetImportScripts
    Else
      importScripts = Await Me.GetImportScriptsWhereDataNeeded
    End If

    Dim partialSync As List(Of ScriptPlatformDefinition) = (From s In importScripts Where s.Options.IsPartialSync Select s).ToList
    Dim fullSync As List(Of ScriptPlatformDefinition) = (From s In importScripts Where s.Options.IsFullSync Select s).ToList

    For Each script In partialSync
      'the caller of the partial has to figure out the list of siv RecentChangeID
      Me.Consumer.Push(New PartialSyncTask(Me.Client, script))
    Next

    For Each script In fullSync
      Me.Consumer.Push(New FullSyncTask(Me.Client, script))
    Next

  End Function




End Class

Public Class TimeCheck

  Private Value As DateTime = DateTime.Now
  Private Period As TimeSpan

  Public Sub New(ByVal period As TimeSpan)
    Me.Period = period
  End Sub

  Public Sub Reset()
    Me.Value = DateTime.Now
  End Sub

  ''' <summary>
  ''' A true result resets the clock, so each call that sees the period elapsed consumes it. Periods
  ''' count from construction, so the first resync comes about 60 minutes after start.
  ''' </summary>
  Public Function IsElapsed() As Boolean
    Dim diff As TimeSpan = DateTime.Now - Me.Value
    Dim result = diff > Me.Period
    If result Then
      Me.Reset()
      Return True
    Else
      Return False
    End If
  End Function

End Class
