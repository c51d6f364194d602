''' <summary>
''' Options of an import or sync script. Table is a comma-separated list of the tables it reads;
''' the partial and full sync flags can both be set.
''' </summary>
Public Class ScriptOptions
    Public Property Table As String
    Public Property Target As String
    Public Property TestTarget As String
    Public Property IsImport As Boolean
    Public Property IsPartialSync As Boolean
    Public Property IsFullSync As Boolean

    Public ReadOnly Property HasTestTarget As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(TestTarget)
        End Get
    End Property

    Public ReadOnly Property IsAnySync As Boolean
        Get
            Return IsPartialSync OrElse IsFullSync
        End Get
    End Property
End Class
