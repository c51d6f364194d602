''' <summary>
''' Distinguishes a get command (1) from an update command (2).
''' </summary>
Public Enum ServiceCommandType
   CommandGet = 1
   CommandUpdate = 2
End Enum
