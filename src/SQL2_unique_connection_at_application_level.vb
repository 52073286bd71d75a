Imports System.Web
Imports System.Text
Imports Devart.Data.Universal

''' <summary>
''' Shared data-access helpers over one UniConnection kept in HttpApplicationState. Every query path
''' calls GetDbConnection and runs its command while holding pDbConnectionLock, so commands from
''' concurrent requests are serialised on that single connection. Conditions, column lists and table
''' names are spliced into the SQL text as given, and only values passed as FieldValue lists become
''' named parameters.
''' </summary>
Public Class SQL2_unique_connection_at_application_level
    Public Class ApplicationVariables
        ''' <summary>
        ''' These are keys into HttpContext.Current.Application. The ConnectionString entry has to
        ''' be stored there before the first GetDbConnection call, because GetDbConnection only
        ''' reads it. The DBConnection entry holds the cached connection object that GetDbConnection
        ''' creates on first use.
        ''' </summary>
        Public Const ConnectionString As String = "AppVars_ConnectionString"
        Public Const DBConnection As String = "AppVars_DBConnection"
    End Class
    Public Class Properties
        Public Property WriteDbLogs As Boolean
    End Class
    ''' <summary>
    ''' Describes one database endpoint. The constructor always assigns DBType, so the MySQL
    ''' initializer only applies to instances that never reach it.
    ''' </summary>
    Public Class DB_Connection
        Public Index As Integer
        Public ServerID As String
        Public DBType As dbTypes = dbTypes.MySQL
        Public ConnectionString As String

        Public Sub New(_index As Integer, _serverId As String, _dbType As dbTypes, _connectionString As String)
            Index = _index
            ServerID = _serverId
            DBType = _dbType
            ConnectionString = _connectionString
        End Sub
    End Class
    ''' <summary>
    ''' Pairs a column name with a value. It serves two roles: a column assignment for SaveRow,
    ''' SaveMultiRows and UpdateMultiRows, and a named command parameter in AddParameters, where
    ''' ColumnName is the parameter name without its leading colon.
    ''' </summary>
    Public Class FieldValue
        Public ColumnName As String
        Public Value As Object
        Public Sub New(inColumnName As String, inValue As Object)
            ColumnName = inColumnName
            Value = inValue
        End Sub
    End Class
    ''' <summary>
    ''' The member name is written into the SQL by Enum.GetName, so ASC and DESC must keep exactly
    ''' these names. NotSet makes QUERY_SELECT_FROM_TABLE leave out the ORDER BY clause.
    ''' </summary>
    Enum OrderBY
        NotSet = 0
        [ASC] = 1
        [DESC] = 2
    End Enum
    Friend Class ConnectionString_MYSQL_Element
        Public Property name As String
        Public Property value As String
    End Class

    ''' <summary>
    ''' Produces "name=value" pairs joined by "; ", in the order they are added below. For example,
    ''' host "db", port 3306, pooling True and unicode False give "provider=MySQL; Host=db;
    ''' Port=3306; ...; Pooling=true; Unicode=false". Values are inserted as they are, with no
    ''' quoting.
    ''' </summary>
    Public Shared Function BuildConnectionString_MYSQL(host As String, port As Integer, database As String, user As String, pwd As String,
                                                       connectTimeout As Integer, pooling As Boolean, unicode As Boolean) As String
        Dim cs_elements_names_arr As New ArrayList
        '------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        ' we need following elements
        Dim cs_elements As New List(Of ConnectionString_MYSQL_Element)
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "provider", .value = "MySQL"})
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "Host", .value = host})
        ' Port and connectTimeout are Integers assigned to a String property, so they are
        ' converted implicitly to their decimal text.
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "Port", .value = port})
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "Database", .value = database})
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "User", .value = user})
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "Pwd", .value = pwd})
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "Connect Timeout", .value = connectTimeout})
        ' Boolean.ToString yields "True" or "False", so lowercasing writes "true" or "false" into
        ' the connection string.
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "Pooling", .value = pooling.ToString.ToLower})
        cs_elements.Add(New ConnectionString_MYSQL_Element With {.name = "Unicode", .value = unicode.ToString.ToLower})
        '------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        For Each cs_element As ConnectionString_MYSQL_Element In cs_elements
            cs_elements_names_arr.Add(String.Format("{0}={1}", cs_element.name, cs_element.value))
        Next
        '------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Return String.Join("; ", cs_elements_names_arr.ToArray)
    End Function

    ' DB CONNECTION
    ' The one connection serves every request of the application: each use of it takes this lock.
    Private Shared ReadOnly pDbConnectionLock As New Object
    ''' <summary>
    ''' Creates the application-wide connection lazily and hands it back, reopening it when it is
    ''' Broken or Closed. It returns Nothing when no connection string is stored. It can also return
    ''' a connection that failed to open, so every caller checks State = ConnectionState.Open before
    ''' using it. Callers already inside SyncLock pDbConnectionLock can call it, because SyncLock
    ''' uses Monitor, which lets the same thread re-enter.
    ''' </summary>
    Public Shared Function GetDbConnection() As UniConnection
        SyncLock pDbConnectionLock
            ' HttpContext.Current is only available on a thread that is serving a request, so this
            ' method depends on running inside one.
            Dim app As HttpApplicationState = HttpContext.Current.Application
            Dim conn As UniConnection = app(ApplicationVariables.DBConnection)
            If (conn Is Nothing) Then
                Dim conn_str As String = app(ApplicationVariables.ConnectionString)
                ' VB string comparison treats Nothing as "", so both a missing and an empty
                ' connection string fail this test and leave conn as Nothing.
                If conn_str > "" Then
                    conn = New UniConnection(conn_str)
                    app(ApplicationVariables.DBConnection) = conn
                End If
            End If
            If (Not conn Is Nothing) Then
                ' Only Broken and Closed trigger a reopen. A connection in any other state is
                ' returned as it is.
                If (conn.State = ConnectionState.Broken Or conn.State = ConnectionState.Closed) Then
                    ' Open failures are discarded here. The caller then sees a State other than
                    ' Open, and the query helpers return empty results or False instead of
                    ' throwing.
                    Try : conn.Open() : Catch ex As Exception : End Try
                End If
            End If
            Return conn
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns True only when GetDbConnection yields an open connection. Calling it therefore also
    ''' creates and opens the shared connection as a side effect.
    ''' </summary>
    Public Shared Function DbIsAccessible() As Boolean
        Dim isAccessible As Boolean = False
        Dim conn As UniConnection = GetDbConnection()
        If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then isAccessible = True
        Return isAccessible
    End Function
    ' SELECT
    Public Shared Function SELECT_FROM_TABLE(tableName As String, Optional condition As String = "", Optional limit As String = "") As DataTable
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, condition, limit))
    End Function
    ''' <summary>
    ''' Entries of conditionArray are joined by Common.ArrayToString with " AND " between them.
    ''' Nothing or an empty list means no WHERE clause.
    ''' </summary>
    Public Shared Function SELECT_FROM_TABLE(tableName As String, Optional conditionArray As ArrayList = Nothing, Optional limit As String = "") As DataTable
        Dim condition As String = ""
        If Not conditionArray Is Nothing Then
            If conditionArray.Count > 0 Then condition = Common.ArrayToString(conditionArray, " AND ")
        End If
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, condition, limit))
    End Function
    ''' <summary>
    ''' The Integer limit is converted to a String when passed on. The default 0 becomes "0", which
    ''' fails the "&gt; 0" test, so no LIMIT clause is added.
    ''' </summary>
    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String,
                                             orderByColumn As String, orderBy As OrderBY, Optional condition As String = "", Optional limit As Integer = 0) As DataTable
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition, limit))
    End Function
    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderBy As OrderBY,
                                             Optional conditionArray As ArrayList = Nothing, Optional limit As Integer = 0) As DataTable
        Dim condition As String = ""
        If Not conditionArray Is Nothing Then
            If conditionArray.Count > 0 Then condition = Common.ArrayToString(conditionArray, " AND ")
        End If
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition, limit))
    End Function
    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderBy As OrderBY,
                                             condition As String, limitIndex As Integer, limitLength As Integer) As DataTable
        ' The two numbers become "index,length", which renders as " LIMIT index, length". For
        ' example, 20 and 10 give " LIMIT 20, 10": skip 20 rows and return the next 10.
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition, String.Format("{0},{1}", limitIndex, limitLength)))
    End Function
    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderBy As OrderBY, conditionArray As ArrayList, limitIndex As Integer, limitLength As Integer) As DataTable
        Dim condition As String = ""
        If Not conditionArray Is Nothing Then
            If conditionArray.Count > 0 Then condition = Common.ArrayToString(conditionArray, " AND ")
        End If
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition, String.Format("{0},{1}", limitIndex, limitLength)))
    End Function
    ''' <summary>
    ''' LIMIT 0 returns no rows, but the filled DataTable still gets the table's columns and their
    ''' types.
    ''' </summary>
    Public Shared Function SELECT_FROM_TABLE_LIMIT_0(tableName As String) As DataTable
        ' to get the column names
        Return GetDataTable(String.Format("SELECT * FROM {0} LIMIT 0", tableName))
    End Function
    ''' <summary>
    ''' The row comes from NewRow and is never added to dt, so it is detached and holds only the
    ''' column defaults.
    ''' </summary>
    Public Shared Function SELECT_EMPTY_ROW_FROM_TABLE(tableName As String) As DataRow
        ' to get not initialized row with right fields
        Dim dt As DataTable = SELECT_FROM_TABLE_LIMIT_0(tableName)
        Return dt.NewRow
    End Function
    ''' <summary>
    ''' Returns the first row matching the raw conditions, or Nothing when no row matches or no open
    ''' connection exists.
    ''' </summary>
    Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, conditions As String, useOnlyConditions As Boolean) As DataRow
        Dim Dr As DataRow = Nothing
        Dim dt As DataTable = GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, conditions, ""))
        If dt.Rows.Count > 0 Then Dr = dt.Rows(0)
        Return Dr
    End Function
    ''' <summary>
    ''' Looks up one row by a single parameterised value in conditionField, which defaults to
    ''' "GUID". For example, ("users", "abc") runs "SELECT * FROM users WHERE GUID=:conditionValue"
    ''' with conditionValue = "abc". moreConditions is appended as raw SQL after AND.
    ''' </summary>
    Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, conditionValue As String, Optional conditionField As String = "GUID", Optional moreConditions As String = "") As DataRow
        Dim Dr As DataRow = Nothing
        Dim query As New StringBuilder
        query.AppendFormat("SELECT * FROM {0} WHERE {1}=:conditionValue", tableName, conditionField)
        If moreConditions > "" Then query.AppendFormat(" AND {0}", moreConditions)
        ' The parameter name matches ":conditionValue" in the query, minus the colon.
        Dim parameters As New List(Of FieldValue) From {New FieldValue("conditionValue", conditionValue)}
        Dim dt As DataTable = GetDataTable(query.ToString, parameters)
        If dt.Rows.Count > 0 Then Dr = dt.Rows(0)
        Return Dr
    End Function

    ''' <summary>
    ''' GetScalar returns Nothing when there is no open connection. Its result goes through
    ''' Common.NotNullValue with Integer as the target type.
    ''' </summary>
    Public Shared Function SELECT_COUNT_FROM_TABLE(tableName As String, condition As String) As Integer
        Dim query As New StringBuilder
        query.AppendFormat("SELECT COUNT(*) FROM {0}", tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        Return Common.NotNullValue(GetScalar(query), GetType(Integer))
    End Function

    ''' <summary>
    ''' fieldName is inserted as a SQL expression. Only the first column of the first result row
    ''' comes back, via ExecuteScalar, and it goes through Common.NotNullValue with fieldType.
    ''' </summary>
    Public Shared Function SELECT_SCALAR_FROM_TABLE(tableName As String, fieldName As String, condition As String, fieldType As Type) As Object
        Dim query As New StringBuilder
        query.AppendFormat("SELECT {0} FROM {1}", fieldName, tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        Return Common.NotNullValue(GetScalar(query), fieldType)
    End Function
    Public Shared Function SELECT_SCALAR_FROM_TABLE(query As String, fieldType As Type) As Object
        Return Common.NotNullValue(GetScalar(query), fieldType)
    End Function
    ' DELETE
    Public Shared Function DELETE_FROM_TABLE(tableName As String, GUID As String, Optional GUIDField As String = "GUID") As Boolean
        Dim query As New StringBuilder
        query.AppendFormat("DELETE FROM {0} WHERE {1}=:guidValue", tableName, GUIDField)
        Dim parameters As New List(Of FieldValue) From {New FieldValue("guidValue", GUID)}
        Return ExecuteCommand(query.ToString, parameters)
    End Function
    ''' <summary>
    ''' Each key becomes its own parameter, so three keys give "GUIDField IN (:p0,:p1,:p2)". Nothing
    ''' or an empty list returns False before any SQL is built.
    ''' </summary>
    Public Shared Function DELETE_FROM_TABLE(tableName As String, arrGUIDs As ArrayList, Optional GUIDField As String = "GUID") As Boolean
        If arrGUIDs Is Nothing Then Return False
        If arrGUIDs.Count = 0 Then Return False
        Dim parameters As New List(Of FieldValue)
        Dim query As String = String.Format("DELETE FROM {0} WHERE {1} IN ({2})", tableName, GUIDField, ParameterList(arrGUIDs, parameters))
        Return ExecuteCommand(query, parameters)
    End Function
    Public Shared Function DELETE_FROM_TABLE(tableName As String, condition As StringBuilder) As Boolean
        Dim query As New StringBuilder
        ' AppendFormat calls ToString on the StringBuilder, so the condition text is inserted as
        ' raw SQL.
        query.AppendFormat("DELETE FROM {0} WHERE {1}", tableName, condition)
        Return ExecuteCommand(query)
    End Function
    ' CLEAR table
    Public Shared Function CLEAR_TABLE(tableName As String) As Boolean
        Dim query As New StringBuilder
        ' TRUNCATE removes every row. Like the other ExecuteCommand callers, the result only shows
        ' whether the statement ran.
        query.AppendFormat("TRUNCATE TABLE {0}", tableName)
        Return ExecuteCommand(query)
    End Function
    Public Shared Function DROP_TABLE(tableName As String) As Boolean
        Dim query As New StringBuilder
        ' The table name is wrapped in backticks, so names that are MySQL reserved words still
        ' work here.
        query.AppendFormat("DROP TABLE `{0}`", tableName)
        Return ExecuteCommand(query)
    End Function

    ' GETDATA
    Public Shared Function GetDataTable(query As String) As DataTable
        Return GetDataTable(query, Nothing)
    End Function
    ''' <summary>
    ''' Runs the query under the lock and fills a new DataTable. It then replaces every cell with
    ''' Common.NotNullValue of that cell and its column type. With no open connection the table
    ''' comes back with no rows and no columns. Exceptions from Fill, such as a missing table,
    ''' propagate, and CheckTable relies on that.
    ''' </summary>
    Private Shared Function GetDataTable(query As String, parameters As List(Of FieldValue)) As DataTable
        Dim dt As New DataTable
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                Dim da As New UniDataAdapter(query, conn)
                AddParameters(da.SelectCommand, parameters)
                da.Fill(dt)
                ' Disposing the adapter here does not close the shared connection, which remains
                ' open for the next caller.
                da.Dispose()
            End If
        End SyncLock
        ' The per-cell pass runs after the lock is released because it touches only the local
        ' DataTable.
        For Each row As DataRow In dt.Rows
            For Each col As DataColumn In dt.Columns
                row(col.ColumnName) = Common.NotNullValue(row(col.ColumnName), col.DataType)
            Next
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Returns the first row, or Nothing for an empty result or when no connection is available.
    ''' </summary>
    Public Shared Function GetDataRow(query As String) As DataRow
        Dim dt As DataTable = GetDataTable(query)
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function
    Public Shared Function GetScalar(query As String) As Object
        Return GetScalar(query, Nothing)
    End Function
    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when no open connection is available.
    ''' The parameter overload is private because only internal helpers build FieldValue parameter
    ''' lists.
    ''' </summary>
    Private Shared Function GetScalar(query As String, parameters As List(Of FieldValue)) As Object
        Dim s As Object = Nothing
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                Dim cmd As New UniCommand(query, conn)
                AddParameters(cmd, parameters)
                s = cmd.ExecuteScalar
                cmd.Dispose()
            End If
        End SyncLock
        Return s
    End Function
    ''' <summary>
    ''' Collects the first column of every result row, in reader order. Unlike GetDataTable, values
    ''' are added as read, without Common.NotNullValue.
    ''' </summary>
    Public Shared Function GetArrayList(query As String) As ArrayList
        Dim lst As New ArrayList
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                Dim cmd As New UniCommand(query, conn)
                Dim dr As UniDataReader = cmd.ExecuteReader
                Try
                    While dr.Read
                        lst.Add(dr.GetValue(0))
                    End While
                Finally
                    ' The reader is closed in Finally, so the shared connection is released from
                    ' the reader even when Read or GetValue throws.
                    dr.Close()
                End Try
                cmd.Dispose()
            End If
        End SyncLock
        Return lst
    End Function
    ' EXECUTE Any command
    Public Shared Function ExecuteCommand(query As String) As Boolean
        Return ExecuteCommand(query, Nothing)
    End Function
    ''' <summary>
    ''' True means only that ExecuteNonQuery ran; the affected-row count is ignored. False means no
    ''' open connection, and exceptions from the command propagate.
    ''' </summary>
    Private Shared Function ExecuteCommand(query As String, parameters As List(Of FieldValue)) As Boolean
        Dim result As Boolean = False
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                Dim cmd As New UniCommand(query, conn)
                AddParameters(cmd, parameters)
                cmd.ExecuteNonQuery()
                result = True
                cmd.Dispose()
            End If
        End SyncLock
        Return result
    End Function
    Public Shared Function ExecuteCommand(query As StringBuilder) As Boolean
        Return ExecuteCommand(query.ToString)
    End Function
    ' SAVE ROW
    Public Shared Function SaveRow(tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
        Dim countUpdates As Integer = 0
        ' A String key is sent as the :guidValue parameter, while other types are formatted into
        ' the SQL. For example, guidField "ID" with guidValue 42 gives "ID=42". IIf evaluates both
        ' String.Format calls every time.
        Dim guidCondition As String = IIf(TypeOf guidValue Is String, String.Format("{0}=:guidValue", guidField), String.Format("{0}={1}", guidField, guidValue))
        Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, guidCondition)
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            Dim da As New UniDataAdapter(query, conn)
            If TypeOf guidValue Is String Then da.SelectCommand.Parameters.AddWithValue("guidValue", guidValue)
            Dim dt As New DataTable
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                ' FillSchema with SchemaType.Source brings the source's key and column metadata
                ' (types, AllowDBNull, auto-increment) into dt. SetRowValues reads this metadata,
                ' and the command builder uses the key to form UPDATE and DELETE statements.
                da.FillSchema(dt, SchemaType.Source)
                da.Fill(dt)
                SetRowValues(dt, tableName, forceInsert, fieldValues, guidField, guidValue)
                Dim dbCmdBuilder As New UniCommandBuilder(da)
                dbCmdBuilder.SetAllValues = False
                ' With ContinueUpdateOnError set, a row that fails to save gets a RowError instead
                ' of raising an exception. The failure shows up only as a lower count returned by
                ' Update.
                da.ContinueUpdateOnError = True
                da.InsertCommand = dbCmdBuilder.GetInsertCommand()
                da.UpdateCommand = dbCmdBuilder.GetUpdateCommand()
                da.DeleteCommand = dbCmdBuilder.GetDeleteCommand()
                ' Update returns the number of rows it wrote successfully, which decides the
                ' Boolean result.
                countUpdates = da.Update(dt)
                dt.AcceptChanges()
                dbCmdBuilder.Dispose() : da.Dispose()
            End If
        End SyncLock
        Return Not (countUpdates <= 0)
    End Function
    ''' <summary>
    ''' Same flow as the ArrayList overload, except the adapter is created only after the connection
    ''' is known to be open. This overload's SetRowValues also skips FieldValue names that have no
    ''' matching column.
    ''' </summary>
    Public Shared Function SaveRow(tableName As String, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
        Dim countUpdates As Integer = 0
        Dim guidCondition As String = IIf(TypeOf guidValue Is String, String.Format("{0}=:guidValue", guidField), String.Format("{0}={1}", guidField, guidValue))
        Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, guidCondition)
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                Dim da As New UniDataAdapter(query, conn)
                If TypeOf guidValue Is String Then da.SelectCommand.Parameters.AddWithValue("guidValue", guidValue)
                Dim dt As New DataTable
                da.FillSchema(dt, SchemaType.Source)
                da.Fill(dt)
                SetRowValues(dt, tableName, forceInsert, fieldValues, guidField, guidValue)
                Dim dbCmdBuilder As New UniCommandBuilder(da)
                dbCmdBuilder.SetAllValues = False
                da.ContinueUpdateOnError = True
                da.InsertCommand = dbCmdBuilder.GetInsertCommand()
                da.UpdateCommand = dbCmdBuilder.GetUpdateCommand()
                da.DeleteCommand = dbCmdBuilder.GetDeleteCommand()
                countUpdates = da.Update(dt)
                dt.AcceptChanges()
                dbCmdBuilder.Dispose() : da.Dispose()
            End If
        End SyncLock
        Return Not (countUpdates <= 0)
    End Function
    ''' <summary>
    ''' Turns each public property of T, as reported by TypeDescriptor, into a FieldValue named
    ''' after the property. It then runs the same upsert as the other overloads. For example, a type
    ''' with Name and Age properties yields FieldValue("Name", obj.Name) and FieldValue("Age",
    ''' obj.Age). Properties with no matching column are skipped by SetRowValues.
    ''' </summary>
    Public Shared Function SaveRow(Of T)(tableName As String, obj As T, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
        Dim fieldValues As New List(Of FieldValue)
        Dim propertyDescriptors = System.ComponentModel.TypeDescriptor.GetProperties(GetType(T))
        For Each propertyInfo As System.ComponentModel.PropertyDescriptor In propertyDescriptors
            fieldValues.Add(New FieldValue(propertyInfo.Name, propertyInfo.GetValue(obj)))
        Next
        Dim countUpdates As Integer = 0
        Dim guidCondition As String = IIf(TypeOf guidValue Is String, String.Format("{0}=:guidValue", guidField), String.Format("{0}={1}", guidField, guidValue))
        Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, guidCondition)
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                Dim da As New UniDataAdapter(query, conn)
                If TypeOf guidValue Is String Then da.SelectCommand.Parameters.AddWithValue("guidValue", guidValue)
                Dim dt As New DataTable
                da.FillSchema(dt, SchemaType.Source)
                da.Fill(dt)
                SetRowValues(dt, tableName, forceInsert, fieldValues, guidField, guidValue)
                Dim dbCmdBuilder As New UniCommandBuilder(da)
                dbCmdBuilder.SetAllValues = False
                da.ContinueUpdateOnError = True
                da.InsertCommand = dbCmdBuilder.GetInsertCommand()
                da.UpdateCommand = dbCmdBuilder.GetUpdateCommand()
                da.DeleteCommand = dbCmdBuilder.GetDeleteCommand()
                countUpdates = da.Update(dt)
                dt.AcceptChanges()
                dbCmdBuilder.Dispose() : da.Dispose()
            End If
        End SyncLock
        Return Not (countUpdates <= 0)
    End Function
    ' INSERT LIST
    Public Shared Function SaveMultiRows(tableName As String, records As List(Of List(Of FieldValue)), guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
        If records.Count = 0 Then Return False
        ' The SELECT exists mainly to obtain the schema. The key is compared with 0 for an Integer
        ' key type and with '' otherwise, for example "ID=0". Any existing row with that key value
        ' is loaded too, but left unchanged.
        Dim guidCondition As String = String.Format("{0}={1}", guidField, IIf(guidFieldType Is GetType(Integer), "0", "''"))
        Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, guidCondition)
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            Dim da As New UniDataAdapter(query, conn)
            Dim dt As New DataTable
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                da.FillSchema(dt, SchemaType.Mapped)
                da.Fill(dt)
                For Each itemRecord In records
                    ' Because forceInsert is True, SetRowValues first assigns a new GUID to a
                    ' String key column. A key value inside the record then replaces it, unless
                    ' that value is empty or already present in the table.
                    SetRowValues(dt, tableName, True, itemRecord, guidField, "")
                Next
                Dim dbCmdBuilder As New UniCommandBuilder(da)
                dbCmdBuilder.SetAllValues = False
                da.ContinueUpdateOnError = True
                da.InsertCommand = dbCmdBuilder.GetInsertCommand()
                da.UpdateCommand = dbCmdBuilder.GetUpdateCommand()
                da.DeleteCommand = dbCmdBuilder.GetDeleteCommand()
                countUpdates = da.Update(dt)
                dt.AcceptChanges()
                dbCmdBuilder.Dispose() : da.Dispose()
            End If
        End SyncLock
        Return (countUpdates > 0)
    End Function
    ''' <summary>
    ''' Bulk upsert by key. It loads all rows whose key appears in the records, through one
    ''' parameterised IN list. For each record it updates the matching loaded row, or adds a new row
    ''' when none matches, then saves everything with one Update call. Each record must contain a
    ''' FieldValue whose ColumnName equals guidField exactly (case-sensitive), because the result of
    ''' Find is dereferenced.
    ''' </summary>
    Public Shared Function UpdateMultiRows(tableName As String, records As List(Of List(Of FieldValue)), guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
        If records.Count = 0 Then Return False
        Dim item_guidField_values As New ArrayList
        For Each file_itemRecord As List(Of FieldValue) In records
            item_guidField_values.Add(file_itemRecord.Find(Function(x) x.ColumnName = guidField).Value)
        Next
        Dim guid_parameters As New List(Of FieldValue)
        ' ParameterList fills guid_parameters with p0, p1 and so on, and returns the matching
        ' placeholder list for the IN clause.
        Dim guid_field_values_str As String = ParameterList(item_guidField_values, guid_parameters)
        Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, String.Format("{0} IN ({1})", guidField, guid_field_values_str))
        SyncLock pDbConnectionLock
            Dim conn As UniConnection = GetDbConnection()
            Dim da As New UniDataAdapter(query, conn)
            AddParameters(da.SelectCommand, guid_parameters)
            Dim dt As New DataTable
            If Not conn Is Nothing AndAlso conn.State = ConnectionState.Open Then
                da.FillSchema(dt, SchemaType.Mapped)
                da.Fill(dt)
                For Each itemRecord In records
                    ' The key value is converted to a String here. SetRowValues_FOR_MultiUpdate
                    ' turns it back into a filter literal according to guidFieldType.
                    Dim itemGuidFieldValue As String = itemRecord.Find(Function(x) x.ColumnName = guidField).Value
                    SetRowValues_FOR_MultiUpdate(dt, tableName, itemRecord, guidField, itemGuidFieldValue, guidFieldType)
                Next
                Dim dbCmdBuilder As New UniCommandBuilder(da)
                dbCmdBuilder.SetAllValues = False
                da.ContinueUpdateOnError = True
                da.InsertCommand = dbCmdBuilder.GetInsertCommand()
                da.UpdateCommand = dbCmdBuilder.GetUpdateCommand()
                da.DeleteCommand = dbCmdBuilder.GetDeleteCommand()
                countUpdates = da.Update(dt)
                dt.AcceptChanges()
                dbCmdBuilder.Dispose() : da.Dispose()
            End If
        End SyncLock
        Return (countUpdates > 0)
    End Function

    ''' <summary>
    ''' Insert mode applies when the SELECT found no row or forceInsert is True; otherwise every
    ''' loaded row is updated. In insert mode a first pass over all columns sets defaults for the
    ''' key, createddate/changeddate, robotimestamp and every other column. A second pass then
    ''' writes the supplied values over them. This overload looks up every supplied column directly,
    ''' so each FieldValue name must exist in the table.
    ''' </summary>
    Private Shared Sub SetRowValues(ByRef DT As DataTable, tableName As String, forceInsert As Boolean, fieldValues As ArrayList, guidField As String, guidValue As Object)
        If DT.Rows.Count = 0 Or forceInsert Then
            Dim Dr As DataRow = DT.NewRow : Dim dc_type As Type
            For Each dc As DataColumn In DT.Columns
                dc_type = dc.DataType
                Select Case dc.ColumnName.ToLower
                    ' The key case is tested first, so a key column never receives the date or
                    ' robotimestamp handling. Names are compared in lower case on both sides.
                    Case guidField.ToLower
                        If dc_type Is GetType(String) Then
                            ' The comparison is late-bound on Object, so a Nothing guidValue
                            ' counts as "". Or evaluates both sides, and forceInsert always yields
                            ' a fresh GUID here.
                            If guidValue = "" Or forceInsert Then guidValue = Common.NewGUID(32)
                            Dr(dc) = guidValue
                        Else
                            ' A non-String key, such as an auto-increment integer, is left DBNull.
                            ' Allowing null in the local schema lets Rows.Add accept the row, and
                            ' the database supplies the value.
                            dc.AllowDBNull = True
                        End If
                    Case "createddate", "changeddate"
                        ' Now is local time. A column with one of these names but a non-DateTime
                        ' type is left at its default.
                        If dc_type Is GetType(DateTime) Then Dr(dc) = Now
                    Case "robotimestamp"
                        ' robotimestamp is left DBNull on insert. Allowing null locally keeps
                        ' Rows.Add from rejecting the row.
                        dc.AllowDBNull = True
                    Case Else
                        Dr(dc) = Common.NotNullValue(Dr(dc), dc_type)
                End Select
            Next
            For Each fv As FieldValue In fieldValues
                Dim columnName As String = fv.ColumnName
                Dim columnValue As Object = fv.Value
                columnValue = Common.NotNullValue(columnValue, DT.Columns(columnName).DataType)
                If fv.ColumnName.ToLower = guidField.ToLower Then
                    If DT.Columns(columnName).DataType Is GetType(String) Then
                        ' A String key supplied by the caller is replaced with a new GUID when it
                        ' is empty or CountRowsWithValue finds it already in the table. This query
                        ' runs while the lock is held, which works because the lock is re-entrant.
                        If columnValue = "" OrElse CountRowsWithValue(tableName, guidField, columnValue) > 0 Then columnValue = Common.NewGUID(32)
                    End If
                End If
                Dr(columnName) = columnValue
            Next
            DT.Rows.Add(Dr)
        Else
            '  UPDATE MODE
            For Each Dr As DataRow In DT.Rows
                Dim setRobotimestamp As Boolean = False
                For Each fv As FieldValue In fieldValues
                    Dim columnName As String = fv.ColumnName
                    Dim columnType As Type = DT.Columns(columnName).DataType
                    Dim columnValue As Object = fv.Value
                    Dr(columnName) = Common.NotNullValue(columnValue, columnType)
                    If columnName.ToLower = "robotimestamp" Then setRobotimestamp = True
                Next
                ' changeddate is always stamped on update, even when the caller supplied a value
                ' for it. robotimestamp is stamped only when the caller did not supply one.
                If DT.Columns.Contains("changeddate") Then Dr("changeddate") = Now
                If Not setRobotimestamp And DT.Columns.Contains("robotimestamp") Then Dr("robotimestamp") = Now
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same algorithm as the ArrayList overload, except FieldValue entries whose name has no column
    ''' in DT are skipped in both insert and update mode instead of being looked up.
    ''' </summary>
    Private Shared Sub SetRowValues(ByRef DT As DataTable, tableName As String, forceInsert As Boolean, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object)
        If DT.Rows.Count = 0 Or forceInsert Then
            Dim Dr As DataRow = DT.NewRow : Dim dc_type As Type
            For Each dc As DataColumn In DT.Columns
                dc_type = dc.DataType
                Select Case dc.ColumnName.ToLower
                    Case guidField.ToLower
                        If dc_type Is GetType(String) Then
                            If guidValue = "" Or forceInsert Then guidValue = Common.NewGUID(32)
                            Dr(dc) = guidValue
                        Else
                            dc.AllowDBNull = True
                        End If
                    Case "createddate", "changeddate"
                        If dc_type Is GetType(DateTime) Then Dr(dc) = Now
                    Case "robotimestamp"
                        dc.AllowDBNull = True
                    Case Else
                        Dr(dc) = Common.NotNullValue(Dr(dc), dc_type)
                End Select
            Next
            For Each fv As FieldValue In fieldValues
                Dim columnName As String = fv.ColumnName
                Dim columnValue As Object = fv.Value
                ' DataColumnCollection lookup by name returns Nothing for an unknown column.
                ' Skipping here lets callers, such as the generic SaveRow, pass extra properties.
                If DT.Columns(columnName) Is Nothing Then Continue For
                columnValue = Common.NotNullValue(columnValue, DT.Columns(columnName).DataType)
                If fv.ColumnName.ToLower = guidField.ToLower Then
                    If DT.Columns(columnName).DataType Is GetType(String) Then
                        If columnValue = "" OrElse CountRowsWithValue(tableName, guidField, columnValue) > 0 Then columnValue = Common.NewGUID(32)
                    End If
                End If
                Dr(columnName) = columnValue
            Next
            DT.Rows.Add(Dr)
        Else
            '  UPDATE MODE
            For Each Dr As DataRow In DT.Rows
                Dim setRobotimestamp As Boolean = False
                For Each fv As FieldValue In fieldValues
                    Dim columnName As String = fv.ColumnName
                    If DT.Columns(columnName) Is Nothing Then Continue For
                    Dim columnType As Type = DT.Columns(columnName).DataType
                    Dim columnValue As Object = fv.Value
                    Dr(columnName) = Common.NotNullValue(columnValue, columnType)
                    If columnName.ToLower = "robotimestamp" Then setRobotimestamp = True
                Next
                If DT.Columns.Contains("changeddate") Then Dr("changeddate") = Now
                If Not setRobotimestamp And DT.Columns.Contains("robotimestamp") Then Dr("robotimestamp") = Now
            Next
        End If
    End Sub

    Private Shared Sub SetRowValues_FOR_MultiUpdate(ByRef DT As DataTable, tableName As String, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object, guidFieldType As Type)
        ' Finds the loaded row for one key with DataTable.Select. An Integer key becomes "ID=5",
        ' and a String key is quoted with its single quotes doubled, for example
        ' "GUID='O''Brien'". IIf evaluates both branches, so CStr runs on the key even for an
        ' Integer key type.
        Dim records() As DataRow = DT.Select(String.Format("{0}={1}", guidField, IIf(guidFieldType Is GetType(Integer), guidValue, String.Format("'{0}'", CStr(guidValue).Replace("'", "''")))))
        If records.Length > 0 Then
            ' UPDATE MODE
            Dim Dr As DataRow = records(0)
            Dim setRobotimestamp As Boolean = False
            For Each fv As FieldValue In fieldValues
                Dim columnName As String = fv.ColumnName
                If Not DT.Columns(columnName) Is Nothing Then
                    Dim columnType As Type = DT.Columns(columnName).DataType
                    Dim columnValue As Object = fv.Value
                    Dr(columnName) = Common.NotNullValue(columnValue, columnType)
                    If columnName.ToLower = "robotimestamp" Then setRobotimestamp = True
                End If
            Next
            ' As in SetRowValues, changeddate is always refreshed, and robotimestamp only when the
            ' record did not set it.
            If DT.Columns.Contains("changeddate") Then Dr("changeddate") = Now
            If Not setRobotimestamp And DT.Columns.Contains("robotimestamp") Then Dr("robotimestamp") = Now
        Else
            ' INSERT MODE
            Dim Dr As DataRow = DT.NewRow : Dim dc_type As Type
            For Each dc As DataColumn In DT.Columns
                dc_type = dc.DataType
                Select Case dc.ColumnName.ToLower
                    Case guidField.ToLower
                        If dc_type Is GetType(String) Then
                            If guidValue = "" Then guidValue = Common.NewGUID(32)
                            Dr(dc) = guidValue
                        Else
                            dc.AllowDBNull = True
                        End If
                    Case "createddate", "changeddate"
                        If dc_type Is GetType(DateTime) Then Dr(dc) = Now
                    Case "robotimestamp"
                        dc.AllowDBNull = True
                    Case Else
                        Dr(dc) = Common.NotNullValue(Dr(dc), dc_type)
                End Select
            Next
            For Each fv As FieldValue In fieldValues
                Dim columnName As String = fv.ColumnName
                Dim columnValue As Object = fv.Value
                If DT.Columns(columnName) Is Nothing Then Continue For
                columnValue = Common.NotNullValue(columnValue, DT.Columns(columnName).DataType)
                If fv.ColumnName.ToLower = guidField.ToLower Then
                    If DT.Columns(columnName).DataType Is GetType(String) Then
                        If columnValue = "" OrElse CountRowsWithValue(tableName, guidField, columnValue) > 0 Then columnValue = Common.NewGUID(32)
                    End If
                End If
                Dr(columnName) = columnValue
            Next
            DT.Rows.Add(Dr)
        End If
    End Sub

    ''' <summary>
    ''' These StringBuilder overloads only convert the builder to text and call the String
    ''' overloads.
    ''' </summary>
    Public Shared Function GetDataTable(query As StringBuilder) As DataTable
        Return GetDataTable(query.ToString)
    End Function
    Public Shared Function GetScalar(query As StringBuilder) As Object
        Return GetScalar(query.ToString)
    End Function
    Public Shared Function GetArrayList(query As StringBuilder) As ArrayList
        Return GetArrayList(query.ToString)
    End Function
    ' COMMON
    Private Shared Sub AddParameters(cmd As UniCommand, parameters As List(Of FieldValue))
        If parameters Is Nothing Then Return
        For Each p As FieldValue In parameters
            cmd.Parameters.AddWithValue(p.ColumnName, If(p.Value, DBNull.Value))
        Next
    End Sub
    ''' <summary>
    ''' Appends one FieldValue per value to parameters and returns the comma-separated placeholders.
    ''' Numbering continues from parameters.Count, so a list already holding two entries gets p2 and
    ''' p3 and returns ":p2,:p3".
    ''' </summary>
    Private Shared Function ParameterList(values As ArrayList, parameters As List(Of FieldValue)) As String
        Dim names As New ArrayList
        For Each v As Object In values
            Dim name As String = "p" & parameters.Count.ToString
            parameters.Add(New FieldValue(name, v))
            names.Add(":" & name)
        Next
        Return String.Join(",", names.ToArray)
    End Function
    ''' <summary>
    ''' Counts rows whose fieldName equals value, using a parameter. SetRowValues calls it while it
    ''' already holds the lock.
    ''' </summary>
    Private Shared Function CountRowsWithValue(tableName As String, fieldName As String, value As Object) As Integer
        Dim query As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1}=:fieldValue", tableName, fieldName)
        Dim parameters As New List(Of FieldValue) From {New FieldValue("fieldValue", value)}
        Return Common.NotNullValue(GetScalar(query, parameters), GetType(Integer))
    End Function
    ''' <summary>
    ''' Builds "SELECT * FROM table", then an optional WHERE, then an optional LIMIT. A single-part
    ''' limit is used only if it is a number above zero: "10" gives " LIMIT 10", while "0" or "abc"
    ''' add nothing. A two-part limit such as "20,10" is written through unchecked as " LIMIT 20,
    ''' 10". Any other number of parts is ignored.
    ''' </summary>
    Private Shared Function QUERY_SELECT_FROM_TABLE(tableName As String, Optional condition As String = "", Optional limit As String = "") As String
        Dim query As New StringBuilder
        query.AppendFormat("SELECT * FROM {0}", tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        If limit > "" Then
            Dim limitParts() As String = Split(limit, ",")
            If limitParts.Length = 1 Then
                If IsNumeric(limitParts(0)) AndAlso CInt(limitParts(0)) > 0 Then query.AppendFormat(" LIMIT {0}", limit)
            ElseIf limitParts.Length = 2 Then
                query.AppendFormat(" LIMIT {0}, {1}", limitParts(0), limitParts(1))
            End If
        End If
        Return query.ToString
    End Function
    ''' <summary>
    ''' Clauses are appended in the order SQL requires: WHERE, then ORDER BY, then LIMIT. ORDER BY
    ''' is added only when both a sort order and a column are given, so ("name", DESC) gives " ORDER
    ''' BY name DESC".
    ''' </summary>
    Private Shared Function QUERY_SELECT_FROM_TABLE(tableName As String, columns As String,
                                                    orderByColumn As String, sortOrder As OrderBY, Optional condition As String = "", Optional limit As String = "") As String
        Dim query As New StringBuilder
        query.AppendFormat("SELECT {0} FROM {1}", columns, tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        If sortOrder <> OrderBY.NotSet And orderByColumn > "" Then query.AppendFormat(" ORDER BY {0} {1}", orderByColumn, [Enum].GetName(GetType(OrderBY), sortOrder))
        If limit > "" Then
            Dim limitParts() As String = Split(limit, ",")
            If limitParts.Length = 1 Then
                If IsNumeric(limitParts(0)) AndAlso CInt(limitParts(0)) > 0 Then query.AppendFormat(" LIMIT {0}", limit)
            ElseIf limitParts.Length = 2 Then
                query.AppendFormat(" LIMIT {0}, {1}", limitParts(0), limitParts(1))
            End If
        End If
        Return query.ToString
    End Function

    ' CREATE AND CHECK TABLES
    Public Enum dbTypes
        NotSet = -1
        MySQL = 0
        OleDB = 1
        SQLite = 2
        MSSQL = 3
    End Enum

    ''' <summary>
    ''' Schema checks always go to the MySQL implementation, whatever dbTypes value a connection
    ''' carries.
    ''' </summary>
    Public Shared Sub CheckDBTable(tableName As String, tableFields As ArrayList)
        MySQL.CheckDB.CheckTable(tableName, tableFields)
    End Sub

    Public Class MySQL
        Public Class CheckDB
            ''' <summary>
            ''' Holds the parts parsed from the server's version text. The MariaDb fields are filled
            ''' only when the text carries a MariaDB suffix.
            ''' </summary>
            Private Class MySqlServerVersion
                Friend Property MajorVersion As Integer
                Friend Property MinorVersion As Integer
                Friend Property PatchVersion As Integer
                Friend Property IsMariaDB As Boolean
                Friend Property MariaDbMajorVersion As Integer
                Friend Property MariaDbMinorVersion As Integer
                Friend Property MariaDbPatchVersion As Integer
            End Class
            ''' <summary>
            ''' Shared across all calls. GetFieldType, SetField and CreateTable read it without a
            ''' null check, so SetMySqlServerVersion must run first, as CheckTable does.
            ''' </summary>
            Private Shared pMySqlServerVersion As MySqlServerVersion
            ''' <summary>
            ''' Parses ServerVersion once per application. Parsing is repeated while MajorVersion is
            ''' still 0, for example after a call with no connection. Text of the form
            ''' "A.B.C-X.Y.Z-MariaDB" splits on "-" into three parts: A, B and C go to the MySQL
            ''' fields, IsMariaDB is set, and X, Y and Z go to the MariaDb fields.
            ''' </summary>
            Private Shared Sub SetMySqlServerVersion()
                If (pMySqlServerVersion Is Nothing) OrElse (pMySqlServerVersion.MajorVersion = 0) Then
                    pMySqlServerVersion = New MySqlServerVersion

                    Dim oDbConnection As UniConnection = GetDbConnection()
                    If Not oDbConnection Is Nothing Then
                        Dim strServerVersion As String = oDbConnection.ServerVersion
                        Dim aServerVersion() As String = Split(strServerVersion, "-")
                        Dim aMajor_Minor_Patch() As String = Split(aServerVersion(0), ".")
                        ' Each part is assigned only if IsNumeric accepts it. A missing or
                        ' non-numeric part leaves the field at 0.
                        If IsNumeric(aMajor_Minor_Patch(0)) Then pMySqlServerVersion.MajorVersion = CInt(aMajor_Minor_Patch(0))
                        If aMajor_Minor_Patch.Length > 1 AndAlso IsNumeric(aMajor_Minor_Patch(1)) Then pMySqlServerVersion.MinorVersion = CInt(aMajor_Minor_Patch(1))
                        If aMajor_Minor_Patch.Length > 2 AndAlso IsNumeric(aMajor_Minor_Patch(2)) Then pMySqlServerVersion.PatchVersion = CInt(aMajor_Minor_Patch(2))
                        '-------------------------------------------------------------------------------------------------------------------------------------------
                        If aServerVersion.Length > 2 Then
                            If aServerVersion(2) > "" Then
                                If aServerVersion(2).ToLower = "mariadb" Then
                                    pMySqlServerVersion.IsMariaDB = True
                                    Dim aMariaDbMajor_Minor_Patch() As String = Split(aServerVersion(1), ".")
                                    If IsNumeric(aMariaDbMajor_Minor_Patch(0)) Then pMySqlServerVersion.MariaDbMajorVersion = CInt(aMariaDbMajor_Minor_Patch(0))
                                    If aMariaDbMajor_Minor_Patch.Length > 1 AndAlso IsNumeric(aMariaDbMajor_Minor_Patch(1)) Then pMySqlServerVersion.MariaDbMinorVersion = CInt(aMariaDbMajor_Minor_Patch(1))
                                    If aMariaDbMajor_Minor_Patch.Length > 2 AndAlso IsNumeric(aMariaDbMajor_Minor_Patch(2)) Then pMySqlServerVersion.MariaDbPatchVersion = CInt(aMariaDbMajor_Minor_Patch(2))
                                End If
                            End If
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Makes a table match tableFields. Reading zero rows gives the existing columns, and
            ''' every field that is missing gets added with ALTER TABLE. Items of tableFields must
            ''' be TableField values.
            ''' </summary>
            Public Shared Sub CheckTable(tableName As String, tableFields As ArrayList)
                SetMySqlServerVersion()
                Dim dt_temp As DataTable = Nothing
                Try
                    ' IF TABLE IS NOW EXISTS AND NOT EXPECTED COLUMNS
                    dt_temp = SELECT_FROM_TABLE_LIMIT_0(tableName)
                    ' Check all column names is this source table
                    For Each field As TableField In tableFields
                        ' DataColumnCollection.Contains ignores case when no exact match exists,
                        ' so a difference only in letter case does not trigger an ALTER.
                        If Not dt_temp.Columns.Contains(field.fieldName) Then
                            ' add to db structure
                            AddField(tableName, field)
                        End If
                    Next
                Catch ex As Exception When dt_temp Is Nothing ' table not exists yet ... create it!
                    CreateTable(tableName, tableFields)
                End Try
            End Sub
            ''' <summary>
            ''' Returns one Column_name per row of MySQL's SHOW KEYS output for the PRIMARY index.
            ''' The list is empty when there is no primary key or no open connection.
            ''' </summary>
            Public Shared Function GetPrimaryKeys(tableName As String) As ArrayList
                GetPrimaryKeys = New ArrayList
                Dim sqlSHOWKEYS As String = String.Format("SHOW KEYS FROM {0} WHERE Key_name='PRIMARY'", tableName)
                Dim dtKeys As DataTable = GetDataTable(sqlSHOWKEYS)
                For Each dr As DataRow In dtKeys.Rows : GetPrimaryKeys.Add(dr("Column_name")) : Next
            End Function
            ''' <summary>
            ''' Replaces the primary key in a single ALTER TABLE that drops the current key and adds
            ''' one over keys. The keys are joined by Common.ArrayToString with ", " and backticks
            ''' as the extra arguments.
            ''' </summary>
            Public Shared Sub AddPrimaryKeys(tableName As String, keys As ArrayList)
                Dim sql As New StringBuilder
                sql.AppendFormat("ALTER TABLE `{0}`", tableName)
                sql.Append(" DROP PRIMARY KEY,")
                sql.AppendFormat(" ADD PRIMARY KEY ({0})", Common.ArrayToString(keys, ", ", "`", "`"))
                ExecuteCommand(sql)
            End Sub
            ''' <summary>
            ''' Each member name encodes a column type that GetFieldType splits on "_" into type,
            ''' length and modifier. Renaming a member changes the generated SQL, and the names must
            ''' keep that pattern.
            ''' </summary>
            Public Enum FieldType
                varchar_2
                varchar_3
                varchar_12
                varchar_17
                varchar_20
                varchar_32
                varchar_40
                varchar_45
                varchar_255

                tinyint_1_unsigned
                tinyint_2
                smallint_1_unsigned
                smallint_2_unsigned
                smallint_3_unsigned
                smallint_4_unsigned
                smallint_5_unsigned
                smallint_6_unsigned
                int_10_unsigned
                [double]

                timestamp
                [date]
                datetime

                text
                mediumtext

                blob
                mediumblob
                largeblob

            End Enum

            ''' <summary>
            ''' Uppercases the first part, wraps a numeric second part in parentheses, and appends
            ''' any third part after a space. For example, smallint_5_unsigned gives "SMALLINT(5)
            ''' UNSIGNED", varchar_255 gives "VARCHAR(255)" and [double] gives "DOUBLE".
            ''' </summary>
            Private Shared Function GetFieldType(fieldTypeValue As FieldType) As String
                Dim strType, strLength, strOptional As String
                Dim ar() As String = Split([Enum].GetName(GetType(FieldType), fieldTypeValue), "_")
                strType = "" : strLength = "" : strOptional = ""
                If ar.Length > 0 AndAlso ar(0) > "" Then strType = ar(0).ToUpper
                If ar.Length > 1 AndAlso IsNumeric(ar(1)) Then strLength = String.Format("({0})", ar(1))
                If ar.Length > 2 AndAlso ar(2) > "" Then strOptional = String.Format(" {0}", ar(2).ToUpper)

                If fieldTypeValue = FieldType.timestamp Then
                    If Not pMySqlServerVersion.IsMariaDB Then
                        ' Or and And are both evaluated without short-circuit. The test is true
                        ' for major at most 4, or for major at most 5 with minor at most 5.
                        ' MajorVersion 5 with MinorVersion 7 fails both, so a plain "TIMESTAMP"
                        ' results.
                        If pMySqlServerVersion.MajorVersion <= 4 Or (pMySqlServerVersion.MajorVersion <= 5 And pMySqlServerVersion.MinorVersion <= 5) Then
                            strLength = "(14)"
                        End If
                    End If
                End If

                Return String.Format("{0}{1}{2}", strType, strLength, strOptional)
            End Function

            ''' <summary>
            ''' Each SetField fragment ends with ",". When key columns exist, the PRIMARY KEY clause
            ''' follows the last comma; otherwise that trailing comma is removed. Fields id
            ''' (int_10_unsigned, key, auto-increment) and name (varchar_45) give "CREATE TABLE `t`
            ''' ( `id` INT(10) UNSIGNED NOT NULL AUTO_INCREMENT, `name` VARCHAR(45) NOT NULL,
            ''' PRIMARY KEY (...))", followed by the collation, charset and engine options.
            ''' </summary>
            Private Shared Function CreateTable(dbTable As String, tableFields As ArrayList) As Boolean
                Dim query As New StringBuilder
                query.AppendFormat("CREATE TABLE `{0}` (", dbTable)
                Dim primayKey_columns As New ArrayList
                For Each f As TableField In tableFields
                    query.Append(SetField(f))
                    If f.isPrimaryKey Then primayKey_columns.Add(f.fieldName)
                Next
                If primayKey_columns.Count > 0 Then
                    query.AppendFormat(" PRIMARY KEY ({0})", Common.ArrayToString(primayKey_columns, ",", "`", "`"))
                Else
                    query.Remove(query.Length - 1, 1)
                End If
                query.Append(")")
                query.Append(" COLLATE='utf8_general_ci'")
                query.Append(" CHARACTER SET='utf8'")
                ' TYPE= is written for major versions below 5 and ENGINE= otherwise. The storage
                ' engine is always MyISAM.
                query.AppendFormat(" {0}=MyISAM", IIf(pMySqlServerVersion.MajorVersion < 5, "TYPE", "ENGINE"))
                Return ExecuteCommand(query.ToString)
            End Function
            ''' <summary>
            ''' Builds one column definition with a trailing comma. TableField is a Structure passed
            ''' ByVal, so the defaults chosen below change only this call's copy, never the caller's
            ''' field.
            ''' </summary>
            Private Shared Function SetField(tf As TableField) As String
                Dim sb As New StringBuilder
                sb.AppendFormat(" `{0}`", tf.fieldName)
                sb.AppendFormat(" {0}", GetFieldType(tf.fieldType))
                ' Timestamp columns skip the NOT NULL and DEFAULT logic entirely. When major is
                ' above 5, or minor is above 5 within major 5, they get automatic
                ' CURRENT_TIMESTAMP default and update. Major 5 with minor 5 or lower gets the
                ' same clause prefixed by NULL. Major 4 or lower gets no extra clause.
                If tf.fieldType = FieldType.timestamp Then
                    If pMySqlServerVersion.MajorVersion > 4 Then
                        If pMySqlServerVersion.MajorVersion > 5 Or pMySqlServerVersion.MinorVersion > 5 Then
                            sb.Append(" DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP")
                        Else
                            sb.Append(" NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP")
                        End If
                    End If
                Else
                    If Not tf.allowNull Then
                        sb.Append(" NOT NULL")
                        ' A NOT NULL column without an explicit default gets one from its type.
                        ' Dates and datetimes get the value Common.MySqlDate returns for the fixed
                        ' date below, the numeric types get "0", and every other type gets no
                        ' DEFAULT clause.
                        If tf.defaultValue = "" Then
                            ' THIS IS A HACK FOR MySQL STRICT MODE SETTING
                            Select Case tf.fieldType
                                Case FieldType.[date] : tf.defaultValue = Common.MySqlDate(#12/31/1899#, False)
                                Case FieldType.datetime : tf.defaultValue = Common.MySqlDate(#12/31/1899#, True)
                                Case FieldType.tinyint_1_unsigned, FieldType.tinyint_2,
                                     FieldType.smallint_1_unsigned, FieldType.smallint_2_unsigned,
                                     FieldType.smallint_3_unsigned, FieldType.smallint_4_unsigned, FieldType.smallint_5_unsigned, FieldType.smallint_6_unsigned,
                                     FieldType.int_10_unsigned, FieldType.[double]
                                    tf.defaultValue = "0"
                                Case Else
                                    tf.defaultValue = ""
                            End Select
                        End If
                    End If
                    ' AUTO_INCREMENT takes the place of any DEFAULT. An auto-increment integer
                    ' whose default became "0" above therefore emits only AUTO_INCREMENT.
                    If tf.isAutoIncrement Then
                        sb.Append(" AUTO_INCREMENT")
                    Else
                        If tf.defaultValue <> "" Then sb.AppendFormat(" DEFAULT '{0}'", tf.defaultValue)
                    End If
                End If
                sb.Append(",")
                Return sb.ToString
            End Function
            ''' <summary>
            ''' Reuses SetField for the definition and trims its trailing comma. When addAfterField
            ''' is given, the new column is positioned after that column; otherwise MySQL appends it
            ''' at the end.
            ''' </summary>
            Private Shared Sub AddField(tableName As String, tf As TableField)
                Dim query As New StringBuilder
                query.AppendFormat("ALTER TABLE `{0}`", tableName)
                query.AppendFormat(" ADD {0}", SetField(tf).TrimEnd(","c))
                If tf.addAfterField > "" Then query.AppendFormat(" AFTER `{0}`", tf.addAfterField)
                ExecuteCommand(query.ToString)
            End Sub
            ''' <summary>
            ''' CHANGE renames and redefines a column in one statement, so the new type is required.
            ''' GetFieldType needs pMySqlServerVersion to be set already.
            ''' </summary>
            Private Sub RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, newFieldType As FieldType)
                Dim sql As String = String.Format("ALTER TABLE {0} CHANGE {1} {2} {3}", tableName, oldColumnName, newColumnName, GetFieldType(newFieldType))
                ExecuteCommand(sql)
            End Sub
            Private Sub DropColumn(tableName As String, columnName As String)
                Dim sql As String = String.Format("ALTER TABLE `{0}` DROP COLUMN `{1}`", tableName, columnName)
                ExecuteCommand(sql)
            End Sub

            ''' <summary>
            ''' Describes one column for CheckTable. addAfterField is used only when AddField alters
            ''' an existing table, and isPrimaryKey only by CreateTable. When allowNull is False,
            ''' SetField adds NOT NULL and, if needed, a default derived from the type.
            ''' </summary>
            Public Structure TableField
                Public fieldName As String
                Public fieldType As FieldType
                Public addAfterField As String
                Public allowNull As Boolean
                Public defaultValue As String
                Public isPrimaryKey As Boolean
                Public isAutoIncrement As Boolean
                Public Sub New(inFieldName As String, inFieldType As FieldType, inAddAfterField As String,
                       Optional inAllowNull As Boolean = False, Optional inDefaultValue As String = "", Optional inIsPrimaryKey As Boolean = False, Optional inIsAutoIncrement As Boolean = False)
                    fieldName = inFieldName
                    fieldType = inFieldType
                    addAfterField = inAddAfterField
                    allowNull = inAllowNull
                    defaultValue = inDefaultValue
                    isPrimaryKey = inIsPrimaryKey
                    isAutoIncrement = inIsAutoIncrement
                End Sub
            End Structure
        End Class
    End Class
End Class
