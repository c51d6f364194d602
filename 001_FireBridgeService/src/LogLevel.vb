''' <summary>
''' Flags combine bitwise, and All = 7 is Trace, Warning and Exception together.
''' </summary>
<Flags>
Public Enum LogLevel
   None = 0
   Trace = 1
   Warning = 2
   [Exception] = 4
   All = 7
End Enum
