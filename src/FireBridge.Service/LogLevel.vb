''' <summary>
''' Flags combine bitwise, and All = 7 is Trace, Warning and Exception together, as are
''' Info and Debug.
''' </summary>
<Flags>
Public Enum LogLevel
   None = 0
   Trace = 1
   Warning = 2
   [Exception] = 4
   All = 7
   Info = Trace Or Warning Or [Exception]
   Debug = Trace Or Warning Or [Exception]
End Enum
