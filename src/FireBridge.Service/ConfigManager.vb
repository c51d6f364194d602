' Reads, writes and checks the service's XML configuration files kept in a "Config" folder under a
' base path. Each file holds one ConfigInfo with a Firebase sign-in and one database connection.
' Loading passes the text through Encryption.Decrypt and the XML parser, and saving goes through
' the XML-literal serializer. SaveConfig, FindAllConfigurations and GetInstanceConfig keep service
' IDs filled in and unique. The connection tests and the platform driver lookup sign in to
' Firebase with the config's account, and they write the account's LocalId into
' config.Database.Key as a side effect.
Imports System.Xml.Linq
Imports System.IO
Imports Firebase.Database
Imports Firebase.Auth
Imports System.Threading.Tasks
Imports System.Timers
Imports System.Text.RegularExpressions


Public Class ConfigManager
    Private ReadOnly configPath As String
    ''' <summary>
    ''' Holds the sign-in made by GetPlatformDriver so its token factory can reuse one login. It is
    ''' cleared at the start of each lookup.
    ''' </summary>
    Private Auth As FirebaseAuthLink

    Public Sub New(basePath As String)
        configPath = Path.Combine(basePath, "Config")
    End Sub

#Region " Properties "
    Public ReadOnly Property ConfigurationPath As String
        Get
            Return configPath
        End Get
    End Property
#End Region

#Region " Shared Methods "

    Public Shared Function GenerateServiceID() As String
        Dim newid = Guid.NewGuid()
        ' The GUID's default format gives 36 characters with hyphens, so IDs look like "Service{"
        ' followed by that text and "}".
        Return "Service{" & newid.ToString() & "}"
    End Function

#End Region

#Region " Member Methods "

#Region " Read/Write "

    ''' <summary>
    ''' Returns an empty list rather than throwing when the folder is missing or unreadable. A file
    ''' that fails to read or parse is skipped on its own without stopping the others.
    ''' </summary>
    Public Function FindAllConfigurations() As List(Of ConfigInfo)
        Dim configs As New List(Of ConfigInfo)
        Try
            Dim paths As String() = Directory.GetFiles(configPath, "*.xml")
            ' Only files whose base names are ASCII letters and digits are listed, so names like
            ' "my-config" or "a b" are never returned.
            Dim validNameRegex As New Regex("^[a-zA-Z0-9]+$")
            For Each filePath In paths
                Try
                    Dim XAsStr As String = File.ReadAllText(filePath)
                    Dim cfg As ConfigInfo = GetConfig(XAsStr)
                    ' The file name overrides any Name attribute stored inside the XML.
                    cfg.Name = Path.GetFileNameWithoutExtension(filePath)
                    If validNameRegex.IsMatch(cfg.Name) Then
                        configs.Add(cfg)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Return configs
    End Function

    ''' <summary>
    ''' The file name becomes both the stored Name and the file path, so saving under a new name
    ''' writes a copy and leaves the old file in place.
    ''' </summary>
    Public Sub SaveConfig(ByVal config As ConfigInfo, ByVal fileName As String)
        If Not Directory.Exists(configPath) Then
            Directory.CreateDirectory(configPath)
        End If
        Dim filePath As String = Path.Combine(Me.configPath, fileName & ".xml")
        config.Name = fileName

        If String.IsNullOrWhiteSpace(config.ServiceID) Then
            config.ServiceID = ConfigManager.GenerateServiceID()
        Else
            ' The stored files include this config's own file if it was already saved, so one
            ' match is the config itself. Only two or more matches, meaning another file shares
            ' the ID, cause a new ID.
            Dim cfgs As List(Of ConfigInfo) = FindAllConfigurations()
            ' If there's more than one with the guid we generate a new one
            Dim cnt As Integer = cfgs.Where(Function(c) c.ServiceID = config.ServiceID).Count
            If cnt > 1 Then
                config.ServiceID = ConfigManager.GenerateServiceID()
            End If
        End If

        Dim xml As String = GetConfig(config)
        File.WriteAllText(filePath, xml)
    End Sub

    Public Sub DeleteConfig(ByVal fileName As String)
        ' Deletion errors are swallowed, so callers get no signal that a delete failed.
        Dim configPath As String = Path.Combine(Me.configPath, fileName & ".xml")
        Try
            File.Delete(configPath)
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetInstanceConfig(ByVal name As String) As ConfigInfo
        Dim configPath As String = Path.Combine(Me.configPath, name & ".xml")
        ' Unlike FindAllConfigurations, this lets a missing or unparsable file throw to the
        ' caller.
        Dim XAsStr As String = IO.File.ReadAllText(configPath)
        Dim cs As ConfigInfo = GetConfig(XAsStr)
        ' due to id expectation change. update the stored xml if the serviceid is still empty
        If String.IsNullOrWhiteSpace(cs.ServiceID) Then
            cs.ServiceID = ConfigManager.GenerateServiceID()
            ' This saves under the name that was requested, as the Name attribute may differ.
            Me.SaveConfig(cs, name)
        End If

        Return cs
    End Function

