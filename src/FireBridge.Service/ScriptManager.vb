' Loads the script catalog for the configured database platform from the Firebase tree and answers
' lookups against it. LoadScripts reads the shared "scripts" node and the platform's own node,
' merges shared metadata into each platform script, and then replaces the instance lists.
' FindScript and GetUpgradeSteps only read those lists. FindScript waits briefly for a load that
' may still be running.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading.Tasks
Imports Firebase.Database
Imports Firebase.Database.Query

Public Class ScriptManager
    Private ReadOnly Log As ILog = Logger.GetLogger(Of ScriptManager)()

    Private ReadOnly Manager As FireClientManager

    ''' <summary>
    ''' LoadScripts replaces each of these lists as a whole and never changes them in place.
    ''' </summary>
    Private Scripts As New List(Of ScriptPlatformDefinition)
    Private Steps As New List(Of ScriptPlatformDefinition)
    Private ScriptSchema As New List(Of ScriptInfo)
    Private ScriptCurrentVersion As String
    Private DatabaseType As String

    Public Sub New(clientManager As FireClientManager)
        Me.Manager = clientManager
    End Sub

    Private ReadOnly Property Platform As String
        Get
            Return Manager.Config.Database.Platform
        End Get
    End Property

    Public ReadOnly Property AnyScripts As Boolean
        Get
            Return Scripts.Any()
        End Get
    End Property

    Public ReadOnly Property AllScripts As List(Of ScriptPlatformDefinition)
        Get
            Return Scripts
        End Get
    End Property

    ''' <summary>
    ''' Polls up to 10 times at 500 ms (about 5 seconds) for ScriptSchema to be filled. It then
    ''' throws if the schema or the script list is still empty, or if no script name matches
    ''' ignoring case.
    ''' </summary>
    Public Function FindScript(scriptName As String) As ScriptPlatformDefinition
        Dim maxTries = 10
        Dim tries = 0
        Do
            If ScriptSchema.Any() Then
                Exit Do
            Else
                Threading.Thread.Sleep(500)
                '' Avoid infinite loop
                tries += 1
                If maxTries <= tries Then
                    Exit Do
                End If
            End If
        Loop

        If Not ScriptSchema.Any() Then
            Throw New Exception("Script definition is empty.")
        End If

        If Not Scripts.Any() Then
            Throw New Exception(String.Format("Script collection for platform '{0}' is empty.", Platform))
        End If

        Dim scriptPlatformDefinition = Scripts.FirstOrDefault(Function(p) p.Match(scriptName))

        If scriptPlatformDefinition Is Nothing Then
            Throw New Exception(String.Format("Script '{0}' was not found in '{1}' script collection.", scriptName,
                                              Platform))
        End If

        Return scriptPlatformDefinition
    End Function

    Private Structure UpgradeStep
        Public Script As ScriptPlatformDefinition
        Public Version As System.Version
    End Structure

    Public Function GetUpgradeSteps() As List(Of ScriptPlatformDefinition)
        If Steps Is Nothing Then
            Return New List(Of ScriptPlatformDefinition)()
        End If

        ' Step names become versions, e.g. "step_23" gives 23.0 and "step_23_1" gives 23.1. Names
        ' that do not parse give Nothing and are dropped on the next line. The remaining steps are
        ' sorted by ascending System.Version.
        Dim v = (From x In Steps Select New UpgradeStep With {.Script = x, .Version = x.GetUpgradeStepVersion()}).ToList()
        v = (From x In v Where x.Version IsNot Nothing Select x Order By x.Version).ToList()

        Dim r = (From x In v Select x.Script).ToList()
        Return r
    End Function

    Public Async Function LoadScripts(version As String) As Task
        Try
            ' The reload is skipped only when the same version, ignoring case, was already loaded
            ' and produced at least one script, so an earlier empty load is retried.
            If String.Equals(ScriptCurrentVersion, version, StringComparison.InvariantCultureIgnoreCase) AndAlso
                Scripts.Any() Then
                Return
            End If

            Dim vSchemaFB = Manager.RootNode.Child("scripts")

            Dim vFB = Manager.RootNode.Child("platforms").Child(Platform)


            Dim vFBOnce = Await vSchemaFB.OnceAsync(Of ScriptInfo)()

            Dim vSPlatform = Await vFB.OnceSingleAsync(Of ScriptPlatform)()

            Dim vScriptInfos As New List(Of ScriptInfo)()

            For Each vScriptDB In vFBOnce
                Dim vScriptInfo = vScriptDB.Object
                ' The script name comes from the Firebase child key, not from the stored object.
                vScriptInfo.ScriptName = vScriptDB.Key

                vScriptInfos.Add(vScriptInfo)
            Next

            Dim vScripts As New List(Of ScriptPlatformDefinition)()
            For Each vScript In vSPlatform.Scripts
                Dim vScriptDefinition = vScript.Value
                ' The shared schema entry with the matching name supplies Params, Result,
                ' OutParams and Options, overwriting the platform's own values. Scripts without a
                ' schema entry keep theirs.
                Dim vScriptInfo = vScriptInfos.FirstOrDefault(Function(p) p.Match(vScript.Key))
                If vScriptInfo IsNot Nothing Then
                    vScriptDefinition.Params = vScriptInfo.Params
                    vScriptDefinition.Result = vScriptInfo.Result
                    vScriptDefinition.OutParams = vScriptInfo.OutParams
                    vScriptDefinition.Options = vScriptInfo.Options
                End If
                vScriptDefinition.ScriptName = vScript.Key
                vScripts.Add(vScriptDefinition)
            Next

            Dim vSteps = New List(Of ScriptPlatformDefinition)()
            ' Steps are optional on a platform node and give an empty list when absent.
            If vSPlatform.Steps IsNot Nothing Then
                For Each vStep In vSPlatform.Steps
                    Dim vStepDefinition = vStep.Value
                    vStepDefinition.ScriptName = vStep.Key
                    vSteps.Add(vStepDefinition)
                Next
            End If

            DatabaseType = vSPlatform.Driver
            Manager.Config.Database.DatabaseType = DatabaseType

            ' These fields are assigned only after every read and merge has succeeded, so an
            ' earlier failure leaves the previous catalog and version in place.
            ScriptSchema = vScriptInfos
            Scripts = vScripts
            Steps = vSteps

            ScriptCurrentVersion = version

        Catch ex As Exception
            ' Errors are logged but not rethrown, so callers notice a failed load only through an
            ' empty or stale catalog.
            Log.Exception(ex, "")
        End Try
    End Function
End Class
