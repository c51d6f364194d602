' Holds a command record's type, command text, string parameters, target node and result, plus a
' ServerTimestamp for its creation time.
Imports Firebase.Database
Imports Firebase.Database.Http.FirebaseResponse
Imports Firebase.Database.Http
Imports Firebase.Database.Offline
Imports Firebase.Database.Query
Imports Firebase.Database.Streaming

Public Class CommandOutbound
    Public Property CommandType As ServiceCommandType
    Public ReadOnly Property CreatedAt As New ServerTimestamp
    Public Property Command As String
    Public Property Result As String
    Public Property TargetNode As String
    Public Property Params As Dictionary(Of String, String)
End Class
