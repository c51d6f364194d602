Imports System.Collections.Generic

Public Class ParamInfo
    Public Property Type As String
    Public Property Description As String
    Public Property Path As String
    Public Property DefaultValue As Object
End Class

Public Class ResultItem
    Public Property Name As String
End Class

''' <summary>
''' One SQL text per version. Version is parsed through ScriptVersion when choosing a version, and
''' scripts compare by it.
''' </summary>
Public Class Script
    Implements IComparable(Of Script)

    Public Property Sql As String
    Public Property Version As String

    Public Function CompareTo(other As Script) As Integer Implements IComparable(Of Script).CompareTo
        Return New ScriptVersion(Version).CompareTo(New ScriptVersion(other.Version))
    End Function
End Class

Public Class ScriptWithParams
    Public Property Script As Script
    Public Property Params As List(Of Parameter)
End Class
