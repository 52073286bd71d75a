Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Data.OleDb
Imports Devart.Data.Universal
Imports ADOX

''' <summary>
''' Shared-only data-access front end. Every call looks up the session's connection from the list in
''' application state and hands the query to the MySQL, OleDB or SQLite nested class for that
''' connection's type. Those calls run under _dbConnectionLock, because the UniConnection objects in
''' that list are shared by all requests.
''' </summary>
Public Class SQL2___old

#Region "enums/structs"

    ''' <summary>
    ''' One entry of the connection list that ReadDbConnections builds and GetDbType and
    ''' GetDbConnection search. Index is matched against the session's connection index, and DBType
    ''' chooses the back end.
    ''' </summary>
    Structure STRUCT_DB_Connection
        Dim Index As Integer
        Dim ServerID As String
        Dim DBType As SQL2_unique_connection_at_application_level.dbTypes
        Dim Connection As UniConnection
        ''' <summary>
        ''' The UniConnection is created here but not opened. SaveDbConnections later reads its
        ''' ConnectionString back, so whatever string is passed in is what gets written to the
        ''' config file.
        ''' </summary>
        Sub New(_index As Integer, _serverId As String, _dbType As SQL2_unique_connection_at_application_level.dbTypes, _connectionString As String)
            Index = _index
            ServerID = _serverId
            DBType = _dbType
            Connection = New UniConnection(_connectionString)
        End Sub
    End Structure

    ''' <summary>
    ''' Column/value pair. Callers pass ArrayLists of these to SaveRow, and SetRowValues reads them.
    ''' The constructor already converts date values when the active connection is SQLite.
    ''' </summary>
    Structure FieldValue
        Dim ColumnName As String
        Dim Value As Object
        Sub New(inColumnName As String, inValue As Object)
            ColumnName = inColumnName
            Dim cn As String = ColumnName.ToLower
            ' GetDbType reads HttpContext.Current and the application-state connection list, so
            ' this constructor only works inside a request once that list has been stored.
            If GetDbType() = dbTypes.SQLite Then
                ' Matching is by substring of the lower-cased name. "Updated" becomes "updated",
                ' which contains "date", so its value is treated as a date just like "create_dt"
                ' or "mod_dt".
                If cn.IndexOf("timestamp") > -1 Or cn.IndexOf("date") > -1 Or cn = "create_dt" Or cn = "mod_dt" Then
                    ' A DBNull becomes the Date 1899-12-31, not a Julian number. SetRowValues
                    ' later converts that Date to Julian if the target column is Double. A Date
                    ' becomes a Julian value through Converts.DateToJulian. Any other value is
                    ' left as it is.
                    If inValue Is DBNull.Value Then inValue = New Date(1899, 12, 31) Else If TypeOf (inValue) Is Date Then inValue = Converts.DateToJulian(inValue)
                End If
            End If
            Value = inValue
        End Sub
    End Structure

    ''' <summary>
    ''' Pairs a Double column that holds Julian dates with a temporary Date column. GetDataTable and
    ''' GetDataRow fill the temporary column, remove the original, and give the temporary column the
    ''' original name.
    ''' </summary>
    Private Structure TempDataColumn
        Dim ColName As String
        Dim TempColName As String
        Sub New(inColName As String)
            ColName = inColName
            ' For example, "create_dt" gets the temporary name "TEMP_COL_create_dt".
            TempColName = String.Format("TEMP_COL_{0}", inColName)
        End Sub
    End Structure

    ''' <summary>
    ''' The members after NotSet count up from 0, so MySQL is 0, OleDB is 1 and SQLite is 2. Every
    ''' dispatcher's Select Case matches none of these when the type is NotSet, so nothing runs.
    ''' </summary>
    Enum dbTypes
        NotSet = -1
        MySQL
        OleDB
        SQLite
    End Enum

#End Region

#Region "write db logs"

    ''' <summary>
    ''' These are shared fields, so there is one value for the whole application process, not one
    ''' per request. DELETE_FROM_TABLE, CLEAR_TABLE and DROP_TABLE read them when they build a log
    ''' row.
    ''' </summary>
    Private Shared _writeDbLogs As Boolean = False
    Private Shared _dbLogsTableName As String = ""
    ''' <summary>
    ''' Written into the callerFunction column of each log row. It keeps its last value until it is
    ''' set again.
    ''' </summary>
    Private Shared _callerFunction As String = ""

    Public Shared WriteOnly Property WriteDbLogs As Boolean
        Set(value As Boolean)
            _writeDbLogs = value
        End Set
    End Property

    Public Shared WriteOnly Property DbLogsTableName As String
        Set(value As String)
            _dbLogsTableName = value
        End Set
    End Property

    Public Shared WriteOnly Property CallerFunction As String
        Set(value As String)
            _callerFunction = value
        End Set
    End Property

#End Region

#Region "appVars/sessVars"

    ''' <summary>
    ''' Application-state flag that CloseDbConnection reads. If it is False or missing, connections
    ''' stay open after each call so later requests can reuse them.
    ''' </summary>
    Public Const appVars_allowCloseDbConnection As String = "AppAllowCloseDbConnection"
    ''' <summary>
    ''' Must hold an ArrayList of STRUCT_DB_Connection before any query runs, because GetDbType and
    ''' GetDbConnection enumerate it on every call.
    ''' </summary>
    Public Const appVars_dbConnections As String = "AppDbConnections"

    ''' <summary>
    ''' Session key holding the integer Index of the connection this user works with. If it is
    ''' absent or session state is unavailable, the lookup uses index 0.
    ''' </summary>
    Public Const sessVars_dbConnectionIndex As String = "SessDbConnectionIndex"

    ' The connections in the application state serve every request: each call that uses one takes this lock.
    Private Shared ReadOnly _dbConnectionLock As New Object

#End Region

#Region "connection strings"

    ''' <summary>
    ''' Values are inserted as given. For example, ("db", 3306, "app", "u", "p", 15) gives
    ''' "provider=MySQL; Host=db; Port=3306; Database=app; User=u; Pwd=p; Connect Timeout=15;".
    ''' </summary>
    Public Shared Function BuildConnectionString_MYSQL(host As String, port As Integer, database As String, user As String, pwd As String, connectTimeout As Integer) As String
        Return String.Format("provider=MySQL; Host={0}; Port={1}; Database={2}; User={3}; Pwd={4}; Connect Timeout={5};", host, port, database, user, pwd, connectTimeout)
    End Function

    ''' <summary>
    ''' FailIfMissing=false makes SQLite create the database file on first open instead of failing.
    ''' </summary>
    Public Shared Function BuildConnectionString_SQLITE(dataSource As String) As String
        Return String.Format("provider=SQLite; FailIfMissing=false; Locking=Normal; Data Source={0};", dataSource)
    End Function

    ''' <summary>
    ''' OleDB.GetOleDBConnection turns this into an OleDbConnection string by replacing the exact
    ''' text "MS Access" with the Jet provider name. Changing the provider wording here would break
    ''' that replacement.
    ''' </summary>
    Public Shared Function BuildConnectionString_OLEDB(dataSource As String) As String
        Return String.Format("provider=MS Access; Data Source={0};", dataSource)
    End Function

#End Region

