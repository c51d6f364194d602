''' <summary>
''' A destination that receives each LogInfo entry through a single Log call.
''' </summary>
Public Interface ILogTarget
   Sub Log(log As LogInfo)
End Interface
