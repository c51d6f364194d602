' Publishes a service's status and account details to a Firebase Realtime Database, signing in
' with a fixed email and password. The constructor gives the client a token factory that signs in
' on first use and again once the token expires. UpdateActivity writes under
' services/project/user, patching status into the service's node and account details into an info
' node. LogNode exposes the log root for other writers.
Imports Firebase.Database
Imports Firebase.Database.Query
Imports Firebase.Auth
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class FirebridgeAdmin

    Private ReadOnly ApiKey As String = "YOUR_FIREBASE_API_KEY"
    Private ReadOnly DatabaseURL As String = My.MySettings.Default.AdminDatabaseUrl

    Private ReadOnly LognEmail As String = "admin@mail.example"
    Private ReadOnly LoginPassword As String = "YOUR_ADMIN_PASSWORD"
    Private Shared sharedInstance As FirebridgeAdmin

    Private Client As FirebaseClient
    Private Auth As FirebaseAuthLink

    ''' <summary>
    ''' Created on first access and then reused, so all callers share one client and one sign-in.
    ''' </summary>
    Public Shared ReadOnly Property Instance As FirebridgeAdmin
        Get
            If (sharedInstance Is Nothing) Then
                sharedInstance = New FirebridgeAdmin()
            End If
            Return sharedInstance
        End Get
    End Property

    Public Sub New()
        Dim provider As FirebaseAuthProvider = New FirebaseAuthProvider(New FirebaseConfig(ApiKey))
        Client = New FirebaseClient(DatabaseURL, New FirebaseOptions With {
            .AuthTokenAsyncFactory = Async Function()
                ' Auth is kept between requests, so sign-in repeats only when no token exists or
                ' the last one has expired.
                If (Auth Is Nothing OrElse Auth.IsExpired()) Then
                    Auth = Await provider.SignInWithEmailAndPasswordAsync(LognEmail, LoginPassword)
                End If
                Return Auth.FirebaseToken
            End Function
        })
    End Sub

    Public Sub UpdateActivity(ByVal manager As FireClientManager, ByVal message As ServiceStatusOutbound)

        Dim user_id As String = manager.FirebaseUserID
        Dim project_id As String = manager.Config.Firebase.GetProjectID()

        ' Without a user ID the path would have no user level, so nothing is written.
        If (Not String.IsNullOrEmpty(user_id)) Then

            Dim query As ChildQuery = Client.Child("services").Child(project_id).Child(user_id)

            'Umjesto jednog velikog stringa posaljemo iskljucivo prvi nivo objekta message. Ovo nam posebno omogucava da ne moramo updateati lastUpdated timestamp
            query.Child("services").Child(manager.Config.ServiceID).PatchAsync(message)

            'Account info. Posto ovo nista ne stetu, stavljamo ovdje (na svaki update)
            Dim info As AccountInfoOutbound = New AccountInfoOutbound
            info.Email = manager.Config.Firebase.Email
            info.DatabaseName = manager.Config.Database.Database
            info.Platform = manager.Config.Database.Platform
            info.DatabaseType = manager.Config.Database.DatabaseType
            info.FirebridgeVersion = Utils.GetAssemblyVersion

            'Upload
            query.Child("info").PatchAsync(info)

        End If

    End Sub

    ''' <summary>
    ''' Points at the top-level log node, which is not scoped by project or user.
    ''' </summary>
    Public ReadOnly Property LogNode As ChildQuery
        Get
            Return Client.Child("log")
        End Get
    End Property

End Class
