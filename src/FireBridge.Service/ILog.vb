''' <summary>
''' Logging contract with three severities; the exception entry takes an optional message that
''' defaults to empty.
''' </summary>
Public Interface ILog
   Sub Exception(exception As Exception, Optional message As String = "")
   Sub Warning(message As String)
   Sub Trace(message As String)
End Interface