#End Region

#Region " Parse "
    Public Function GetConfig(xml As String) As ConfigInfo
        xml = Encryption.Decrypt(xml)
        Dim element As XElement = XElement.Parse(xml)
        ' Only the first Firebase element and the first Connection element are read, and any
        ' further connections are ignored. A missing attribute leaves its property as Nothing.
        Dim eFb As XElement = element.Elements("Firebase").FirstOrDefault
        Dim eDbConns As XElement = element.Elements("Connections").Elements("Connection").FirstOrDefault
        Dim c As New ConfigInfo

        c.Name = element.@Name
        c.ServiceID = element.@ServiceID
        ' Firebase
        c.Firebase.Url = eFb.@Url
        c.Firebase.ApiKey = eFb.@ApiKey
        c.Firebase.Email = eFb.@Email
        c.Firebase.Password = eFb.@Password
        ' Database
        c.Database.Platform = eDbConns.@Platform
        c.Database.DatabaseType = eDbConns.@DatabaseType
        c.Database.Key = eDbConns.@Key
        c.Database.Server = eDbConns.@Server
        c.Database.Database = eDbConns.@Database
        c.Database.Username = eDbConns.@Username
        c.Database.Password = eDbConns.@Password
        Return c
    End Function

    Public Function GetConfig(config As ConfigInfo) As String
        Dim fb As FirebaseConfigInfo = config.Firebase
        Dim db As DatabaseConfigInfo = config.Database
        ' The Connection element here takes the same attribute names that the parser reads back,
        ' so the two GetConfig overloads round-trip.
        Dim element As XElement = <Config Name=<%= config.Name %> ServiceID=<%= config.ServiceID %>>
                                      <Firebase
                                          Url=<%= fb.Url %>
                                          ApiKey=<%= fb.ApiKey %>
                                          Email=<%= fb.Email %>
                                          Password=<%= fb.Password %>/>
                                      <Connections>
                                          <Connection
                                              Key=<%= db.Key %>
                                              Platform=<%= db.Platform %>
                                              DatabaseType=<%= db.DatabaseType %>
                                              Server=<%= db.Server %>
                                              Database=<%= db.Database %>
                                              Username=<%= db.Username %>
                                              Password=<%= db.Password %>>
                                              <%= "" %>
                                          </Connection>
                                      </Connections>
                                  </Config>
        Return element.ToString
    End Function
#End Region

