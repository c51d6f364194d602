''' <summary>
''' The Operation that change-log triggers write to tbl_FireBridgeLog. There is no zero member.
''' </summary>
Public Enum OperationType
   Insert = 1
   Update = 2
   Delete = 3
End Enum
