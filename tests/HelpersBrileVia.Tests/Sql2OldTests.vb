Imports System.Web
Imports System.Web.SessionState
Imports MySqlField = HelpersBrileVia.SQL2___old.MySQL.CheckDB
Imports SqliteField = HelpersBrileVia.SQL2___old.SQLite.CheckDB

''' <summary>SQL2___old with its connections from an XML file.</summary>
Public Class Sql2OldTests

    ''' <summary>
    ''' The password argument overrides the configured one only when it is not Nothing, because
    ''' If(password, ...) falls back to the HELPERS_DB_PASSWORD setting;
    ''' NotAccessibleWithAWrongPassword relies on this to build a connection that cannot log in.
    ''' </summary>
    Private Shared Function MySqlConnection(Optional password As String = Nothing) As SQL2___old.STRUCT_DB_Connection
        Return New SQL2___old.STRUCT_DB_Connection(0, "main", SQL2_unique_connection_at_application_level.dbTypes.MySQL, SQL2___old.BuildConnectionString_MYSQL(WebApp.Setting("HELPERS_DB_HOST", "127.0.0.1"),
            CInt(WebApp.Setting("HELPERS_DB_PORT", "3306")), WebApp.Setting("HELPERS_DB_NAME", "helpers_test"), WebApp.Setting("HELPERS_DB_USER", "helpers"), If(password, WebApp.Setting("HELPERS_DB_PASSWORD", "helpers")), 15))
    End Function

    Private Shared Function SqliteConnection(index As Integer) As SQL2___old.STRUCT_DB_Connection
        ' Each SQLite connection points at its own fresh temporary file, so tests never share
        ' SQLite data; the index argument sets the place this entry takes in the connection list.
        Return New SQL2___old.STRUCT_DB_Connection(index, "local", SQL2_unique_connection_at_application_level.dbTypes.SQLite, SQL2___old.BuildConnectionString_SQLITE(WebApp.TempSqliteFile()))
    End Function

    ''' <summary>
    ''' The connection list is stored under appVars_dbConnections, which is where the module looks
    ''' up its connections, and any list already stored there is replaced.
    ''' </summary>
    Private Shared Function Use(ParamArray connections() As SQL2___old.STRUCT_DB_Connection) As HttpApplicationState
        Dim app = WebApp.Start()
        app(SQL2___old.appVars_dbConnections) = New ArrayList(connections)
        Return app
    End Function

    ''' <summary>
    ''' Pairs alternate name then value, so Values("name", "first", "amount", 1) yields two
    ''' FieldValue items, one for name and one for amount.
    ''' </summary>
    Private Shared Function Values(ParamArray pairs() As Object) As ArrayList
        Return WebApp.FieldValues(Function(name, value) New SQL2___old.FieldValue(name, value), pairs)
    End Function

    ''' <summary>
    ''' Each connection becomes one comparable string of index, server ID, type and connection
    ''' string joined by "|"; comparing these arrays checks that order and every field survived the
    ''' XML round trip.
    ''' </summary>
    Private Shared Function Describe(connections As ArrayList) As String()
        Return connections.Cast(Of SQL2___old.STRUCT_DB_Connection).Select(Function(c) String.Join("|", c.Index, c.ServerID, c.DBType, c.Connection.ConnectionString)).ToArray()
    End Function

    <Fact>
    Public Sub ConnectionsSavedToXmlAndReadBackAndTheSessionIndexChoosesOne()
        ' A GUID in "N" format gives a 32-character file name, so repeated runs never collide.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        ' The list mixes MySQL, SQLite and OleDB entries, and the "R&D" server and "p&ss" password
        ' check that ampersands survive being written to XML and read back.
        Dim saved As New ArrayList From {MySqlConnection(), SqliteConnection(1),
            New SQL2___old.STRUCT_DB_Connection(2, "office", SQL2_unique_connection_at_application_level.dbTypes.OleDB, SQL2___old.BuildConnectionString_OLEDB("office.mdb")),
            New SQL2___old.STRUCT_DB_Connection(3, "R&D", SQL2_unique_connection_at_application_level.dbTypes.MySQL, SQL2___old.BuildConnectionString_MYSQL("127.0.0.1", 3306, "lab", "lab", "p&ss", 15))}
        Assert.True(SQL2___old.SaveDbConnections(file, "config", saved))
        Dim read As ArrayList = SQL2___old.ReadDbConnections(file, "config")
        Assert.Equal(Describe(saved), Describe(read))

        ' With no session attached yet, the test expects the type of the first entry, which is
        ' MySQL.
        WebApp.Start()(SQL2___old.appVars_dbConnections) = read
        Assert.Equal(SQL2___old.dbTypes.MySQL, SQL2___old.GetDbType())
        Assert.True(SQL2___old.DbIsAccessible())
        ' A session is attached to the current context so that the session index read by GetDbType
        ' has somewhere to live.
        SessionStateUtility.AddHttpSessionStateToContext(HttpContext.Current, New HttpSessionStateContainer("s", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' Index 1 selects the SQLite entry.
        HttpContext.Current.Session(SQL2___old.sessVars_dbConnectionIndex) = 1
        Assert.Equal(SQL2___old.dbTypes.SQLite, SQL2___old.GetDbType())
        ' Index 9 has no matching entry; the test still expects MySQL and a working query.
        HttpContext.Current.Session(SQL2___old.sessVars_dbConnectionIndex) = 9
        Assert.Equal(SQL2___old.dbTypes.MySQL, SQL2___old.GetDbType())
        ' On MySQL, SELECT 1 comes back as a Long, hence 1L.
        Assert.Equal(1L, SQL2___old.GetScalar("SELECT 1"))
        HttpContext.Current.Session(SQL2___old.sessVars_dbConnectionIndex) = 1
        Dim conn = SQL2___old.GetDbConnection(False)
        ' GetDbConnection hands back the very connection object held in the list that was read,
        ' not a new one, which Assert.Same checks.
        Assert.Same(CType(read(1), SQL2___old.STRUCT_DB_Connection).Connection, conn)
        Dim err As Exception = Nothing
        ' OpenDbConnection reports a failure through err, so the test expects err to stay Nothing
        ' and the state to be Open.
        SQL2___old.OpenDbConnection(conn, err)
        Assert.Null(err)
        Assert.Equal(ConnectionState.Open, conn.State)
    End Sub

    <Fact>
    Public Sub NotAccessibleWithAWrongPassword()
        Use(MySqlConnection("wrong-password"))
        ' A rejected login makes DbIsAccessible return False instead of throwing.
        Assert.False(SQL2___old.DbIsAccessible())
    End Sub

    <Fact>
    Public Sub RequestsAtOnceTakeTheConnectionInTurn()
        Use(MySqlConnection())
        ' Four requests run at the same time against the single stored MySQL connection, and each
        ' must still read 1L.
        WebApp.AtOnce(4, Sub() Assert.Equal(1L, SQL2___old.GetScalar("SELECT 1")))
    End Sub

    <Fact>
    Public Sub CreateADODatabaseMakesTheFileOnce()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".mdb")
        Dim err As String = ""
        Assert.True(SQL2___old.CreateADODatabase(path, err))
        Assert.True(IO.File.Exists(path))
        ' A second call on a path that already exists returns False.
        Assert.False(SQL2___old.CreateADODatabase(path, err))
    End Sub

    ''' <summary>
    ''' The table is dropped first so each test starts from an empty table that CheckDBTable then
    ''' creates from the field list.
    ''' </summary>
    Private Shared Sub MySqlTable(name As String)
        Use(MySqlConnection())
        SQL2___old.ExecuteCommand("DROP TABLE IF EXISTS " & name)
        SQL2___old.CheckDBTable(name, New ArrayList From {
            New MySqlField.TableField("GUID", MySqlField.FieldTypes.varchar_32, "", inIsPrimaryKey:=True),
            New MySqlField.TableField("name", MySqlField.FieldTypes.varchar_255, ""),
            New MySqlField.TableField("amount", MySqlField.FieldTypes.int_unsigned, ""),
            New MySqlField.TableField("robotimestamp", MySqlField.FieldTypes.date_time, "")})
    End Sub

    <Fact>
    Public Sub OnMySql_TablesRowsReadsAndDeletes()
        MySqlTable("o3_items")
        ' The third argument "name" places the new data column after name, so the columns run
        ' GUID, name, data and data lands at index 2.
        SQL2___old.CheckDBTable("o3_items", New ArrayList From {New MySqlField.TableField("data", MySqlField.FieldTypes.largeblob, "name", inAllowNull:=True)})
        Assert.Equal(2, SQL2___old.SELECT_FROM_TABLE_LIMIT_0("o3_items").Columns.IndexOf("data"))
        ' An empty key value makes SaveRow insert a row with a generated 32-character GUID, which
        ' the next lines read back and check.
        Assert.True(SQL2___old.SaveRow("o3_items", Values("name", "first", "amount", 1), "GUID", "", False))
        Dim guid As String = SQL2___old.SELECT_SCALAR_FROM_TABLE("o3_items", "GUID", "name='first'", GetType(String))
        Assert.Equal(32, guid.Length)
        ' Saving with an existing GUID updates only the listed field: the row keeps amount 1 and
        ' its name becomes one holding a quote.
        Assert.True(SQL2___old.SaveRow("o3_items", Values("name", "O'Brien"), "GUID", guid, False))
        ' These rows bring their own GUIDs, b and c, giving three rows with amounts 1, 2 and 3.
        Assert.True(SQL2___old.SaveMultiRow("o3_items", New ArrayList From {Values("GUID", "b", "name", "b", "amount", 2), Values("GUID", "c", "name", "c", "amount", 3)}, "GUID", GetType(String)))
        Assert.Equal(3, SQL2___old.SELECT_COUNT_FROM_TABLE("o3_items", ""))
        ' The unsigned int column comes back as a UInteger, and the renamed row still holds amount
        ' 1.
        Assert.Equal(1UI, SQL2___old.SELECT_ROW_FROM_TABLE("o3_items", "O'Brien", "name")("amount"))
        ' The True flag makes the second argument a WHERE condition rather than a key value.
        Assert.Equal("c", SQL2___old.SELECT_ROW_FROM_TABLE("o3_items", "amount=3", True)("GUID"))
        Assert.Equal(2, SQL2___old.SELECT_FROM_TABLE("o3_items", "amount>1").Rows.Count)
        ' Sorting by amount descending puts c (amount 3) first.
        Assert.Equal("c", SQL2___old.SELECT_FROM_TABLE("o3_items", "GUID", "amount", SQL2___old.OrderBY.DESC).Rows(0)("GUID"))
        Assert.True(SQL2___old.SELECT_EMPTY_ROW_FROM_TABLE("o3_items").Table.Columns.Contains("data"))
        ' 1 + 2 + 3 = 6, returned as the requested Long.
        Assert.Equal(6L, SQL2___old.SELECT_SCALAR_FROM_TABLE("SELECT SUM(amount) FROM o3_items", GetType(Long)))
        Assert.Equal("b", SQL2___old.GetDataRow("SELECT * FROM o3_items WHERE amount=2")("GUID"))
        Assert.Equal(New ArrayList From {"b", "c"}, SQL2___old.GetArrayList("SELECT GUID FROM o3_items WHERE amount>1 ORDER BY GUID"))
        Assert.Equal(3L, SQL2___old.GetScalar("SELECT COUNT(*) FROM o3_items"))
        ' Deleting by the generated GUID leaves rows b and c.
        Assert.True(SQL2___old.DELETE_FROM_TABLE("o3_items", guid))
        Assert.Equal(2, SQL2___old.GetDataTable("SELECT * FROM o3_items").Rows.Count)
        Assert.True(SQL2___old.CLEAR_TABLE("o3_items"))
        Assert.Equal(0, SQL2___old.SELECT_COUNT_FROM_TABLE("o3_items", ""))
        SQL2___old.DROP_TABLE("o3_items")
        Assert.Empty(SQL2___old.GetArrayList("SHOW TABLES LIKE 'o3_items'"))
    End Sub

    <Fact>
    Public Sub AnUpdateStoresItsOwnTimeInATimestampField()
        MySqlTable("o3_stamp")
        SQL2___old.SaveRow("o3_stamp", Values("GUID", "a", "name", "a"), "GUID", "a", False)
        ' The row is updated with robotimestamp set to a date in 2000, yet the next line expects a
        ' time from the last minute, so an update writes its own timestamp into that field.
        SQL2___old.SaveRow("o3_stamp", Values("name", "b", "robotimestamp", #1/1/2000#), "GUID", "a", False)
        Assert.True(CDate(SQL2___old.SELECT_SCALAR_FROM_TABLE("o3_stamp", "robotimestamp", "GUID='a'", GetType(Date))) > Now.AddMinutes(-1))
    End Sub

    <Fact>
    Public Sub DeleteClearAndDropWriteALogRowThroughSQL2()
        MySqlTable("o3_logged")
        ' The log row is written through SQL2_unique_connection_at_application_level, so that
        ' module needs its own connection string in the application state.
        HttpContext.Current.Application(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = WebApp.MySqlConnectionString()
        SQL2___old.ExecuteCommand("DROP TABLE IF EXISTS o3_logs")
        SQL2_unique_connection_at_application_level.CheckDBTable("o3_logs", New ArrayList(New String() {"GUID", "agentGUID", "callerFunction", "dbTable", "sqlQuery"}.Select(
            Function(f) New SQL2_unique_connection_at_application_level.MySQL.CheckDB.TableField(f, SQL2_unique_connection_at_application_level.MySQL.CheckDB.FieldType.varchar_255, "", inIsPrimaryKey:=(f = "GUID"))).ToArray()))
        ' These three shared settings turn logging on, name the log table and set the caller
        ' recorded in each row.
        SQL2___old.WriteDbLogs = True : SQL2___old.DbLogsTableName = "o3_logs" : SQL2___old.CallerFunction = "cleanup"
        Try
            SQL2___old.DELETE_FROM_TABLE("o3_logged", "a")
            SQL2___old.CLEAR_TABLE("o3_logged")
            SQL2___old.DROP_TABLE("o3_logged")
        Finally
            ' WriteDbLogs is shared, so it is switched off in Finally; if it stayed on, later
            ' tests in the run would keep writing log rows.
            SQL2___old.WriteDbLogs = False
        End Try
        ' The order is by query length: "DELETE FROM `o3_logged` WHERE GUID='a'" is longest,
        ' "DELETE FROM `o3_logged`" has 23 characters and "DROP TABLE `o3_logged`" has 22.
        Assert.Equal(New ArrayList From {"cleanup o3_logged DELETE FROM `o3_logged` WHERE GUID='a'", "cleanup o3_logged DELETE FROM `o3_logged`", "cleanup o3_logged DROP TABLE `o3_logged`"},
                     SQL2___old.GetArrayList("SELECT CONCAT_WS(' ', callerFunction, dbTable, sqlQuery) FROM o3_logs ORDER BY LENGTH(sqlQuery) DESC"))
    End Sub

    <Fact>
    Public Sub OnSqlite_DatesAreJulianNumbersAndComeBackAsDates()
        Use(SqliteConnection(0))
        SQL2___old.CheckDBTable("o4_items", New ArrayList From {
            New SqliteField.TableField("GUID", SqliteField.FieldTypes.TEXT, "", True),
            New SqliteField.TableField("name", SqliteField.FieldTypes.TEXT, ""),
            New SqliteField.TableField("createddate", SqliteField.FieldTypes.FLOAT, "")})
        ' A second CheckDBTable call on the existing table adds the birthdate column to it.
        SQL2___old.CheckDBTable("o4_items", New ArrayList From {New SqliteField.TableField("birthdate", SqliteField.FieldTypes.FLOAT, "")})
        ' A Date saved into a FLOAT column is stored as a Julian day number, which the comparison
        ' with julianday() checks.
        Assert.True(SQL2___old.SaveRow("o4_items", Values("name", "first", "birthdate", #5/6/1990 6:00:00 PM#), "GUID", "", False))
        Dim guid As String = SQL2___old.SELECT_SCALAR_FROM_TABLE("o4_items", "GUID", "", GetType(String))
        Assert.True(SQL2___old.SaveRow("o4_items", Values("name", "O'Brien"), "GUID", guid, False))
        Assert.True(SQL2___old.SaveMultiRow("o4_items", New ArrayList From {Values("name", "b"), Values("name", "c")}, "GUID", GetType(String)))
        ' SQLite returns the comparison as an integer, so a match reads as 1L.
        Assert.Equal(New ArrayList From {1L}, SQL2___old.GetArrayList("SELECT birthdate = julianday('1990-05-06 18:00:00') FROM o4_items WHERE name='O''Brien'"))
        Dim row = SQL2___old.SELECT_ROW_FROM_TABLE("o4_items", guid)
        ' Reading the row turns the stored Julian number back into the same Date.
        Assert.Equal(#5/6/1990 6:00:00 PM#, row("birthdate"))
        ' The createddate column was never given a value, yet it holds a time from the last
        ' minute, so the insert fills it.
        Assert.True(CDate(row("createddate")) > Now.AddMinutes(-1))
        Assert.Equal(#5/6/1990 6:00:00 PM#, SQL2___old.GetDataRow("SELECT * FROM o4_items WHERE name='O''Brien'")("birthdate"))
        Assert.Equal(#5/6/1990 6:00:00 PM#, SQL2___old.GetScalar("SELECT birthdate FROM o4_items WHERE name='O''Brien'"))
        Assert.Equal(3, SQL2___old.SELECT_COUNT_FROM_TABLE("o4_items", ""))
        Assert.True(SQL2___old.DELETE_FROM_TABLE("o4_items", guid))
        ' Only rows b and c are left after deleting the first row by its GUID.
        Assert.Equal(New ArrayList From {"b", "c"}, SQL2___old.GetArrayList("SELECT name FROM o4_items ORDER BY name"))
        Assert.True(SQL2___old.CLEAR_TABLE("o4_items"))
        Assert.Equal(0, SQL2___old.SELECT_FROM_TABLE("o4_items").Rows.Count)
        SQL2___old.DROP_TABLE("o4_items")
        Assert.Empty(SQL2___old.GetArrayList("SELECT name FROM sqlite_master WHERE name='o4_items'"))
    End Sub

End Class
