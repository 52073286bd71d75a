Imports Devart.Data.Universal
Imports MySqlField = HelpersBrileVia.SQL2____old.MySQL.CheckDB
Imports SqliteField = HelpersBrileVia.SQL2____old.SQLite.CheckDB

''' <summary>SQL2____old with one connection per type in Application variables.</summary>
Public Class Sql2OlderTests

    ''' <summary>
    ''' The database type, the close-after-use flag and the MySQL connection all live in application
    ''' variables, and the stored connection is returned so the test can watch its state.
    ''' </summary>
    Private Shared Function UseMySql(allowClose As Boolean, Optional password As String = Nothing) As UniConnection
        Dim app = WebApp.Start()
        app(SQL2____old.appVars_dbType) = SQL2____old.dbTypes.MySQL
        app(SQL2____old.appVars_allowCloseDbConnection) = allowClose
        app(SQL2____old.appVars_mySqlConnection) = New UniConnection(WebApp.MySqlConnectionString(password))
        Return app(SQL2____old.appVars_mySqlConnection)
    End Function

    Private Shared Function Values(ParamArray pairs() As Object) As ArrayList
        Return WebApp.FieldValues(Function(name, value) New SQL2____old.FieldValue(name, value), pairs)
    End Function

    <Fact>
    Public Sub TheAppsTypeAndConnectionAndWhetherToCloseIt()
        ' With allowClose True, the connection is expected to be Closed again after GetScalar.
        Dim conn = UseMySql(True)
        Assert.True(SQL2____old.DbIsAccessible())
        Assert.Equal(1L, SQL2____old.GetScalar("SELECT 1"))
        Assert.Equal(ConnectionState.Closed, conn.State)
        ' With allowClose False, the same kind of call leaves the connection Open.
        conn = UseMySql(False)
        Assert.Equal(1L, SQL2____old.GetScalar("SELECT 1"))
        Assert.Equal(ConnectionState.Open, conn.State)
        UseMySql(True, "wrong-password")
        Assert.False(SQL2____old.DbIsAccessible())
        ' Switching appVars_dbType to SQLite makes the module use the SQLite connection instead.
        UseSqlite()
        Assert.True(SQL2____old.DbIsAccessible())
        ' SQLite returns SELECT 2 as a Long, like MySQL returns SELECT 1.
        Assert.Equal(2L, SQL2____old.GetScalar("SELECT 2"))
    End Sub

    <Fact>
    Public Sub RequestsAtOnceTakeTheConnectionInTurn()
        UseMySql(True)
        ' Four requests run at once against the one stored MySQL connection, and each must read
        ' 1L.
        WebApp.AtOnce(4, Sub() Assert.Equal(1L, SQL2____old.GetScalar("SELECT 1")))
    End Sub

    Private Shared Sub UseSqlite()
        Dim app = WebApp.Start()
        app(SQL2____old.appVars_dbType) = SQL2____old.dbTypes.SQLite
        ' The connection string is built with SQL2___old's SQLite builder and points at a fresh
        ' temporary file.
        app(SQL2____old.appVars_SQLiteConnection) = New UniConnection(SQL2___old.BuildConnectionString_SQLITE(WebApp.TempSqliteFile()))
    End Sub

    <Fact>
    Public Sub OnMySql_TablesRowsReadsAndDeletes()
        UseMySql(False)
        SQL2____old.ExecuteCommand("DROP TABLE IF EXISTS q2_items")
        SQL2____old.CheckDBTable("q2_items", New ArrayList From {
            New MySqlField.TableField("GUID", MySqlField.FieldTypes.varchar_32, "", inIsPrimaryKey:=True),
            New MySqlField.TableField("name", MySqlField.FieldTypes.varchar_255, "")})
        ' The amount column is added after GUID, so the columns run GUID, amount, name and amount
        ' lands at index 1.
        SQL2____old.CheckDBTable("q2_items", New ArrayList From {New MySqlField.TableField("amount", MySqlField.FieldTypes.int_unsigned, "GUID")})
        Assert.Equal(1, SQL2____old.SELECT_FROM_TABLE_LIMIT_0("q2_items").Columns.IndexOf("amount"))
        ' An empty key value makes SaveRow insert a row with a generated GUID.
        Assert.True(SQL2____old.SaveRow("q2_items", Values("name", "first", "amount", 1), "GUID", "", False))
        Dim guid As String = SQL2____old.SELECT_SCALAR_FROM_TABLE("q2_items", "GUID", "", GetType(String))
        ' The new name holds both a quote and a trailing backslash; the next lookup by name must
        ' find the same GUID, so both characters come back unchanged.
        Assert.True(SQL2____old.SaveRow("q2_items", Values("name", "O'Brien\"), "GUID", guid, False))
        ' Rows b and c bring their own GUIDs and amounts 2 and 3, giving three rows in all.
        Assert.True(SQL2____old.SaveMultiRow("q2_items", New ArrayList From {Values("GUID", "b", "name", "b", "amount", 2), Values("GUID", "c", "name", "c", "amount", 3)}, "GUID", GetType(String)))
        Assert.Equal(guid, SQL2____old.SELECT_ROW_FROM_TABLE("q2_items", "O'Brien\", "name")("GUID"))
        Assert.Equal("c", SQL2____old.SELECT_ROW_FROM_TABLE("q2_items", "amount=3", True)("GUID"))
        ' This overload takes the order field, the direction and then a condition, so amount>1
        ' sorted descending puts c first.
        Assert.Equal("c", SQL2____old.SELECT_FROM_TABLE("q2_items", "GUID", "amount", SQL2____old.OrderBY.DESC, "amount>1").Rows(0)("GUID"))
        Assert.Equal(2, SQL2____old.SELECT_FROM_TABLE("q2_items", "amount>1").Rows.Count)
        Assert.True(SQL2____old.SELECT_EMPTY_ROW_FROM_TABLE("q2_items").Table.Columns.Contains("amount"))
        Assert.Equal(3, SQL2____old.SELECT_COUNT_FROM_TABLE("q2_items", ""))
        ' 1 + 2 + 3 = 6, returned as the requested Long.
        Assert.Equal(6L, SQL2____old.SELECT_SCALAR_FROM_TABLE("SELECT SUM(amount) FROM q2_items", GetType(Long)))
        Assert.Equal("b", SQL2____old.GetDataRow("SELECT * FROM q2_items WHERE amount=2")("GUID"))
        Assert.Equal(3, SQL2____old.GetDataTable("SELECT * FROM q2_items").Rows.Count)
        Assert.Equal(New ArrayList From {"b", "c"}, SQL2____old.GetArrayList("SELECT GUID FROM q2_items WHERE amount>1 ORDER BY GUID"))
        Assert.True(SQL2____old.DELETE_FROM_TABLE("q2_items", guid))
        Assert.True(SQL2____old.CLEAR_TABLE("q2_items"))
        Assert.Equal(0, SQL2____old.SELECT_COUNT_FROM_TABLE("q2_items", ""))
        ' Here DROP_TABLE reports success with True, and the SHOW TABLES check below confirms the
        ' table is gone.
        Assert.True(SQL2____old.DROP_TABLE("q2_items"))
        Assert.Empty(SQL2____old.GetArrayList("SHOW TABLES LIKE 'q2_items'"))
    End Sub

    <Fact>
    Public Sub OnSqlite_DatesAreJulianNumbersAndComeBackAsDates()
        UseSqlite()
        SQL2____old.CheckDBTable("q3_items", New ArrayList From {
            New SqliteField.TableField("GUID", SqliteField.FieldTypes.TEXT, "", True),
            New SqliteField.TableField("name", SqliteField.FieldTypes.TEXT, ""),
            New SqliteField.TableField("birthdate", SqliteField.FieldTypes.FLOAT, ""),
            New SqliteField.TableField("create_dt", SqliteField.FieldTypes.FLOAT, "")})
        ' Both date columns are FLOAT, so both Dates are stored as Julian day numbers.
        Assert.True(SQL2____old.SaveRow("q3_items", Values("name", "first", "birthdate", #5/6/1990 6:00:00 PM#, "create_dt", #1/2/2003#), "GUID", "", False))
        Dim guid As String = SQL2____old.SELECT_SCALAR_FROM_TABLE("q3_items", "GUID", "", GetType(String))
        Assert.True(SQL2____old.SaveRow("q3_items", Values("name", "O'Brien"), "GUID", guid, False))
        Assert.True(SQL2____old.SaveMultiRow("q3_items", New ArrayList From {Values("name", "b"), Values("name", "c")}, "GUID", GetType(String)))
        ' SQLite returns the comparison as an integer, so a stored value equal to
        ' julianday('1990-05-06 18:00:00') reads as 1L.
        Assert.Equal(New ArrayList From {1L}, SQL2____old.GetArrayList("SELECT birthdate = julianday('1990-05-06 18:00:00') FROM q3_items WHERE name='O''Brien'"))
        Assert.Equal(#5/6/1990 6:00:00 PM#, SQL2____old.SELECT_ROW_FROM_TABLE("q3_items", guid)("birthdate"))
        Assert.Equal(#1/2/2003#, SQL2____old.SELECT_ROW_FROM_TABLE("q3_items", guid)("create_dt"))
        ' GetScalar also turns the stored number back into a Date, not only the row readers.
        Assert.Equal(#1/2/2003#, SQL2____old.GetScalar("SELECT create_dt FROM q3_items WHERE name='O''Brien'"))
        Assert.Equal(#5/6/1990 6:00:00 PM#, SQL2____old.GetDataRow("SELECT * FROM q3_items WHERE GUID='" & guid & "'")("birthdate"))
        Assert.Equal(#5/6/1990 6:00:00 PM#, SQL2____old.GetScalar("SELECT birthdate FROM q3_items WHERE name='O''Brien'"))
        ' DBNull is saved into the birthdate column of a fourth row.
        Assert.True(SQL2____old.SaveRow("q3_items", Values("name", "none", "birthdate", DBNull.Value), "GUID", "", False))
        ' The null birthdate reads back as #12/31/1899#, not as DBNull.
        Assert.Equal(#12/31/1899#, SQL2____old.SELECT_ROW_FROM_TABLE("q3_items", "name='none'", True)("birthdate"))
        ' Four rows: the first one renamed, b, c and the row with no birthdate.
        Assert.Equal(4, SQL2____old.SELECT_COUNT_FROM_TABLE("q3_items", ""))
        Assert.True(SQL2____old.DELETE_FROM_TABLE("q3_items", guid))
        Assert.True(SQL2____old.CLEAR_TABLE("q3_items"))
        Assert.Equal(0, SQL2____old.SELECT_FROM_TABLE("q3_items").Rows.Count)
        SQL2____old.DROP_TABLE("q3_items")
        Assert.Empty(SQL2____old.GetArrayList("SELECT name FROM sqlite_master WHERE name='q3_items'"))
    End Sub

End Class
