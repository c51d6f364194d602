''' <summary>
''' Update mode, Put or Patch, with implicit values 0 and 1.
''' </summary>
Public Enum UpdateEnum
   Put
   Patch
End Enum
