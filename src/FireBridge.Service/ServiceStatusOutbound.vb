Imports Firebase.Database

''' <summary>
''' The activity of one service. The server fills LastUpdated with its own time.
''' </summary>
Public Class ServiceStatusOutbound
    Public ReadOnly Property LastUpdated As New ServerTimestamp
End Class

Public Class AccountInfoOutbound
    Public Property Email As String
    Public Property DatabaseName As String
    Public Property Platform As String
    Public Property DatabaseType As String
    Public Property FirebridgeVersion As String
End Class
