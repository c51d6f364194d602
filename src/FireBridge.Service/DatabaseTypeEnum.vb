''' <summary>
''' Identifies the database engine, SQL Server as 1 and MySQL as 2.
''' </summary>
Public Enum DatabaseTypeEnum
   SqlServer = 1
   Mysql = 2
End Enum
