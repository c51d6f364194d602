''' <summary>
''' Database on MariaDB, the script version choice and parameter parsing.
''' </summary>
Public Class DatabaseTests
    ''' <summary>
    ''' Built with Nothing as its first argument and only the database settings, so these tests
    ''' reach MariaDB without a Firebase client.
    ''' </summary>
    Private ReadOnly Db As Database

    Public Sub New()
        ' xUnit runs the constructor before every test, so each test starts with rows 1 and 2. Row
        ' 1 has JSON in meta; row 2 has XML in doc.
        Sql("CREATE TABLE IF NOT EXISTS q_items (id INT PRIMARY KEY, name VARCHAR(50), meta TEXT, doc TEXT)")
        Sql("DELETE FROM q_items")
        Sql("INSERT INTO q_items VALUES (1, 'one', '{""a"":1}', NULL), (2, 'two', NULL, '<rows><row><id>7</id><v>x</v></row></rows>')")
        Db = New Database(Nothing, DbConfig())
    End Sub

    <Fact>
    Public Sub QueryBindsConvertedParametersAndKeysRowsById()
        ' The parameter is declared as int, but its value arrives as the string "1" under the key
        ' "id" without "@". The value is converted before it is bound, and the result is keyed by
        ' each row's id.
        Dim result = Db.Query(Def("SELECT id, name, meta FROM q_items WHERE id = @id", "@id=int"), New Dictionary(Of String, Object) From {{"id", "1"}})

        Dim row = Assert.IsType(Of Dictionary(Of String, Object))(Assert.Single(result).Value)
        Assert.Equal("one", row("name"))
        ' Text in meta that holds JSON comes back parsed as a JObject, not as a string.
        Assert.Equal(1, CType(row("meta"), JObject).Value(Of Integer)("a"))
    End Sub

    <Fact>
    Public Sub QueryRefusesAMissingRequiredParameterButNotAnOptionalOne()
        ' Parameters are Nothing. The required @id makes the call throw, while @name, marked
        ' optional by its trailing "?", does not.
        Dim ex = Assert.Throws(Of Exception)(Function() Db.Query(Def("SELECT @id", "@id=int", "@name=string?"), Nothing))
        Assert.Equal("Parameter: @id Meessage: Parameter is required.", ex.Message)
    End Sub

    <Fact>
    Public Sub AMultiStatementScriptRunsEachPartAndTheResultMapNamesTheirTables()
        ' The markers split the script into three statements that run in order, so the SELECT sees
        ' the name written by the UPDATE.
        Dim script = Def("UPDATE q_items SET name = 'changed' WHERE id = @id" & vbLf & "/**[EXECUTE-THIS]*/" & vbLf &
                         "SELECT id, name FROM q_items WHERE id = @id" & vbLf & "/**[SQL-BLOCK]*/" & vbLf & "SELECT COUNT(*) AS n FROM q_items", "@id=int")
        ' "item" receives the rows of the SELECT by id and "count" the COUNT row, so the UPDATE
        ' takes no index. The key "I1" shows that case is ignored.
        script.Result = New Dictionary(Of String, ResultItem) From {{"i0", New ResultItem With {.Name = "item"}}, {"I1", New ResultItem With {.Name = "count"}}}

        Dim result = Db.Query(script, New Dictionary(Of String, Object) From {{"id", 2}})

        Assert.Equal("changed", CType(CType(result("item"), Dictionary(Of String, Object))("2"), Dictionary(Of String, Object))("name"))
        ' The COUNT row has no id column, so it is keyed "0". MariaDB returns COUNT as BIGINT,
        ' hence 2L.
        Assert.Equal(2L, CType(CType(result("count"), Dictionary(Of String, Object))("0"), Dictionary(Of String, Object))("n"))
    End Sub

    <Fact>
    Public Sub AnOptionsRowNamesTheTablesAndConvertsXmlColumns()
        ' The middle statement returns a row with JsonFields and JsonConvert columns. JsonFields
        ' names the other result sets in order; JsonConvert names the XML columns to turn into
        ' objects.
        Dim script = Def("SELECT id, name FROM q_items" & vbLf & "/**[EXECUTE-THIS]*/" & vbLf &
                         "SELECT 'head, lines' AS JsonFields, 'doc' AS JsonConvert" & vbLf & "/**[EXECUTE-THIS]*/" & vbLf &
                         "SELECT id, doc FROM q_items WHERE id = 2")

        Dim json = JObject.FromObject(Db.Query(script, Nothing))

        ' Only the two named result sets appear, so the options row itself adds nothing to the
        ' result.
        Assert.Equal({"head", "lines"}, json.Properties().Select(Function(p) p.Name).ToArray())
        Assert.Equal("one", json("head")("1")("name").ToString())
        ' The XML in doc becomes an object keyed by each XML row's id, 7 here.
        Assert.Equal("x", json("lines")("2")("doc")("7")("v").ToString())

        Dim convertOnly = JObject.FromObject(Db.Query(Def("SELECT 'doc' AS JsonConvert" & vbLf & "/**[EXECUTE-THIS]*/" & vbLf & "SELECT id, doc FROM q_items WHERE id = 2"), Nothing))
        ' With JsonConvert but no JsonFields, the single remaining result is returned without a
        ' wrapping name.
        Assert.Equal("x", convertOnly("2")("doc")("7")("v").ToString())
    End Sub

    <Fact>
    Public Sub InstallScriptLogsAStepAndRerunsItOnlyWhenItsSqlChanges()
        Sql("CREATE TABLE IF NOT EXISTS q_runs (n INT)")
        Sql("DELETE FROM q_runs")
        ' Removing the step's log row makes the first call below count as a new install.
        Sql("DELETE FROM tbl_firebridgeupdatelog WHERE ScriptName = 'q_step'")

        Db.InstallScript("q_step", Def("INSERT INTO q_runs VALUES (1)"))
        ' The upper-case name is treated as the same step, and its SQL has not changed, so it does
        ' not run again and the count stays at 1.
        Db.InstallScript("Q_STEP", Def("INSERT INTO q_runs VALUES (1)"))
        Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM q_runs")))
        Db.InstallScript("q_step", Def("INSERT INTO q_runs VALUES (2)"))

        ' The changed SQL runs, so the sum is 1 + 2 = 3, and the log now holds the MD5 of the new
        ' SQL.
        Assert.Equal(3L, Convert.ToInt64(Scalar("SELECT SUM(n) FROM q_runs")))
        Assert.Equal(Utils.GetMD5("INSERT INTO q_runs VALUES (2)"), Scalar("SELECT ScriptHash FROM tbl_firebridgeupdatelog WHERE ScriptName = 'q_step'"))
    End Sub

    <Fact>
    Public Sub FindVersionOrDefaultTakesTheLowestVersionAboveTheDatabasesOrTheDefault()
        Dim script = Def("default sql")
        script.Versions.Add("v3", New Script With {.Sql = "v3", .Version = "3.0"})
        script.Versions.Add("v10", New Script With {.Sql = "v10", .Version = "10.0.0"})
        script.Versions.Add("v2", New Script With {.Sql = "v2", .Version = "2.1"})

        ' Versions are compared as numbers, part by part. Above 2.0.9 lie 2.1, 3.0 and 10.0.0, and
        ' 2.1 is the lowest. For "3", 3.0 counts as equal and not above, so 10.0.0 is chosen;
        ' numeric order puts 10 after 3.
        Assert.Equal("v2", script.FindVersionOrDefault(New ScriptVersion("2.0.9")).Sql)
        Assert.Equal("v10", script.FindVersionOrDefault(New ScriptVersion("3")).Sql)
        ' No version lies above 10.0, so the "default" entry is returned.
        Assert.Equal("default sql", script.FindVersionOrDefault(New ScriptVersion("10.0")).Sql)
        script.Versions.Remove("default")
        ' With no version above and no default left, the result is Nothing.
        Assert.Null(script.FindVersionOrDefault(New ScriptVersion("10.0")))
    End Sub

    <Fact>
    Public Sub ParameterTypesAndValuesAreParsed()
        Dim p As New Parameter("@name", "String?:50")
        ' "@" is dropped from the key. In "String?:50", "?" marks the parameter optional and ":50"
        ' sets its size.
        Assert.Equal({"name", "String", "True", "50"}, {p.KeyName, p.SqlType.ToString(), p.IsOptional.ToString(), p.Size.ToString()})
        ' A type name that is not recognised, such as "blob", maps to DbType.Object.
        Assert.Equal(DbType.Object, New Parameter("x", "blob").SqlType)

        Assert.Equal(12, ValueConvertor.Convert("12", DbType.Int32))
        ' A value that is not a valid Int32 gives Nothing instead of being rounded or throwing.
        Assert.Null(ValueConvertor.Convert("12.5", DbType.Int32))
        Assert.Equal(1.5, ValueConvertor.Convert("1.5", DbType.Double))
        Assert.Equal(True, ValueConvertor.Convert("TRUE", DbType.Boolean))
        ' DBNull passes through unchanged.
        Assert.Equal(DBNull.Value, ValueConvertor.Convert(DBNull.Value, DbType.Int32))
    End Sub
End Class
