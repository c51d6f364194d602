''' <summary>
''' Entry type of ScriptInfo.OutParams, holding only a path string.
''' </summary>
Public Class OutParam
    Public Property Path As String
End Class
