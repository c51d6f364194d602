''' <summary>
''' Turns rows returned by a database script into dictionaries keyed by each row's "id", converted
''' to a string. LoadPartialData keeps every row that has an id. Load keeps only the ids named in a
''' list of table changes, and maps each one either to its current row or to Nothing when the row
''' was deleted or the script no longer returns it. Both run the script with "id" bound to DBNull,
''' through the database client taken from the FireClient passed to the constructor.
''' </summary>
public class DataLoader

    Private ReadOnly Log As ILog
    Private ReadOnly DbClient As Database


    Sub New(client As FireClient)
        Log = Logger.GetLogger(Of DataLoader)

        DbClient = client.DbClient
    End Sub


    Public Function LoadPartialData(script As ScriptPlatformDefinition) As Dictionary(Of String, Dictionary(Of String, Object))
        Return LoadPartialData(script, New Dictionary(Of String, Object) From {{"id", DBNull.Value}})
    End Function

    Public Function LoadPartialData(script As ScriptPlatformDefinition, params As Dictionary(Of String, Object)) As Dictionary(Of String, Dictionary(Of String, Object))

        Dim Data = New Dictionary(Of String, Dictionary(Of String, Object))

        Dim results = DbClient.GetResults(script, params)

        ' Rows with no "id" column are skipped. When two rows share an id, the first one returned
        ' wins, so the numeric id 5 and the string "5" both land on key "5" and only the earlier
        ' row is kept.
        For Each row In results

            If row.ContainsKey("id") Then
                Dim key As String = Convert.ToString(row("id"))

                If Not Data.ContainsKey(key) Then
                    Data.Add(key, row)
                End If

            End If
        Next

        Return Data

    End Function

    ''' <summary>
    ''' Loads data gived from vChanges-List
    ''' </summary>
    ''' <param name="vChanges">List of occured changes</param>
    Public Function Load(script As ScriptPlatformDefinition, vChanges As List(Of TableChange)) As Dictionary(Of String, Dictionary(Of String, Object))

        Dim watch = New Stopwatch()
        watch.Start()

        Dim data = New Dictionary(Of String, Dictionary(Of String, Object))

        Dim TableName As String = script.Options.Table.ToLower

        ' Only changes for this script's table are kept, matched by its lowercased name. Their
        ' order is preserved and is used below to find each id's last operation.
        Dim changes = vChanges.Where(Function(e) e.MatchesTable(TableName)).ToList

        ' a) Create list of ids for deleted rows
        Dim deleted = changes.Where(Function(d) d.Operation = OperationType.Delete).Select(Function(d) d.RowID).Distinct.ToList

        ' b) Create list of ids for modified rows ( upserts or inserts )
        Dim modifiedAndInserted = changes.Where(Function(d) d.Operation = OperationType.Update Or d.Operation = OperationType.Insert).Select(Function(d) d.RowID).Distinct.ToList


        ''''''''''''' ADD DELETED ROWS '''''''''''''''''
        For Each id In deleted
            ' Each deleted id starts out mapped to Nothing, and the loop below may later replace
            ' it with a row.
            data.Add(Convert.ToString(id), Nothing)
        Next

        '''''''''''''''''''''''''''''''''''''''''''''''''

        Dim result = DbClient.GetResults(script, New Dictionary(Of String, Object) From {{"id", DBNull.Value}})

        ' Dictionary.Add throws if the script returns two rows with the same id, unlike the
        ' first-wins rule in LoadPartialData.
        Dim rowsData = New Dictionary(Of String, Dictionary(Of String, Object))

        For Each row In result

            If row.ContainsKey("id") Then
                Dim key As String = Convert.ToString(row("id"))

                rowsData.Add(key, row)
            End If
        Next

        '''''''''''' ADD modifiedAndInserted ROWS '''''''''''''''
        For Each id In modifiedAndInserted
            Dim idString = Convert.ToString(id)

            Dim row As Dictionary(Of String, Object) = Nothing

            ' An updated or inserted id whose row the script no longer returns goes to the Else
            ' branch and ends up as Nothing, the same as a delete.
            If rowsData.ContainsKey(idString) Then row = rowsData(idString)

            If row IsNot Nothing AndAlso row.ContainsKey("id") Then
                ' This key equals idString, because rowsData was keyed by the same conversion of
                ' row("id").
                Dim key As String = Convert.ToString(row("id"))


                ' Deletions were added first; an id whose last change in order is a delete keeps
                ' its Nothing, and one inserted again after its delete gets its row.
                If changes.Last(Function(c) c.RowID = id).Operation <> OperationType.Delete Then
                    ' For id 7 with changes Delete then Insert and a row in the result, data("7")
                    ' goes from Nothing to that row. With Insert then Delete it stays Nothing.
                    data(key) = row
                End If

            Else
                data(idString) = Nothing
            End If
        Next

        '''''''''''''''''''''''''''''''''''''''''''''''''''

        watch.Stop()

        ' The elapsed time covers the filtering, the full database read and the merge.
        Log.Trace($"Loading {script.ScriptName} in {watch.ElapsedMilliseconds} ms")

        Return data

    End Function


End Class
