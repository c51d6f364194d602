' Runs versioned SQL scripts through a database-specific driver and reshapes the results into
' nested dictionaries that are ready for JSON. Query and GetResults choose the script variant for
' the cached database version, bind parameters in SetCommandParams inside a driver transaction,
' and fill a DataSet. DataTableToMap and ConvertToJson then key the rows, name the tables and
' parse string values that look like JSON. The database version comes from the client's getVersion
' script, which itself runs through GetResults, and it is refreshed after five minutes. Parameter
' turns type strings into a DbType, size and optional flag, and InstallScript reruns a schema
' script only when its MD5 differs from the logged one.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public Class Database

	''' <summary>
	''' Time of the last version read; together with m_DbVersion it forms the five-minute cache
	''' behind DatabaseVersion.
	''' </summary>
	Private m_DbVersionTime As Date
	Private m_DbVersion As ScriptVersion

	''' <summary>
	''' Used only to look up the "getVersion" script definition.
	''' </summary>
	Private ReadOnly m_Client As FireClient

	Private ReadOnly m_Config As DatabaseConfigInfo
    ''' <summary>
    ''' Every query, transaction, adapter and update-log operation goes through this driver.
    ''' </summary>
    Private ReadOnly m_Driver As IDatabaseInterface

    Public Sub New(pClient As FireClient, pConfig As DatabaseConfigInfo)
        m_Client = pClient
        m_Config = pConfig
        ' The connection comes first, since GetVersion queries through it.
        m_Driver = DatabaseFactory.GetDatabase(m_Config)
        ' This is set before GetVersion so that DatabaseVersion, reached through GetResults and
        ' FindScriptOrFail, sees a fresh timestamp and returns the still-unset field instead of
        ' calling GetVersion again without end.
        m_DbVersionTime = Date.Now
        m_DbVersion = GetVersion()
    End Sub

    ''' <summary>
    ''' Any driver failure becomes Nothing, so callers see no last ID rather than an exception.
    ''' </summary>
    Public Function GetTableChangesLastID() As Integer?
        Try
            Return m_Driver.GetTableChangesLastID()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A driver failure returns an empty list, which looks the same as having no changes.
    ''' </summary>
    Public Function GetTableChangesByID(id As Long) As List(Of TableChange)
        Try
            Return m_Driver.GetTableChangesByID(id)
        Catch ex As Exception
            Return New List(Of TableChange)
        End Try
    End Function

    ''' <summary>
    ''' Like GetTableChangesByID, this returns an empty list on any driver error.
    ''' </summary>
    Public Function GetTableChanges(pLastSyncDate As Date) As List(Of TableChange)
        Try
            Return m_Driver.GetTableChanges(pLastSyncDate)
        Catch ex As Exception
            Return New List(Of TableChange)
        End Try
    End Function

    Public ReadOnly Property DatabaseVersion As ScriptVersion
        Get
            ' Example: if the version was read at minute 0, a read at minute 4 returns the cached
            ' value and a read at minute 6 queries the database again and resets the timer.
            If (Date.Now - m_DbVersionTime).TotalMinutes > 5 Then
                m_DbVersionTime = Date.Now
                m_DbVersion = GetVersion()
            End If

            Return m_DbVersion
        End Get
    End Property

    ''' <summary>
    ''' Driver errors are swallowed, so a failed delete is silent.
    ''' </summary>
    Public Sub DeleteTableChages(pTableName As String)
        Try
            m_Driver.DeleteTableChages(pTableName)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DeleteTableChages()
        Try
            m_Driver.DeleteTableChages()
        Catch ex As Exception

        End Try
    End Sub

	''' <summary>
	''' Builds the typed parameter list from the definition and picks the script variant for the
	''' current database version, throwing when no variant applies.
	''' </summary>
	Private Function FindScriptOrFail(pScriptDef As ScriptPlatformDefinition) As ScriptWithParams

		' This changes the caller's definition: a missing Params becomes an empty dictionary, so
		' Select gives zero parameters instead of failing.
		If pScriptDef.Params Is Nothing Then pScriptDef.Params = New Dictionary(Of String, ParamInfo)
		Dim scriptWithParams As ScriptWithParams = New ScriptWithParams() With {
			.Params = pScriptDef.Params.Select(Function(e) New Parameter(e.Key, e.Value.Type)).ToList(),
			.Script = pScriptDef.FindVersionOrDefault(DatabaseVersion)
		}

		If scriptWithParams.Script Is Nothing Then
			Throw New Exception("Can't find matching script definition.")
		End If

		Return scriptWithParams
	End Function

	''' <summary>
	''' Loads the script's full SQL and a fresh set of typed parameters onto a command, which lets
	''' one command be reused across several statements.
	''' </summary>
	Public Sub SetCommandParams(pCommand As IDbCommand, pCommandParams As CommandParameters)

		Dim script As Script = pCommandParams.Script.Script
		Dim parameters As Dictionary(Of String, Parameter).ValueCollection = pCommandParams.Parameters.Values

        Dim sql As String = script.Sql

		' Clearing first stops parameters from piling up when Query reuses one command for several
		' statements.
		pCommand.Parameters.Clear()

		pCommand.CommandText = sql
		pCommand.CommandType = CommandType.Text

		For Each parameter In parameters
			Dim dbParameter As IDbDataParameter = pCommand.CreateParameter()

			dbParameter.ParameterName = parameter.Name
			dbParameter.DbType = parameter.SqlType

			' A size of 0, from a type string with no ":size", leaves the provider's default size
			' in place.
			If parameter.Size > 0 Then
				dbParameter.Size = parameter.Size
			End If

			' ADO.NET providers need DBNull.Value to send SQL NULL, so Nothing is mapped to it.
			If parameter.Value Is Nothing Then
				dbParameter.Value = DBNull.Value
			Else
				dbParameter.Value = parameter.Value
			End If

			pCommand.Parameters.Add(dbParameter)
        Next
    End Sub

    ''' <summary>
    ''' Returns the rows of the first result table only, each as a column-to-value map. Unlike
    ''' Query, it does not validate parameters, and it applies no ResultOptions, so JSON-looking
    ''' strings are parsed but XML is never converted.
    ''' </summary>
    Public Function GetResults(pScriptDef As ScriptPlatformDefinition, pQueryParams As Dictionary(Of String, Object)) As List(Of Dictionary(Of String, Object))
		Dim dataSet As New DataSet()
		Dim results As New List(Of Dictionary(Of String, Object))
		Dim scriptWithParams As ScriptWithParams = FindScriptOrFail(pScriptDef)
		Dim cp As New CommandParameters(scriptWithParams, pQueryParams)
		Using transaction As Transaction = m_Driver.GetTransaction()

			Using command As IDbCommand = transaction.CreateCommand()

				Try
					SetCommandParams(command, cp)

					Dim adapter As IDbDataAdapter = m_Driver.GetAdapter(command)

					adapter.Fill(dataSet)
					' If the script returns no table, this throws; the Catch rolls back and
					' rethrows.
					Dim table As DataTable = dataSet.Tables(0)
                    For Each row As DataRow In table.Rows
                        ' DBNull column values are kept as DBNull in the map.
                        Dim result = row.Table.Columns.Cast(Of DataColumn)().ToDictionary(Function(c) c.ColumnName, Function(c) row(c))
                        results.Add(result)
                    Next

                Catch
					transaction.Rollback()
					Throw
				End Try

			End Using

		End Using

        ConvertToJson(results, Nothing)

        Return results
    End Function

    ''' <summary>
    ''' Copies the collection into a list so both kinds of caller share one mapping routine.
    ''' </summary>
    Private Function DataTableToMap(dataCollection As DataTableCollection, scriptDef As ScriptPlatformDefinition) As Dictionary(Of String, Object)

        Dim result As Dictionary(Of String, Object)

        Dim col As New List(Of DataTable)

        For Each dataTab As DataTable In dataCollection
            col.Add(dataTab)
        Next

        result = DataTableToMap(col, scriptDef)

        Return result

    End Function

    ''' <summary>
    ''' Only strings that start with "&lt;" after leading whitespace are sent to XmlConverter;
    ''' anything else, or a failed conversion, comes back unchanged.
    ''' </summary>
    Private Function TryConvertXmlToJson(pValue As Object) As Object
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return pValue

        ' Допускаем только string
        If Not TypeOf pValue Is String Then Return pValue

        Dim sValue As String = CType(pValue, String)

        If String.IsNullOrWhiteSpace(sValue) Then Return sValue

        Try
            ' Пробуем XML
            If sValue.TrimStart().StartsWith("<") Then
                Return XmlConverter.ConvertToJson(sValue)
            End If

        Catch

        End Try

        ' Если не XML или что-то пошло не так — возвращаем как есть
        Return sValue
    End Function

    ''' <summary>
    ''' Each table becomes a map of rows keyed by the string value of its "id" column, or by a
    ''' running index when there is no such column. Script Result entries or a JsonFields options
    ''' table then decide how the tables are named in the result.
    ''' </summary>
    Private Function DataTableToMap(dataCollection As List(Of DataTable), scriptDef As ScriptPlatformDefinition) As Dictionary(Of String, Object)
		Dim jsonArray As New List(Of Dictionary(Of String, Object))

		Dim jsonMap As Dictionary(Of String, Object)
		Dim resultOptions As ResultOptions
        Dim jsonFields As List(Of String)

        For Each dataTable As DataTable In dataCollection

            jsonMap = New Dictionary(Of String, Object)

            ' The column set is the same for every row of a table, so a table is keyed either
            ' entirely by id or entirely by index.
            Dim index As Integer = 0

            For Each dataRow As DataRow In dataTable.Rows

                Dim map = dataRow.Table.Columns.Cast(Of DataColumn)().ToDictionary(Function(c) c.ColumnName, Function(c) dataRow(c))

                ' Rows with an empty or DBNull id are dropped, and for a repeated id the first row
                ' wins: ids 5, 5, 7 give keys "5" and "7".
                If (map.ContainsKey("id")) Then
                    Dim id = Convert.ToString(map("id"))
                    If Not String.IsNullOrEmpty(id) Then

                        If Not jsonMap.ContainsKey(id) Then jsonMap.Add(id, map)

                    End If
                Else
                    jsonMap.Add(index.ToString(), map)

                    index += 1
                End If
            Next

            jsonArray.Add(jsonMap)
        Next

        ' Result entries map table positions to output names: {"i0" -> orders, "i1" -> lines}
        ' gives {"orders": table 0, "lines": table 1}. Keys that do not parse, positions past the
        ' last table, and repeated names are skipped. ConvertToJson is not applied on this path.
        If scriptDef.Result IsNot Nothing AndAlso scriptDef.Result.Count > 0 Then

            Dim resMap As New Dictionary(Of String, Object)

            For Each item In scriptDef.Result
                Dim sId As String = item.Key.Replace("i", "").Replace("I", "")
                Dim id As Integer
                If Integer.TryParse(sId, id) Then
                    If id < jsonArray.Count AndAlso Not resMap.ContainsKey(item.Value.Name) Then
                        Dim jMap As Dictionary(Of String, Object) = jsonArray(id)
                        resMap.Add(item.Value.Name, jMap)
                    End If
                End If
            Next

            DataTableToMap = resMap
            Exit Function
        Else
            jsonMap = jsonArray(0)

            ' This can remove an options table from jsonArray, so the indexes used below count
            ' only data tables.
            resultOptions = GetResultOptions(jsonArray)
            ' Once the options table is removed, the data is the first table that remains.
            If jsonArray.Count > 0 Then jsonMap = jsonArray(0)

            jsonFields = resultOptions.JsonFields

            If jsonFields IsNot Nothing Then
                ' Names are given by position. Fields "a,b" with three data tables give {"a":
                ' table 0, "b": table 1}, and the third table is dropped. Extra names past the
                ' last table are ignored.
                Dim minLength As Integer = Math.Min(jsonFields.Count, jsonArray.Count)

                Dim resMap As New Dictionary(Of String, Object)

                For i = 0 To minLength - 1
                    resMap.Add(jsonFields(i), jsonArray(i))
                Next
                jsonMap = resMap
            End If

            ' This recurses into nested row maps, and the options decide which fields also go
            ' through XML conversion.
            ConvertToJson(jsonMap, resultOptions)

            DataTableToMap = jsonMap
        End If


    End Function

    ''' <summary>
    ''' Returns True if any option name is a key; matching is case-sensitive.
    ''' </summary>
    Private Function ContainKeys(keys As List(Of String), keyOptions() As String) As Boolean
        For Each key In keyOptions
            If keys.Contains(key) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Finds the first single-row table whose row has a JsonFields or JsonConvert column. It splits
    ''' each value on commas, trims the parts and removes duplicates, then removes that table from
    ''' the caller's list. With no such table, empty options are returned.
    ''' </summary>
    Private Function GetResultOptions(results As List(Of Dictionary(Of String, Object))) As ResultOptions

        Dim resultOptions As New ResultOptions
        Dim fieldKeys As String() = {"JsonFields", "JsonConvert"}

        For Each dictionary In results
            ' Если в словаре только одно значение и оно тоже Dictionary(Of String, Object) - то проверяем на options
            If dictionary.Count <> 1 Then Continue For
            ' The only entry is that row's map of column values.
            Dim optionsMap As Dictionary(Of String, Object) = TryCast(dictionary(dictionary.First().Key), Dictionary(Of String, Object))
            If optionsMap Is Nothing Then Continue For
            Dim keys As List(Of String) = optionsMap.Keys.ToList()
            ' Если словарь не содержит опции - пропускаем его
            If Not ContainKeys(keys, fieldKeys) Then Continue For
            ' Заполняем опции согласно ключам
            For Each opMap In optionsMap
                Select Case opMap.Key
                    Case "JsonFields"
                        resultOptions.JsonFields = opMap.Value.ToString.Split(","c).Select(Function(f) f.Trim()).Distinct().ToList()
                    Case "JsonConvert"
                        resultOptions.JsonConvert = opMap.Value.ToString.Split(","c).Select(Function(f) f.Trim()).Distinct().ToList()
                End Select
            Next

            ' Опции найдены - удаляем этот словарь из результата тк он служебный
            results.Remove(dictionary)
            ' Leaving the loop at once is required, because removing from the list being
            ' enumerated would make the next step of For Each throw.
            Exit For
        Next

        Return resultOptions
    End Function

    Public Sub ConvertToJson(list As List(Of Dictionary(Of String, Object)), resultOptions As ResultOptions)

        For Each map In list
            ConvertToJson(map, resultOptions)
        Next
    End Sub

    ''' <summary>
    ''' Walks a map recursively and replaces each string that starts with { or [ by its parsed
    ''' Json.NET object. Malformed JSON leaves the string as it was.
    ''' </summary>
    Public Sub ConvertToJson(map As Dictionary(Of String, Object), resultOptions As ResultOptions)

        ' The keys are copied first, because assigning map(k) while enumerating Keys would throw.
        Dim keys As List(Of String) = map.Keys().ToList()

        For Each k In keys

            Dim value As Object = map(k)

            Dim valueMap As Dictionary(Of String, Object) = TryCast(value, Dictionary(Of String, Object))

            If valueMap IsNot Nothing Then
                ConvertToJson(valueMap, resultOptions)
            End If

            If TypeOf value Is String Then

                ' The XML result is stored only if it then starts with { or [ and parses;
                ' otherwise the map keeps the original string.
                If resultOptions IsNot Nothing AndAlso resultOptions.ShouldConvertField(k) Then
                    value = TryConvertXmlToJson(value)
                End If

                Try
                    ' Try convert JSON
                    Dim str As String = value.ToString()
                    If IsJsonStart(str) Then
                        Dim jValue As Object = JsonConvert.DeserializeObject(Of Object)(str)
                        map(k) = jValue
                    End If
                Catch ex As Exception
                End Try

            End If

        Next

    End Sub

    ''' <summary>
    ''' Checks only the first non-whitespace character: "  [1,2]" gives True and "x{" gives False.
    ''' </summary>
    Private Function IsJsonStart(str As String) As Boolean
        If String.IsNullOrWhiteSpace(str) Then Return False

        For i As Integer = 0 To str.Length - 1
            Dim c As Char = str(i)

            ' Пропускаем пробельные символы в начале
            If Char.IsWhiteSpace(c) Then
                Continue For
            End If

            ' Первый непробельный символ определяет начало JSON
            Return c = "{" OrElse c = "["
        Next

        ' Строка состоит только из пробельных символов
        Return False
    End Function


    ''' <summary>
    ''' Validates required parameters, then runs the script either as one command or, when SplitSQL
    ''' yields several statements, one statement at a time on the same command and transaction with
    ''' the full parameter set.
    ''' </summary>
    Public Function Query(pScriptDef As ScriptPlatformDefinition, pQueryParams As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

		Dim scriptWithParams As ScriptWithParams = FindScriptOrFail(pScriptDef)

		Dim cp As New CommandParameters(scriptWithParams, pQueryParams)
		Dim vRes As ParameterValidationResult = ParameterValidation.Validate(cp)

		If vRes.HasErrors Then
			Throw New Exception(vRes.GetErrorMessage())
		End If

		Dim sSQL As String = scriptWithParams.Script.Sql

		Dim dsResults As New DataSet()

		Using trans As Transaction = m_Driver.GetTransaction()

			Using command As IDbCommand = trans.CreateCommand()

				Try
                    Dim sqlItems As List(Of String) = Utils.SplitSQL(sSQL)

                    ' With a single statement, every table the batch returns goes to the mapper.
                    If sqlItems.Count = 1 Then
                        SetCommandParams(command, cp)

                        Dim adapt As IDbDataAdapter = m_Driver.GetAdapter(command)

                        adapt.Fill(dsResults)

                        If dsResults.Tables.Count > 0 Then

                            Query = DataTableToMap(dsResults.Tables, pScriptDef)

                        Else

                            Query = New Dictionary(Of String, Object)

                        End If
                    Else

                        Dim dtabList As New List(Of DataTable)

                        ' Only the first table of each statement is kept, and statements that
                        ' return no table add nothing, so Result positions count only the
                        ' statements that produced a table.
                        For Each sSQL In sqlItems

                            Dim tDS As New DataSet()

                            SetCommandParams(command, cp)
                            ' This must come after SetCommandParams, which resets CommandText to
                            ' the whole script.
                            command.CommandText = sSQL

                            Dim adapt As IDbDataAdapter = m_Driver.GetAdapter(command)

                            adapt.Fill(tDS)

                            If tDS.Tables.Count > 0 Then
                                dtabList.Add(tDS.Tables(0))
                            End If

                        Next

                        If dtabList.Count > 0 Then

                            Query = DataTableToMap(dtabList, pScriptDef)

                        Else

                            Query = New Dictionary(Of String, Object)

                        End If
                    End If

                Catch ex As Exception
                    ' Any failure in either path rolls back the transaction and rethrows the
                    ' original exception.
                    trans.Rollback()
					Throw
				End Try

			End Using

		End Using

    End Function

    ''' <summary>
    ''' Binds pID under the key "id" and runs through GetResults, so only the first table comes back
    ''' and no validation is done.
    ''' </summary>
    Public Function GetRowByID(pScript As ScriptPlatformDefinition, pID As Integer) As List(Of Dictionary(Of String, Object))
		Return GetResults(pScript, New Dictionary(Of String, Object) From {
			{"id", pID}
		})
	End Function

    ''' <summary>
    ''' Reads db_version from the first row of the client's getVersion script. Any failure, such as
    ''' a missing script, no rows or a missing column, yields "0.0.0".
    ''' </summary>
    Public Function GetVersion() As ScriptVersion

        Try
            Dim pScript As ScriptPlatformDefinition = m_Client.FindScript("getVersion")
            Dim list As List(Of Dictionary(Of String, Object)) = GetResults(pScript, New Dictionary(Of String, Object))
            Dim v As String = list(0)("db_version").ToString()
            Return New ScriptVersion(v)
        Catch

        End Try

        Return New ScriptVersion("0.0.0")
    End Function

    ''' <summary>
    ''' The script is run when no log entry has this name (compared case-insensitively) or when the
    ''' logged hash differs from the MD5 of the chosen SQL. The log is written only after execution
    ''' succeeds, because an exception ends the method first.
    ''' </summary>
    Public Sub InstallScript(name As String, pScriptDef As ScriptPlatformDefinition)
		Dim script As Script = pScriptDef.FindVersionOrDefault(DatabaseVersion)

		If script IsNot Nothing Then
			Dim md5 As String = Utils.GetMD5(script.Sql)
			Dim scriptUpdateLog As List(Of ScriptUpdateLog) = m_Driver.GetScriptUpdateLog()
			Dim log As ScriptUpdateLog = scriptUpdateLog.Where(Function(s) String.Compare(s.ScriptName, name, True) = 0).FirstOrDefault()

			If log Is Nothing Then
				ExecuteSQL(script.Sql)
				m_Driver.InsertUpdateLog(name, md5)
			Else
				If log.ScriptHash <> md5 Then
					ExecuteSQL(script.Sql)
					m_Driver.UpdateScriptHash(log.ID, md5)
				End If

			End If
		End If
	End Sub

	''' <summary>
	''' Each non-blank statement runs on its own new connection with no transaction, so statements
	''' that ran before a failing one stay applied.
	''' </summary>
	Private Sub ExecuteSQL(pSQL As String)

        Dim sqlItems As List(Of String) = Utils.SplitSQL(pSQL)

        For Each itx As String In sqlItems
            If Not String.IsNullOrWhiteSpace(itx) Then
                Using conn As IDbConnection = m_Driver.GetConnection()
                    Using command As IDbCommand = conn.CreateCommand()
                        command.CommandText = itx

                        command.CommandType = CommandType.Text
                        command.ExecuteNonQuery()
                    End Using
                End Using
            End If
        Next
    End Sub


