Imports Firebase.Database

''' <summary>
''' One log entry, as ILogTarget.Log receives it.
''' </summary>
Public Class LogInfo
    ''' <summary>
    ''' Set when the entry is built, in local time. FileLogTarget prints this value, but
    ''' FirebaseLogTarget sends a server timestamp instead, so the two records of one entry can show
    ''' different times.
    ''' </summary>
    Public Property CreatedAt As DateTime = DateTime.Now
    Public Property Level As LogLevel
    Public Property ClassName As String
    Public Property Message As String
    Public Property Request As Object
    Public Property Exception As Exception
End Class

''' <summary>
''' Hands out the ILog of each class. Entries go to the shared LogTarget, and nowhere while it is
''' Nothing.
''' </summary>
Public Class Logger
    ''' <summary>
    ''' Shared by the whole process and read again on every write, so assigning a new target
    ''' redirects every ClassLog already handed out. The tests save it and restore it around a
    ''' second service instance for this reason.
    ''' </summary>
    Public Shared Property LogTarget As ILogTarget

    ''' <summary>
    ''' Each call builds a new ClassLog that holds only the short type name, without the namespace;
    ''' none of them keeps a target of its own.
    ''' </summary>
    Public Shared Function GetLogger(Of T)() As ILog
        Return New ClassLog(GetType(T).Name)
    End Function

    Private Class ClassLog
        Implements ILog

        Private ReadOnly ClassName As String

        Public Sub New(className As String)
            Me.ClassName = className
        End Sub

        Private Sub Write(level As LogLevel, message As String, ex As Exception)
            ' The shared target is copied to a local once, so a change to Nothing between the
            ' check and the call cannot make the call run on Nothing.
            Dim target = Logger.LogTarget
            If target IsNot Nothing Then
                target.Log(New LogInfo With {.Level = level, .ClassName = ClassName, .Message = message, .Exception = ex})
            End If
        End Sub

        ''' <summary>
        ''' The message defaults to "", so Exception(ex) writes an entry with an empty message and
        ''' the exception kept apart from it.
        ''' </summary>
        Public Sub Exception(exception As Exception, Optional message As String = "") Implements ILog.Exception
            Write(LogLevel.Exception, message, exception)
        End Sub

        Public Sub Warning(message As String) Implements ILog.Warning
            Write(LogLevel.Warning, message, Nothing)
        End Sub

        Public Sub Trace(message As String) Implements ILog.Trace
            Write(LogLevel.Trace, message, Nothing)
        End Sub
    End Class
End Class

''' <summary>
''' Hands each entry to every target whose level flags include the entry's level.
''' </summary>
Public Class MultiLogger
    Implements ILogTarget

    ''' <summary>
    ''' A list of pairs rather than a dictionary keeps the order in which targets were added. It
    ''' also lets one target be added twice with different levels, in which case it receives a
    ''' matching entry once for each pair.
    ''' </summary>
    Private ReadOnly Targets As New List(Of KeyValuePair(Of ILogTarget, LogLevel))

    Public Sub AddTarget(target As ILogTarget, level As LogLevel)
        Targets.Add(New KeyValuePair(Of ILogTarget, LogLevel)(target, level))
    End Sub

    Public Sub Log(log As LogInfo) Implements ILogTarget.Log
        For Each target In Targets
            ' Example: a Warning entry (2) reaches a target added with All (7), since 7 And 2 = 2,
            ' but not one added with Exception (4), since 4 And 2 = 0. An entry with level None
            ' matches no target.
            If (target.Value And log.Level) <> 0 Then target.Key.Log(log)
        Next
    End Sub
End Class

''' <summary>
''' Writes the entries of one instance to Logs/&lt;name&gt;.log under the program folder.
''' </summary>
Public Class FileLogTarget
    Implements ILogTarget

    Private ReadOnly FileName As String

    Public Sub New(name As String)
        ' The folder is resolved from the program's base directory, not the current directory.
        ' CreateDirectory does nothing when the folder already exists.
        Dim folder = IO.Path.Combine(AppContext.BaseDirectory, "Logs")
        IO.Directory.CreateDirectory(folder)
        FileName = IO.Path.Combine(folder, name & ".log")
    End Sub

    Public Sub Log(log As LogInfo) Implements ILogTarget.Log
        ' Level and class name are brought to widths of 9 and 24 before the message, so messages
        ' line up in one column.
        Dim text = Utils.DateToString(log.CreatedAt) & " " & Utils.PadToSize(log.Level.ToString(), 9) & " " &
            Utils.PadToSize(Utils.TrimToLength(log.ClassName, 24), 24) & " " & log.Message
        If log.Exception IsNot Nothing Then
            ' The exception follows on the next lines, each indented by four spaces so it stays
            ' under its entry.
            text &= Environment.NewLine & Utils.PrefixLines(Utils.ExceptionToString(log.Exception), "    ")
        End If
        ' The lock keeps the append and ReduceLogFile of one call together, so another call on
        ' this instance cannot append while the file is being reduced.
        SyncLock FileName
            IO.File.AppendAllText(FileName, text & Environment.NewLine)
            Utils.ReduceLogFile(FileName)
        End SyncLock
    End Sub
End Class

''' <summary>
''' Sends entries to the admin database's log node.
''' </summary>
Public Class FirebaseLogTarget
    Implements ILogTarget

    Private ReadOnly Manager As FireClientManager

    Public Sub New(manager As FireClientManager)
        Me.Manager = manager
    End Sub

    Public Sub Log(log As LogInfo) Implements ILogTarget.Log
        ' The post is started and not awaited, so Log returns at once. Each entry becomes a new
        ' child under the log node, with the server's own time.
        FirebridgeAdmin.Instance.LogNode.PostAsync(New With {
            .ServiceID = Manager.ServiceID,
            .UserID = Manager.FirebaseUserID,
            .ClassName = log.ClassName,
            .Message = log.Message,
            .Exception = Utils.ExceptionToString(log.Exception),
            .CreatedAt = New ServerTimestamp})
    End Sub
End Class
