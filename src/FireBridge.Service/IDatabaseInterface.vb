' Declares a data-access contract: ADO.NET connection, adapter and transaction access, schema
' installation, reading and deleting recorded table changes, and tracking script update hashes.
Imports System.Data

Friend Interface IDatabaseInterface
   Function GetAdapter(command As IDbCommand) As IDbDataAdapter
   Function GetTransaction() As Transaction
   Function GetConnection() As IDbConnection
   Sub Install()
   ''' <summary>
   ''' One overload is scoped by a table name and the other takes none.
   ''' </summary>
   Sub DeleteTableChages(pTableName As String)
   Sub DeleteTableChages()
   Function GetTableChanges(lastSyncDate As Date) As List(Of TableChange)
   Function GetScriptUpdateLog() As List(Of ScriptUpdateLog)
   Sub UpdateScriptHash(id As Integer, hash As String)
   Sub InsertUpdateLog(scriptName As String, hash As String)
   Function GetTableChangesByID(id As Long) As List(Of TableChange)
   Function GetTableChangesLastID() As Integer
End Interface
