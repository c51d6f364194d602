''' <summary>
''' Picks the database implementation from the configured type: "mysql" gives MySqlDatabase, and any
''' other value, including "sqlserver", gives the SQL Server implementation.
''' </summary>
Friend Class DatabaseFactory
	Public Const SQLServer As String = "sqlserver"
	Public Const MySQL As String = "mysql"

	Public Shared Function GetDatabase(config As DatabaseConfigInfo) As IDatabaseInterface
		If config.DatabaseType = MySQL Then
			Return New MySqlDatabase(config)
		Else
			Return New MicrosoftSqlServerDatabase(config)
		End If
	End Function
End Class
