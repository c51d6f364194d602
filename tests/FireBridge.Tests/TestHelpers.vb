Imports System.Net
Imports System.Net.Sockets
Imports MySql.Data.MySqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' MariaDB as .ci/run sets it up, the stub Firebase server on a free port, and small helpers.
''' </summary>
Public Module TestHelpers
    ''' <summary>
    ''' Matches DbConfig's server, database and user, so rows written with Sql and read with Scalar
    ''' are the ones the code under test sees.
    ''' </summary>
    Private Const Connection = "server=localhost;uid=firebridge;pwd=firebridge;database=firebridge_test"

    Public Function DbConfig() As DatabaseConfigInfo
        Return New DatabaseConfigInfo With {.DatabaseType = "mysql", .Platform = "demo", .Server = "localhost",
            .Database = "firebridge_test", .Username = "firebridge", .Password = "firebridge"}
    End Function

    ''' <summary>
    ''' Opens a new connection per statement, so no connection or transaction is held between calls.
    ''' </summary>
    Public Sub Sql(text As String)
        Using cn As New MySqlConnection(Connection)
            cn.Open()
            Using cmd As New MySqlCommand(text, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query yields no rows.
    ''' </summary>
    Public Function Scalar(text As String) As Object
        Using cn As New MySqlConnection(Connection)
            cn.Open()
            Using cmd As New MySqlCommand(text, cn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Each param is "name=type" split at "=", e.g. "id=int" gives key "id" with Type "int"; a
    ''' repeated name makes ToDictionary throw.
    ''' </summary>
    Public Function Def(sql As String, ParamArray params As String()) As ScriptPlatformDefinition
        Return New ScriptPlatformDefinition With {
            .ScriptName = "test",
            .Versions = New Dictionary(Of String, Script) From {{"default", New Script With {.Sql = sql}}},
            .Params = params.ToDictionary(Function(p) p.Split("="c)(0), Function(p) New ParamInfo With {.Type = p.Split("="c)(1)})}
    End Function

    ''' <summary>
    ''' Polls every 250 ms until done accepts the value or the time runs out, and returns the last
    ''' value either way, so callers must check it.
    ''' </summary>
    Public Function WaitFor(Of T)(read As Func(Of T), done As Func(Of T, Boolean), Optional seconds As Integer = 60) As T
        Dim until = DateTime.Now.AddSeconds(seconds)
        Dim value = read()
        While Not done(value) AndAlso DateTime.Now < until
            Threading.Thread.Sleep(250)
            value = read()
        End While
        Return value
    End Function
End Module

''' <summary>
''' Starts the stub Firebase server with the README's seed on a free port and points the admin
''' database setting at it.
''' </summary>
Public Class StubServer
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly Server As Process

    Public Sub New()
        ' Port 0 lets the OS pick a free port, which is released before the server starts so the
        ' child process can bind it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim folder = AppContext.BaseDirectory
        Server = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(folder, "FirebaseServer.exe") & """ " & Url.Split(":"c)(2) & " """ & IO.Path.Combine(folder, "seed.json") & """") With {.UseShellExecute = False})
        ' Waits up to 20 seconds without throwing, so a server that never starts shows up in later
        ' calls.
        WaitFor(Function() Ping(), Function(ok) ok, 20)
        Global.FireBridge.Service.My.MySettings.Default.Item("AdminDatabaseUrl") = Url
    End Sub

    ''' <summary>
    ''' Any exception counts as not ready.
    ''' </summary>
    Private Function Ping() As Boolean
        Try
            GetJson("info")
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For example, GetJson("info") fetches Url &amp; "/info.json".
    ''' </summary>
    Public Function GetJson(path As String) As JToken
        Using web As New WebClient()
            Return JToken.Parse(web.DownloadString(Url & "/" & path & ".json"))
        End Using
    End Function

    ''' <summary>
    ''' The method string is the HTTP verb sent.
    ''' </summary>
    Public Function Send(method As String, path As String, json As String) As JToken
        Using web As New WebClient()
            Return JToken.Parse(web.UploadString(Url & "/" & path & ".json", method, json))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub
End Class
