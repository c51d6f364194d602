''' <summary>
''' Event data carrying a status type, a text and an optional exception.
''' </summary>
Public Class FireStatus
    Inherits EventArgs

    Public Property [Exception] As Exception
    Public Property Type As String
    Public Property Text As String
End Class
