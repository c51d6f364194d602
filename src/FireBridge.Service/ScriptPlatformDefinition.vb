' Describes one named script for a platform, with its SQL per version and metadata merged in from
' the shared schema. It chooses which version's SQL applies, derives an upgrade-step version from
' its name, and uses its options to decide whether a set of changed tables affects it.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Public Class ScriptPlatformDefinition
    Public Property ScriptName As String

    Public Property Params As Dictionary(Of String, ParamInfo)
    Public Property Versions As Dictionary(Of String, Script)

    Public Property Result As Dictionary(Of String, ResultItem)
    Public Property OutParams As Dictionary(Of String, OutParam)
    Public Property TargetNode As String
    Public Property Options As ScriptOptions

    Public ReadOnly Property IsImport As Boolean
        Get
            If Options IsNot Nothing Then
                Return Options.IsImport
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Partial sync outranks full sync when both flags are set.
    ''' </summary>
    Public ReadOnly Property Priority As Integer
        Get
            If Options IsNot Nothing Then
                If Options.IsPartialSync Then
                    Return 1
                End If
                If Options.IsFullSync Then
                    Return 2
                End If
            End If

            Return 0
        End Get
    End Property

    Public Function FindVersionOrDefault(version As ScriptVersion) As Script
        ' Keeps only versions strictly above the requested one. Min compares scripts through
        ' ScriptVersion, so the lowest such version wins. DefaultIfEmpty makes Min yield Nothing
        ' when none qualify, which triggers the "default" fallback.
        Dim avail = From v In Versions.Values Where New ScriptVersion(v.Version) > version Select v
        Dim s = avail.DefaultIfEmpty().Min()
        If s Is Nothing AndAlso HasDefault() Then
            s = Versions("default")
        End If
        Return s
    End Function

    Public Function HasDefault() As Boolean
        Return Versions.ContainsKey("default")
    End Function

    Public Overrides Function ToString() As String
        Return ScriptName
    End Function

    Public Function GetUpgradeStepVersion() As Version
        Dim s = ScriptName.ToLower()
        s = s.Replace("step_", "")
        s = s.Replace("_", ".")

        ' System.Version needs at least major and minor parts, so "23" would throw without the
        ' appended ".0".
        If s.IndexOf("."c) < 0 Then
            ' When script version is without '.' like version 23 which means '23.0'
            s = s & ".0"
        End If

        Dim v As Version
        Try
            v = New Version(s)
        Catch
            v = Nothing
        End Try

        Return v
    End Function

    Public Function Match(name As String) As Boolean
        Return String.Compare(ScriptName, name, True) = 0
    End Function

    Friend Function ShouldUpdate(vChangeSet As HashSet(Of String)) As Boolean
        If Options IsNot Nothing AndAlso Options.Table IsNot Nothing Then
            Dim tables = Options.Table.Split(","c)
            For Each table In tables
                ' The table list is comma-separated, and each name is trimmed and lowercased
                ' before the lookup.
                If vChangeSet.Contains(table.Trim().ToLowerInvariant) Then Return True
            Next
        End If
        Return False
    End Function
End Class
