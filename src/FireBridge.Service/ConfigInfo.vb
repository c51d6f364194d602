''' <summary>
''' Settings for one bridged service: name, service ID, and its Firebase and database sections.
''' </summary>
Public Class ConfigInfo
    Public Property Name As String
    Public Property ServiceID As String
    Public Property Firebase As FirebaseConfigInfo = New FirebaseConfigInfo
    Public Property Database As DatabaseConfigInfo = New DatabaseConfigInfo
End Class
