' Shape of a platform node: driver name, plus scripts and upgrade steps keyed by name.
Imports System.Collections.Generic

Public Class ScriptPlatform
    Public Property Driver As String

    Public Property Scripts As Dictionary(Of String, ScriptPlatformDefinition)
    Public Property Steps As Dictionary(Of String, ScriptPlatformDefinition)
End Class