#Region "databases"

    ''' <summary>
    ''' Reads every db_connection element and turns it into a STRUCT_DB_Connection, keeping document
    ''' order. That order matters later, because the first entry is the fallback connection. A
    ''' missing file, a missing child element or a non-numeric index or type throws out of this
    ''' method.
    ''' </summary>
    Public Shared Function ReadDbConnections(IniConfigFilePath As String, rootNodeName As String) As ArrayList
        Dim XD As New XmlDocument
        XD.Load(IniConfigFilePath)
        Dim rootNode As XmlElement = XD.DocumentElement
        ' For example, rootNodeName "config" gives "/config/db_connections/db_connection". The
        ' path is absolute, so it is evaluated from the document root even though SelectNodes is
        ' called on the root element.
        Dim nodePath As String = String.Format("/{0}/db_connections/db_connection", rootNodeName)
        Dim nodeList As XmlNodeList = rootNode.SelectNodes(nodePath)
        Dim dbConnections As New ArrayList
        For Each node As XmlNode In nodeList
            ' InnerXml is converted to Integer implicitly, so any non-numeric text throws an
            ' InvalidCastException.
            Dim dbConnectionIndex As Integer = node.SelectSingleNode("index").InnerXml
            Dim dbServerId As String = node.SelectSingleNode("id").InnerText
            ' Stored as an integer in the file, then converted to the enum value with the same
            ' number.
            Dim dbConnectionType As Integer = node.SelectSingleNode("type").InnerXml
            Dim dbConnectionString As String = node.SelectSingleNode("connection_string").InnerText
            dbConnections.Add(New STRUCT_DB_Connection(dbConnectionIndex, dbServerId, dbConnectionType, dbConnectionString))
        Next
        Return dbConnections
    End Function

    ''' <summary>
    ''' Writes the whole connection list back to the config file, replacing the previous
    ''' db_connections content. Other elements under the root are kept when the file loads.
    ''' </summary>
    Public Shared Function SaveDbConnections(IniConfigFilePath As String, rootNodeName As String, dbConnections As ArrayList) As Boolean
        Dim XD As New XmlDocument
        Try
            ' A missing or unparseable file ends up in the Catch block, which recreates the file
            ' holding only an empty root element. Any other content that was in the file is lost.
            XD.Load(IniConfigFilePath)
        Catch ex As Exception
            ' File.Delete does not throw when the file is absent, so the missing-file case gets
            ' here too.
            File.Delete(IniConfigFilePath)
            Dim configWriter As New XmlTextWriter(IniConfigFilePath, Encoding.UTF8)
            configWriter.Formatting = Formatting.Indented
            configWriter.Indentation = 2
            ' WriteStartDocument(True) adds standalone="yes" to the XML declaration.
            configWriter.WriteStartDocument(True)
            configWriter.WriteStartElement(rootNodeName)
            configWriter.WriteEndElement()
            configWriter.WriteEndDocument()
            configWriter.Close()
            XD.Load(IniConfigFilePath)
        End Try

        Dim xpath As String = String.Format("/{0}/db_connections", rootNodeName)

        ' The node found by the next line is used without a null check, so this relies on
        ' XML.MakeXPath leaving an element at that path.
        XML.MakeXPath(XD, XD, xpath, "")
        Dim node = XD.SelectSingleNode(xpath)

        ' RemoveAll drops every existing child and attribute, so the saved list replaces the old
        ' one instead of being merged with it.
        node.RemoveAll()
        For Each c As STRUCT_DB_Connection In dbConnections
            Dim subNode As XmlNode = XD.CreateElement("db_connection")
            XML.MakeXPath(XD, subNode, "index", c.Index)
            XML.MakeXPath(XD, subNode, "id", c.ServerID)
            XML.MakeXPath(XD, subNode, "type", c.DBType)
            ' Saves the connection string held by the live UniConnection. ReadDbConnections reads
            ' it back from the same element name, so the two methods round-trip.
            XML.MakeXPath(XD, subNode, "connection_string", c.Connection.ConnectionString)
            node.AppendChild(subNode)
        Next
        XD.Save(IniConfigFilePath)
        ' The method only ever returns True. Load, write and save errors come out as exceptions.
        Return True
    End Function

    ''' <summary>
    ''' Finds the back-end type for the current session. Unlike GetDbConnection, the loop has no
    ''' Exit For, so if two entries share an Index the last one wins.
    ''' </summary>
    Public Shared Function GetDbType() As dbTypes
        Dim dbType As SQL2_unique_connection_at_application_level.dbTypes = SQL2_unique_connection_at_application_level.dbTypes.NotSet
        Dim app As HttpApplicationState = HttpContext.Current.Application
        Dim sessionIndex As Integer = 0
        Try
            ' Accessing Session throws when session state is unavailable, and a non-integer stored
            ' value fails to convert. Both cases are swallowed, leaving index 0.
            sessionIndex = HttpContext.Current.Session(sessVars_dbConnectionIndex)
        Catch

        End Try
        For Each cx As STRUCT_DB_Connection In app(appVars_dbConnections)
            If cx.Index = sessionIndex Then dbType = cx.DBType
        Next
        ' If no Index matches, the type of the first list entry is used, which is list position 0
        ' and not Index 0. For example, session index 3 with entries indexed 1 and 2 gives entry
        ' 1's type. An empty list leaves NotSet.
        If dbType = SQL2_unique_connection_at_application_level.dbTypes.NotSet And (CType(app(appVars_dbConnections), ArrayList).Count > 0) Then dbType = CType(CType(app(appVars_dbConnections), ArrayList)(0), STRUCT_DB_Connection).DBType
        Return dbType
    End Function

    ''' <summary>
    ''' Returns the shared UniConnection object from application state, the first entry whose Index
    ''' matches, or else the first entry in the list. It returns Nothing only when the list is
    ''' empty. Callers must check State afterwards, because a failed Open is swallowed and leaves
    ''' the connection closed.
    ''' </summary>
    Public Shared Function GetDbConnection(openDbConnection As Boolean) As UniConnection
        Dim dbConnectionDest As UniConnection = Nothing
        Dim app As HttpApplicationState = HttpContext.Current.Application
        Dim sessionIndex As Integer = 0
        Try
            sessionIndex = HttpContext.Current.Session(sessVars_dbConnectionIndex)
        Catch
        End Try
        For Each cx As STRUCT_DB_Connection In app(appVars_dbConnections)
            If cx.Index = sessionIndex Then
                dbConnectionDest = cx.Connection
                Exit For
            End If
        Next
        If dbConnectionDest Is Nothing And (CType(app(appVars_dbConnections), ArrayList).Count > 0) Then dbConnectionDest = CType(CType(app(appVars_dbConnections), ArrayList)(0), STRUCT_DB_Connection).Connection

        ' Only connections that are not already open are opened. Exceptions are discarded, so
        ' callers in the back-end classes test for ConnectionState.Open and quietly skip their
        ' work when it is not open.
        If openDbConnection And dbConnectionDest IsNot Nothing Then
            If dbConnectionDest.State <> ConnectionState.Open Then
                Try
                    dbConnectionDest.Open()
                Catch ex As Exception
                End Try
            End If
        End If
        Return dbConnectionDest
    End Function

    ''' <summary>
    ''' Opens only from the Closed or Broken state. Instead of throwing, a failure is handed back
    ''' through the ByRef exception argument. On success the argument is not touched, so callers
    ''' should pass in Nothing.
    ''' </summary>
    Public Shared Sub OpenDbConnection(dbConnection As UniConnection, ByRef exception As Exception)
        If (dbConnection.State = ConnectionState.Closed Or dbConnection.State = ConnectionState.Broken) Then
            Try
                dbConnection.Open()
            Catch ex As Exception
                exception = ex
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closing depends on the application-state flag: if it is missing or False, the connection is
    ''' left open for later calls. Exceptions from Close are ignored.
    ''' </summary>
    Private Shared Sub CloseDbConnection(ByRef dbConnection As UniConnection)
        Dim app As HttpApplicationState = HttpContext.Current.Application
        Dim closeConnection As Boolean = app(appVars_allowCloseDbConnection)
        If (closeConnection) Then
            Try
                dbConnection.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates an empty Jet database file with an ADOX Catalog. It returns True only when it
    ''' created the file. An existing file returns False and leaves err unchanged, and a creation
    ''' failure puts the exception message into err.
    ''' </summary>
    Public Shared Function CreateADODatabase(oleDbFilePath As String, ByRef err As String) As Boolean
        Dim FI As New FileInfo(oleDbFilePath)
        Dim result As Boolean = False
        If (Not FI.Exists) Then
            Try
                Dim CAT As New Catalog
                CAT.Create(" Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + oleDbFilePath)
                CAT = Nothing
                result = True
            Catch ex As Exception
                err = ex.Message
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Probes the session's connection under the shared lock. A closed or broken connection gets an
    ''' open-then-close round trip. A connection that is open or busy is counted as accessible
    ''' without a probe. An empty connection list, or a failed open, returns False.
    ''' </summary>
    Public Shared Function DbIsAccessible() As Boolean
        Dim result As Boolean = False
        SyncLock _dbConnectionLock
            Dim DbConnection As UniConnection = GetDbConnection(False)
            If DbConnection IsNot Nothing Then
                Try
                    If (DbConnection.State = ConnectionState.Closed Or DbConnection.State = ConnectionState.Broken) Then
                        DbConnection.Open()
                        ' Close is called directly here, not through CloseDbConnection, so the
                        ' probe returns the connection to the closed state it was found in
                        ' whatever the application flag says.
                        DbConnection.Close()
                    End If
                    result = True
                Catch

                End Try
            End If
        End SyncLock
        Return result
    End Function

#End Region

#Region "translate query"

    ''' <summary>
    ''' Rewrites a trailing LIMIT into Jet's TOP form. For example, "SELECT * FROM `t` WHERE a=1
    ''' LIMIT 5;" has the select part "SELECT * FROM `t` WHERE a=1" and the limit text "5", which
    ''' gives "SELECT TOP 5 * FROM `t` WHERE a=1".
    ''' </summary>
    Private Shared Function TranslateQueryForOleDB(query As String) As String
        Dim limitTextFound As String = " limit "
        ' Looks only at the first " limit " in the query, ignoring case. A match at position 0 is
        ' not treated as a limit.
        If query.ToLower.IndexOf(limitTextFound) > 0 Then
            Dim selectinstruction As String = Left(query, query.ToLower.IndexOf(limitTextFound))
            Dim limitinstruction As String = Right(query, query.Length - query.ToLower.IndexOf(limitTextFound) - limitTextFound.Length)
            limitinstruction = Replace(limitinstruction, " ", "")
            limitinstruction = Replace(limitinstruction, ";", "")
            ' If the remaining text is not numeric, the query is returned with its LIMIT clause
            ' unchanged.
            If IsNumeric(limitinstruction) Then
                Dim limit As Integer = CInt(limitinstruction)
                ' LIMIT 0 becomes TOP 1, so SELECT_FROM_TABLE_LIMIT_0 returns up to one row on
                ' Access instead of none.
                If limit = 0 Then limit = 1
                ' Only the first "SELECT " is replaced, ignoring case, and it needs the trailing
                ' space. Outer queries that start some other way keep no TOP.
                query = Replace(selectinstruction, "SELECT ", String.Format("SELECT TOP {0} ", limit), 1, 1, CompareMethod.Text)
            End If
        End If
        Return query
    End Function

    ''' <summary>
    ''' Passes the query through unchanged, because SQLite accepts the LIMIT and backtick syntax the
    ''' rest of this class writes.
    ''' </summary>
    Private Shared Function TranslateQueryForSQLite(query As String) As String
        Return query
    End Function

#End Region

#Region "SELECT_FROM_TABLE"

    ''' <summary>
    ''' The condition is raw SQL placed after WHERE. An empty string, or Nothing, selects every row.
    ''' </summary>
    Public Shared Function SELECT_FROM_TABLE(tableName As String, Optional condition As String = "") As DataTable
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, condition))
    End Function

    ''' <summary>
    ''' No ORDER BY is added unless both a direction other than NotSet and a column are given.
    ''' </summary>
    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderBy As OrderBY, Optional condition As String = "") As DataTable
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition))
    End Function

    ''' <summary>
    ''' Used for its columns rather than its rows: CheckTable uses it to list a table's columns, and
    ''' SELECT_EMPTY_ROW_FROM_TABLE uses it to build a blank row.
    ''' </summary>
    Public Shared Function SELECT_FROM_TABLE_LIMIT_0(tableName As String) As DataTable
        Dim query As String = String.Format("SELECT * FROM `{0}` LIMIT 0", tableName)
        Return GetDataTable(query)
    End Function

    ''' <summary>
    ''' The row is not added to its table, so the caller must add it. On SQLite, date-named Double
    ''' columns have already become Date columns in this row's schema through GetDataTable.
    ''' </summary>
    Public Shared Function SELECT_EMPTY_ROW_FROM_TABLE(tableName As String) As DataRow
        Dim DT As DataTable = SELECT_FROM_TABLE_LIMIT_0(tableName)
        Return DT.NewRow()
    End Function

    ''' <summary>
    ''' Returns the first matching row, or Nothing when no row matches. The row stays attached to
    ''' the DataTable it came from.
    ''' </summary>
    Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, conditions As String, useOnlyConditions As Boolean) As DataRow
        Dim result As DataRow = Nothing
        Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, conditions)
        Dim DT As DataTable = GetDataTable(query)
        If DT.Rows.Count > 0 Then result = DT.Rows(0)
        Return result
    End Function

    ''' <summary>
    ''' Builds "field=value". The value is quoted, with single quotes doubled, when it is not
    ''' numeric or when the field name contains "guid". For example, ("u","42","id") gives id=42,
    ''' ("u","42") gives GUID='42', and "O'Brien" becomes 'O''Brien'.
    ''' </summary>
    Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, conditionValue As String, Optional conditionField As String = "GUID", 
                                                 Optional moreConditions As String = "") As DataRow
        Dim result As DataRow = Nothing
        Dim query As New StringBuilder
        If Not IsNumeric(conditionValue) Or conditionField.ToLower.IndexOf("guid") > -1 Then conditionValue = String.Format("'{0}'", Replace(conditionValue, "'", "''"))
        query.AppendFormat("SELECT * FROM `{0}` WHERE {1}={2}", tableName, conditionField, conditionValue)
        ' Extra conditions are raw SQL joined with AND.
        If moreConditions > "" Then query.AppendFormat(" AND {0}", moreConditions)
        Dim DT As DataTable = GetDataTable(query.ToString)
        If DT.Rows.Count > 0 Then result = DT.Rows(0)
        Return result
    End Function

    Public Shared Function SELECT_COUNT_FROM_TABLE(tableName As String, condition As String) As Integer
        Dim query As New StringBuilder
        query.AppendFormat("SELECT COUNT(*) FROM `{0}`", tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        ' The raw scalar is passed through Common.NotNullValue as an Integer.
        Return Common.NotNullValue(GetScalar(query), GetType(Integer))
    End Function

    Public Shared Function SELECT_SCALAR_FROM_TABLE(tableName As String, fieldName As String, condition As String, fieldType As Type) As Object
        Dim query As New StringBuilder
        ' fieldName is inserted as an expression, so it may be a function call such as MAX(col) as
        ' well as a plain column.
        query.AppendFormat("SELECT {0} FROM `{1}`", fieldName, tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        Return Common.NotNullValue(GetScalar(query), fieldType)
    End Function

    Public Shared Function SELECT_SCALAR_FROM_TABLE(query As String, fieldType As Type) As Object
        Return Common.NotNullValue(GetScalar(query), fieldType)
    End Function

#End Region

#Region "DELETE/CLEAR/DROP TABLE"

    ''' <summary>
    ''' Uses the same quoting rule as SELECT_ROW_FROM_TABLE: a numeric value is left unquoted unless
    ''' the field name contains "guid".
    ''' </summary>
    Public Shared Function DELETE_FROM_TABLE(tableName As String, GUID As String, Optional GUIDField As String = "GUID") As Boolean
        Dim query As New StringBuilder
        If Not IsNumeric(GUID) Or GUIDField.ToLower.IndexOf("guid") > -1 Then GUID = String.Format("'{0}'", Replace(GUID, "'", "''"))
        query.AppendFormat("DELETE FROM `{0}` WHERE {1}={2}", tableName, GUIDField, GUID)
        ' The log row is written before the command runs, so a delete that fails still leaves a
        ' log entry.
        If _writeDbLogs Then WRITE_DB_LOG("", _callerFunction, tableName, query.ToString)
        Return ExecuteCommand(query)
    End Function

    ''' <summary>
    ''' Removes every row but keeps the table and its structure, unlike DROP_TABLE.
    ''' </summary>
    Public Shared Function CLEAR_TABLE(tableName As String) As Boolean
        Dim query As New StringBuilder
        query.AppendFormat("DELETE FROM `{0}`", tableName)
        If _writeDbLogs Then WRITE_DB_LOG("", _callerFunction, tableName, query.ToString)
        Return ExecuteCommand(query)
    End Function

    Public Shared Function DROP_TABLE(tableName As String) As Boolean
        Dim query As New StringBuilder
        query.AppendFormat("DROP TABLE `{0}`", tableName)
        If _writeDbLogs Then WRITE_DB_LOG("", _callerFunction, tableName, query.ToString)
        Return ExecuteCommand(query)
    End Function

    ''' <summary>
    ''' Stores one log row through the SaveRow of SQL2_unique_connection_at_application_level, using
    ''' that class's FieldValue type. Each log row gets a fresh 32-character GUID from
    ''' Common.NewGUID. Any exception is swallowed, so logging never stops the delete, clear or drop
    ''' it reports on. In that case the method ends without a Return and gives False.
    ''' </summary>
    Private Shared Function WRITE_DB_LOG(agentGUID As String, caller As String, dbTable As String, sqlQuery As String) As Boolean
        Try
            Dim sqlFields As New ArrayList
            Dim _GUID As String = Common.NewGUID(32)
            sqlFields.Add(New SQL2_unique_connection_at_application_level.FieldValue("GUID", _GUID))
            sqlFields.Add(New SQL2_unique_connection_at_application_level.FieldValue("agentGUID", agentGUID))
            sqlFields.Add(New SQL2_unique_connection_at_application_level.FieldValue("callerFunction", caller))
            sqlFields.Add(New SQL2_unique_connection_at_application_level.FieldValue("dbTable", dbTable))
            sqlFields.Add(New SQL2_unique_connection_at_application_level.FieldValue("sqlQuery", sqlQuery))
            Return SQL2_unique_connection_at_application_level.SaveRow(_dbLogsTableName, sqlFields, "GUID", _GUID, False)
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "GetDataTable, GetDataRow, GetScalar, GetArrayList, ExecuteCommand"

    ''' <summary>
    ''' Runs a query on the session's back end under the lock, then post-processes the local table
    ''' outside it. Every cell goes through Common.NotNullValue for its column type, and on SQLite,
    ''' Julian Double columns with date-like names become real Date columns.
    ''' </summary>
    Public Shared Function GetDataTable(query As String) As DataTable
        Dim DT As DataTable = Nothing
        Dim dbType As dbTypes = GetDbType()
        SyncLock _dbConnectionLock
            Select Case dbType
                Case dbTypes.MySQL
                    DT = MySQL.GetDataTable(query)
                Case dbTypes.OleDB
                    DT = OleDB.GetDataTable(TranslateQueryForOleDB(query))
                Case dbTypes.SQLite
                    DT = SQLite.GetDataTable(TranslateQueryForSQLite(query))
            End Select
        End SyncLock

        ' DC is the live column collection, so the temporary Date columns added below also appear
        ' in it during the row loop.
        Dim DC As DataColumnCollection = DT.Columns
        Dim TempCols As New ArrayList
        If dbType = dbTypes.SQLite Then
            For Each Column As DataColumn In DC
                If Column.DataType Is GetType(Double) Then
                    ' Candidates are Double columns whose lower-cased name contains "timestamp" or
                    ' "date", or is exactly lastlogin, validuntil, create_dt or mod_dt. A date
                    ' stored as TEXT is not touched.
                    If Column.ColumnName.ToLower.IndexOf("timestamp") > -1 Or Column.ColumnName.ToLower.IndexOf("date") > -1 Or
                        Column.ColumnName.ToLower = "lastlogin" Or Column.ColumnName.ToLower = "validuntil" Or Column.ColumnName.ToLower = "create_dt" Or Column.ColumnName.ToLower = "mod_dt" Then TempCols.Add(New TempDataColumn(Column.ColumnName))
                End If
            Next

            For Each TC As TempDataColumn In TempCols
                DT.Columns.Add(New DataColumn(TC.TempColName, GetType(Date)))
            Next
        End If

        For Each Row As DataRow In DT.Rows
            For Each Column As DataColumn In DC
                ' For each row the original columns come before the appended temporary columns.
                ' That means a temporary Date cell is filled first and only then passed through
                ' NotNullValue.
                Row(Column.ColumnName) = Common.NotNullValue(Row(Column.ColumnName), Column.DataType)

                If dbType = dbTypes.SQLite And Column.DataType Is GetType(Double) And TempCols.Count > 0 Then
                    For Each TC As TempDataColumn In TempCols
                        If TC.ColName = Column.ColumnName Then
                            ' The Julian value is converted after NotNullValue has replaced any
                            ' null for the Double type.
                            Row(TC.TempColName) = Converts.JulianToDate(Row(Column.ColumnName))
                        End If
                    Next
                End If
            Next
        Next

        For Each TC As TempDataColumn In TempCols
            ' The original column is removed and the temporary one takes its name. The converted
            ' columns therefore move to the end of the column order, which matters for code that
            ' reads columns by position.
            DT.Columns.Remove(TC.ColName)
            DT.Columns(TC.TempColName).ColumnName = TC.ColName
        Next

        Return DT
    End Function

    ''' <summary>
    ''' Returns the first row of the query, or Nothing when there are no rows, after GetDataTable
    ''' has done its conversions. This second pass matches only Double columns whose names contain
    ''' "timestamp" or "date", which is a narrower set than GetDataTable uses.
    ''' </summary>
    Public Shared Function GetDataRow(query As String) As DataRow
        Dim result As DataRow = Nothing
        Dim DT As DataTable = GetDataTable(query)
        If DT.Rows.Count > 0 Then
            result = DT.Rows(0)

            Dim DC As DataColumnCollection = DT.Columns
            Dim TempCols As New ArrayList
            Dim dbType As dbTypes = GetDbType()
            If dbType = dbTypes.SQLite Then
                For Each Column As DataColumn In DC
                    If Column.DataType Is GetType(Double) Then
                        If Column.ColumnName.ToLower.IndexOf("timestamp") > -1 Or Column.ColumnName.ToLower.IndexOf("date") > -1 Then
                            TempCols.Add(New TempDataColumn(Column.ColumnName))
                        End If
                    End If
                Next

                For Each TC As TempDataColumn In TempCols
                    DT.Columns.Add(New DataColumn(TC.TempColName, GetType(Date)))
                Next
            End If

            For Each Column As DataColumn In DC
                result(Column.ColumnName) = Common.NotNullValue(result(Column.ColumnName), Column.DataType)

                If dbType = dbTypes.SQLite And Column.DataType Is GetType(Double) And TempCols.Count > 0 Then
                    For Each TC As TempDataColumn In TempCols
                        If TC.ColName = Column.ColumnName Then
                            result(TC.TempColName) = Converts.JulianToDate(result(Column.ColumnName))
                        End If
                    Next
                End If
            Next

            For Each TC As TempDataColumn In TempCols
                DT.Columns.Remove(TC.ColName)
                DT.Columns(TC.TempColName).ColumnName = TC.ColName
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when no back-end type is set or the connection could not be opened. The
    ''' SQLite branch may also turn a date-like scalar into a Date.
    ''' </summary>
    Public Shared Function GetScalar(query As String) As Object
        Dim result As Object = Nothing
        Dim dbType As dbTypes = GetDbType()
        SyncLock _dbConnectionLock
            Select Case dbType
                Case dbTypes.MySQL
                    result = MySQL.GetScalar(query)
                Case dbTypes.OleDB
                    result = OleDB.GetScalar(TranslateQueryForOleDB(query))
                Case dbTypes.SQLite
                    result = SQLite.GetScalar(TranslateQueryForSQLite(query))
            End Select
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Collects the first column of every row. The OleDB, MySQL and SQLite versions return an empty
    ''' list when they run but cannot open a connection.
    ''' </summary>
    Public Shared Function GetArrayList(query As String) As ArrayList
        Dim result As ArrayList = Nothing
        Dim dbType As dbTypes = GetDbType()
        SyncLock _dbConnectionLock
            Select Case dbType
                Case dbTypes.MySQL
                    result = MySQL.GetArrayList(query)
                Case dbTypes.OleDB
                    result = OleDB.GetArrayList(TranslateQueryForOleDB(query))
                Case dbTypes.SQLite
                    result = SQLite.GetArrayList(TranslateQueryForSQLite(query))
            End Select
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Returns True only after the command has run. Exceptions from the back end pass through the
    ''' lock, which SyncLock releases on exit.
    ''' </summary>
    Public Shared Function ExecuteCommand(query As String) As Boolean
        Dim result As Boolean = False
        Dim dbType As dbTypes = GetDbType()
        SyncLock _dbConnectionLock
            Select Case dbType
                Case dbTypes.MySQL
                    result = MySQL.ExecuteCommand(query)
                Case dbTypes.OleDB
                    result = OleDB.ExecuteCommand(TranslateQueryForOleDB(query))
                Case dbTypes.SQLite
                    result = SQLite.ExecuteCommand(TranslateQueryForSQLite(query))
            End Select
        End SyncLock
        Return result
    End Function

