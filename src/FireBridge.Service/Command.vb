''' <summary>
''' A request read from the requests node. CommandOutbound is its outbound twin; the observer
''' writes the same object back to the responses node with Result, ErrorMessage and Processed.
''' </summary>
Public Class Command
    Public Property CommandType As ServiceCommandType
    Public Property Command As String
    Public Property Params As Dictionary(Of String, Object)
    Public Property TargetNode As String
    Public Property IsPut As Boolean
    Public Property Processed As Boolean
    Public Property Result As String
    Public Property ErrorMessage As String

    Public Function GetMethod() As String
        Return If(IsPut, "PUT", "PATCH")
    End Function
End Class
