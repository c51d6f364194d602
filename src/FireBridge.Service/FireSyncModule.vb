''' <summary>
''' Exposes the shared root node name, fixed as the string subscriptions.
''' </summary>
Public Module FireSyncModule
   Public Const RootNodeName As String = "subscriptions"
End Module