#End Region

#Region "SaveRow"

    ''' <summary>
    ''' Inserts or updates the rows whose guidField equals guidValue. The back end selects them,
    ''' SetRowValues fills or creates a row, and a command builder writes the changes. The result is
    ''' True when the adapter reports at least one affected row.
    ''' </summary>
    Public Shared Function SaveRow(tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
        Dim result As Boolean = False
        Dim dbType As dbTypes = GetDbType()
        SyncLock _dbConnectionLock
            Select Case dbType
                Case dbTypes.MySQL
                    result = MySQL.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
                Case dbTypes.OleDB
                    result = OleDB.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
                Case dbTypes.SQLite
                    result = SQLite.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
            End Select
        End SyncLock
        Return result
    End Function

#End Region

#Region "SaveMultiRow"

    ''' <summary>
    ''' insertTableRows is an ArrayList of ArrayLists of FieldValue, one inner list per new row.
    ''' Every row is inserted and countUpdates gets the number of rows written. With an empty list,
    ''' the back ends return False without changing countUpdates.
    ''' </summary>
    Public Shared Function SaveMultiRow(tableName As String, insertTableRows As ArrayList, guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
        Dim result As Boolean = False
        Dim dbType As dbTypes = GetDbType()
        SyncLock _dbConnectionLock
            Select Case dbType
                Case dbTypes.MySQL
                    result = MySQL.SaveMultiRows(dbType, tableName, insertTableRows, guidField, guidFieldType, countUpdates)
                Case dbTypes.OleDB
                    result = OleDB.SaveMultiRows(dbType, tableName, insertTableRows, guidField, guidFieldType, countUpdates)
                Case dbTypes.SQLite
                    result = SQLite.SaveMultiRows(dbType, tableName, insertTableRows, guidField, guidFieldType, countUpdates)
            End Select
        End SyncLock
        Return result
    End Function

#End Region

#Region "SaveRow SaveMultiRow support functions"

    ''' <summary>
    ''' Works in two modes. When no row matched, or forceInsert is set, it builds one new row with
    ''' default values and then applies fieldValues. Otherwise it applies fieldValues to every row
    ''' that matched. Each FieldValue column must exist in DT, because an unknown name makes
    ''' DT.Columns(columnName) Nothing.
    ''' </summary>
    Private Shared Sub SetRowValues(ByRef DT As DataTable, dbType As dbTypes, tableName As String, forceInsert As Boolean, fieldValues As ArrayList, guidField As String, guidValue As Object)
        If DT.Rows.Count = 0 Or forceInsert Then
            Dim Row As DataRow = DT.NewRow()
            For Each Column As DataColumn In DT.Columns
                Dim columnType As Type = Column.DataType
                Dim columnName As String = Column.ColumnName.ToLower
                If columnName = guidField.ToLower Then
                    If columnType Is GetType(String) Then
                        ' A string key keeps the given guidValue unless that value is empty or
                        ' forceInsert is set, in which case a new 32-character GUID is used. A
                        ' non-string key column is instead allowed to be null and is left empty.
                        If guidValue = "" Or forceInsert Then guidValue = Common.NewGUID(32)
                        Row(Column) = guidValue
                    Else
                        Column.AllowDBNull = True
                    End If
                ElseIf columnName = "createddate" Or columnName = "changeddate" Then
                    If columnType Is GetType(Date) Then
                        Row(Column) = Now()
                    ElseIf columnType Is GetType(Double) Then
                        Row(Column) = Converts.DateToJulian(Now())
                    End If
                ElseIf columnName = "robotimestamp" Then
                    ' robotimestamp is left null on MySQL, gets the current Julian time on SQLite,
                    ' and is left at its default on OleDB.
                    If dbType = dbTypes.MySQL Then
                        Column.AllowDBNull = True
                    ElseIf dbType = dbTypes.SQLite Then
                        Row(Column) = Converts.DateToJulian(Now())
                    End If
                Else
                    Row(Column) = Common.NotNullValue(Row(Column), columnType)
                End If
            Next
            For Each FV As SQL2___old.FieldValue In fieldValues
                Dim columnName As String = FV.ColumnName
                Dim value = FV.Value
                ' A Date headed for a Double column is stored as a Julian number, matching how
                ' GetDataTable reads it back.
                If TypeOf value Is Date And DT.Columns(columnName).DataType Is GetType(Double) Then value = Converts.DateToJulian(value)
                value = Common.NotNullValue(value, DT.Columns(columnName).DataType)
                If FV.ColumnName.ToLower = guidField.ToLower Then
                    If DT.Columns(columnName).DataType Is GetType(String) Then
                        ' If the supplied key for a string key column is empty, or already exists
                        ' in the table, it is replaced with a new GUID. A duplicate key on insert
                        ' therefore makes a new row instead of failing. The count query takes
                        ' _dbConnectionLock again on this same thread, which SyncLock allows.
                        If value = "" OrElse SELECT_COUNT_FROM_TABLE(tableName, String.Format("{0}='{1}'", guidField, Replace(CStr(value), "'", "''"))) > 0 Then value = Common.NewGUID(32)
                    End If
                End If
                Row(columnName) = value
            Next
            DT.Rows.Add(Row)
        Else
            ' In update mode every matching row gets the same values. No key check or default
            ' filling happens here.
            For Each Row As DataRow In DT.Rows
                For Each FV As SQL2___old.FieldValue In fieldValues
                    Dim columnName As String = FV.ColumnName
                    Dim columnType As Type = DT.Columns(columnName).DataType
                    Dim value = FV.Value
                    ' Any FieldValue whose column name contains "timestamp" is overwritten with
                    ' the current time, whatever the caller supplied. For example, lastTimestamp
                    ' becomes Now.
                    If FV.ColumnName.ToLower.IndexOf("timestamp") > -1 Then value = Now
                    If TypeOf value Is Date And columnType Is GetType(Double) Then value = Converts.DateToJulian(value)
                    value = Common.NotNullValue(value, columnType)
                    Row(columnName) = value
                Next
            Next
        End If
    End Sub

#End Region

#Region "private SELECT query support functions"

    ''' <summary>
    ''' The StringBuilder overloads just pass the built text on to the string versions.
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

#End Region

#Region "private ExecuteCommand query support functions"

    Public Shared Function ExecuteCommand(query As StringBuilder) As Boolean
        Return ExecuteCommand(query.ToString)
    End Function

#End Region

#Region "create query to SELECT"

    ''' <summary>
    ''' For example, ("t", "a=1") gives "SELECT * FROM `t` WHERE a=1". The table name is quoted with
    ''' backticks and the condition is not.
    ''' </summary>
    Private Shared Function QUERY_SELECT_FROM_TABLE(tableName As String, Optional condition As String = "") As String
        Dim query As New StringBuilder
        query.AppendFormat("SELECT * FROM `{0}`", tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        Return query.ToString
    End Function

    Private Shared Function QUERY_SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderDirection As OrderBY, Optional condition As String = "") As String
        Dim query As New StringBuilder
        query.AppendFormat("SELECT {0} FROM `{1}`", columns, tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        ' The enum member name is used as the SQL keyword. For example, ("name", DESC) appends "
        ' ORDER BY name DESC", so renaming ASC or DESC would change the SQL.
        If orderDirection <> OrderBY.NotSet And orderByColumn > "" Then query.AppendFormat(" ORDER BY {0} {1}", orderByColumn, System.Enum.GetName(GetType(OrderBY), orderDirection))
        Return query.ToString
    End Function

#End Region

    Enum OrderBY
        ''' <summary>
        ''' NotSet is the default value of the enum, so an unset direction adds no ORDER BY.
        ''' </summary>
        NotSet = 0
        ASC = 1
        DESC = 2
    End Enum

#Region "DB table structure check"

    ''' <summary>
    ''' tableFields must hold TableField values from the CheckDB class of the active back end,
    ''' because each CheckTable casts every element to its own TableField type.
    ''' </summary>
    Public Shared Sub CheckDBTable(tableName As String, tableFields As ArrayList)
        SyncLock _dbConnectionLock
            Select Case GetDbType()
                Case dbTypes.MySQL
                    MySQL.CheckDB.CheckTable(tableName, tableFields)
                Case dbTypes.OleDB
                    OleDB.CheckDB.CheckTable(tableName, tableFields)
                Case dbTypes.SQLite
                    SQLite.CheckDB.CheckTable(tableName, tableFields)
            End Select
        End SyncLock
    End Sub

#End Region

#Region "MySQL"

    ''' <summary>
    ''' Back end for connections of the MySQL type. It uses the shared UniConnection from
    ''' GetDbConnection(True), skips its work when that connection did not open, and ends with
    ''' CloseDbConnection, which respects the application flag.
    ''' </summary>
    Public Class MySQL

        Friend Shared Function GetDataTable(query As String) As DataTable
            Dim DT As New DataTable
            Dim dbConnection As UniConnection = GetDbConnection(True)
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    Dim UDA As New UniDataAdapter(query, dbConnection)
                    ' An exception from Fill goes straight to the caller, and the close and
                    ' dispose steps below it run only after a successful fill.
                    UDA.Fill(DT)
                    CloseDbConnection(dbConnection)
                    UDA.Dispose()
                End If
            End If
            Return DT
        End Function

        Friend Shared Function GetScalar(query As String) As Object
            Dim result As Object = Nothing
            Dim dbConnection As UniConnection = GetDbConnection(True)
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    Dim UC As New UniCommand(query, dbConnection)
                    result = UC.ExecuteScalar
                    CloseDbConnection(dbConnection)
                    UC.Dispose()
                End If
            End If
            Return result
        End Function

        Friend Shared Function GetArrayList(query As String) As ArrayList
            Dim result As New ArrayList
            Dim dbConnection As UniConnection = GetDbConnection(True)
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    Dim UC As New UniCommand(query, dbConnection)
                    Dim UDR As UniDataReader = UC.ExecuteReader
                    Try
                        While UDR.Read
                            result.Add(UDR.GetValue(0))
                        End While
                    Finally
                        UDR.Close()
                    End Try
                    CloseDbConnection(dbConnection)
                    UC.Dispose()
                End If
            End If
            Return result
        End Function

        Friend Shared Function ExecuteCommand(query As String) As Boolean
            Dim result As Boolean = False
            Dim dbConnection As UniConnection = GetDbConnection(True)
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    Dim UC As New UniCommand(query, dbConnection)
                    UC.ExecuteNonQuery()
                    result = True
                    CloseDbConnection(dbConnection)
                    UC.Dispose()
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' The select is parameterised through the :guidValue placeholder, so the key value is not
        ''' placed into the SQL text.
        ''' </summary>
        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim y As Integer = 0
            Dim condition As String = String.Format("{0}=:guidValue", guidField)
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim dbConnection As UniConnection = GetDbConnection(True)
            Dim MA As New UniDataAdapter(query, dbConnection)
            MA.SelectCommand.Parameters.AddWithValue("guidValue", guidValue)
            Dim DT As New DataTable
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    ' FillSchema runs before Fill so the table has its columns, types and key even
                    ' when no row matches. SetRowValues needs that to build a new row, and the
                    ' command builder needs it to write its commands.
                    MA.FillSchema(DT, SchemaType.Mapped)
                    MA.Fill(DT)
                    SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)
                    Dim CMB As New UniCommandBuilder(MA)
                    CMB.SetAllValues = True
                    ' The insert, update and delete commands are generated from the select
                    ' statement. MA.Update then runs whichever one fits each row's state.
                    MA.InsertCommand = CMB.GetInsertCommand()
                    MA.UpdateCommand = CMB.GetUpdateCommand()
                    MA.DeleteCommand = CMB.GetDeleteCommand()
                    y = MA.Update(DT)
                    DT.AcceptChanges()
                    CMB.Dispose()
                    MA.Dispose()
                    CloseDbConnection(dbConnection)
                End If
            End If
            Return y > 0
        End Function

        ''' <summary>
        ''' Selects rows where the key equals '' for text keys or 0 for Integer keys. This gives DT
        ''' the table schema, and normally the table starts empty. Every FieldValue list then
        ''' becomes a new row.
        ''' </summary>
        Friend Shared Function SaveMultiRows(dbType As dbTypes, tableName As String, insertTableRows As ArrayList, guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
            If insertTableRows.Count = 0 Then Return False
            Dim y As Integer = 0
            ' For example, guidField "ID" with guidFieldType Integer gives "ID=0". Any other type
            ' gives "ID=''".
            Dim condition As String = String.Format("{0}={1}", guidField, IIf(guidFieldType Is GetType(Integer), "0", "''"))
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim dbConnection As UniConnection = GetDbConnection(True)
            Dim MA As New UniDataAdapter(query, dbConnection)
            Dim DT As New DataTable
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    MA.FillSchema(DT, SchemaType.Mapped)
                    MA.Fill(DT)
                    For Each insertFieldValues As ArrayList In insertTableRows
                        ' forceInsert is True and guidValue is empty, so every string key receives
                        ' a new GUID.
                        SetRowValues(DT, dbType, tableName, True, insertFieldValues, guidField, "")
                    Next
                    Dim CMB As New UniCommandBuilder(MA)
                    CMB.SetAllValues = True
                    MA.InsertCommand = CMB.GetInsertCommand()
                    MA.UpdateCommand = CMB.GetUpdateCommand()
                    MA.DeleteCommand = CMB.GetDeleteCommand()
                    countUpdates = MA.Update(DT)
                    DT.AcceptChanges()
                    CMB.Dispose()
                    MA.Dispose()
                    CloseDbConnection(dbConnection)
                End If
            End If
            Return (countUpdates > 0)
        End Function

        ''' <summary>
        ''' Makes a MySQL table match a list of TableField values. If the table cannot be read it is
        ''' created. Otherwise any missing columns are added. CheckTable never removes columns or
        ''' changes existing ones.
        ''' </summary>
        Public Class CheckDB

            ''' <summary>
            ''' Shared and refreshed by each CheckTable call. CreateTable and SetField read it to
            ''' choose syntax for major versions below 5 and for versions above 4.
            ''' </summary>
            Private Shared _ServerMajorVersion As Integer = 0

            Private Shared Sub SetServerMajorVersion()
                Dim dbConnection As UniConnection = GetDbConnection(True)
                If dbConnection IsNot Nothing Then
                    ' For example, a ServerVersion of "5.7.31" splits into "5", "7" and "31",
                    ' giving a major version of 5. A non-numeric first part leaves the previous
                    ' value in place.
                    Dim arServerVersion As String() = Split(dbConnection.ServerVersion, ".")
                    If IsNumeric(arServerVersion(0)) Then _ServerMajorVersion = CInt(arServerVersion(0))
                    CloseDbConnection(dbConnection)
                End If
            End Sub

            Public Shared Sub CheckTable(tableName As String, tableFields As ArrayList)
                SetServerMajorVersion()
                Dim DT As DataTable = Nothing
                Try
                    DT = SELECT_FROM_TABLE_LIMIT_0(tableName)
                    For Each tf As TableField In tableFields
                        If Not DT.Columns.Contains(tf.fieldName) Then AddField(tableName, tf)
                    Next
                Catch ex As Exception When DT Is Nothing
                    CreateTable(tableName, tableFields)
                End Try
            End Sub

            ''' <summary>
            ''' Turns each FieldTypes member into its MySQL type text. A value outside the enum
            ''' gives an empty string.
            ''' </summary>
            Private Shared Function GetFieldType(fieldType As FieldTypes) As String
                Dim result As String = ""

                Select Case fieldType
                    Case FieldTypes.varchar_12
                        result = "VARCHAR(12)"
                    Case FieldTypes.varchar_17
                        result = "VARCHAR(17)"
                    Case FieldTypes.varchar_20
                        result = "VARCHAR(20)"
                    Case FieldTypes.varchar_32
                        result = "VARCHAR(32)"
                    Case FieldTypes.varchar_40
                        result = "VARCHAR(40)"
                    Case FieldTypes.varchar_255
                        result = "VARCHAR(255)"
                    Case FieldTypes.tinyint_1_unsigned
                        result = "TINYINT(1) UNSIGNED"
                    Case FieldTypes.tinyint_2
                        result = "TINYINT(2)"
                    Case FieldTypes.int_unsigned
                        result = "INT UNSIGNED"
                    Case FieldTypes.double_
                        result = "DOUBLE"
                    Case FieldTypes.time_stamp
                        result = "TIMESTAMP(14)"
                    Case FieldTypes.date_
                        result = "DATE"
                    Case FieldTypes.date_time
                        result = "DATETIME"
                    Case FieldTypes.text
                        result = "TEXT"
                    Case FieldTypes.blob
                        result = "BLOB"
                    Case FieldTypes.mediumblob
                        result = "MEDIUMBLOB"
                    Case FieldTypes.largeblob
                        result = "LONGBLOB"
                End Select

                Return result
            End Function

            ''' <summary>
            ''' Joins the column definitions, each ending in a comma. If a primary key exists, the
            ''' last flagged field is used and its clause follows the final comma. Otherwise that
            ''' comma is removed. The storage engine clause depends on the server's major version.
            ''' </summary>
            Private Shared Function CreateTable(dbTable As String, tableFields As ArrayList) As Boolean
                Dim primaryKey As String = ""
                Dim query As New StringBuilder
                query.AppendFormat("CREATE TABLE `{0}` (", dbTable)
                For Each tf As TableField In tableFields
                    query.Append(SetField(tf))
                    If tf.isPrimaryKey Then
                        primaryKey = tf.fieldName
                    End If
                Next
                ' For example, fields id (primary key, varchar_32) and name (varchar_255) give "
                ' `id` VARCHAR(32) NOT NULL, `name` VARCHAR(255) NOT NULL, PRIMARY KEY GUID (id)"
                ' before the closing clause.
                If primaryKey > "" Then query.AppendFormat(" PRIMARY KEY GUID ({0})", primaryKey) Else query.Remove(query.Length - 1, 1)
                If _ServerMajorVersion < 5 Then
                    query.Append(") TYPE=MyISAM;")
                Else
                    query.Append(") ENGINE=MyISAM;")
                End If
                Return ExecuteCommand(query.ToString)
            End Function

            ''' <summary>
            ''' tf is a copy passed by value, so the defaults filled in here do not change the
            ''' caller's list. The result always ends with a comma, which CreateTable removes from
            ''' the last field and AddField trims.
            ''' </summary>
            Private Shared Function SetField(tf As TableField) As String
                Dim result As String = ""
                Dim sb As New StringBuilder
                sb.AppendFormat(" `{0}`", tf.fieldName)
                sb.AppendFormat(" {0}", GetFieldType(tf.fieldType))
                ' A timestamp column gets no NOT NULL, DEFAULT or AUTO_INCREMENT from this method.
                ' Only servers above version 4 get its automatic default and update clause.
                If tf.fieldType = FieldTypes.time_stamp Then
                    If _ServerMajorVersion > 4 Then sb.Append(" NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP")
                Else
                    If Not tf.allowNull Then
                        sb.Append(" NOT NULL")
                        ' A NOT NULL column with no default gets 1899-12-31 for date types,
                        ' formatted by Common.MySqlDate, and "0" for numeric types. Text and blob
                        ' types get no default.
                        If tf.defaultValue = "" Then
                            Select Case tf.fieldType
                                Case FieldTypes.date_
                                    tf.defaultValue = Common.MySqlDate(New Date(1899, 12, 31), False)
                                Case FieldTypes.date_time
                                    tf.defaultValue = Common.MySqlDate(New Date(1899, 12, 31), True)
                                Case FieldTypes.tinyint_1_unsigned, FieldTypes.tinyint_2, FieldTypes.int_unsigned, FieldTypes.double_
                                    tf.defaultValue = "0"
                                Case Else
                                    tf.defaultValue = ""
                            End Select
                        End If
                    End If
                    ' AUTO_INCREMENT takes the place of any DEFAULT clause. A nullable field with
                    ' an empty default gets neither.
                    If tf.isAutoIncrement Then
                        sb.Append(" AUTO_INCREMENT")
                    Else
                        If tf.defaultValue > "" Then sb.AppendFormat(" DEFAULT '{0}'", tf.defaultValue)
                    End If
                End If
                sb.Append(",")
                Return sb.ToString
            End Function

            ''' <summary>
            ''' For example, a field "note" of type text with addAfterField "name" gives "ALTER
            ''' TABLE `t` ADD `note` TEXT NOT NULL AFTER `name`".
            ''' </summary>
            Private Shared Sub AddField(tableName As String, tf As TableField)
                Dim query As New StringBuilder
                query.AppendFormat("ALTER TABLE `{0}`", tableName)
                query.AppendFormat(" ADD {0}", SetField(tf).TrimEnd(","))
                If tf.addAfterField > "" Then query.AppendFormat(" AFTER `{0}`", tf.addAfterField)
                ExecuteCommand(query.ToString)
            End Sub

            ''' <summary>
            ''' MySQL's CHANGE clause needs the full column type, so the FieldTypes value is needed
            ''' even when only the name changes.
            ''' </summary>
            Private Sub RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, fieldType As FieldTypes)
                Dim query As String = String.Format("ALTER TABLE {0} CHANGE {1} {2} {3}", tableName, oldColumnName, newColumnName, GetFieldType(fieldType))
                ExecuteCommand(query)
            End Sub

            Private Sub DropColumn(tableName As String, columnName As String)
                Dim query As String = String.Format("ALTER TABLE `{0}` DROP COLUMN `{1}`", tableName, columnName)
                ExecuteCommand(query)
            End Sub

            ''' <summary>
            ''' Each member is matched to a MySQL type string in GetFieldType. Adding a member
            ''' without a matching case there produces an empty type in the generated SQL.
            ''' </summary>
            Enum FieldTypes
                varchar_12
                varchar_17
                varchar_20
                varchar_32
                varchar_40
                varchar_255
                tinyint_1_unsigned
                tinyint_2
                int_unsigned
                double_
                time_stamp
                date_time
                date_
                text
                blob
                mediumblob
                largeblob
            End Enum

            ''' <summary>
            ''' addAfterField is used only when a column is added to an existing table. isPrimaryKey
            ''' and isAutoIncrement shape the CREATE TABLE text.
            ''' </summary>
            Structure TableField
                Dim fieldName As String
                Dim fieldType As FieldTypes
                Dim addAfterField As String
                Dim allowNull As Boolean
                Dim defaultValue As String
                Dim isPrimaryKey As Boolean
                Dim isAutoIncrement As Boolean
                Sub New(inFieldName As String, inFieldType As FieldTypes, inAddAfterField As String,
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

#End Region

#Region "OleDB"

    ''' <summary>
    ''' Back end for Access files. It does not run queries on the shared UniConnection. Each call
    ''' builds its own OleDbConnection from that connection's string, opens it, and closes it
    ''' afterwards.
    ''' </summary>
    Public Class OleDB

        Private Shared Function GetOleDBConnection(dbConnection As UniConnection) As OleDbConnection
            ' The shared UniConnection is closed first whatever the application flag says, so only
            ' the OleDbConnection is open while the query runs.
            If (dbConnection.State <> ConnectionState.Closed) Then dbConnection.Close()
            ' For example, "provider=MS Access; Data Source=x.mdb;" becomes
            ' "provider=Microsoft.Jet.OLEDB.4.0; Data Source=x.mdb;".
            Return New OleDbConnection(Replace(dbConnection.ConnectionString, "MS Access", "Microsoft.Jet.OLEDB.4.0"))
        End Function

        Friend Shared Function GetDataTable(query As String) As DataTable
            Dim DT As New DataTable
            Dim dbConnection As UniConnection = GetDbConnection(False)
            Dim OleConnection As OleDbConnection = GetOleDBConnection(dbConnection)
            ' Unlike GetDbConnection, a failure to open here is not caught and reaches the caller.
            If (OleConnection.State = ConnectionState.Closed Or OleConnection.State = ConnectionState.Broken) Then OleConnection.Open()
            If OleConnection.State = ConnectionState.Open Then
                Dim UDA As New OleDbDataAdapter(query, OleConnection)
                UDA.Fill(DT)
                OleConnection.Close()
                UDA.Dispose()
            End If
            Return DT
        End Function

        Friend Shared Function GetScalar(query As String) As Object
            Dim result As Object = Nothing
            Dim dbConnection As UniConnection = GetDbConnection(False)
            Dim OleConnection As OleDbConnection = GetOleDBConnection(dbConnection)
            If (OleConnection.State = ConnectionState.Closed Or OleConnection.State = ConnectionState.Broken) Then OleConnection.Open()
            If OleConnection.State = ConnectionState.Open Then
                Dim OLC As New OleDbCommand(query, OleConnection)
                result = OLC.ExecuteScalar
                OleConnection.Close()
                OLC.Dispose()
            End If
            Return result
        End Function

        Friend Shared Function GetArrayList(query As String) As ArrayList
            Dim result As New ArrayList
            Dim dbConnection As UniConnection = GetDbConnection(False)
            Dim OleConnection As OleDbConnection = GetOleDBConnection(dbConnection)
            If (OleConnection.State = ConnectionState.Closed Or OleConnection.State = ConnectionState.Broken) Then OleConnection.Open()
            If OleConnection.State = ConnectionState.Open Then
                Dim OLC As New OleDbCommand(query, OleConnection)
                Dim OleDR As OleDbDataReader = OLC.ExecuteReader
                Try
                    While OleDR.Read
                        result.Add(OleDR.GetValue(0))
                    End While
                Finally
                    OleDR.Close()
                End Try
                OLC.Dispose()
                OleConnection.Close()
            End If
            Return result
        End Function

        Friend Shared Function ExecuteCommand(query As String) As Boolean
            Dim result As Boolean = False
            Dim dbConnection As UniConnection = GetDbConnection(False)
            Dim OleConnection As OleDbConnection = GetOleDBConnection(dbConnection)
            If (OleConnection.State = ConnectionState.Closed Or OleConnection.State = ConnectionState.Broken) Then OleConnection.Open()
            If OleConnection.State = ConnectionState.Open Then
                Dim OLC As New OleDbCommand(query, OleConnection)
                OLC.ExecuteNonQuery()
                result = True
                OleConnection.Close()
                OLC.Dispose()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Same steps as the MySQL version, using OleDb types. It fills without FillSchema, so DT
        ''' takes its columns from the select result.
        ''' </summary>
        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As ArrayList,
                                       guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim y As Integer = 0
            Dim condition As String = String.Format("{0}=?", guidField)
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim DT As New DataTable
            Dim dbConnection As UniConnection = GetDbConnection(False)
            Dim OleConnection As OleDbConnection = GetOleDBConnection(dbConnection)
            Dim MA As New OleDbDataAdapter(query, OleConnection)
            ' OleDb parameters are positional, so this value binds to the single ? in the
            ' condition and the name given is not used.
            MA.SelectCommand.Parameters.AddWithValue("?", guidValue)
            If (OleConnection.State = ConnectionState.Closed Or OleConnection.State = ConnectionState.Broken) Then OleConnection.Open()
            If OleConnection.State = ConnectionState.Open Then
                MA.Fill(DT)
                SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)
                Dim CMB As New OleDbCommandBuilder(MA)
                CMB.SetAllValues = True
                ' Makes the command builder wrap table and column names in backticks, the same
                ' quoting the rest of this class uses.
                CMB.QuotePrefix = "`"
                CMB.QuoteSuffix = "`"
                MA.InsertCommand = CMB.GetInsertCommand()
                MA.UpdateCommand = CMB.GetUpdateCommand()
                MA.DeleteCommand = CMB.GetDeleteCommand()
                y = MA.Update(DT)
                DT.AcceptChanges()
                CMB.Dispose()
                MA.Dispose()
                OleConnection.Close()
            End If
            Return y > 0
        End Function

        ''' <summary>
        ''' Builds the same key-equals-empty select as the other back ends to obtain the schema,
        ''' then adds each FieldValue list as a new row and writes them all in one Update.
        ''' </summary>
        Friend Shared Function SaveMultiRows(dbType As dbTypes, tableName As String, insertTableRows As ArrayList, guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
            If insertTableRows.Count = 0 Then Return False
            Dim y As Integer = 0
            Dim condition As String = "{0}=''"
            If guidFieldType Is GetType(Integer) Then condition = "{0}=0"
            condition = String.Format(condition, guidField)
            Dim query As String = String.Format("SELECT * FROM `{0}` WHERE {1}", tableName, condition)
            Dim DT As New DataTable
            Dim dbConnection As UniConnection = GetDbConnection(False)
            Dim OleConnection As OleDbConnection = GetOleDBConnection(dbConnection)
            Dim MA As New OleDbDataAdapter(query, OleConnection)
            If (OleConnection.State = ConnectionState.Closed Or OleConnection.State = ConnectionState.Broken) Then OleConnection.Open()
            If OleConnection.State = ConnectionState.Open Then
                MA.Fill(DT)
                For Each insertFieldValues As ArrayList In insertTableRows
                    SetRowValues(DT, dbType, tableName, True, insertFieldValues, guidField, "")
                Next
                Dim CMB As New OleDbCommandBuilder(MA)
                CMB.SetAllValues = True
                CMB.QuotePrefix = "`"
                CMB.QuoteSuffix = "`"
                MA.InsertCommand = CMB.GetInsertCommand()
                MA.UpdateCommand = CMB.GetUpdateCommand()
                MA.DeleteCommand = CMB.GetDeleteCommand()
                countUpdates = MA.Update(DT)
                DT.AcceptChanges()
                MA.Dispose()
                OleConnection.Close()
            End If
            Return (countUpdates > 0)
        End Function

        ''' <summary>
        ''' Access version of the table check. It uses the same flow as the MySQL one, but has no
        ''' server-version logic.
        ''' </summary>
        Public Class CheckDB

            Public Shared Sub CheckTable(tableName As String, tableFields As ArrayList)
                Dim DT As DataTable = Nothing
                Try
                    DT = SELECT_FROM_TABLE_LIMIT_0(tableName)
                    For Each tf As TableField In tableFields
                        If Not DT.Columns.Contains(tf.fieldName) Then AlterTable(tableName, tf)
                    Next
                Catch ex As Exception When DT Is Nothing
                    CreateTable(tableName, tableFields)
                End Try
            End Sub

            ''' <summary>
            ''' For example, nvarchar_50 becomes "NVARCHAR(50)". The autoincrement member becomes
            ''' the column type "AUTOINCREMENT".
            ''' </summary>
            Private Shared Function GetFieldType(fieldType As FieldTypes) As String
                Dim result As String = ""
                Select Case fieldType
                    Case FieldTypes.autoincrement
                        result = "AUTOINCREMENT"
                    Case FieldTypes.nvarchar_12
                        result = "NVARCHAR(12)"
                    Case FieldTypes.nvarchar_20
                        result = "NVARCHAR(20)"
                    Case FieldTypes.nvarchar_21
                        result = "NVARCHAR(21)"
                    Case FieldTypes.nvarchar_32
                        result = "NVARCHAR(32)"
                    Case FieldTypes.nvarchar_40
                        result = "NVARCHAR(40)"
                    Case FieldTypes.nvarchar_50
                        result = "NVARCHAR(50)"
                    Case FieldTypes.nvarchar_64
                        result = "NVARCHAR(64)"
                    Case FieldTypes.nvarchar_100
                        result = "NVARCHAR(100)"
                    Case FieldTypes.nvarchar_255
                        result = "NVARCHAR(255)"
                    Case FieldTypes.byte_
                        result = "BYTE"
                    Case FieldTypes.smallint
                        result = "SMALLINT"
                    Case FieldTypes.int
                        result = "INTEGER"
                    Case FieldTypes.double_
                        result = "DOUBLE"
                    Case FieldTypes.date_
                        result = "DATE"
                    Case FieldTypes.date_time
                        result = "DATETIME"
                    Case FieldTypes.memo
                        result = "MEMO"
                    Case FieldTypes.OLE_Object
                        result = "OLEObject"
                End Select
                Return result
            End Function

            ''' <summary>
            ''' Every added column is NOT NULL with a double-quoted default. For example, ("t",
            ''' name, nvarchar_50, "x") gives "ALTER TABLE `t` ADD COLUMN name NVARCHAR(50) DEFAULT
            ''' "x" NOT NULL". An empty default gives DEFAULT "".
            ''' </summary>
            Private Shared Sub AlterTable(tableName As String, field As TableField)
                Dim query As New StringBuilder
                query.AppendFormat("ALTER TABLE `{0}` ADD COLUMN {1} {2} DEFAULT ""{3}"" NOT NULL", tableName, field.fieldName, GetFieldType(field.fieldType), field.defaultValue)
                ExecuteCommand(query.ToString)
            End Sub

            ''' <summary>
            ''' defaultValue is not used when a table is created, only by AlterTable. At least one
            ''' field is expected, because the character removed before ")" is meant to be the last
            ''' field's comma.
            ''' </summary>
            Private Shared Sub CreateTable(tableName As String, tableFields As ArrayList)
                Dim query As New StringBuilder
                query.AppendFormat("CREATE TABLE `{0}` (", tableName)
                For Each field As TableField In tableFields
                    query.Append(SetField(field))
                Next
                query.Remove(query.Length - 1, 1)
                query.Append(")")
                ExecuteCommand(query.ToString)
            End Sub

            ''' <summary>
            ''' {0} appears twice for a primary key. For example, id with nvarchar_32 gives "`id`
            ''' NVARCHAR(32) NOT NULL UNIQUE CONSTRAINT pkid PRIMARY KEY,".
            ''' </summary>
            Private Shared Function SetField(field As TableField) As String
                Dim sb As New StringBuilder
                sb.Append("`{0}` {1}")
                If field.isPrimaryKey Then sb.Append(" NOT NULL UNIQUE CONSTRAINT pk{0} PRIMARY KEY")
                sb.Append(",")
                Return String.Format(sb.ToString, field.fieldName, GetFieldType(field.fieldType))
            End Function

            Enum FieldTypes
                autoincrement
                nvarchar_12
                nvarchar_20
                nvarchar_21
                nvarchar_32
                nvarchar_40
                nvarchar_50
                nvarchar_64
                nvarchar_100
                nvarchar_255
                byte_
                smallint
                int
                double_
                date_
                date_time
                memo
                OLE_Object
            End Enum

            ''' <summary>
            ''' A simpler field description than the MySQL one: no nullability, no column position,
            ''' and no auto-increment flag, which is expressed through the autoincrement type
            ''' instead.
            ''' </summary>
            Structure TableField
                Dim fieldName As String
                Dim fieldType As FieldTypes
                Dim defaultValue As String
                Dim isPrimaryKey As Boolean
                Sub New(inFieldName As String, inFieldType As FieldTypes, inDefaultValue As String, Optional inIsPrimaryKey As Boolean = False)
                    fieldName = inFieldName
                    fieldType = inFieldType
                    defaultValue = inDefaultValue
                    isPrimaryKey = inIsPrimaryKey
                End Sub
            End Structure

        End Class

    End Class

