''' <summary>
''' Holds Firebase database connection settings and derives a project ID from the database URL.
''' </summary>
Public Class FirebaseConfigInfo
	Public Property Url As String
	Public Property ApiKey As String

	Public Property Email As String
	Public Property Password As String

	Public Function GetProjectID() As String
		Dim Result As String = Url.Replace(".", "_")
		Result = Result.Replace("http://", "")
		Result = Result.Replace("https://", "")
		Result = Result.Replace("/", "_")
		Result = Result.Replace("_firebaseio_com", "")
		Result = Result.Trim("_"c)
		Return Result
	End Function
End Class
