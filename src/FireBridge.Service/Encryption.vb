''' <summary>
''' Config files pass through here before they are parsed. SaveConfig writes plain XML, which
''' comes back unchanged.
''' </summary>
Public Module Encryption
   Public Function Decrypt(text As String) As String
      Return text
   End Function
End Module
