' Shared helpers for a service that tracks table changes: a parameter-error collector, MySQL and
' SQL Server back ends behind IDatabaseInterface, a disposable Transaction wrapper, a
' string-to-DbType value converter and an XML-to-JSON converter. Both database classes create
' their two log tables when constructed. After that they read and write those tables through
' Dapper, and each method opens and disposes its own connection, so calls share no connection
' state. Transaction is the exception: it takes ownership of the connection GetTransaction opens
' for it, commits when disposed and skips the commit if Rollback was called. Change-log entries
' can be read either from a date onward or, up to 50000 at a time, above a given ID.
#Region "Imports"

Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports Dapper

#End Region

#Region "Method Parameters"

''' <summary>
''' Gathers validation failures. HasErrors turns true after the first AddError, and GetErrorMessage
''' flattens every entry into one string.
''' </summary>
Public Class ParameterValidationResult
    Public Class ParameterError
        Public Property Parameter As String
        Public Property ErrorMessage As String
    End Class
    Public Property Errors As New List(Of ParameterError)
    ''' <summary>
    ''' Each call appends an entry, so the same parameter can be listed more than once.
    ''' </summary>
    Public Sub AddError(parameterName As String, errorMessage As String)
        Errors.Add(New ParameterError With {.Parameter = parameterName, .ErrorMessage = errorMessage})
    End Sub
    Public ReadOnly Property HasErrors() As Boolean
        Get
            Return Errors.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' With errors ("id","missing") and ("name","too long") this returns "Parameter: id Meessage:
    ''' missing. Parameter: name Meessage: too long.". With no errors it returns an empty string.
    ''' </summary>
    Public Function GetErrorMessage() As String
        Dim r As New List(Of String)
        For Each p In Errors
            r.Add(String.Format("Parameter: {0} Meessage: {1}.", p.Parameter, p.ErrorMessage))
        Next
        Return String.Join(" ", r)
    End Function
End Class

#End Region

#Region "Connection Handlers"

''' <summary>
''' MySQL back end. Running Install from the constructor means both log tables exist before any
''' other method is called. A connection or DDL failure therefore surfaces as an exception from New.
''' </summary>
Friend Class MySqlDatabase
    Implements IDatabaseInterface

    Dim m_Config As DatabaseConfigInfo

    Sub New(config As DatabaseConfigInfo)
        m_Config = config
        Install()
    End Sub

    ''' <summary>
    ''' DirectCast throws InvalidCastException unless the command is a MySqlCommand, such as one
    ''' created from a connection returned by GetConnection.
    ''' </summary>
    Public Function GetAdapter(command As IDbCommand) As IDbDataAdapter Implements IDatabaseInterface.GetAdapter
        Return New MySql.Data.MySqlClient.MySqlDataAdapter(DirectCast(command, MySql.Data.MySqlClient.MySqlCommand))
    End Function

    ''' <summary>
    ''' The open connection is handed to the Transaction, which disposes it along with the
    ''' transaction. The caller must dispose the Transaction or the connection stays open.
    ''' </summary>
    Public Function GetTransaction() As Transaction Implements IDatabaseInterface.GetTransaction
        Dim conn As IDbConnection = GetConnection()
        Return New Transaction With {
            .Connection = conn,
            .DbTransaction = conn.BeginTransaction()
        }
    End Function

    Public Function GetConnectionString() As String
        ' Config values are placed into the MySQL connector's key=value format exactly as stored.
        Return String.Format("server={0};uid={1};pwd={2};database={3}", m_Config.Server, m_Config.Username, m_Config.Password, m_Config.Database)
    End Function

    ''' <summary>
    ''' Returns a connection that is already open. Every caller here wraps it in Using, so each
    ''' operation gets a fresh connection.
    ''' </summary>
    Public Function GetConnection() As IDbConnection Implements IDatabaseInterface.GetConnection
        Dim cn As New MySql.Data.MySqlClient.MySqlConnection(GetConnectionString())
        cn.Open()
        Return cn
    End Function

    Public Sub Install() Implements IDatabaseInterface.Install
        ' Setting sql_notes to 0 stops MySQL from raising a note when IF NOT EXISTS finds the
        ' table already there, and the last line restores it. Rerunning Install leaves existing
        ' tables and rows untouched.
        Dim sql_ScriptTable As String = "
            SET sql_notes = 0;
            CREATE TABLE IF NOT EXISTS `tbl_firebridgeupdatelog` (
               `ID`            INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
               `ScriptName`    varchar(200) NULL,
               `ScriptHash`    varchar(200) NULL,
               `UpdatedAt`     datetime NULL
            );
            SET sql_notes = 1;
        "

        Dim sql_TableChangesTable As String = "
            SET sql_notes = 0;
            CREATE TABLE IF NOT EXISTS `tbl_firebridgelog` (
               `ID`            INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
               `TableName`     varchar(100) NULL,
               `RowID`         int,
               `Operation`     int,
               `CreatedAt`     datetime NULL
            );
            SET sql_notes = 1;
        "

        ' Each script runs on its own connection through ExecuteSql, and the whole multi-statement
        ' string is sent as one command.
        ExecuteSql(sql_ScriptTable)
        ExecuteSql(sql_TableChangesTable)
    End Sub

    Public Sub ExecuteSql(sql As String)
        Using cn = GetConnection()
            Using cmd As IDbCommand = cn.CreateCommand
                cmd.CommandText = sql
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Both sides are lowercased, so "Orders" and "orders" remove the same entries.
    ''' </summary>
    Public Sub DeleteTableChages(pTableName As String) Implements IDatabaseInterface.DeleteTableChages
        Using cn = GetConnection()
            cn.Execute("DELETE From tbl_firebridgelog WHERE LOWER(TableName) = LOWER(@TableName)", New With {.TableName = pTableName})
        End Using
    End Sub

    ''' <summary>
    ''' Uses the local clock. Called at 10:00 on some day, it removes every entry created before
    ''' 10:00 seven days earlier.
    ''' </summary>
    Public Sub DeleteTableChages() Implements IDatabaseInterface.DeleteTableChages
        Using cn = GetConnection()
            cn.Execute("DELETE From tbl_FireBridgeLog WHERE CreatedAt < @CreatedAt", New With {.CreatedAt = DateTime.Now.AddDays(-7)})
        End Using
    End Sub

    ''' <summary>
    ''' MAX(ID) yields NULL on an empty table, so the result is read as Integer? and
    ''' GetValueOrDefault turns it into 0.
    ''' </summary>
    Public Function GetTableChangesLastID() As Integer Implements IDatabaseInterface.GetTableChangesLastID
        Using cn = GetConnection()
            Return cn.QueryFirst(Of Integer?)("Select MAX(ID) From tbl_FireBridgeLog").GetValueOrDefault()
        End Using
    End Function

    ''' <summary>
    ''' Returns at most 50000 entries with an ID above the argument. Passing 0 covers the whole
    ''' table, because AUTO_INCREMENT IDs start at 1.
    ''' </summary>
    Public Function GetTableChangesByID(id As Long) As List(Of TableChange) Implements IDatabaseInterface.GetTableChangesByID
        Using cn = GetConnection()
            Return cn.Query(Of TableChange)("Select ID, TableName, RowID, Operation, CreatedAt From tbl_FireBridgeLog WHERE ID > @ID LIMIT 50000", New With {.ID = id}).ToList
        End Using
    End Function

    ''' <summary>
    ''' The comparison is &gt;=, so an entry created exactly at lastSyncDate is returned again when
    ''' that same date is passed.
    ''' </summary>
    Public Function GetTableChanges(lastSyncDate As DateTime) As List(Of TableChange) Implements IDatabaseInterface.GetTableChanges
        Using cn = GetConnection()
            Return cn.Query(Of TableChange)("Select ID, TableName, RowID, Operation, CreatedAt From tbl_FireBridgeLog WHERE CreatedAt >= @CreatedAt", New With {.CreatedAt = lastSyncDate}).ToList
        End Using
    End Function

    Public Function GetScriptUpdateLog() As List(Of ScriptUpdateLog) Implements IDatabaseInterface.GetScriptUpdateLog
        Using cn = GetConnection()
            Return cn.Query(Of ScriptUpdateLog)("Select ID, ScriptName, ScriptHash, UpdatedAt From tbl_firebridgeupdatelog").ToList
        End Using
    End Function

    ''' <summary>
    ''' UpdatedAt is stamped with local time, as it is in UpdateScriptHash.
    ''' </summary>
    Public Sub InsertUpdateLog(scriptName As String, hash As String) Implements IDatabaseInterface.InsertUpdateLog
        Using cn = GetConnection()
            cn.Execute("Insert Into tbl_firebridgeupdatelog(ScriptName, ScriptHash, UpdatedAt) Values (@ScriptName, @ScriptHash, @UpdatedAt)", New With {.ScriptName = scriptName, .ScriptHash = hash, .UpdatedAt = DateTime.Now})
        End Using
    End Sub

    ''' <summary>
    ''' The id is the ID column of a row returned by GetScriptUpdateLog. Only that row's hash and
    ''' timestamp change.
    ''' </summary>
    Public Sub UpdateScriptHash(id As Integer, hash As String) Implements IDatabaseInterface.UpdateScriptHash
        Using cn = GetConnection()
            cn.Execute("Update tbl_firebridgeupdatelog Set ScriptHash = @ScriptHash , UpdatedAt = @UpdatedAt Where ID = @ID", New With {.ID = id, .ScriptHash = hash, .UpdatedAt = DateTime.Now})
        End Using
    End Sub

End Class

''' <summary>
''' SQL Server back end with the same tables, queries and constructor-time Install as the MySQL
''' class. The T-SQL differs only where the dialects need it.
''' </summary>
Friend Class MicrosoftSqlServerDatabase
    Implements IDatabaseInterface

    Dim m_Config As DatabaseConfigInfo

    Sub New(config As DatabaseConfigInfo)
        m_Config = config
        Install()
    End Sub

    Public Function GetAdapter(command As IDbCommand) As IDbDataAdapter Implements IDatabaseInterface.GetAdapter
        Return New SqlClient.SqlDataAdapter(DirectCast(command, SqlClient.SqlCommand))
    End Function

    Public Function GetTransaction() As Transaction Implements IDatabaseInterface.GetTransaction
        Dim conn As IDbConnection = GetConnection()
        Return New Transaction With {
            .Connection = conn,
            .DbTransaction = conn.BeginTransaction()
        }
    End Function

    Public Function GetConnectionString() As String
        ' Builds a SQL login connection string; the database name goes into Initial Catalog.
        Return String.Format("Data Source={0};Initial Catalog={1};User Id={2};Password={3}", m_Config.Server, m_Config.Database, m_Config.Username, m_Config.Password)
    End Function

    Public Function GetConnection() As IDbConnection Implements IDatabaseInterface.GetConnection
        Dim cn As New SqlClient.SqlConnection(GetConnectionString())
        cn.Open()
        Return cn
    End Function

    Public Sub Install() Implements IDatabaseInterface.Install
        ' The sysobjects check, with xtype 'U' meaning a user table, makes each CREATE run only
        ' once. Install can therefore run on every construction.
        Dim sql_ScriptTable As String = "
            IF NOT EXISTS (SELECT * FROM sysobjects WHERE name='tbl_FireBridgeUpdateLog' AND xtype='U')
            BEGIN
	            CREATE TABLE [dbo].[tbl_FireBridgeUpdateLog] (
		            [ID]            [int] PRIMARY KEY IDENTITY(1,1) NOT NULL,
		            [ScriptName]    [nvarchar](200) NULL,
                    [ScriptHash]    [nvarchar](200) NULL,
		            [UpdatedAt]     [datetime] NULL
	            )
            END
        "

        Dim sql_TableChangesTable As String = "
            IF NOT EXISTS (SELECT * FROM sysobjects WHERE name='tbl_FireBridgeLog' AND xtype='U')
            BEGIN
	            CREATE TABLE [dbo].[tbl_FireBridgeLog] (
		            [ID]            [int] PRIMARY KEY IDENTITY(1,1) NOT NULL,
		            [TableName]     [nvarchar](100) NULL,
		            [RowID]         [int],
		            [Operation]     [int],
		            [CreatedAt]     [datetime] NULL
	            )
            END
        "

        ExecuteSql(sql_ScriptTable)
        ExecuteSql(sql_TableChangesTable)
    End Sub

    Public Sub ExecuteSql(sql As String)
        Using cn = GetConnection()
            Using cmd As IDbCommand = cn.CreateCommand
                cmd.CommandText = sql
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub DeleteTableChages(pTableName As String) Implements IDatabaseInterface.DeleteTableChages
        Using cn = GetConnection()
            ' Lowercasing both sides keeps the match case-insensitive even under a case-sensitive
            ' column collation.
            cn.Execute("DELETE From tbl_FireBridgeLog WHERE LOWER(TableName) = LOWER(@TableName)", New With {.TableName = pTableName})
        End Using
    End Sub

    Public Sub DeleteTableChages() Implements IDatabaseInterface.DeleteTableChages
        Using cn = GetConnection()
            cn.Execute("DELETE From tbl_FireBridgeLog WHERE CreatedAt < @CreatedAt", New With {.CreatedAt = DateTime.Now.AddDays(-7)})
        End Using
    End Sub

    Public Function GetTableChanges(lastSyncDate As DateTime) As List(Of TableChange) Implements IDatabaseInterface.GetTableChanges
        Using cn = GetConnection()
            Return cn.Query(Of TableChange)("Select ID, TableName, RowID, Operation, CreatedAt From tbl_FireBridgeLog WHERE CreatedAt >= @CreatedAt", New With {.CreatedAt = lastSyncDate}).ToList
        End Using
    End Function

    Public Function GetScriptUpdateLog() As List(Of ScriptUpdateLog) Implements IDatabaseInterface.GetScriptUpdateLog
        Using cn = GetConnection()
            Return cn.Query(Of ScriptUpdateLog)("Select ID, ScriptName, ScriptHash, UpdatedAt From tbl_FireBridgeUpdateLog").ToList
        End Using
    End Function

    Public Sub InsertUpdateLog(scriptName As String, hash As String) Implements IDatabaseInterface.InsertUpdateLog
        Using cn = GetConnection()
            cn.Execute("Insert Into tbl_FireBridgeUpdateLog(ScriptName, ScriptHash, UpdatedAt) Values (@ScriptName, @ScriptHash, @UpdatedAt)", New With {.ScriptName = scriptName, .ScriptHash = hash, .UpdatedAt = DateTime.Now})
        End Using
    End Sub

    Public Sub UpdateScriptHash(id As Integer, hash As String) Implements IDatabaseInterface.UpdateScriptHash
        Using cn = GetConnection()
            cn.Execute("Update tbl_FireBridgeUpdateLog Set ScriptHash = @ScriptHash , UpdatedAt = @UpdatedAt Where ID = @ID", New With {.ID = id, .ScriptHash = hash, .UpdatedAt = DateTime.Now})
        End Using
    End Sub

    Public Function GetTableChangesLastID() As Integer Implements IDatabaseInterface.GetTableChangesLastID
        Using cn = GetConnection()
            ' An empty log gives NULL from MAX, which becomes 0 here.
            Return cn.QueryFirst(Of Integer?)("Select MAX(ID) From tbl_FireBridgeLog").GetValueOrDefault()
        End Using
    End Function

    Public Function GetTableChangesByID(id As Long) As List(Of TableChange) Implements IDatabaseInterface.GetTableChangesByID
        Using cn = GetConnection()
            ' TOP with ORDER BY returns the lowest 50000 IDs above the argument. With IDs 1 to
            ' 120000 present, passing 0, then 50000, then 100000 yields the three successive
            ' blocks.
            Return cn.Query(Of TableChange)("Select TOP 50000 ID, TableName, RowID, Operation, CreatedAt From tbl_FireBridgeLog WHERE ID > @ID ORDER BY ID", New With {.ID = id}).ToList
        End Using
    End Function

End Class

''' <summary>
''' Row of the change log, filled by Dapper by matching column names to property names. The meaning
''' of the Operation codes is not defined here.
''' </summary>
Public Class TableChange
    Property ID As Long
    Property TableName As String
    Property RowID As Integer
    Property Operation As Integer
    Property CreatedAt As DateTime

    ''' <summary>
    ''' Case-insensitive match. If either name is Nothing it returns False, including when both are
    ''' Nothing.
    ''' </summary>
    Public Function MatchesTable(name As String) As Boolean
        If Me.TableName IsNot Nothing AndAlso name IsNot Nothing Then
            Return Me.TableName.ToLower = name.ToLower
        End If
        Return False
    End Function

End Class

''' <summary>
''' Owns both the transaction and its connection. Work done through CreateCommand inside a Using
''' block is committed when the block exits, unless Rollback ran first.
''' </summary>
Friend NotInheritable Class Transaction
    Implements IDisposable

    Property DbTransaction As IDbTransaction
    Property Connection As IDbConnection

    ''' <summary>
    ''' Rollback sets IsRollbacked to stop Dispose from committing. IsDisposed makes repeated
    ''' Dispose calls do nothing.
    ''' </summary>
    Dim IsRollbacked As Boolean = False
    Dim IsDisposed As Boolean = False

    Sub Rollback()
        ' The flag is set before the call, so even if DbTransaction.Rollback throws, Dispose will
        ' not try to commit.
        IsRollbacked = True
        DbTransaction.Rollback()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        If Not IsDisposed Then
            Try
                ' An exception from Commit reaches the caller. The transaction and connection are
                ' disposed either way, and repeat calls do nothing.
                If Not IsRollbacked Then DbTransaction.Commit()
            Finally
                If DbTransaction IsNot Nothing Then DbTransaction.Dispose()
                If Connection IsNot Nothing Then Connection.Dispose()
                IsDisposed = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each command is enlisted in the transaction, so its work commits or rolls back with the
    ''' rest. Each command also gets a 120-second timeout.
    ''' </summary>
    Function CreateCommand() As IDbCommand
        Dim cmd As IDbCommand = Connection.CreateCommand
        cmd.CommandTimeout = 120
        cmd.Transaction = DbTransaction
        Return cmd
    End Function


End Class

#End Region

#Region "Value Convertor"

''' <summary>
''' Turns incoming values, usually strings, into the CLR type matching a DbType.
''' </summary>
Public Class ValueConvertor

    ''' <summary>
    ''' DBNull is returned unchanged. Nothing becomes "", which fails every TryParse, so the typed
    ''' cases give Nothing for it. A value that cannot be parsed also comes back as Nothing. DbTypes
    ''' not listed below return the original object as it came in.
    ''' </summary>
    Public Shared Function Convert(pValue As Object, pType As DbType) As Object
        Dim num_int As Integer
        Dim num_double As Double
        Dim num_decimal As Decimal
        Dim dt As Date
        Dim bl As Boolean

        ' A new NumberFormatInfo uses "." as its decimal point whatever the machine culture.
        ' NumberStyles.Float allows a sign, an exponent and surrounding whitespace but no group
        ' separators. So "-12.5" gives -12.5, while "1,234.5" fails and returns Nothing.
        Dim numFormat As New System.Globalization.NumberFormatInfo
        numFormat.NegativeSign = "-"
        numFormat.CurrencyDecimalSeparator = "."
        numFormat.CurrencyGroupSeparator = ","
        numFormat.CurrencySymbol = ""

        If IsDBNull(pValue) Then Return pValue

        Dim s_value As String = ""
        ' ToString is guarded so an exception from it leaves s_value empty instead of escaping.
        Try
            If pValue IsNot Nothing Then
                s_value = pValue.ToString
            End If
        Catch
        End Try

        Select Case pType
            Case DbType.Int32
                ' Parses with the current culture and integer style only, so "12.0" or "1e3"
                ' returns Nothing.
                If Integer.TryParse(s_value, num_int) Then
                    Return num_int
                Else
                    Return Nothing
                End If
            Case DbType.Double
                If Double.TryParse(s_value, System.Globalization.NumberStyles.Float, numFormat, num_double) Then
                    Return num_double
                Else
                    Return Nothing
                End If
            Case DbType.Currency
                If Decimal.TryParse(s_value, System.Globalization.NumberStyles.Float, numFormat, num_decimal) Then
                    Return num_decimal
                Else
                    Return Nothing
                End If
            Case DbType.Date
                ' Date.TryParse follows the current culture, so whether an ambiguous numeric date
                ' is read day-first or month-first depends on the machine. The DateTime case below
                ' behaves the same way.
                If Date.TryParse(s_value, dt) Then
                    Return dt
                Else
                    Return Nothing
                End If
            Case DbType.DateTime
                If Date.TryParse(s_value, dt) Then
                    Return dt
                Else
                    Return Nothing
                End If
            Case DbType.Boolean
                ' Boolean.TryParse accepts "true" and "false" in any letter case, with surrounding
                ' whitespace. "1" or "yes" returns Nothing.
                If Boolean.TryParse(s_value, bl) Then
                    Return bl
                Else
                    Return Nothing
                End If
            Case Else
                Return pValue
        End Select

    End Function

End Class

#End Region

#Region "XmlConverter"

''' <summary>
''' Converts an XML result into a Json.NET object in which lists of row elements become properties
''' keyed by each row's id or by position.
''' </summary>
Public Class XmlConverter

    Private Const JsonNS As String = "http://james.newtonking.com/projects/json"

    ''' <summary>
    ''' Steps run in this order: load the XML, mark every row element as a JSON array, serialize
    ''' with Json.NET, parse the text back into a JObject, then flatten the row arrays with
    ''' TransformJson. LoadXml throws XmlException on malformed input.
    ''' </summary>
    Public Shared Function ConvertToJson(xml As String) As Object

        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.LoadXml(xml)
        ' Declares the json prefix on the root so the Array attributes added below are in the
        ' namespace Json.NET looks for.
        xmlDoc.DocumentElement.SetAttribute("xmlns:json", JsonNS)

        Dim rowNodes As XmlNodeList = xmlDoc.GetElementsByTagName("row")
        For i As Integer = 0 To (rowNodes.Count - 1)
            ' json:Array="true" makes Json.NET emit an array even when only one row element
            ' exists. Later code can then test for JArray without a single-row special case.
            Dim att As XmlAttribute = xmlDoc.CreateAttribute("json", "Array", JsonNS)
            att.Value = "true"
            rowNodes(i).Attributes.Append(att)
        Next

        Dim str As String = Newtonsoft.Json.JsonConvert.SerializeXmlNode(xmlDoc, Newtonsoft.Json.Formatting.Indented)
        Dim jsonObj As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(str)

        TransformJson(jsonObj)

        Return jsonObj
    End Function

    ''' <summary>
    ''' Acts only when the first item is a JObject, and only that first item decides whether keys
    ''' come from "id". The array was already removed by the caller, so an empty or primitive array
    ''' is simply dropped.
    ''' </summary>
    Private Shared Sub TransformArray(json As Newtonsoft.Json.Linq.JObject, list As Newtonsoft.Json.Linq.JArray)

        If list.Count > 0 AndAlso TypeOf (list(0)) Is Newtonsoft.Json.Linq.JObject Then

            Dim arr As List(Of Newtonsoft.Json.Linq.JObject) = list.Cast(Of Newtonsoft.Json.Linq.JObject)().ToList()
            Dim hasID As Boolean = arr(0).ContainsKey("id")
            'Transform all row items
            For Each v In arr
                ' Nested rows inside each item are flattened before the item is attached to the
                ' parent.
                TransformJson(v)
            Next

            If hasID Then
                ' Rows [{id:"7"},{id:"9"}] become properties "7" and "9". A row without id is
                ' skipped. A repeated id makes JObject.Add throw, the empty Catch swallows it, and
                ' the first row with that id is kept.
                For Each v In arr
                    Try
                        If v.ContainsKey("id") Then
                            Dim id As String = v("id").ToString
                            json.Add(id, v)
                        End If
                    Catch
                    End Try
                Next
            Else
                ' Without ids, the keys are the positions "0", "1", "2" and so on, in array order.
                Dim i As Integer = 0
                For Each v In arr
                    json.Add(i.ToString, v)
                    i = i + 1
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only JObjects are walked, so a row array sitting inside a plain JSON array is never visited.
    ''' The property list is copied with ToList because the loop removes and adds properties on
    ''' data.
    ''' </summary>
    Private Shared Sub TransformJson(map As Object)

        If TypeOf (map) Is Newtonsoft.Json.Linq.JObject Then

            Dim data As Newtonsoft.Json.Linq.JObject = CType(map, Newtonsoft.Json.Linq.JObject)

            For Each i In data.Properties.ToList
                ' {rows:{row:[a,b]}} becomes a and b attached directly to the parent, and "rows"
                ' is removed along with any other children it had. A "rows" value that is not an
                ' object holding a row array is left as it is and not recursed into.
                If i.Name = "rows" Then
                    Dim obj As JObject = TryCast(data(i.Name), Newtonsoft.Json.Linq.JObject)
                    If obj IsNot Nothing AndAlso obj.ContainsKey("row") Then
                        If TypeOf (obj("row")) Is Newtonsoft.Json.Linq.JArray Then
                            Dim list As Newtonsoft.Json.Linq.JArray = CType(obj("row"), Newtonsoft.Json.Linq.JArray)
                            data.Remove(i.Name) 'Remove "rows" Parameter
                            TransformArray(data, list)
                        End If
                    End If
                ElseIf i.Name = "row" Then
                    Dim col As Newtonsoft.Json.Linq.JToken = data(i.Name)
                    If TypeOf (col) Is Newtonsoft.Json.Linq.JArray Then
                        data.Remove(i.Name) 'Remove "row" Parameter
                        TransformArray(data, CType(col, Newtonsoft.Json.Linq.JArray))
                    End If
                Else
                    ' Every other property is recursed into, so row lists at any depth under
                    ' objects are flattened.
                    TransformJson(data(i.Name))
                End If
            Next

        End If

    End Sub

End Class

#End Region