#Region " Test Connection "
    ''' <summary>
    ''' Success means only that a connection could be obtained and disposed, and any exception
    ''' counts as failure.
    ''' </summary>
    Public Function TestDatabaseConnection(config As ConfigInfo) As Boolean
        Try
            Using DatabaseFactory.GetDatabase(config.Database).GetConnection
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Async Function TestFirebaseConnection(config As ConfigInfo) As Task(Of Boolean)
        ' This is set inside the token factory once sign-in succeeds, so the catch block can tell
        ' a failed login from a failure after login.
        Dim tokenResult As String = ""
        Try
            Dim authProvider As New FirebaseAuthProvider(New Firebase.Auth.FirebaseConfig(config.Firebase.ApiKey))
            Dim client As New Firebase.Database.FirebaseClient(config.Firebase.Url, New FirebaseOptions() With {.AuthTokenAsyncFactory = Async Function() As Task(Of String)
                                                                                                                                                Dim authLink = Await authProvider.SignInWithEmailAndPasswordAsync(config.Firebase.Email, config.Firebase.Password)
                                                                                                                                                config.Database.Key = authLink.User.LocalId
                                                                                                                                                tokenResult = authLink.User.LocalId
                                                                                                                                                Return authLink.FirebaseToken
                                                                                                                                            End Function})
            ' The read is used only to force the token factory to run, and its value is discarded.
            Dim node = Await client.Child("ConfigAppConnectionTest").OnceSingleAsync(Of Object)()
            Return True
        Catch ex As Exception
            ' If the sign-in worked but the read failed, for example because the node is not
            ' readable, the test still passes. Only a failed login returns False.
            If Not String.IsNullOrWhiteSpace(tokenResult) Then
                Return True
            Else
                Return False
            End If
        End Try
    End Function

#End Region

    Public Async Function GetPlatformDriver(config As ConfigInfo) As Task(Of String)
        Dim tokenResult As String = ""
        ' Each lookup signs in afresh, so the Key is that of this config's account.
        Auth = Nothing
        Try
            Dim authProvider As New FirebaseAuthProvider(New Firebase.Auth.FirebaseConfig(config.Firebase.ApiKey))
            ' The factory may run more than once per client, so it signs in again only when there
            ' is no stored login or the stored one has expired.
            Dim client As New Firebase.Database.FirebaseClient(config.Firebase.Url, New FirebaseOptions() With {.AuthTokenAsyncFactory = Async Function() As Task(Of String)
                                                                                                                                                ' The sign-in is kept in the Auth field and reused
                                                                                                                                                ' within this call until it expires.
                                                                                                                                                If Auth Is Nothing OrElse Auth.IsExpired() Then
                                                                                                                                                    Auth = Await authProvider.SignInWithEmailAndPasswordAsync(config.Firebase.Email, config.Firebase.Password)
                                                                                                                                                    config.Database.Key = Auth.User.LocalId
                                                                                                                                                    tokenResult = Auth.User.LocalId
                                                                                                                                                End If
                                                                                                                                                Return Auth.FirebaseToken
                                                                                                                                            End Function})
            ' Platform is already lower-cased by its getter, and the lowered value becomes the
            ' child key under "platforms".
            Dim platform As String = config.Database.Platform.ToLower
            Dim driver As String = Await client.Child(RootNodeName).Child("platforms").Child(platform).Child("driver").OnceSingleAsync(Of String)()
            Return driver
        Catch ex As Exception
            ' Any failure, whether sign-in, network or a missing node, yields an empty string
            ' rather than an exception.
            Return ""
        End Try
    End Function


#End Region

End Class

Public Class DatabaseConfigInfo
    Private m_Platform As String
    ''' <summary>
    ''' Reading a blank or unset value stores and returns the default "sanimalis". Every read is
    ''' lower-cased, so "SQL" set here reads back as "sql".
    ''' </summary>
    Public Property Platform As String
        Get
            If String.IsNullOrWhiteSpace(m_Platform) Then m_Platform = "sanimalis"
            Return m_Platform.ToLower()
        End Get
        Set(value As String)
            m_Platform = value
        End Set
    End Property

    Public Property DatabaseType As String
    Public Property Key As String
    Public Property Server As String
    Public Property Database As String
    Public Property Username As String
    Public Property Password As String
End Class
