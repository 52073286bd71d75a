Imports HelpersBrileVia.SQL2_unique_connection_at_application_level.MySQL.CheckDB

''' <summary>SQL2_unique_connection_at_application_level on MariaDB.</summary>
Public Class Sql2Tests

    ''' <summary>
    ''' Every table gets the same seven columns, with the extra fields appended at the end of the
    ''' list; where an extra column ends up in the table depends on its after-field argument.
    ''' </summary>
    Private Shared Function Fields(ParamArray extra() As TableField) As ArrayList
        Dim list As New ArrayList From {
            New TableField("GUID", FieldType.varchar_32, "", inIsPrimaryKey:=True),
            New TableField("name", FieldType.varchar_255, ""),
            New TableField("amount", FieldType.int_10_unsigned, ""),
            New TableField("price", FieldType.double, "", inAllowNull:=True),
            New TableField("createddate", FieldType.datetime, ""),
            New TableField("changeddate", FieldType.datetime, ""),
            New TableField("robotimestamp", FieldType.timestamp, "")}
        list.AddRange(extra)
        Return list
    End Function

    ''' <summary>
    ''' The connection string is set before anything else because every call below reads it from the
    ''' application state; dropping first means each test builds its table from scratch.
    ''' </summary>
    Private Shared Sub NewTable(name As String, tableFields As ArrayList)
        WebApp.Start()(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = WebApp.MySqlConnectionString()
        SQL2_unique_connection_at_application_level.ExecuteCommand("DROP TABLE IF EXISTS " & name)
        SQL2_unique_connection_at_application_level.CheckDBTable(name, tableFields)
    End Sub

    ''' <summary>
    ''' Pairs alternate name then value, so Values("name", "first", "amount", 5) yields two
    ''' FieldValue items.
    ''' </summary>
    Private Shared Function Values(ParamArray pairs() As Object) As ArrayList
        Return WebApp.FieldValues(Function(name, value) New SQL2_unique_connection_at_application_level.FieldValue(name, value), pairs)
    End Function

    <Fact>
    Public Sub ConnectionOpensOnceAndIsKeptInTheApplication()
        Dim app = WebApp.Start()
        app(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = WebApp.MySqlConnectionString()
        ' DbIsAccessible opens the connection from the stored connection string.
        Assert.True(SQL2_unique_connection_at_application_level.DbIsAccessible())
        Dim conn = SQL2_unique_connection_at_application_level.GetDbConnection()
        ' GetDbConnection keeps its connection under ApplicationVariables.DBConnection and returns
        ' that same object on later calls, so all requests share one connection.
        Assert.Same(conn, app(SQL2_unique_connection_at_application_level.ApplicationVariables.DBConnection))
        Assert.Same(conn, SQL2_unique_connection_at_application_level.GetDbConnection())
    End Sub

    <Fact>
    Public Sub NotAccessibleWithAWrongPasswordOrNoString()
        WebApp.Start()(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = WebApp.MySqlConnectionString("wrong-password")
        Assert.False(SQL2_unique_connection_at_application_level.DbIsAccessible())
        ' Start is called again without setting a connection string, and with no string the test
        ' expects False rather than an exception.
        WebApp.Start()
        Assert.False(SQL2_unique_connection_at_application_level.DbIsAccessible())
    End Sub

    <Fact>
    Public Sub RequestsAtOnceTakeTheConnectionInTurn()
        ThreeRows("d1_shared")
        ' Four requests share the one application-level connection at the same time; each must see
        ' all 3 rows and the sum 1 + 2 + 3 = 6.
        WebApp.AtOnce(4, Sub()
                             Assert.Equal(3, SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d1_shared", "", "").Rows.Count)
                             Assert.Equal(6L, SQL2_unique_connection_at_application_level.GetScalar("SELECT SUM(amount) FROM d1_shared"))
                         End Sub)
    End Sub

    <Fact>
    Public Sub CreatesATableAndAddsMissingColumnsAfterAField()
        NewTable("d2_items", Fields())
        ' The index on amount exists before CheckDBTable runs again, so adding the column is
        ' tested against a table that already carries an index.
        SQL2_unique_connection_at_application_level.ExecuteCommand("CREATE INDEX d2_amount ON d2_items (amount)")
        Assert.Equal(New ArrayList From {"GUID"}, GetPrimaryKeys("d2_items"))
        ' The note column is given "name" as its after-field, so the order becomes GUID, name,
        ' note and note lands at index 2.
        SQL2_unique_connection_at_application_level.CheckDBTable("d2_items", Fields(New TableField("note", FieldType.text, "name", inAllowNull:=True)))
        Dim columns = SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE_LIMIT_0("d2_items").Columns
        Assert.Equal(2, columns.IndexOf("note"))
        ' AddPrimaryKeys widens the key from GUID alone to GUID plus name, which GetPrimaryKeys
        ' then reports in that order.
        AddPrimaryKeys("d2_items", New ArrayList From {"GUID", "name"})
        Assert.Equal(New ArrayList From {"GUID", "name"}, GetPrimaryKeys("d2_items"))
    End Sub

    Private Shared Sub NewAutoIncrementTable(name As String)
        NewTable(name, New ArrayList From {
            New TableField("id", FieldType.int_10_unsigned, "", inIsPrimaryKey:=True, inIsAutoIncrement:=True),
            New TableField("name", FieldType.varchar_45, "")})
    End Sub

    <Fact>
    Public Sub OneAutoIncrementKeyField()
        NewAutoIncrementTable("d2_auto")
        Assert.Equal(New ArrayList From {"id"}, GetPrimaryKeys("d2_auto"))
        SQL2_unique_connection_at_application_level.ExecuteCommand("INSERT INTO d2_auto (name) VALUES ('a'), ('b')")
        ' The id column is int_10_unsigned, so the generated keys 1 and 2 come back as UInteger.
        Assert.Equal(New ArrayList From {1UI, 2UI}, SQL2_unique_connection_at_application_level.GetArrayList("SELECT id FROM d2_auto ORDER BY id"))
    End Sub

    <Fact>
    Public Sub SaveRowInsertsThenUpdatesTheRowOfThatGuid()
        NewTable("d3_items", Fields())
        ' An empty GUID makes SaveRow insert a row with a generated 32-character GUID and a
        ' createddate set to the current time.
        Assert.True(SQL2_unique_connection_at_application_level.SaveRow("d3_items", Values("name", "first", "amount", 5), "GUID", "", False))
        Dim row = SQL2_unique_connection_at_application_level.SELECT_ROW_FROM_TABLE("d3_items", "name='first'", True)
        Dim guid As String = row("GUID")
        Assert.Equal(32, guid.Length)
        Assert.True(CDate(row("createddate")) > Now.AddMinutes(-1))
        ' Saving with the existing GUID updates that row instead of adding one: name changes,
        ' amount stays 5 because it is not in the values, and the count stays 1.
        Assert.True(SQL2_unique_connection_at_application_level.SaveRow("d3_items", Values("name", "second"), "GUID", guid, False))
        row = SQL2_unique_connection_at_application_level.SELECT_ROW_FROM_TABLE("d3_items", guid)
        Assert.Equal("second", row("name"))
        Assert.Equal(5UI, row("amount"))
        Assert.Equal(1, SQL2_unique_connection_at_application_level.SELECT_COUNT_FROM_TABLE("d3_items", ""))
    End Sub

    <Fact>
    Public Sub AnUpdateSetsChangeddateAndRobotimestampAndKeepsCreateddate()
        NewTable("d3_dates", Fields())
        SQL2_unique_connection_at_application_level.SaveRow("d3_dates", Values("GUID", "g1", "name", "a"), "GUID", "g1", False)
        ' All three dates are pushed back to 2000 so the next save shows which of them an update
        ' rewrites.
        SQL2_unique_connection_at_application_level.ExecuteCommand("UPDATE d3_dates SET createddate='2000-01-01', changeddate='2000-01-01', robotimestamp='2000-01-01'")
        SQL2_unique_connection_at_application_level.SaveRow("d3_dates", Values("name", "b"), "GUID", "g1", False)
        Dim row = SQL2_unique_connection_at_application_level.SELECT_ROW_FROM_TABLE("d3_dates", "g1")
        ' createddate keeps its 2000 value, while changeddate and robotimestamp move to the
        ' current year.
        Assert.Equal(#1/1/2000#, row("createddate"))
        Assert.Equal(Now.Year, CDate(row("changeddate")).Year)
        Assert.Equal(Now.Year, CDate(row("robotimestamp")).Year)
    End Sub

    <Fact>
    Public Sub ATakenGuidGetsANewOneAndForceInsertAddsARow()
        NewTable("d3_force", Fields())
        Dim first As New List(Of SQL2_unique_connection_at_application_level.FieldValue) From {New SQL2_unique_connection_at_application_level.FieldValue("GUID", "taken"), New SQL2_unique_connection_at_application_level.FieldValue("name", "a")}
        ' The first save inserts the row with the GUID "taken".
        SQL2_unique_connection_at_application_level.SaveRow("d3_force", first, "GUID", "taken", False)
        ' With forceInsert True and "taken" already in use, a second row is added under a new
        ' 32-character GUID instead of updating the first.
        Assert.True(SQL2_unique_connection_at_application_level.SaveRow("d3_force", first, "GUID", "taken", True))
        ' Ordering by GUID='taken' DESC puts the original row first, so the generated GUID is the
        ' second entry.
        Dim guids As ArrayList = SQL2_unique_connection_at_application_level.GetArrayList("SELECT GUID FROM d3_force ORDER BY GUID='taken' DESC")
        Assert.Equal(2, guids.Count)
        Assert.Equal("taken", guids(0))
        Assert.Equal(32, CStr(guids(1)).Length)
    End Sub

    ''' <summary>
    ''' The property names match the table's column names, which is how SaveRow(Of Item) knows which
    ''' column each property fills.
    ''' </summary>
    Public Class Item
        Public Property GUID As String
        Public Property name As String
        Public Property amount As Integer
    End Class

    <Fact>
    Public Sub SaveRowOfAnObjectsProperties()
        NewTable("d3_object", Fields())
        ' The empty GUID property is replaced by a generated 32-character GUID, as with a
        ' FieldValue list.
        Assert.True(SQL2_unique_connection_at_application_level.SaveRow(Of Item)("d3_object", New Item With {.GUID = "", .name = "thing", .amount = 7}, "GUID", "", False))
        Dim row = SQL2_unique_connection_at_application_level.GetDataRow("SELECT * FROM d3_object")
        Assert.Equal("thing", row("name"))
        Assert.Equal(7UI, row("amount"))
        Assert.Equal(32, CStr(row("GUID")).Length)
    End Sub

    Private Shared Function Record(guid As String, name As String) As List(Of SQL2_unique_connection_at_application_level.FieldValue)
        Return New List(Of SQL2_unique_connection_at_application_level.FieldValue) From {New SQL2_unique_connection_at_application_level.FieldValue("GUID", guid), New SQL2_unique_connection_at_application_level.FieldValue("name", name)}
    End Function

    <Fact>
    Public Sub SaveMultiRowsInsertsAndUpdateMultiRowsUpdatesOrInserts()
        NewTable("d4_items", Fields())
        Dim count As Integer
        ' The count argument receives the number of rows written, here 2.
        Assert.True(SQL2_unique_connection_at_application_level.SaveMultiRows("d4_items", New List(Of List(Of SQL2_unique_connection_at_application_level.FieldValue)) From {Record("a", "one"), Record("b", "two")}, "GUID", GetType(String), count))
        Assert.Equal(2, count)
        Dim three = Record("c", "three")
        ' The record gets a field with no matching column; the test still expects the call to
        ' succeed and row c to be written.
        three.Add(New SQL2_unique_connection_at_application_level.FieldValue("nosuchfield", 1))
        ' Row b already exists and is updated to TWO, while row c is new and is inserted, so the
        ' count is again 2.
        Assert.True(SQL2_unique_connection_at_application_level.UpdateMultiRows("d4_items", New List(Of List(Of SQL2_unique_connection_at_application_level.FieldValue)) From {Record("b", "TWO"), three}, "GUID", GetType(String), count))
        Assert.Equal(2, count)
        Assert.Equal(New ArrayList From {"a:one", "b:TWO", "c:three"}, SQL2_unique_connection_at_application_level.GetArrayList("SELECT CONCAT(GUID, ':', name) FROM d4_items ORDER BY GUID"))
    End Sub

    <Fact>
    Public Sub SaveMultiRowsNumbersAnAutoIncrementKey()
        NewAutoIncrementTable("d4_auto")
        Dim records As New List(Of List(Of SQL2_unique_connection_at_application_level.FieldValue))
        For Each name In {"a", "b"}
            records.Add(New List(Of SQL2_unique_connection_at_application_level.FieldValue) From {New SQL2_unique_connection_at_application_level.FieldValue("name", name)})
        Next
        ' The records carry no id, so the auto-increment column gives each row its own key, which
        ' the COUNT(DISTINCT id) check confirms.
        Assert.True(SQL2_unique_connection_at_application_level.SaveMultiRows("d4_auto", records, "id", GetType(Integer)))
        Assert.Equal(New ArrayList From {"a", "b"}, SQL2_unique_connection_at_application_level.GetArrayList("SELECT name FROM d4_auto ORDER BY name"))
        Assert.Equal(2L, SQL2_unique_connection_at_application_level.GetScalar("SELECT COUNT(DISTINCT id) FROM d4_auto"))
    End Sub

    Private Shared Sub ThreeRows(table As String)
        NewTable(table, Fields(New TableField("note", FieldType.text, "", inAllowNull:=True)))
        ' The rows are a/first/amount 1 with NULL price and note, b/O'Brien/2/2.5/x and
        ' c/third/3/3.5/y, so the later tests can work with known sums and nulls.
        SQL2_unique_connection_at_application_level.ExecuteCommand(String.Format("INSERT INTO {0} (GUID, name, amount, price, note) VALUES ('a', 'first', 1, NULL, NULL), ('b', 'O''Brien', 2, 2.5, 'x'), ('c', 'third', 3, 3.5, 'y')", table))
    End Sub

    Private Shared Function Names(dt As DataTable) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))))
    End Function

    <Fact>
    Public Sub EverySelectOverloadWithItsConditionOrderAndLimit()
        ThreeRows("d5_items")
        Dim after1 As New ArrayList From {"amount>1"}
        Assert.Equal("O'Brien,third", Names(SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d5_items", "amount>1", "")))
        ' A limit of "1" returns only the first row.
        Assert.Equal("first", Names(SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d5_items", "", "1")))
        ' A limit of "1,2" skips one row and returns two: O'Brien and third.
        Assert.Equal("O'Brien,third", Names(SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d5_items", "", "1,2")))
        ' Conditions in a list are all applied together, so amount>1 and amount<3 leave only
        ' amount 2.
        Assert.Equal("O'Brien", Names(SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d5_items", New ArrayList From {"amount>1", "amount<3"}, "")))
        ' Sorting by amount descending with a limit of 2 returns third then O'Brien.
        Assert.Equal("third,O'Brien", Names(SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d5_items", "name", "amount", SQL2_unique_connection_at_application_level.OrderBY.DESC, "", 2)))
        Assert.Equal("O'Brien", Names(SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d5_items", "name", "amount", SQL2_unique_connection_at_application_level.OrderBY.ASC, after1, 1)))
        ' The last two numbers are an offset and a count: skipping one row of the three sorted by
        ' amount leaves O'Brien and third.
        Assert.Equal("O'Brien,third", Names(SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d5_items", "name", "amount", SQL2_unique_connection_at_application_level.OrderBY.ASC, "", 1, 2)))
        ' The condition leaves O'Brien and third; offset 1 and count 1 then return only third.
        Assert.Equal("third", Names(SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("d5_items", "name", "amount", SQL2_unique_connection_at_application_level.OrderBY.ASC, after1, 1, 1)))
        Assert.Equal(0, SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE_LIMIT_0("d5_items").Rows.Count)
        Assert.True(SQL2_unique_connection_at_application_level.SELECT_EMPTY_ROW_FROM_TABLE("d5_items").Table.Columns.Contains("note"))
        Assert.Equal("third", SQL2_unique_connection_at_application_level.SELECT_ROW_FROM_TABLE("d5_items", "amount=3", True)("name"))
        ' This overload finds the row whose name is "third" and also applies the extra condition
        ' amount=3.
        Assert.Equal("c", SQL2_unique_connection_at_application_level.SELECT_ROW_FROM_TABLE("d5_items", "third", "name", "amount=3")("GUID"))
        Assert.Equal(2, SQL2_unique_connection_at_application_level.SELECT_COUNT_FROM_TABLE("d5_items", "amount>1"))
        Assert.Equal(3.5, SQL2_unique_connection_at_application_level.SELECT_SCALAR_FROM_TABLE("d5_items", "price", "GUID='c'", GetType(Double)))
        Assert.Equal(6L, SQL2_unique_connection_at_application_level.SELECT_SCALAR_FROM_TABLE("SELECT SUM(amount) FROM d5_items", GetType(Long)))
        Assert.Equal(3, SQL2_unique_connection_at_application_level.GetDataTable("SELECT * FROM d5_items").Rows.Count)
        ' GetScalar returns the first column of the first row, so ordering by GUID gives "a".
        Assert.Equal("a", SQL2_unique_connection_at_application_level.GetScalar("SELECT GUID FROM d5_items ORDER BY GUID"))
    End Sub

    <Fact>
    Public Sub NullsComeBackAsEmptyValues()
        ThreeRows("d5_nulls")
        Dim row = SQL2_unique_connection_at_application_level.GetDataRow("SELECT * FROM d5_nulls WHERE GUID='a'")
        ' Row a holds NULL price and note; they come back as 0.0 and an empty string instead of
        ' DBNull.
        Assert.Equal(0.0, row("price"))
        Assert.Equal("", row("note"))
        Assert.Equal("", SQL2_unique_connection_at_application_level.SELECT_SCALAR_FROM_TABLE("d5_nulls", "note", "GUID='a'", GetType(String)))
        ' A NULL read as a Date comes back as #12/31/1899#.
        Assert.Equal(#12/31/1899#, SQL2_unique_connection_at_application_level.SELECT_SCALAR_FROM_TABLE("d5_nulls", "NULL", "", GetType(Date)))
    End Sub

    <Fact>
    Public Sub AValueWithAQuoteGoesThroughAParameter()
        ThreeRows("d5_quote")
        ' The name holds a quote, and the lookup and delete by name still find and remove exactly
        ' row b.
        Assert.Equal("b", SQL2_unique_connection_at_application_level.SELECT_ROW_FROM_TABLE("d5_quote", "O'Brien", "name")("GUID"))
        Assert.True(SQL2_unique_connection_at_application_level.DELETE_FROM_TABLE("d5_quote", "O'Brien", "name"))
        Assert.Equal(2, SQL2_unique_connection_at_application_level.SELECT_COUNT_FROM_TABLE("d5_quote", ""))
    End Sub

    <Fact>
    Public Sub DeleteClearAndDrop()
        ThreeRows("d6_items")
        Assert.True(SQL2_unique_connection_at_application_level.DELETE_FROM_TABLE("d6_items", "a"))
        Assert.True(SQL2_unique_connection_at_application_level.DELETE_FROM_TABLE("d6_items", New ArrayList From {"b"}))
        ' An empty list of keys deletes nothing and returns False.
        Assert.False(SQL2_unique_connection_at_application_level.DELETE_FROM_TABLE("d6_items", New ArrayList))
        ' A StringBuilder is taken as a WHERE condition rather than as a key value, removing the
        ' last row (amount 3).
        Assert.True(SQL2_unique_connection_at_application_level.DELETE_FROM_TABLE("d6_items", New Text.StringBuilder("amount=3")))
        Assert.Equal(0, SQL2_unique_connection_at_application_level.SELECT_COUNT_FROM_TABLE("d6_items", ""))
        Assert.True(SQL2_unique_connection_at_application_level.ExecuteCommand("INSERT INTO d6_items (GUID, name) VALUES ('z', 'z')"))
        ' CLEAR_TABLE empties the table that has just had a row inserted back into it.
        SQL2_unique_connection_at_application_level.CLEAR_TABLE("d6_items")
        Assert.Equal(0, SQL2_unique_connection_at_application_level.SELECT_COUNT_FROM_TABLE("d6_items", ""))
        SQL2_unique_connection_at_application_level.DROP_TABLE("d6_items")
        Assert.Equal(0, SQL2_unique_connection_at_application_level.GetArrayList("SHOW TABLES LIKE 'd6_items'").Count)
    End Sub

End Class
