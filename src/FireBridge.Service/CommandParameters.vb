''' <summary>
''' Binds script parameters to request values. Each parameter takes the query value under its key
''' name, converted to its SQL type, or DBNull if that key is absent, and is indexed by that name. A
''' null query dictionary counts as empty, and a repeated key name makes Add throw. GetValue returns
''' the bound value, or Nothing for unknown names.
''' </summary>
Public Class CommandParameters
	Public ReadOnly Property Parameters As Dictionary(Of String, Parameter) = New Dictionary(Of String, Parameter)
	Public ReadOnly Property Script As ScriptWithParams
	Public ReadOnly Property QueryParams As Dictionary(Of String, Object)

	Public Sub New(script As ScriptWithParams, queryParams As Dictionary(Of String, Object))
		If queryParams Is Nothing Then queryParams = New Dictionary(Of String, Object)
		Me.Script = script
		Me.QueryParams = queryParams

		For Each param As Parameter In script.Params
			If queryParams.ContainsKey(param.KeyName) Then
				Dim Value As Object = queryParams(param.KeyName)
				param.Value = ValueConvertor.Convert(Value, param.SqlType)
			Else
				param.Value = DBNull.Value
			End If

			Parameters.Add(param.KeyName, param)
		Next
	End Sub

	Public Function GetValue(parameterName As String) As Object
		Dim Value As Parameter = Nothing
		If Parameters.TryGetValue(parameterName, Value) Then
			Return Value.Value
		End If

		Return Nothing
	End Function
End Class
