''' <summary>
''' A dotted version such as "1.2.3", compared part by part as numbers; missing or non-numeric
''' parts count as 0, so a missing version is "0".
''' </summary>
Public Class ScriptVersion
    Implements IComparable(Of ScriptVersion)

    Private ReadOnly Parts As Integer()

    Public Sub New(version As String)
        Parts = If(version, "").Split("."c).Select(Function(p) If(Integer.TryParse(p, Nothing), Integer.Parse(p), 0)).ToArray()
    End Sub

    Public Function CompareTo(other As ScriptVersion) As Integer Implements IComparable(Of ScriptVersion).CompareTo
        ' No version yet (Nothing, while Database reads its own) counts as "0" too.
        If other Is Nothing Then other = New ScriptVersion(Nothing)
        For i = 0 To Math.Max(Parts.Length, other.Parts.Length) - 1
            Dim c = If(i < Parts.Length, Parts(i), 0).CompareTo(If(i < other.Parts.Length, other.Parts(i), 0))
            If c <> 0 Then Return c
        Next
        Return 0
    End Function

    Public Shared Operator >(a As ScriptVersion, b As ScriptVersion) As Boolean
        Return a.CompareTo(b) > 0
    End Operator

    Public Shared Operator <(a As ScriptVersion, b As ScriptVersion) As Boolean
        Return a.CompareTo(b) < 0
    End Operator
End Class
