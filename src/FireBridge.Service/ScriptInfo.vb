' Describes one script: its name, role, parameters, results, output parameters and options.
Imports Newtonsoft.Json.Linq

Public Class ScriptInfo
    Public Property ScriptName As String
    Public Property Role As String
    Public Property Params As Dictionary(Of String, ParamInfo)
    Public Property Result As Dictionary(Of String, ResultItem)
    Public Property OutParams As Dictionary(Of String, OutParam)

    Public Property Options As ScriptOptions

    ''' <summary>
    ''' Compares names case-insensitively, so "orders" matches a script named "Orders".
    ''' </summary>
    Public Function Match(ByVal scriptName As String) As Boolean
        Return String.Compare(Me.ScriptName, scriptName, True) = 0
    End Function

    ''' <summary>
    ''' Shows the script by its name wherever the object is printed or logged.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.ScriptName
    End Function
End Class
