Imports HelpersBrileVia.SQL2_unique_connection_at_application_level.MySQL.CheckDB

''' <summary>SQL2_unique_connection_at_application_level on MariaDB (jobs D1 to D6).</summary>
Public Class Sql2Tests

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

    Private Shared Sub NewTable(name As String, ParamArray extra() As TableField)
        WebApp.Start()(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = WebApp.MySqlConnectionString()
        SQL2_unique_connection_at_application_level.ExecuteCommand("DROP TABLE IF EXISTS " & name)
        SQL2_unique_connection_at_application_level.CheckDBTable(name, Fields(extra))
    End Sub

    Private Shared Function Values(ParamArray pairs() As Object) As ArrayList
        Dim list As New ArrayList
        For i As Integer = 0 To pairs.Length - 1 Step 2
            list.Add(New SQL2_unique_connection_at_application_level.FieldValue(CStr(pairs(i)), pairs(i + 1)))
        Next
        Return list
    End Function

    <Fact>
    Public Sub D1_ConnectionOpensOnceAndIsKeptInTheApplication()
        Dim app = WebApp.Start()
        app(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = WebApp.MySqlConnectionString()
        Assert.True(SQL2_unique_connection_at_application_level.DbIsAccessible())
        Dim conn = SQL2_unique_connection_at_application_level.GetDbConnection()
        Assert.Same(conn, app(SQL2_unique_connection_at_application_level.ApplicationVariables.DBConnection))
        Assert.Same(conn, SQL2_unique_connection_at_application_level.GetDbConnection())
    End Sub

    <Fact>
    Public Sub D1_NotAccessibleWithAWrongPasswordOrNoString()
        WebApp.Start()(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = WebApp.MySqlConnectionString("wrong-password")
        Assert.False(SQL2_unique_connection_at_application_level.DbIsAccessible())
        WebApp.Start()
        Assert.False(SQL2_unique_connection_at_application_level.DbIsAccessible())
    End Sub

    <Fact>
    Public Sub D2_CreatesATableAndAddsMissingColumnsAfterAField()
        NewTable("d2_items")
        Assert.Equal(New ArrayList From {"GUID"}, GetPrimaryKeys("d2_items"))
        SQL2_unique_connection_at_application_level.CheckDBTable("d2_items", Fields(New TableField("note", FieldType.text, "name", inAllowNull:=True)))
        Dim columns = SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE_LIMIT_0("d2_items").Columns
        Assert.Equal(2, columns.IndexOf("note"))
        AddPrimaryKeys("d2_items", New ArrayList From {"GUID", "name"})
        Assert.Equal(New ArrayList From {"GUID", "name"}, GetPrimaryKeys("d2_items"))
    End Sub

    <Fact>
    Public Sub D2_OneAutoIncrementKeyField()
        WebApp.Start()(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = WebApp.MySqlConnectionString()
        SQL2_unique_connection_at_application_level.ExecuteCommand("DROP TABLE IF EXISTS d2_auto")
        SQL2_unique_connection_at_application_level.CheckDBTable("d2_auto", New ArrayList From {
            New TableField("id", FieldType.int_10_unsigned, "", inIsPrimaryKey:=True, inIsAutoIncrement:=True),
            New TableField("name", FieldType.varchar_45, "")})
        Assert.Equal(New ArrayList From {"id"}, GetPrimaryKeys("d2_auto"))
        SQL2_unique_connection_at_application_level.ExecuteCommand("INSERT INTO d2_auto (name) VALUES ('a'), ('b')")
        Assert.Equal(New ArrayList From {1UI, 2UI}, SQL2_unique_connection_at_application_level.GetArrayList("SELECT id FROM d2_auto ORDER BY id"))
    End Sub

    <Fact>
    Public Sub D3_SaveRowInsertsThenUpdatesTheRowOfThatGuid()
        NewTable("d3_items")
        Assert.True(SQL2_unique_connection_at_application_level.SaveRow("d3_items", Values("name", "first", "amount", 5), "GUID", "", False))
        Dim row = SQL2_unique_connection_at_application_level.SELECT_ROW_FROM_TABLE("d3_items", "name='first'", True)
        Dim guid As String = row("GUID")
        Assert.Equal(32, guid.Length)
        Assert.True(CDate(row("createddate")) > Now.AddMinutes(-1))
        Assert.True(SQL2_unique_connection_at_application_level.SaveRow("d3_items", Values("name", "second"), "GUID", guid, False))
        row = SQL2_unique_connection_at_application_level.SELECT_ROW_FROM_TABLE("d3_items", guid)
        Assert.Equal("second", row("name"))
        Assert.Equal(5UI, row("amount"))
        Assert.Equal(1, SQL2_unique_connection_at_application_level.SELECT_COUNT_FROM_TABLE("d3_items", ""))
    End Sub

End Class
