''' <summary>
''' Holds result field settings. ShouldConvertField is true only for names listed in JsonConvert,
''' and false when that list is null.
''' </summary>
Public Class ResultOptions
	Public Property JsonFields As List(Of String)
	Public Property JsonConvert as List(Of String)

	Public Function ShouldConvertField(fieldName As String) As Boolean
		If JsonConvert IsNot Nothing AndAlso JsonConvert.Contains(fieldName) Then
			Return True
		End If

		Return False
	End Function
End Class
