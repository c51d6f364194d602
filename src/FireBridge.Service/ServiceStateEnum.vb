''' <summary>
''' Service lifecycle states, numbered 1 to 3 from inactive through activated.
''' </summary>
Public Enum ServiceStateEnum
   Inactive = 1
   AboutToActivate = 2
   Activated = 3
End Enum