End Class

''' <summary>
''' One update-log row. ID is passed back to UpdateScriptHash, and ScriptHash holds the MD5 that
''' InstallScript compares.
''' </summary>
Class ScriptUpdateLog
    Public Property ID As Integer
    Public Property ScriptName As String
    Public Property ScriptHash As String
    Public Property UpdatedAt As Date

End Class

''' <summary>
''' Parses type strings of the form "type[?][:size]". For example, "String?:50" gives DbType.String,
''' size 50 and optional, while "guid" gives DbType.Object, size 0 and required.
''' </summary>
Public Class Parameter
	Private m_Size As Integer
	Private m_SqlType As DbType
	Private m_IsOptional As Boolean
	Private m_TypeName As String

	''' <summary>
	''' The keys are lower case because ExtractType lowercases the name before looking it up.
	''' </summary>
	Private Shared m_TypeMap As Dictionary(Of String, DbType) = New Dictionary(Of String, DbType) From {
		{"int", DbType.Int32},
		{"integer", DbType.Int32},
		{"string", DbType.String},
		{"real", DbType.Double},
		{"float", DbType.Double},
		{"decimal", DbType.Decimal},
		{"money", DbType.Currency},
		{"date", DbType.Date},
		{"datetime", DbType.DateTime},
		{"bit", DbType.Boolean}
	}

	Public Property Value As Object
	Public ReadOnly Property Name As String

	Public ReadOnly Property KeyName As String
		Get
			If Name.StartsWith("@") Then
				Return Name.Substring(1)
			Else
				Return Name
			End If
		End Get
	End Property

	Public ReadOnly Property Size As Integer
		Get
			Return m_Size
		End Get
	End Property

	Public ReadOnly Property SqlType As DbType
		Get
			Return m_SqlType
		End Get
	End Property

	Public ReadOnly Property IsOptional As Boolean
		Get
			Return m_IsOptional
		End Get
	End Property

	Private ReadOnly Property TypeName As String
		Get
			Return m_TypeName
		End Get
	End Property

	Public Sub New(pName As String, pType As String)
		Name = pName

		ExtractType(pType)
	End Sub

	Private Sub ExtractType(pType As String)
		Dim tParts As String() = pType.Split(":"c)
		m_TypeName = If(tParts.Length > 0, tParts(0), "").ToLower()

		Dim parts As String = If(tParts.Length > 1, tParts(1), "0")
		' A size that does not parse leaves 0. "string:50?" gives size 0 and is not optional,
		' because the "?" follows the size.
		Integer.TryParse(parts, m_Size)

		' This is checked before the "?" is removed below, which would otherwise hide the marker.
		m_IsOptional = TypeName.EndsWith("?")
		m_TypeName = m_TypeName.Replace("?", "")

        If m_TypeMap.ContainsKey(TypeName) Then
            m_SqlType = m_TypeMap(TypeName)
        Else
            ' По умолчанию Object
            m_SqlType = DbType.Object
        End If


    End Sub
End Class

''' <summary>
''' Adds a "Parameter is required" error for each non-optional parameter whose value is Nothing or
''' DBNull; optional ones may be empty.
''' </summary>
Public Class ParameterValidation
	Public Shared Function Validate(parameters As CommandParameters) As ParameterValidationResult
		Dim result As New ParameterValidationResult()

		For Each parameter In parameters.Parameters.Values
			If (IsDBNull(parameter.Value) OrElse parameter.Value Is Nothing) And Not parameter.IsOptional Then
				result.AddError(parameter.Name, "Parameter is required")
			End If
		Next

		Return result
	End Function

End Class