#End Region

#Region "SQLite"

    ''' <summary>
    ''' Back end for SQLite through the shared UniConnection. Its steps match the MySQL class, and
    ''' it adds Julian date handling for scalars and a rewrite of the generated command text.
    ''' </summary>
    Public Class SQLite

        Friend Shared Function GetDataTable(query As String) As DataTable
            Dim DT As New DataTable
            Dim dbConnection As UniConnection = GetDbConnection(True)
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    Dim UDA As New UniDataAdapter(query, dbConnection)
                    UDA.Fill(DT)
                    CloseDbConnection(dbConnection)
                    UDA.Dispose()
                End If
            End If
            Return DT
        End Function

        Friend Shared Function GetScalar(query As String) As Object
            Dim result As Object = Nothing
            Dim dbConnection As UniConnection = GetDbConnection(True)
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    Dim UC As New UniCommand(query, dbConnection)
                    result = UC.ExecuteScalar
                    CloseDbConnection(dbConnection)
                    UC.Dispose()
                End If
            End If
            ' Looks at the text before the first " FROM" (case-sensitive, so a lower-case " from"
            ' is not found). If that text mentions date, timestamp, create_dt or mod_dt, the
            ' scalar is treated as a Julian date. For example, "SELECT max(mod_dt) FROM t" returns
            ' a Date.
            If query > "" AndAlso query.IndexOf(" FROM") > -1 Then
                Dim fieldList As String = Left(query, query.IndexOf(" FROM"))
                If fieldList > "" Then
                    If fieldList.ToLower.IndexOf("date") > -1 Or fieldList.ToLower.IndexOf("timestamp") > -1 Or fieldList.ToLower.IndexOf("create_dt") > -1 Or fieldList.ToLower.IndexOf("mod_dt") > -1 Then
                        ' A null or zero value becomes 1899-12-31. Any other value is converted
                        ' with Converts.JulianToDate.
                        If result Is DBNull.Value OrElse result = 0 Then result = New Date(1899, 12, 31) Else result = Converts.JulianToDate(result)
                    End If
                End If
            End If
            Return result
        End Function

        Friend Shared Function GetArrayList(query As String) As ArrayList
            Dim result As New ArrayList
            Dim dbConnection As UniConnection = GetDbConnection(True)
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    Dim UC As New UniCommand(query, dbConnection)
                    Dim UDR As UniDataReader = UC.ExecuteReader
                    Try
                        While UDR.Read
                            result.Add(UDR.GetValue(0))
                        End While
                    Finally
                        UDR.Close()
                    End Try
                    UC.Dispose()
                    CloseDbConnection(dbConnection)
                End If
            End If
            Return result
        End Function

        Friend Shared Function ExecuteCommand(query As String) As Boolean
            Dim result As Boolean = False
            Dim dbConnection As UniConnection = GetDbConnection(True)
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    Dim UC As New UniCommand(query, dbConnection)
                    UC.ExecuteNonQuery()
                    result = True
                    CloseDbConnection(dbConnection)
                    UC.Dispose()
                End If
            End If
            Return result
        End Function

        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim y As Integer = 0
            Dim condition As String = String.Format("{0}=:guidValue", guidField)
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim dbConnection As UniConnection = GetDbConnection(True)
            Dim MA As New UniDataAdapter(query, dbConnection)
            MA.SelectCommand.Parameters.AddWithValue("guidValue", guidValue)
            Dim DT As New DataTable
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    MA.FillSchema(DT, SchemaType.Mapped)
                    MA.Fill(DT)
                    SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)
                    Dim CMB As New UniCommandBuilder(MA)
                    ' SetAllValues is False here but True in SaveMultiRows, so single-row and
                    ' multi-row saves set up their command builder differently.
                    CMB.SetAllValues = False
                    MA.InsertCommand = CMB.GetInsertCommand()
                    MA.UpdateCommand = CMB.GetUpdateCommand()
                    MA.DeleteCommand = CMB.GetDeleteCommand()
                    ' Collapses any doubled "main.main." schema prefix in the generated command
                    ' text to a single "main.".
                    MA.InsertCommand.CommandText = Replace(MA.InsertCommand.CommandText, "main.main.", "main.")
                    MA.UpdateCommand.CommandText = Replace(MA.UpdateCommand.CommandText, "main.main.", "main.")
                    MA.DeleteCommand.CommandText = Replace(MA.DeleteCommand.CommandText, "main.main.", "main.")
                    y = MA.Update(DT)
                    DT.AcceptChanges()
                    CMB.Dispose()
                    MA.Dispose()
                    CloseDbConnection(dbConnection)
                End If
            End If
            Return y > 0
        End Function

        Friend Shared Function SaveMultiRows(dbType As dbTypes, tableName As String, insertTableRows As ArrayList, guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
            If insertTableRows.Count = 0 Then Return False
            Dim y As Integer = 0
            Dim condition As String = "{0}=''"
            If guidFieldType Is GetType(Integer) Then condition = "{0}=0"
            condition = String.Format(condition, guidField)
            Dim query As String = String.Format("SELECT * FROM `{0}` WHERE {1}", tableName, condition)
            Dim dbConnection As UniConnection = GetDbConnection(True)
            Dim MA As New UniDataAdapter(query, dbConnection)
            Dim DT As New DataTable
            If dbConnection IsNot Nothing Then
                If dbConnection.State = ConnectionState.Open Then
                    MA.FillSchema(DT, SchemaType.Mapped)
                    MA.Fill(DT)
                    For Each insertFieldValues As ArrayList In insertTableRows
                        SetRowValues(DT, dbType, tableName, True, insertFieldValues, guidField, "")
                    Next
                    Dim CMB As New UniCommandBuilder(MA)
                    CMB.SetAllValues = True
                    MA.InsertCommand = CMB.GetInsertCommand()
                    MA.UpdateCommand = CMB.GetUpdateCommand()
                    MA.DeleteCommand = CMB.GetDeleteCommand()

                    ' This replacement only touches the prefix when the table name follows it. For
                    ' example, tableName "users" turns "main.main.users" into "main.users".
                    Dim findText As String = String.Format("main.main.{0}", tableName)
                    Dim replaceText As String = String.Format("main.{0}", tableName)

                    MA.InsertCommand.CommandText = Replace(MA.InsertCommand.CommandText, findText, replaceText)
                    MA.UpdateCommand.CommandText = Replace(MA.UpdateCommand.CommandText, findText, replaceText)
                    MA.DeleteCommand.CommandText = Replace(MA.DeleteCommand.CommandText, findText, replaceText)

                    countUpdates = MA.Update(DT)
                    DT.AcceptChanges()
                    MA.Dispose()
                    CloseDbConnection(dbConnection)
                End If
            End If
            Return (countUpdates > 0)
        End Function

        ''' <summary>
        ''' SQLite version of the table check. It creates the table when the schema select fails and
        ''' adds missing columns otherwise.
        ''' </summary>
        Public Class CheckDB

            Public Shared Sub CheckTable(tableName As String, tableFields As ArrayList)
                Dim DT As DataTable = Nothing
                Try
                    DT = SELECT_FROM_TABLE_LIMIT_0(tableName)
                    For Each tf As TableField In tableFields
                        If Not DT.Columns.Contains(tf.fieldName) Then AlterTableAddColumn(tableName, tf)
                    Next
                Catch ex As Exception When DT Is Nothing
                    CreateTable(tableName, tableFields)
                End Try
            End Sub

            ''' <summary>
            ''' The SQL type is the enum member's name with underscores removed. INTEGER_ becomes
            ''' INTEGER and TEXT stays TEXT, so renaming a member changes the generated SQL.
            ''' </summary>
            Private Shared Function GetFieldType(fieldType As FieldTypes) As String
                Dim result As String = System.Enum.GetName(GetType(FieldTypes), fieldType)
                result = Replace(result, "_", "")
                Return result
            End Function

            ''' <summary>
            ''' SetField is called without a trailing comma. A field flagged as primary key would
            ''' carry that clause here as well.
            ''' </summary>
            Private Shared Sub AlterTableAddColumn(tableName As String, field As TableField)
                Dim query As New StringBuilder
                query.AppendFormat("ALTER TABLE {0} ADD COLUMN {1}", tableName, SetField(field, False))
                ExecuteCommand(query.ToString)
            End Sub

            Private Shared Sub CreateTable(tableName As String, tableFields As ArrayList)
                Dim query As New StringBuilder
                query.AppendFormat("CREATE TABLE {0} (", tableName)
                For Each field As TableField In tableFields
                    query.Append(SetField(field, True))
                Next
                query.Remove(query.Length - 1, 1)
                query.Append(")")
                ExecuteCommand(query.ToString)
            End Sub

            ''' <summary>
            ''' AUTOINCREMENT is added only together with PRIMARY KEY. For example, id with
            ''' INTEGER_, primary key and auto-increment gives "id INTEGER PRIMARY KEY
            ''' AUTOINCREMENT,".
            ''' </summary>
            Private Shared Function SetField(field As TableField, appendComma As Boolean) As String
                Dim sb As New StringBuilder
                sb.Append("{0} {1}")
                If field.isPrimaryKey Then
                    sb.Append(" PRIMARY KEY")
                    If field.isAutoIncrement Then sb.Append(" AUTOINCREMENT")
                End If
                If appendComma Then sb.Append(",")
                Return String.Format(sb.ToString, field.fieldName, GetFieldType(field.fieldType))
            End Function

            ''' <summary>
            ''' The member names give the SQL type words directly through GetFieldType once
            ''' underscores are removed.
            ''' </summary>
            Enum FieldTypes
                NULL
                INTEGER_
                FLOAT
                TEXT
                BLOB
            End Enum

            ''' <summary>
            ''' defaultValue is stored but not read by SetField, so it never reaches the generated
            ''' SQL.
            ''' </summary>
            Structure TableField
                Dim fieldName As String
                Dim fieldType As FieldTypes
                Dim defaultValue As String
                Dim isPrimaryKey As Boolean
                Dim isAutoIncrement As Boolean
                Sub New(inFieldName As String, inFieldType As FieldTypes, inDefaultValue As String, Optional inIsPrimaryKey As Boolean = False, Optional inIsAutoIncrement As Boolean = False)
                    fieldName = inFieldName
                    fieldType = inFieldType
                    defaultValue = inDefaultValue
                    isPrimaryKey = inIsPrimaryKey
                    isAutoIncrement = inIsAutoIncrement
                End Sub
            End Structure

        End Class

    End Class

#End Region

End Class
