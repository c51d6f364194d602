' Connects a service to a Firebase realtime database with email and password sign-in, and keeps
' that link alive. StartAsync signs in, creates the sync client over Config.Database, starts two
' timers and subscribes to the info node under RootNode. StopAsync tears down the timers, the
' subscription and the sync observer. The sign-in result feeds both the token factory and
' Config.Database.Key, so Connect must run before anything resolves nodes. Timer callbacks and the
' script observer call back into FireSyncClient and ScriptManager, and each one catches and logs
' its own exceptions.
Imports Firebase.Database
Imports Firebase.Database.Query
Imports Firebase.Database.Streaming
Imports Firebase.Auth
Imports System.Threading

Public Class FireClientManager
    Private ReadOnly Log As ILog = Logger.GetLogger(Of FireClientManager)()

    Public Property IsActive As Boolean
    Public Property Config As ConfigInfo

    Public ReadOnly Property ServiceID As String

    Public Property ScriptManager As ScriptManager
    Public Property FireSyncClient As FireClient
    Public Property Client As FirebaseClient

    Private ActivitiyUpdateTimer As Timer
    Private ReconnectTimer As Timer
    Private ScriptCurrentVersion As String = ""
    Private ScriptNodeObserver As IDisposable
    Private Auth As FirebaseAuthLink
    Public Property FirebaseUserID As String = String.Empty

    ''' <summary>
    ''' Each call builds a new manager rather than returning a shared one; pConfig must not be
    ''' Nothing, since the constructor reads its ServiceID.
    ''' </summary>
    Public Shared Function GetInstance(Optional pConfig As ConfigInfo = Nothing) As FireClientManager
        Return New FireClientManager(pConfig)
    End Function


    Private Sub New(ByVal pConfig As ConfigInfo)
        Me.Config = pConfig
        Me.ScriptManager = New ScriptManager(Me)
        Me._ServiceID = pConfig.ServiceID
    End Sub

    ''' <summary>
    ''' Builds a fresh query from Client on every read, so it can only be used once Connect has
    ''' assigned Client.
    ''' </summary>
    Public ReadOnly Property RootNode As ChildQuery
        Get
            Return Client.Child(RootNodeName)
        End Get
    End Property


    Public Sub Connect()
        Try
            Log.Trace($"Connecting {Config.Firebase.Url}")
            Dim authProvider As FirebaseAuthProvider = New FirebaseAuthProvider(New FirebaseConfig(Config.Firebase.ApiKey))


            ' The token factory signs in again only when there is no link yet or it has
            ' expired; otherwise it returns the cached token. A sign-in also sets
            ' Config.Database.Key; the first one runs below, before any node is resolved by it.
            Client = New FirebaseClient(Config.Firebase.Url, New FirebaseOptions() With {.AuthTokenAsyncFactory = Async Function()
                                                                                                                      If Me.Auth Is Nothing OrElse Auth.IsExpired() Then
                                                                                                                          Auth = Await authProvider.SignInWithEmailAndPasswordAsync(Config.Firebase.Email, Config.Firebase.Password)
                                                                                                                          Config.Database.Key = Auth.User.LocalId
                                                                                                                          Me.FirebaseUserID = Auth.User.LocalId
                                                                                                                      End If
                                                                                                                      Return Auth.FirebaseToken
                                                                                                                  End Function})
            ' Blocks until the first sign-in finishes; a failure raises here, is logged below, and
            ' Connect still returns normally with Auth unchanged.
            Auth = Task.Run(Function() authProvider.SignInWithEmailAndPasswordAsync(Config.Firebase.Email, Config.Firebase.Password)).Result
            Config.Database.Key = Auth.User.LocalId
            Me.FirebaseUserID = Auth.User.LocalId

            Log.Trace("Connected")
        Catch ex As Exception
            Log.Exception(ex, "Failed to connect")
        End Try
    End Sub

    Public Sub SetupLogger()
        Dim lMultiLogger = New MultiLogger()
        lMultiLogger.AddTarget(New FileLogTarget(Me.Config.Name), LogLevel.All)
        lMultiLogger.AddTarget(New FirebaseLogTarget(Me), LogLevel.Exception)
        Logger.LogTarget = lMultiLogger
    End Sub

    Private Sub StartActivityTimer()
        ' Activity is pushed 10 s after start and then every 5 minutes; the full reconnect first
        ' runs after 1 minute and then hourly, both on thread-pool threads.
        ActivitiyUpdateTimer = New Timer(Sub() UpdateActivity(), Nothing, TimeSpan.FromSeconds(10), TimeSpan.FromSeconds(5 * 60))
        ReconnectTimer = New Timer(Sub() ReconnectAllServices(), Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(60))
    End Sub

    Private Sub StopTimers()
        ' If the timers were never created, the first Dispose throws and the empty Catch ends the
        ' method quietly.
        Try
            ActivitiyUpdateTimer.Dispose()
            ReconnectTimer.Dispose()
            ActivitiyUpdateTimer = Nothing
            ReconnectTimer = Nothing
        Catch
        End Try
    End Sub

    Public Sub StartAsync()
        ' The sign-in sets Config.Database.Key before FireClient receives Config.Database, and the
        ' timers and monitor start last because their callbacks use FireSyncClient.
        Connect()
        Log.Trace("Loading config")
        FireSyncClient = New FireClient(Me, Config.Database)
        StartActivityTimer()
        StartScriptChangeMonitor()
    End Sub


    Public Sub StopAsync()
        Try
            StopTimers()
            Release(ScriptNodeObserver)
            FireSyncClient.StopObserver()
        Catch ex As Exception
            Log.Exception(ex, "StopAsync")
        End Try
    End Sub

    Private Sub StartScriptChangeMonitor()
        Try
            Dim lScriptConfigNode = RootNode.Child("info")
            ' This method also runs on every reconnect tick, so the previous subscription goes to
            ' Release before a new observer replaces it.
            Release(ScriptNodeObserver)
            ScriptNodeObserver = lScriptConfigNode.AsObservable(Of String)().Subscribe(New ScriptChangeObserver(Me))
        Catch ex As Exception
            Log.Exception(ex, "StartScriptChangeMonitor")
        End Try
    End Sub


    Private Sub UpdateActivity()
        Try
            FireSyncClient.UpdateActivity()
        Catch ex As Exception
            Log.Exception(ex, "UpdateActivity")
        End Try
    End Sub

    Private Sub ReconnectAllServices()
        Try
            ' The steps run in sequence inside one Try, so a failure in an earlier step skips the
            ' later ones until the next hourly tick.
            FireSyncClient.DeleteTableChanges()
            StartScriptChangeMonitor()
            FireSyncClient.ReConnect()
        Catch ex As Exception
            Log.Exception(ex, "ReconnectAllServices")
        End Try
    End Sub

    Public Sub ExecuteCommand(ByVal commandName As String)
        ' Before StartAsync has created the sync client, the command is dropped silently.
        If FireSyncClient Is Nothing Then Return

        Dim lCommandInbound As CommandOutbound = New CommandOutbound() With {.CommandType = ServiceCommandType.CommandGet, .Command = commandName}
        ' The post is not awaited, so this returns before the write completes.
        FireSyncClient.RequestNode.PostAsync(lCommandInbound, True)
    End Sub

    Public Async Function LoadScriptsAsync(version As String) As Task
        Try
            Await ScriptManager.LoadScripts(version)
            ' Runs only after the scripts for the given version have loaded; errors from either
            ' step are logged rather than rethrown.
            FireSyncClient.ExecuteUpgradeSteps()
        Catch ex As Exception
            Log.Exception(ex, "LoadScriptsAsync")
        End Try
    End Function

End Class
