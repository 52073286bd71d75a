Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports Devart.Data.Universal

''' <summary>
''' Shared data-access layer for a web application. Every public call reads the active backend from
''' application state and builds SQL text with backtick-quoted table names. It runs that text on the
''' backend's single shared connection while holding _dbConnectionLock. It then post-processes the
''' results, mainly passing SQLite Double date columns through Converts.JulianToDate into Date
''' columns. The nested MySQL, OleDB and SQLite classes hold the per-backend execution and
''' table-maintenance code, and the outer methods only dispatch to them and reshape their results.
''' </summary>
Public Class SQL2____old

#Region "DECLARATIONS"

	''' <summary>
	''' Keys into HttpContext.Current.Application. Each call reads the database type, the
	''' close-after-use flag and one connection object per backend from there. So they have to be
	''' stored before the first query, and no method here works outside an HTTP request.
	''' </summary>
	Public Const appVars_dbType As String = "AppDbType"
	Public Const appVars_allowCloseDbConnection As String = "AppAllowCloseDbConnection"
	Public Const appVars_oleDbConnection As String = "AppOleDbConnection"
	Public Const appVars_mySqlConnection As String = "AppMySqlConnection"
	Public Const appVars_SQLiteConnection As String = "AppSQLiteConnection"

	'THE APPLICATION'S CONNECTIONS SERVE EVERY REQUEST: EACH CALL THAT USES ONE TAKES THIS LOCK
	Private Shared ReadOnly _dbConnectionLock As New Object

	''' <summary>
	''' Any stored value that is not MySQL, OleDB or SQLite, NotSet included, matches no dispatcher
	''' branch. Those calls then return Nothing or False, except GetDataTable and everything built
	''' on it, which throw on the Nothing table.
	''' </summary>
	Public Enum dbTypes
		NotSet = -1
		MySQL = 0
		OleDB = 1
		SQLite = 2
	End Enum

	''' <summary>
	''' SQL keywords are taken from the member names by QUERY_SELECT_FROM_TABLE, so ASC and DESC are
	''' written verbatim into ORDER BY and renaming them changes the SQL; NotSet suppresses the
	''' clause.
	''' </summary>
	Public Enum OrderBY
		NotSet = 0
		ASC = 1
		DESC = 2
	End Enum

	''' <summary>
	''' Column/value pair consumed by SetRowValues through the SaveRow paths; every item of a
	''' fieldValues ArrayList must be one of these, since the loops there cast each item to
	''' FieldValue.
	''' </summary>
	Public Structure FieldValue
		Dim ColumnName As String
		Dim Value As Object

		''' <summary>
		''' Under SQLite, values for date-like columns are converted at construction, so the backend
		''' type must already be in application state when a FieldValue is created; for MySQL and
		''' OleDB the value is stored as given.
		''' </summary>
		Public Sub New(ByVal inColumnName As String, ByVal inValue As Object)
			ColumnName = inColumnName
			Dim colName As String = ColumnName.ToLower
			If SQL2____old.GetDbType = SQL2____old.dbTypes.SQLite Then
				' A column counts as date-like when its lower-cased name contains "timestamp" or
				' "date", or equals create_dt or mod_dt; "ChangedDate" matches through "date".
				' GetDataTable uses the same name test when reading back.
				If colName.IndexOf("timestamp") > -1 Or colName.IndexOf("date") > -1 Or colName = "create_dt" Or colName = "mod_dt" Then
					If inValue Is DBNull.Value Then
						' DBNull becomes the Date 12/31/1899 itself, not its Converts.DateToJulian
						' form; only values that are already Date go through the conversion below,
						' and any other type, such as a string, is stored unchanged.
						inValue = #12/31/1899#
					ElseIf TypeOf inValue Is Date Then
						inValue = Converts.DateToJulian(CType(inValue, Date))
					End If
				End If
			End If
			Value = inValue
		End Sub
	End Structure

	''' <summary>
	''' Pairs a SQLite column name with the name of the Date column that temporarily holds its
	''' converted values in GetDataTable and GetDataRow.
	''' </summary>
	Private Structure TempDataColumn
		Dim ColName As String
		Dim TempColName As String
		Public Sub New(ByVal inColName As String)
			ColName = inColName
			' For "ChangedDate" this yields "TEMP_COL_ChangedDate"; a table that already had a
			' column by that name would clash when the temporary column is added.
			TempColName = String.Format("TEMP_COL_{0}", inColName)
		End Sub
	End Structure

#End Region

	''' <summary>
	''' CType of a missing application item gives 0, which is dbTypes.MySQL, not NotSet; NotSet
	''' comes back only if it was stored explicitly. HttpContext.Current is Nothing outside a
	''' request, and the call then throws.
	''' </summary>
	Private Shared Function GetDbType() As SQL2____old.dbTypes
		Dim APP As HttpApplicationState = HttpContext.Current.Application
		Return CType(APP.Item(appVars_dbType), SQL2____old.dbTypes)
	End Function

	''' <summary>
	''' A missing item converts to False, so connections stay open after each call unless the flag
	''' was stored as True.
	''' </summary>
	Private Shared Function AllowCloseDbConnection() As Boolean
		Dim APP As HttpApplicationState = HttpContext.Current.Application
		Return CType(APP.Item(appVars_allowCloseDbConnection), Boolean)
	End Function

	''' <summary>
	''' Rewrites a trailing MySQL-style " limit n" into TOP syntax. Example: "SELECT * FROM `t`
	''' LIMIT 0" splits into "SELECT * FROM `t`" and count "0", the count is raised to 1, and the
	''' result is "SELECT TOP 1 * FROM `t`". Only the first "SELECT " is changed, compared
	''' case-insensitively.
	''' </summary>
	Private Shared Function TranslateQueryForOleDB(ByVal query As String) As String
		Dim limit As String = " limit "
		If query.ToLower.IndexOf(limit) > 0 Then
			Dim mainQuery As String = Left(query, query.ToLower.IndexOf(limit))
			' Everything after the keyword is the count. Spaces and semicolons are stripped, so
			' "LIMIT 5;" yields "5". If what remains is not numeric, the query is returned
			' untouched, limit clause included.
			Dim qty As String = Right(query, query.Length - query.ToLower.IndexOf(limit) - limit.Length)
			qty = Replace(qty, " ", "")
			qty = Replace(qty, ";", "")
			If IsNumeric(qty) Then
				Dim intQty As Integer = CType(qty, Integer)
				' A zero count becomes 1, so SELECT_FROM_TABLE_LIMIT_0 can return one row under
				' OleDB rather than none.
				If intQty = 0 Then intQty = 1
				query = Replace(mainQuery, "SELECT ", String.Format("SELECT TOP {0} ", intQty), 1, 1, CompareMethod.Text)
			End If
		End If
		Return query
	End Function

	Private Shared Function TranslateQueryForSQLite(ByVal query As String) As String
		Return query
	End Function

	''' <summary>
	''' Turns any value into a single-quoted SQL literal by doubling embedded single quotes, so
	''' O'Brien becomes 'O''Brien'. Under MySQL, backslashes are doubled first, since MySQL treats
	''' backslash as an escape in string literals. Convert.ToString turns Nothing into an empty
	''' string, giving ''.
	''' </summary>
	Private Shared Function QuoteValue(ByVal value As Object) As String
		Dim text As String = Convert.ToString(value)
		If GetDbType() = dbTypes.MySQL Then text = text.Replace("\", "\\")
		Return String.Format("'{0}'", text.Replace("'", "''"))
	End Function

	''' <summary>
	''' Reports whether the current backend's stored connection can be opened. A closed or broken
	''' connection is opened and closed again as a probe, while one in any other state counts as
	''' reachable without a probe. A missing connection object, an exception during the probe, or an
	''' unmatched type all yield False.
	''' </summary>
	Public Shared Function DbIsAccessible() As Boolean
		Dim output As Boolean = False

		Dim APP As HttpApplicationState = HttpContext.Current.Application

		SyncLock _dbConnectionLock
			Select Case GetDbType()
				Case dbTypes.MySQL
					Dim CN As UniConnection = CType(APP.Item(appVars_mySqlConnection), UniConnection)
					If CN IsNot Nothing Then
						Try
							If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
								CN.Open()
								CN.Close()
							End If
							output = True
						Catch
						End Try
					End If
				Case dbTypes.OleDB
					Dim CN As OleDbConnection = CType(APP.Item(appVars_oleDbConnection), OleDbConnection)
					If CN IsNot Nothing Then
						Try
							If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
								CN.Open()
								CN.Close()
							End If
							output = True
						Catch
						End Try
					End If
				Case dbTypes.SQLite
					Dim CN As UniConnection = CType(APP.Item(appVars_SQLiteConnection), UniConnection)
					If CN IsNot Nothing Then
						Try
							If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
								CN.Open()
								CN.Close()
							End If
							output = True
						Catch
						End Try
					End If
			End Select
		End SyncLock

		Return output
	End Function

	''' <summary>
	''' Both overloads delegate text building to QUERY_SELECT_FROM_TABLE and execution to
	''' GetDataTable, so the SQLite date handling and null replacement there apply to the result.
	''' </summary>
	Public Shared Function SELECT_FROM_TABLE(ByVal tableName As String, Optional ByVal condition As String = "") As DataTable
		Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, condition))
	End Function

	Public Shared Function SELECT_FROM_TABLE(ByVal tableName As String, ByVal columns As String, ByVal orderByColumn As String, ByVal orderBy As OrderBY, Optional ByVal condition As String = "") As DataTable
		Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition))
	End Function

	''' <summary>
	''' Returns just a table's column layout. The CheckTable methods read only its columns, and they
	''' treat a failure of this query as a missing table.
	''' </summary>
	Public Shared Function SELECT_FROM_TABLE_LIMIT_0(ByVal tableName As String) As DataTable
		Return GetDataTable(String.Format("SELECT * FROM `{0}` LIMIT 0", tableName))
	End Function

	''' <summary>
	''' The row is created from the table's schema but never added to it; the caller must add it to
	''' a table or use its values directly.
	''' </summary>
	Public Shared Function SELECT_EMPTY_ROW_FROM_TABLE(ByVal tableName As String) As DataRow
		Dim DT As DataTable = SELECT_FROM_TABLE_LIMIT_0(tableName)
		Return DT.NewRow
	End Function

	''' <summary>
	''' Returns the first matching row, or Nothing when none match; any further rows are dropped.
	''' </summary>
	Public Shared Function SELECT_ROW_FROM_TABLE(ByVal tableName As String, ByVal conditions As String, ByVal useOnlyConditions As Boolean) As DataRow
		Dim DR As DataRow = Nothing
		Dim DT As DataTable = GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, conditions))
		If DT.Rows.Count > 0 Then DR = DT.Rows(0)
		Return DR
	End Function

	''' <summary>
	''' Looks a row up by one key column, GUID by default, optionally narrowed by moreConditions
	''' joined with AND.
	''' </summary>
	Public Shared Function SELECT_ROW_FROM_TABLE(ByVal tableName As String, ByVal conditionValue As String, Optional ByVal conditionField As String = "GUID", Optional ByVal moreConditions As String = "") As DataRow
		Dim DR As DataRow = Nothing

		Dim SQL As New StringBuilder
		' The value is quoted when it is not numeric or when the field name contains "guid" in any
		' case. For example, value "42" with field "ID" gives ID=42, while the same value with
		' field "GUID" gives GUID='42'.
		If Not IsNumeric(conditionValue) Or conditionField.ToLower.IndexOf("guid") > -1 Then conditionValue = QuoteValue(conditionValue)
		SQL.AppendFormat("SELECT * FROM `{0}` WHERE {1}={2}", tableName, conditionField, conditionValue)
		' The ">" string comparison is true for any non-empty text, and Nothing compares as an
		' empty string, so both empty and Nothing skip the AND clause.
		If moreConditions > "" Then SQL.AppendFormat(" AND {0}", moreConditions)

		Dim DT As DataTable = GetDataTable(SQL.ToString)
		If DT.Rows.Count > 0 Then DR = DT.Rows(0)

		Return DR
	End Function

	Public Shared Function SELECT_COUNT_FROM_TABLE(ByVal tableName As String, ByVal condition As String) As Integer
		Dim SQL As New StringBuilder
		SQL.AppendFormat("SELECT COUNT(*) FROM `{0}`", tableName)
		If condition > "" Then SQL.AppendFormat(" WHERE {0}", condition)

		' The scalar, which may be DBNull or Nothing, is passed through Common.NotNullValue with
		' the Integer type before the cast.
		Return CType(Common.NotNullValue(GetScalar(SQL), GetType(Integer)), Integer)
	End Function

	''' <summary>
	''' fieldName is inserted unquoted, so it may be an expression such as MAX(price). Under SQLite,
	''' SQLite.GetScalar inspects the text before " FROM" and returns a Date instead of the stored
	''' number when that text names a date-like column.
	''' </summary>
	Public Shared Function SELECT_SCALAR_FROM_TABLE(ByVal tableName As String, ByVal fieldName As String, ByVal condition As String, ByVal fieldType As Type) As Object
		Dim SQL As New StringBuilder
		SQL.AppendFormat("SELECT {0} FROM `{1}`", fieldName, tableName)
		If condition > "" Then SQL.AppendFormat(" WHERE {0}", condition)

		Return Common.NotNullValue(GetScalar(SQL), fieldType)
	End Function

	''' <summary>
	''' The query goes to GetScalar unchanged, so the OleDB limit rewrite and the SQLite select-list
	''' date detection still apply.
	''' </summary>
	Public Shared Function SELECT_SCALAR_FROM_TABLE(query As String, ByVal fieldType As Type) As Object
		Return Common.NotNullValue(GetScalar(query), fieldType)
	End Function

	''' <summary>
	''' Uses the same quoting rule as SELECT_ROW_FROM_TABLE: numeric keys stay bare unless the field
	''' name contains "guid". The result comes from ExecuteCommand, which reports that the statement
	''' ran, not that a row was removed, so deleting a missing key still returns True.
	''' </summary>
	Public Shared Function DELETE_FROM_TABLE(ByVal tableName As String, ByVal GUID As String, Optional ByVal GUIDField As String = "GUID") As Boolean
		Dim SQL As New StringBuilder
		If Not IsNumeric(GUID) Or GUIDField.ToLower.IndexOf("guid") > -1 Then GUID = QuoteValue(GUID)
		SQL.AppendFormat("DELETE FROM `{0}` WHERE {1}={2}", tableName, GUIDField, GUID)

		Return ExecuteCommand(SQL)
	End Function

	''' <summary>
	''' Deletes every row but keeps the table and its structure, unlike DROP_TABLE below.
	''' </summary>
	Public Shared Function CLEAR_TABLE(ByVal tableName As String) As Boolean
		Dim SQL As New StringBuilder
		SQL.AppendFormat("DELETE FROM `{0}`", tableName)

		Return ExecuteCommand(SQL)
	End Function

	Public Shared Function DROP_TABLE(tableName As String) As Boolean
		Dim SQL As New StringBuilder
		SQL.AppendFormat("DROP TABLE `{0}`", tableName)

		Return ExecuteCommand(SQL)
	End Function

#Region "EXECUTION QUERIES"

	''' <summary>
	''' Runs a query on the active backend and normalises the result. Only the fetch happens under
	''' the lock; the conversion afterwards works on the local DataTable. If the stored type matches
	''' no branch, dataT stays Nothing and reading its Columns throws a NullReferenceException.
	''' </summary>
	Public Shared Function GetDataTable(ByVal query As String) As DataTable
		Dim dataT As DataTable = Nothing

		' The type is read once and reused after the lock, so the conversion pass below matches
		' the backend that produced the table.
		Dim dbT As dbTypes = GetDbType()
		SyncLock _dbConnectionLock
			Select Case dbT
				Case dbTypes.MySQL
					dataT = MySQL.GetDataTable(query)
				Case dbTypes.OleDB
					dataT = OleDB.GetDataTable(TranslateQueryForOleDB(query))
				Case dbTypes.SQLite
					dataT = SQLite.GetDataTable(TranslateQueryForSQLite(query))
			End Select
		End SyncLock

		Dim DCs As DataColumnCollection = dataT.Columns
		Dim TDCs As New ArrayList

		''SQLITE: TRY TO CONVERT TIMESTAMP VALUES TO DATETIME
		If dbT = dbTypes.SQLite Then
			' SQLite returns these date columns as Double. Each Double column whose lower-cased
			' name passes the same test as FieldValue gets a TempDataColumn and a new Date column
			' under its temporary name. A DataColumn's type cannot be changed once the table holds
			' data.
			For Each DC As DataColumn In DCs
				If DC.DataType Is GetType(Double) Then
					If DC.ColumnName.ToLower.IndexOf("timestamp") > -1 Or DC.ColumnName.ToLower.IndexOf("date") > -1 Or DC.ColumnName.ToLower = "create_dt" Or DC.ColumnName.ToLower = "mod_dt" Then
						TDCs.Add(New TempDataColumn(DC.ColumnName))
					End If
				End If
			Next
			For Each TDC As TempDataColumn In TDCs
				dataT.Columns.Add(New DataColumn(TDC.TempColName, GetType(Date)))
			Next
		End If

		' DCs is the live column collection, so this pass also visits the temporary Date columns.
		' They were appended last, so each one is visited after its value was filled from its
		' source column in the same row.
		For Each DR As DataRow In dataT.Rows
			For Each DC As DataColumn In DCs
				' Every cell, DBNull included, is replaced by what Common.NotNullValue returns for
				' the column's type.
				DR(DC.ColumnName) = Common.NotNullValue(DR(DC.ColumnName), DC.DataType)
				If dbT = dbTypes.SQLite And DC.DataType Is GetType(Double) And TDCs.Count > 0 Then
					For Each TDC As TempDataColumn In TDCs
						If TDC.ColName = DC.ColumnName Then
							''CONVERT MODIFIED VALUES TO DATE
							DR(TDC.TempColName) = Converts.JulianToDate(DR(DC.ColumnName))
						End If
					Next
				End If
			Next
		Next

		''SQLITE: RESTORE ORIGINAL STATE OF DATATABLE BY DELETING TEMPORAL COLUMNS AND RESTORING COLUMNS NAME
		For Each TDC As TempDataColumn In TDCs
			' Removing the numeric column and renaming its Date copy restores the original name,
			' but the column now sits at the end of the column order. Callers indexing columns by
			' position see a different order than the query produced.
			dataT.Columns.Remove(TDC.ColName)
			dataT.Columns(TDC.TempColName).ColumnName = TDC.ColName
		Next

		Return dataT
	End Function


	''' <summary>
	''' Returns the first row of GetDataTable's result, or Nothing when it is empty. The row stays
	''' attached to DT, so the column changes made below are visible through it.
	''' </summary>
	Public Shared Function GetDataRow(ByVal query As String) As DataRow
		Dim dataR As DataRow = Nothing

		Dim DT As DataTable = GetDataTable(query)
		If DT.Rows.Count > 0 Then
			dataR = DT.Rows(0)

			Dim DCs As DataColumnCollection = DT.Columns
			Dim TDCs As New ArrayList

			' This second pass tests only "timestamp" and "date" in names; columns GetDataTable
			' already converted now have type Date and are not picked again.
			Dim dbT As dbTypes = GetDbType()
			If dbT = dbTypes.SQLite Then
				For Each DC As DataColumn In DCs
					If DC.DataType Is GetType(Double) Then
						If DC.ColumnName.ToLower.IndexOf("timestamp") > -1 Or DC.ColumnName.ToLower.IndexOf("date") > -1 Then
							TDCs.Add(New TempDataColumn(DC.ColumnName))
						End If
					End If
				Next
				For Each TDC As TempDataColumn In TDCs
					DT.Columns.Add(New DataColumn(TDC.TempColName, GetType(Date)))
				Next
			End If

			For Each DC As DataColumn In DCs
				dataR(DC.ColumnName) = Common.NotNullValue(dataR(DC.ColumnName), DC.DataType)

				If dbT = dbTypes.SQLite And DC.DataType Is GetType(Double) And TDCs.Count > 0 Then
					For Each TDC As TempDataColumn In TDCs
						If TDC.ColName = DC.ColumnName Then
							'DIRTY FIX FOR SQLite DATE COLUMN TYPES
							dataR(TDC.TempColName) = Converts.JulianToDate(dataR(DC.ColumnName))
						End If
					Next
				End If
			Next

			'RESTORE ORIGINAL STATE OF DATATABLE
			For Each TDC As TempDataColumn In TDCs
				DT.Columns.Remove(TDC.ColName)
				DT.Columns(TDC.TempColName).ColumnName = TDC.ColName
			Next
		End If

		Return dataR
	End Function

	''' <summary>
	''' Returns the first column of the first row as an object, and Nothing when the type matches no
	''' branch; under SQLite the date post-processing in SQLite.GetScalar applies.
	''' </summary>
	Public Shared Function GetScalar(ByVal query As String) As Object
		Dim objReturn As Object = Nothing

		SyncLock _dbConnectionLock
			Select Case GetDbType()
				Case dbTypes.MySQL
					objReturn = MySQL.GetScalar(query)
				Case dbTypes.OleDB
					objReturn = OleDB.GetScalar(TranslateQueryForOleDB(query))
				Case dbTypes.SQLite
					objReturn = SQLite.GetScalar(TranslateQueryForSQLite(query))
			End Select
		End SyncLock

		Return objReturn
	End Function

	''' <summary>
	''' Collects column 0 of every row the query returns; other columns are ignored. The list is
	''' empty when no row matches, and Nothing when the type matches no branch.
	''' </summary>
	Public Shared Function GetArrayList(ByVal query As String) As ArrayList
		Dim arrlist As ArrayList = Nothing

		SyncLock _dbConnectionLock
			Select Case GetDbType()
				Case dbTypes.MySQL
					arrlist = MySQL.GetArrayList(query)
				Case dbTypes.OleDB
					arrlist = OleDB.GetArrayList(TranslateQueryForOleDB(query))
				Case dbTypes.SQLite
					arrlist = SQLite.GetArrayList(TranslateQueryForSQLite(query))
			End Select
		End SyncLock

		Return arrlist
	End Function

	''' <summary>
	''' True means the statement ran without throwing; the affected row count is not checked.
	''' Backend errors propagate to the caller, and SyncLock releases the lock on the way out.
	''' </summary>
	Public Shared Function ExecuteCommand(ByVal query As String) As Boolean
		Dim success As Boolean = False

		SyncLock _dbConnectionLock
			Select Case GetDbType()
				Case dbTypes.MySQL
					success = MySQL.ExecuteCommand(query)
				Case dbTypes.OleDB
					success = OleDB.ExecuteCommand(TranslateQueryForOleDB(query))
				Case dbTypes.SQLite
					success = SQLite.ExecuteCommand(TranslateQueryForSQLite(query))
			End Select
		End SyncLock

		Return success
	End Function

	''' <summary>
	''' Inserts or updates one row. guidField and guidValue select the existing row, and a new row
	''' is built by SetRowValues when none is found or forceInsert is True. Returns True only when
	''' the adapter reports at least one affected row.
	''' </summary>
	Public Shared Function SaveRow(ByVal tableName As String, ByVal fieldValues As ArrayList, ByVal guidField As String, ByVal guidValue As Object, ByVal forceInsert As Boolean) As Boolean
		Dim success As Boolean = False

		Dim dbT As dbTypes = GetDbType()
		SyncLock _dbConnectionLock
			Select Case dbT
				Case dbTypes.MySQL
					success = MySQL.SaveRow(dbT, tableName, fieldValues, guidField, guidValue, forceInsert)
				Case dbTypes.OleDB
					success = OleDB.SaveRow(dbT, tableName, fieldValues, guidField, guidValue, forceInsert)
				Case dbTypes.SQLite
					success = SQLite.SaveRow(dbT, tableName, fieldValues, guidField, guidValue, forceInsert)
			End Select
		End SyncLock

		Return success
	End Function

	''' <summary>
	''' Inserts each ArrayList of FieldValue in insertTableRows as a new row in one adapter update,
	''' and countUpdates receives the number of rows written. An empty list returns False before
	''' touching the database and leaves countUpdates as passed.
	''' </summary>
	Public Shared Function SaveMultiRow(ByVal tableName As String, ByVal insertTableRows As ArrayList, ByVal guidField As String, ByVal guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
		Dim success As Boolean = False

		Dim dbT As dbTypes = GetDbType()
		SyncLock _dbConnectionLock
			Select Case dbT
				Case dbTypes.MySQL
					success = MySQL.SaveMultiRows(dbT, tableName, insertTableRows, guidField, guidFieldType, countUpdates)
				Case dbTypes.OleDB
					success = OleDB.SaveMultiRows(dbT, tableName, insertTableRows, guidField, guidFieldType, countUpdates)
				Case dbTypes.SQLite
					success = SQLite.SaveMultiRows(dbT, tableName, insertTableRows, guidField, guidFieldType, countUpdates)
			End Select
		End SyncLock

		Return success
	End Function

	''' <summary>
	''' Fills DT, already loaded by a SaveRow or SaveMultiRows variant, with the changes the adapter
	''' will write. With no loaded rows or with forceInsert, it appends one new row; otherwise it
	''' overwrites the listed fields in every loaded row.
	''' </summary>
	Private Shared Sub SetRowValues(ByRef DT As DataTable, ByVal dbType As dbTypes, ByVal tableName As String, ByVal forceInsert As Boolean, ByVal fieldValues As ArrayList, ByVal guidField As String, ByVal guidValue As Object)
		If DT.Rows.Count = 0 Or forceInsert Then
			'NEW RECORD
			Dim DR As DataRow = DT.NewRow
			For Each DC As DataColumn In DT.Columns
				Dim DC_ As String = DC.ColumnName.ToLower
				Select Case DC_

					' Column names and guidField are compared lower-cased, so "Guid" and "GUID"
					' match. Select Case takes the first match, so a key column sharing one of the
					' fixed names below is handled only here.
					Case guidField.ToLower
						If DC.DataType Is GetType(String) Then
							' guidValue is an Object compared late-bound, and Nothing equals ""
							' here. A forced insert always gets a fresh Common.NewGUID(32) key,
							' even if a value was passed. Because guidValue is ByVal, the
							' generated key is not returned to the caller.
							If guidValue = "" Or forceInsert Then
								guidValue = Common.NewGUID(32)
							End If
							DR(DC) = guidValue
						Else
							' A non-string key is left null in the new row. Allowing DBNull lets
							' DT.Rows.Add accept the row where FillSchema marked the column as not
							' null.
							DC.AllowDBNull = True
						End If

					' These column names are stamped with the current time, as a Date or through
					' Converts.DateToJulian for Double columns; a matching column of any other
					' type keeps its default.
					Case "createddate", "changeddate"
						If DC.DataType Is GetType(Date) Then
							DR(DC) = Now()
						ElseIf DC.DataType Is GetType(Double) Then
							DR(DC) = Converts.DateToJulian(Now)
						End If

					' Under MySQL this column is left null, and under SQLite it gets the current
					' time through Converts.DateToJulian. Under OleDB neither branch runs, and it
					' keeps the row's default.
					Case "robotimestamp"
						If dbType = dbTypes.MySQL Then
							DC.AllowDBNull = True
						ElseIf dbType = dbTypes.SQLite Then
							DR(DC) = Converts.DateToJulian(Now)
						End If

					' Every other column starts from what Common.NotNullValue returns for the
					' column's default value and type.
					Case Else
						DR(DC) = Common.NotNullValue(DR(DC), DC.DataType)

				End Select
			Next
			'load table fields
			For Each fieldValue As FieldValue In fieldValues
				' Each ColumnName must name a column of DT: DT.Columns returns Nothing for an
				' unknown name, and reading its DataType then throws. Values set here overwrite
				' anything set in the loop above, including a generated key.
				Dim fieldName As String = fieldValue.ColumnName
				Dim fieldValue_ As Object = Common.NotNullValue(fieldValue.Value, DT.Columns(fieldName).DataType)

				If fieldValue.ColumnName.ToLower = guidField.ToLower Then
					If DT.Columns(fieldName).DataType Is GetType(String) Then
						' A supplied string key is kept only if it is non-empty and absent from
						' the table; otherwise a fresh key replaces it, and OrElse skips the count
						' query for an empty key. The count query re-enters _dbConnectionLock on
						' the thread that already holds it through SaveRow, which SyncLock
						' permits.
						If fieldValue_ = "" OrElse SELECT_COUNT_FROM_TABLE(tableName, String.Format("{0}={1}", guidField, QuoteValue(fieldValue_))) > 0 Then
							fieldValue_ = Common.NewGUID(32)
						End If
					End If
				End If

				DR(fieldName) = fieldValue_
			Next
			DT.Rows.Add(DR)
		Else
			'UPDATING
			For Each DR As DataRow In DT.Rows
				' Each FieldValue is applied to every loaded row, so a condition matching several
				' rows updates all of them with the same values; unlisted columns keep their
				' stored values.
				For Each fieldValue As FieldValue In fieldValues
					Dim fieldName As String = fieldValue.ColumnName
					Dim fieldValue_ As Object = Common.NotNullValue(fieldValue.Value, DT.Columns(fieldName).DataType)

					DR(fieldName) = fieldValue_
				Next
			Next
		End If
	End Sub

#End Region

	''' <summary>
	''' The StringBuilder overloads turn the builder into text and forward it to the string
	''' versions.
	''' </summary>
	Public Shared Function GetDataTable(ByVal query As StringBuilder) As DataTable
		Return GetDataTable(query.ToString)
	End Function

	Public Shared Function GetScalar(ByVal query As StringBuilder) As Object
		Return GetScalar(query.ToString)
	End Function

	Public Shared Function GetArrayList(ByVal query As StringBuilder) As ArrayList
		Return GetArrayList(query.ToString)
	End Function

	Public Shared Function ExecuteCommand(ByVal query As StringBuilder) As Boolean
		Return ExecuteCommand(query.ToString)
	End Function

#Region "QUERY INTERNAL FUNCTIONS"

	''' <summary>
	''' Builds "SELECT * FROM `name`" plus an optional WHERE, with the condition inserted as raw SQL
	''' text.
	''' </summary>
	Private Shared Function QUERY_SELECT_FROM_TABLE(ByVal tableName As String, Optional ByVal condition As String = "") As String
		Dim SQL As New StringBuilder
		SQL.AppendFormat("SELECT * FROM `{0}`", tableName)
		If condition > "" Then SQL.AppendFormat(" WHERE {0}", condition)
		Return SQL.ToString
	End Function

	''' <summary>
	''' Example: ("Users", "Name,Email", "Name", OrderBY.DESC, "Active=1") gives "SELECT Name,Email
	''' FROM `Users` WHERE Active=1 ORDER BY Name DESC". ORDER BY is added only when the direction
	''' is not NotSet and the column is non-empty.
	''' </summary>
	Private Shared Function QUERY_SELECT_FROM_TABLE(ByVal tableName As String, ByVal columns As String, ByVal orderByColumn As String, ByVal orderBy As OrderBY, Optional ByVal condition As String = "") As String
		Dim SQL As New StringBuilder
		SQL.AppendFormat("SELECT {0} FROM `{1}`", columns, tableName)
		If condition > "" Then SQL.AppendFormat(" WHERE {0}", condition)
		If orderBy <> SQL2____old.OrderBY.NotSet And orderByColumn > "" Then SQL.AppendFormat(" ORDER BY {0} {1}", orderByColumn, [Enum].GetName(GetType(SQL2____old.OrderBY), orderBy))
		Return SQL.ToString
	End Function

#End Region

#Region "CHECK TABLES STRUCTURE IN DATABASE"

	''' <summary>
	''' tableFields must hold the TableField structure of the backend in use, such as
	''' MySQL.CheckDB.TableField, since each CheckTable casts every item to its own type. The whole
	''' check, including any CREATE or ALTER, runs under the lock.
	''' </summary>
	Public Shared Sub CheckDBTable(tableName As String, ByVal tableFields As ArrayList)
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

	''' <summary>
	''' MySQL backend over the UniConnection kept in application state. Every method opens the
	''' shared connection if it is closed or broken, and runs only if it then reports Open. It
	''' closes the connection afterwards only when AllowCloseDbConnection is True. Exceptions from
	''' opening or executing are not caught here.
	''' </summary>
	Class MySQL

		Private Shared Function GetConnection() As UniConnection
			Dim APP As HttpApplicationState = HttpContext.Current.Application
			Return CType(APP.Item(SQL2____old.appVars_mySqlConnection), UniConnection)
		End Function

		Friend Shared Function GetDataTable(ByVal query As String) As DataTable
			Dim DT As New DataTable
			Dim CN As UniConnection = GetConnection()

			' Connecting, executing or fetching states are left as they are; the Open check below
			' then skips the work, and an empty table is returned.
			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim DA As New UniDataAdapter(query, CN)
				DA.Fill(DT)
				If AllowCloseDbConnection() Then CN.Close()
				DA.Dispose()
			End If

			Return DT
		End Function

		Friend Shared Function GetScalar(ByVal query As String) As Object
			Dim objectReturn As Object = Nothing

			Dim CN As UniConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New UniCommand(query, CN)
				objectReturn = CMD.ExecuteScalar
				If AllowCloseDbConnection() Then CN.Close()
				CMD.Dispose()
			End If

			Return objectReturn
		End Function

		Friend Shared Function GetArrayList(ByVal query As String) As ArrayList
			Dim output As New ArrayList

			Dim CN As UniConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New UniCommand(query, CN)
				Dim DR As UniDataReader = CMD.ExecuteReader
				' The Finally closes the reader even if reading throws; the command and connection
				' are handled only on the normal path.
				Try
					Do While DR.Read
						output.Add(DR.GetValue(0))
					Loop
				Finally
					DR.Close()
				End Try
				CMD.Dispose()
				If AllowCloseDbConnection() Then CN.Close()
			End If

			Return output
		End Function

		Friend Shared Function ExecuteCommand(ByVal query As String) As Boolean
			Dim success As Boolean = False

			Dim CN As UniConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New UniCommand(query, CN)
				CMD.ExecuteNonQuery()
				success = True
				If AllowCloseDbConnection() Then CN.Close()
				CMD.Dispose()
			End If

			Return success
		End Function

		''' <summary>
		''' Loads the rows matching the key into DT and lets SetRowValues add or change rows. It
		''' then writes them back with commands that UniCommandBuilder generates from the select
		''' query.
		''' </summary>
		Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
			Dim rowsAffected As Integer = 0

			' String keys are quoted and others are formatted bare, so the integer 17 gives
			' "ID=17". IIf evaluates both branches, so QuoteValue also runs for non-string keys,
			' though its result is not chosen.
			Dim condition As String = CType(IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue)), String)
			Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)

			Dim CN As UniConnection = GetConnection()
			Dim DA As New UniDataAdapter(query, CN)
			Dim DT As New DataTable

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				' FillSchema before Fill gives DT its column types, key and null rules even when
				' no row matches, which SetRowValues relies on when building a new row from an
				' empty result.
				DA.FillSchema(DT, SchemaType.Mapped)
				DA.Fill(DT)
				SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue) 'INSERT OR UPDATE

				Dim cb As New UniCommandBuilder(DA)
				cb.SetAllValues = True
				DA.InsertCommand = cb.GetInsertCommand()
				DA.UpdateCommand = cb.GetUpdateCommand()
				DA.DeleteCommand = cb.GetDeleteCommand()

				' Update runs the insert or update for each added or modified row and returns how
				' many were affected; AcceptChanges then marks DT as current.
				rowsAffected = DA.Update(DT)
				DT.AcceptChanges()

				cb.Dispose()
				DA.Dispose()
				If AllowCloseDbConnection() Then CN.Close()
			End If

			Return rowsAffected > 0
		End Function

		''' <summary>
		''' Loads only rows whose key equals '' or 0, so DT gets the table's schema with few or no
		''' rows. Each entry is a forced insert, so only new rows are added, and any loaded row
		''' stays unchanged and is not written back.
		''' </summary>
		Friend Shared Function SaveMultiRows(ByVal dbType As dbTypes, ByVal tableName As String, ByVal insertTableRows As ArrayList, ByVal guidField As String, ByVal guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
			If insertTableRows.Count = 0 Then Return False
			' An Integer guidFieldType gives, for example, "ID=0"; any other type gives "ID=''".
			Dim whereCondition As String = String.Format("{0}={1}", guidField, CType(IIf(guidFieldType Is GetType(Integer), "0", "''"), String))

			Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, whereCondition)
			Dim CN As UniConnection = GetConnection()
			Dim DA As New UniDataAdapter(query, CN)
			Dim DT As New DataTable

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				DA.FillSchema(DT, SchemaType.Mapped)
				DA.Fill(DT)
				For Each tableRow As ArrayList In insertTableRows
					SetRowValues(DT, dbType, tableName, True, tableRow, guidField, "") 'INSERT 
				Next

				Dim cb As New UniCommandBuilder(DA)
				cb.SetAllValues = True
				DA.InsertCommand = cb.GetInsertCommand()
				DA.UpdateCommand = cb.GetUpdateCommand()
				DA.DeleteCommand = cb.GetDeleteCommand()

				countUpdates = DA.Update(DT)
				DT.AcceptChanges()

				cb.Dispose()
				DA.Dispose()
				If AllowCloseDbConnection() Then CN.Close()
			End If

			Return countUpdates > 0
		End Function

#Region "CHECK DATABASE"

		''' <summary>
		''' Compares a table's live columns with a list of TableField definitions and creates the
		''' table or adds missing columns with MySQL DDL; existing columns are not altered or
		''' removed by CheckTable.
		''' </summary>
		Class CheckDB

			''' <summary>
			''' Shared across all requests. SetServerMajorVersion sets it at the start of each
			''' CheckTable, and CreateTable and SetField read it to pick syntax.
			''' </summary>
			Shared _ServerMajorVersion As Integer = 0

			Private Shared Sub SetServerMajorVersion()
				Dim CN As UniConnection = GetConnection()

				If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
					CN.Open()
				End If

				' Takes the text before the first dot of the server version, so "5.7.33" gives 5.
				' When that part is not numeric, the previous value is kept, initially 0. The
				' connection is opened if needed and not closed here.
				Dim version() As String = Split(CN.ServerVersion, ".")
				If IsNumeric(version(0)) Then _ServerMajorVersion = CType(version(0), Integer)
			End Sub

			Public Shared Sub CheckTable(tableName As String, ByVal tableFields As ArrayList)
				SetServerMajorVersion()

				Dim dataT As DataTable = Nothing
				' A failing LIMIT 0 query is treated as a missing table. The filter catches only
				' while dataT is still Nothing, so an error from AddField after the table was read
				' propagates instead of triggering CreateTable.
				Try
					dataT = SELECT_FROM_TABLE_LIMIT_0(tableName)
					For Each tableField As TableField In tableFields
						If Not dataT.Columns.Contains(tableField.fieldName) Then
							AddField(tableName, tableField)
						End If
					Next
				Catch ex As Exception When dataT Is Nothing
					CreateTable(tableName, tableFields)
				End Try
			End Sub

#Region "ADMIN DATABASE TABLES"

			''' <summary>
			''' Each member maps to one MySQL column type in GetFieldType.
			''' </summary>
			Public Enum FieldTypes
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
			''' Returns the DDL type text for a FieldTypes member; a value not listed returns an
			''' empty string.
			''' </summary>
			Private Shared Function GetFieldType(ByVal fieldType As FieldTypes) As String
				Dim fieldTypeName As String = ""
				Select Case fieldType
					Case FieldTypes.varchar_12
						fieldTypeName = "VARCHAR(12)"
					Case FieldTypes.varchar_17
						fieldTypeName = "VARCHAR(17)"
					Case FieldTypes.varchar_20
						fieldTypeName = "VARCHAR(20)"
					Case FieldTypes.varchar_32
						fieldTypeName = "VARCHAR(32)"
					Case FieldTypes.varchar_40
						fieldTypeName = "VARCHAR(40)"
					Case FieldTypes.varchar_255
						fieldTypeName = "VARCHAR(255)"
					Case FieldTypes.tinyint_1_unsigned
						fieldTypeName = "TINYINT(1) UNSIGNED"
					Case FieldTypes.tinyint_2
						fieldTypeName = "TINYINT(2)"
					Case FieldTypes.int_unsigned
						fieldTypeName = "INT UNSIGNED"
					Case FieldTypes.double_
						fieldTypeName = "DOUBLE"
					Case FieldTypes.time_stamp
						fieldTypeName = "TIMESTAMP(14)" ''--BY DEFAULT, DEFINES TIMESTAMP WITH DATETIME PRECISION
					Case FieldTypes.date_
						fieldTypeName = "DATE"
					Case FieldTypes.date_time
						fieldTypeName = "DATETIME"
					Case FieldTypes.text
						fieldTypeName = "TEXT"
					Case FieldTypes.blob
						fieldTypeName = "BLOB"
					Case FieldTypes.mediumblob
						fieldTypeName = "MEDIUMBLOB"
					Case FieldTypes.largeblob
						fieldTypeName = "LONGBLOB"
				End Select
				Return fieldTypeName
			End Function

			''' <summary>
			''' One column definition for CheckTable. AddField uses addAfterField to position a new
			''' column. SetField reads allowNull, defaultValue and isAutoIncrement, and CreateTable
			''' reads isPrimaryKey.
			''' </summary>
			Structure TableField
				Dim fieldName As String
				Dim fieldType As FieldTypes
				Dim addAfterField As String
				Dim allowNull As Boolean
				Dim defaultValue As String
				Dim isPrimaryKey As Boolean
				Dim isAutoIncrement As Boolean

				Public Sub New(ByVal inFieldName As String, ByVal inFieldType As FieldTypes,
							   ByVal inAddAfterField As String,
							   Optional ByVal inAllowNull As Boolean = False, Optional ByVal inDefaultValue As String = "",
							   Optional ByVal inIsPrimaryKey As Boolean = False, Optional ByVal inIsAutoIncrement As Boolean = False)
					fieldName = inFieldName
					fieldType = inFieldType
					addAfterField = inAddAfterField
					allowNull = inAllowNull
					defaultValue = inDefaultValue
					isPrimaryKey = inIsPrimaryKey
					isAutoIncrement = inIsAutoIncrement
				End Sub
			End Structure

			''' <summary>
			''' Example: an int_unsigned "id" with isPrimaryKey and isAutoIncrement, plus a
			''' varchar_40 "Name", on a version 5 server gives "CREATE TABLE `t` ( `id` INT UNSIGNED
			''' NOT NULL AUTO_INCREMENT, `Name` VARCHAR(40) NOT NULL, PRIMARY KEY GUID (id))
			''' ENGINE=MyISAM;".
			''' </summary>
			Private Shared Function CreateTable(ByVal dbTable As String, ByVal tableFields As ArrayList) As Boolean
				Dim primaryGUIDField As String = ""

				Dim SQL As New StringBuilder
				SQL.AppendFormat("CREATE TABLE `{0}` (", dbTable)
				For Each tF As TableField In tableFields
					SQL.Append(SetField(tF))
					If tF.isPrimaryKey Then
						primaryGUIDField = tF.fieldName
					End If
				Next
				' When several fields are flagged, only the last one becomes the key. The key
				' clause follows the last field's trailing comma; without a key, that comma is
				' removed instead.
				If primaryGUIDField > "" Then
					SQL.AppendFormat(" PRIMARY KEY GUID ({0})", primaryGUIDField)
				Else
					SQL.Remove(SQL.Length - 1, 1)
				End If
				' Servers reporting a major version below 5, including an unparsed 0, get the
				' TYPE= table option; others get ENGINE=.
				If _ServerMajorVersion < 5 Then
					SQL.Append(") TYPE=MyISAM;")
				Else
					SQL.Append(") ENGINE=MyISAM;")
				End If

				Return MySQL.ExecuteCommand(SQL.ToString)
			End Function

			''' <summary>
			''' Returns one column definition with a leading space and a trailing comma, such as "
			''' `Qty` TINYINT(2) NOT NULL DEFAULT '0',". tF is a ByVal copy, so defaults filled in
			''' here do not reach the caller's structure.
			''' </summary>
			Private Shared Function SetField(ByVal tF As TableField) As String
				Dim output As String = ""

				Dim SQL As New StringBuilder()
				SQL.AppendFormat(" `{0}`", tF.fieldName)
				SQL.AppendFormat(" {0}", GetFieldType(tF.fieldType))

				' A time_stamp column ignores allowNull, defaultValue and isAutoIncrement. From
				' version 5 on, it gets null allowed with a current-time default and current-time
				' update, while older servers get the bare type.
				If tF.fieldType = FieldTypes.time_stamp Then
					If _ServerMajorVersion > 4 Then
						SQL.Append(" NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP")
					End If
				Else
					' Non-null columns without a default get one by type: 12/31/1899 formatted by
					' Common.MySqlDate for DATE and DATETIME, 0 for numeric types, and none for
					' text and blob types.
					If tF.allowNull = False Then
						SQL.Append(" NOT NULL")
						If tF.defaultValue = "" Then
							' sets default value according to fieldtype
							Select Case tF.fieldType
								Case FieldTypes.date_
									tF.defaultValue = Common.MySqlDate(#12/31/1899#, False)
								Case FieldTypes.date_time
									tF.defaultValue = Common.MySqlDate(#12/31/1899#, True)
								Case FieldTypes.tinyint_1_unsigned, FieldTypes.tinyint_2, FieldTypes.int_unsigned, FieldTypes.double_
									tF.defaultValue = "0"
								Case Else
									tF.defaultValue = ""
							End Select
						End If
					End If
					' AUTO_INCREMENT replaces any default, and other defaults are always written
					' in single quotes, so a numeric 0 becomes DEFAULT '0'.
					If tF.isAutoIncrement Then
						SQL.Append(" AUTO_INCREMENT")
					ElseIf tF.defaultValue <> "" Then
						SQL.AppendFormat(" DEFAULT '{0}'", tF.defaultValue)
					End If
				End If

				SQL.Append(",")
				Return SQL.ToString
			End Function

			''' <summary>
			''' Example: a varchar_255 "Email" with addAfterField "Name" gives "ALTER TABLE `t` ADD
			''' `Email` VARCHAR(255) NOT NULL AFTER `Name`". The double space comes from SetField's
			''' leading space, and its trailing comma is trimmed. An empty addAfterField appends the
			''' column at the end.
			''' </summary>
			Private Shared Sub AddField(ByVal tableName As String, ByVal tF As TableField)
				Dim sql As New StringBuilder
				sql.AppendFormat("ALTER TABLE `{0}`", tableName)
				sql.AppendFormat(" ADD {0}", SetField(tF).TrimEnd(","c))
				If tF.addAfterField > "" Then
					sql.AppendFormat(" AFTER `{0}`", tF.addAfterField)
				End If

				MySQL.ExecuteCommand(sql.ToString)
			End Sub

			''' <summary>
			''' MySQL's CHANGE takes a full column definition, and only the bare type from
			''' GetFieldType is supplied, so NOT NULL, DEFAULT and AUTO_INCREMENT are not restated;
			''' names are inserted without backticks.
			''' </summary>
			Private Sub RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, fieldType As FieldTypes)
				Dim fieldT As String = GetFieldType(fieldType)
				Dim query As String = String.Format("ALTER TABLE {0} CHANGE {1} {2} {3}", tableName, oldColumnName, newColumnName, fieldT)
				MySQL.ExecuteCommand(query)
			End Sub

			''' <summary>
			''' Builds ALTER TABLE with DROP COLUMN, putting both names in backticks, and runs it
			''' through MySQL.ExecuteCommand.
			''' </summary>
			Private Sub DropColumn(tableName As String, columnName As String)
				Dim query As String = String.Format("ALTER TABLE `{0}` DROP COLUMN `{1}`", tableName, columnName)
				MySQL.ExecuteCommand(query)
			End Sub

#End Region

		End Class

#End Region

	End Class

	''' <summary>
	''' OleDB backend, built like MySQL but on OleDbConnection; queries from the outer dispatchers
	''' arrive already passed through TranslateQueryForOleDB.
	''' </summary>
	Class OleDB

		Private Shared Function GetConnection() As OleDbConnection
			Dim APP As HttpApplicationState = HttpContext.Current.Application
			Return CType(APP.Item(SQL2____old.appVars_oleDbConnection), OleDbConnection)
		End Function

		Friend Shared Function GetDataTable(ByVal query As String) As DataTable
			Dim DT As New DataTable
			Dim CN As OleDbConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim DA As New OleDbDataAdapter(query, CN)
				DA.Fill(DT)
				If AllowCloseDbConnection() Then CN.Close()
				DA.Dispose()
			End If

			Return DT
		End Function

		Friend Shared Function GetScalar(ByVal query As String) As Object
			Dim objectReturn As Object = Nothing

			Dim CN As OleDbConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New OleDbCommand(query, CN)
				objectReturn = CMD.ExecuteScalar
				If AllowCloseDbConnection() Then CN.Close()
				CMD.Dispose()
			End If
			Return objectReturn
		End Function

		Friend Shared Function GetArrayList(ByVal query As String) As ArrayList
			Dim output As New ArrayList

			Dim CN As OleDbConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New OleDbCommand(query, CN)
				Dim DR As OleDbDataReader = CMD.ExecuteReader
				Try
					Do While DR.Read
						output.Add(DR.GetValue(0))
					Loop
				Finally
					DR.Close()
				End Try
				CMD.Dispose()
				If AllowCloseDbConnection() Then CN.Close()
			End If
			Return output
		End Function

		Friend Shared Function ExecuteCommand(ByVal query As String) As Boolean
			Dim success As Boolean = False

			Dim CN As OleDbConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New OleDbCommand(query, CN)
				CMD.ExecuteNonQuery()
				success = True
				If AllowCloseDbConnection() Then CN.Close()
				CMD.Dispose()
			End If

			Return success
		End Function

		''' <summary>
		''' Unlike the MySQL and SQLite versions, DT is filled without FillSchema, so column types
		''' come from the fetched data and no key or null rules are loaded.
		''' </summary>
		Friend Shared Function SaveRow(ByVal dbType As SQL2____old.dbTypes, ByVal tableName As String, ByVal fieldValues As ArrayList, ByVal guidField As String, ByVal guidValue As Object, ByVal forceInsert As Boolean) As Boolean
			Dim rowsAffected As Integer = 0

			Dim condition As String = CType(IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue)), String)
			Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)

			Dim CN As OleDbConnection = GetConnection()
			Dim DA As New OleDbDataAdapter(query, CN)
			Dim DT As New DataTable

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				DA.Fill(DT)
				SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue) ' INSERT OR UPDATE

				Dim cb As New OleDbCommandBuilder(DA)
				cb.SetAllValues = True
				' The builder wraps the generated table and column names in backticks, the same
				' quoting the outer query builders use for table names.
				cb.QuotePrefix = "`"
				cb.QuoteSuffix = "`"
				DA.InsertCommand = cb.GetInsertCommand()
				DA.UpdateCommand = cb.GetUpdateCommand()
				DA.DeleteCommand = cb.GetDeleteCommand()
				rowsAffected = DA.Update(DT)
				DT.AcceptChanges()

				cb.Dispose()
				DA.Dispose()
				If AllowCloseDbConnection() Then CN.Close()
			End If

			Return rowsAffected > 0
		End Function

		Friend Shared Function SaveMultiRows(ByVal dbType As dbTypes, ByVal tableName As String, ByVal insertTableRows As ArrayList, ByVal guidField As String, ByVal guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
			If insertTableRows.Count = 0 Then Return False
			' Uses the same schema-only selection as MySQL.SaveMultiRows, written out directly: an
			' Integer key gives "ID=0", and anything else gives "ID=''".
			Dim whereCondition As String = "{0}=''"
			If guidFieldType Is GetType(Integer) Then whereCondition = "{0}=0"

			whereCondition = String.Format(whereCondition, guidField)
			Dim query As String = String.Format("SELECT * FROM `{0}` WHERE {1}", tableName, whereCondition)

			Dim CN As OleDbConnection = GetConnection()
			Dim DA As New OleDbDataAdapter(query, CN)
			Dim DT As New DataTable

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				DA.Fill(DT)
				For Each tableRow As ArrayList In insertTableRows
					SetRowValues(DT, dbType, tableName, True, tableRow, guidField, "") ' INSERT
				Next

				Dim cb As New OleDbCommandBuilder(DA)
				cb.SetAllValues = True
				cb.QuotePrefix = "`"
				cb.QuoteSuffix = "`"
				DA.InsertCommand = cb.GetInsertCommand()
				DA.UpdateCommand = cb.GetUpdateCommand()
				DA.DeleteCommand = cb.GetDeleteCommand()
				countUpdates = DA.Update(DT)
				DT.AcceptChanges()

				DA.Dispose()
				If AllowCloseDbConnection() Then CN.Close()
			End If

			Return countUpdates > 0
		End Function

#Region "CHECK DATABASE"

		''' <summary>
		''' OleDB counterpart of table checking: missing tables are created and missing columns
		''' added, while existing columns are left as they are.
		''' </summary>
		Class CheckDB

			Public Shared Sub CheckTable(tableName As String, ByVal tableFields As ArrayList)
				Dim dataT As DataTable = Nothing
				Try
					dataT = SELECT_FROM_TABLE_LIMIT_0(tableName)
					For Each tableField As TableField In tableFields
						If Not dataT.Columns.Contains(tableField.fieldName) Then
							AlterTable(tableName, tableField)
						End If
					Next
				Catch ex As Exception When dataT Is Nothing
					CreateTable(tableName, tableFields)
				End Try
			End Sub

#Region "ADMIN DATABASE TABLES"

			''' <summary>
			''' Each member maps to one type name in GetFieldType; autoincrement is a type of its
			''' own here rather than a flag.
			''' </summary>
			Public Enum FieldTypes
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
			''' Column definition for OleDB checks; defaultValue is used only when AlterTable adds a
			''' column, not by CreateTable.
			''' </summary>
			Public Structure TableField
				Dim fieldName As String
				Dim fieldType As FieldTypes
				Dim defaultValue As String
				Dim isPrimaryKey As Boolean
				Public Sub New(ByVal inFieldName As String, ByVal inFieldType As FieldTypes, ByVal inDefaultValue As String, Optional ByVal inIsPrimaryKey As Boolean = False)
					fieldName = inFieldName
					fieldType = inFieldType
					defaultValue = inDefaultValue
					isPrimaryKey = inIsPrimaryKey
				End Sub
			End Structure

			''' <summary>
			''' Values not listed return an empty string.
			''' </summary>
			Private Shared Function GetFieldType(ByVal fieldType As FieldTypes) As String
				Dim fieldTypeName As String = ""
				Select Case fieldType
					Case FieldTypes.autoincrement
						fieldTypeName = "AUTOINCREMENT"
					Case FieldTypes.nvarchar_12
						fieldTypeName = "NVARCHAR(12)"
					Case FieldTypes.nvarchar_20
						fieldTypeName = "NVARCHAR(20)"
					Case FieldTypes.nvarchar_21
						fieldTypeName = "NVARCHAR(21)"
					Case FieldTypes.nvarchar_32
						fieldTypeName = "NVARCHAR(32)"
					Case FieldTypes.nvarchar_40
						fieldTypeName = "NVARCHAR(40)"
					Case FieldTypes.nvarchar_50
						fieldTypeName = "NVARCHAR(50)"
					Case FieldTypes.nvarchar_64
						fieldTypeName = "NVARCHAR(64)"
					Case FieldTypes.nvarchar_100
						fieldTypeName = "NVARCHAR(100)"
					Case FieldTypes.nvarchar_255
						fieldTypeName = "NVARCHAR(255)"
					Case FieldTypes.byte_
						fieldTypeName = "BYTE"
					Case FieldTypes.smallint
						fieldTypeName = "SMALLINT"
					Case FieldTypes.int
						fieldTypeName = "INTEGER"
					Case FieldTypes.double_
						fieldTypeName = "DOUBLE"
					Case FieldTypes.date_
						fieldTypeName = "DATE"
					Case FieldTypes.date_time
						fieldTypeName = "DATETIME"
					Case FieldTypes.memo
						fieldTypeName = "MEMO"
					Case FieldTypes.OLE_Object
						fieldTypeName = "OLEObject"
				End Select
				Return fieldTypeName
			End Function

			Private Shared Sub AlterTable(ByVal tableName As String, ByVal tableField As TableField)
				Dim SQL As New StringBuilder
				' Example: a memo field "Notes" with default "x" gives "ALTER TABLE `t` ADD COLUMN
				' Notes MEMO DEFAULT "x" NOT NULL". Every added column is NOT NULL with its
				' default in double quotes, and the column name is not backtick-quoted.
				SQL.AppendFormat("ALTER TABLE `{0}` ADD COLUMN {1} {2} DEFAULT ""{3}"" NOT NULL", tableName, tableField.fieldName, GetFieldType(tableField.fieldType), tableField.defaultValue)
				OleDB.ExecuteCommand(SQL.ToString)
			End Sub

			Private Shared Sub CreateTable(ByVal tableName As String, ByVal tableFields As ArrayList)
				Dim SQL As New StringBuilder
				SQL.AppendFormat("CREATE TABLE `{0}` (", tableName)
				For Each tF As TableField In tableFields
					SQL.Append(SetField(tF))
				Next
				' Drops the trailing comma of the last definition before closing the list.
				SQL.Remove(SQL.Length - 1, 1)
				SQL.Append(")")
				OleDB.ExecuteCommand(SQL.ToString)
			End Sub

			''' <summary>
			''' The pattern is assembled first and formatted once, so the {0} in the key clause also
			''' becomes the field name. For example, "ID" of type autoincrement with isPrimaryKey
			''' gives "`ID` AUTOINCREMENT NOT NULL UNIQUE CONSTRAINT pkID PRIMARY KEY,".
			''' </summary>
			Private Shared Function SetField(ByVal tableField As TableField) As String
				Dim SQL As New StringBuilder
				SQL.Append("`{0}` {1}")
				If tableField.isPrimaryKey Then SQL.Append(" NOT NULL UNIQUE CONSTRAINT pk{0} PRIMARY KEY")
				SQL.Append(",")
				Return String.Format(SQL.ToString, tableField.fieldName, GetFieldType(tableField.fieldType))
			End Function

#End Region

		End Class

#End Region

	End Class

	''' <summary>
	''' SQLite backend over a UniConnection. It uses the same open, run and optional close pattern
	''' as MySQL, plus date handling in GetScalar and table-name rewriting in the save methods.
	''' </summary>
	Class SQLite

		Private Shared Function GetConnection() As UniConnection
			Dim APP As HttpApplicationState = HttpContext.Current.Application
			Return CType(APP.Item(SQL2____old.appVars_SQLiteConnection), UniConnection)
		End Function

		Friend Shared Function GetDataTable(ByVal query As String) As DataTable
			Dim DT As New DataTable
			Dim CN As UniConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim DA As New UniDataAdapter(query, CN)
				DA.Fill(DT)
				If AllowCloseDbConnection() Then CN.Close()
				DA.Dispose()
			End If

			Return DT
		End Function

		Friend Shared Function GetScalar(ByVal query As String) As Object
			Dim objectReturn As Object = Nothing

			Dim CN As UniConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New UniCommand(query, CN)
				objectReturn = CMD.ExecuteScalar
				If AllowCloseDbConnection() Then CN.Close()
				CMD.Dispose()
			End If

			''DIRTY FIX FOR STORING DATE DTYPE IN SQLite
			If query > "" AndAlso query.IndexOf(" FROM") > -1 Then
				' The select list is everything before the first " FROM", matched case-sensitively
				' with its leading space, so "SELECT ChangedDate FROM `t`" yields "SELECT
				' ChangedDate", which matches on "date". A lower-case " from" skips the
				' conversion.
				Dim field As String = Left(query, query.IndexOf(" FROM"))
				If field > "" Then
					' Unlike the equality tests elsewhere, create_dt and mod_dt match anywhere in
					' the select list here. Any matching name in the list triggers the conversion
					' of the returned first column.
					If (field.ToLower.IndexOf("date") > -1) Or (field.ToLower.IndexOf("timestamp") > -1) Or (field.ToLower.IndexOf("create_dt") > -1) Or (field.ToLower.IndexOf("mod_dt") > -1) Then
						' DBNull, 0 and, through late-bound comparison, Nothing when no row came
						' back all become the date 12/31/1899, mirroring how FieldValue stores
						' DBNull. Any other value must convert to Double for
						' Converts.JulianToDate.
						If objectReturn Is DBNull.Value OrElse objectReturn = 0 Then
							objectReturn = #12/31/1899#
						Else
							objectReturn = Converts.JulianToDate(CType(objectReturn, Double))
						End If
					End If
				End If
			End If

			Return objectReturn
		End Function

		Friend Shared Function GetArrayList(ByVal query As String) As ArrayList
			Dim output As New ArrayList

			Dim CN As UniConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New UniCommand(query, CN)
				Dim DR As UniDataReader = CMD.ExecuteReader
				Try
					Do While DR.Read
						output.Add(DR.GetValue(0))
					Loop
				Finally
					DR.Close()
				End Try
				CMD.Dispose()
				If AllowCloseDbConnection() Then CN.Close()
			End If

			Return output
		End Function

		Friend Shared Function ExecuteCommand(ByVal query As String) As Boolean
			Dim success As Boolean = False

			Dim CN As UniConnection = GetConnection()

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				Dim CMD As New UniCommand(query, CN)
				CMD.ExecuteNonQuery()
				success = True
				If AllowCloseDbConnection() Then CN.Close()
				CMD.Dispose()
			End If

			Return success
		End Function

		''' <summary>
		''' Same flow as MySQL.SaveRow, except that the builder has SetAllValues False and the
		''' generated command texts are edited before Update.
		''' </summary>
		Friend Shared Function SaveRow(ByVal dbType As SQL2____old.dbTypes, ByVal tableName As String, ByVal fieldValues As ArrayList, ByVal guidField As String, ByVal guidValue As Object, ByVal forceInsert As Boolean) As Boolean
			Dim rowsAffected As Integer = 0

			Dim condition As String = CType(IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue)), String)
			Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)

			Dim CN As UniConnection = GetConnection()
			Dim DA As New UniDataAdapter(query, CN)
			Dim DT As New DataTable

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				DA.FillSchema(DT, SchemaType.Mapped)
				DA.Fill(DT)
				SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue) ' INSERT OR UPDATE

				Dim cb As New UniCommandBuilder(DA)
				cb.SetAllValues = False
				DA.InsertCommand = cb.GetInsertCommand()
				DA.UpdateCommand = cb.GetUpdateCommand()
				DA.DeleteCommand = cb.GetDeleteCommand()

				''-- DIRTY FIX FOR UniCommandBuilder ADDING DB AND TABLE SCHEMA TO TABLE NAME
				DA.InsertCommand.CommandText = Replace(DA.InsertCommand.CommandText, "main.main.", "main.")
				DA.UpdateCommand.CommandText = Replace(DA.UpdateCommand.CommandText, "main.main.", "main.")
				DA.DeleteCommand.CommandText = Replace(DA.DeleteCommand.CommandText, "main.main.", "main.")

				rowsAffected = DA.Update(DT)
				DT.AcceptChanges()

				cb.Dispose()
				DA.Dispose()
				If AllowCloseDbConnection() Then CN.Close()
			End If

			Return rowsAffected > 0
		End Function

		''' <summary>
		''' Same schema-only selection and forced inserts as the MySQL version, with the query
		''' written out directly.
		''' </summary>
		Friend Shared Function SaveMultiRows(ByVal dbType As dbTypes, ByVal tableName As String, ByVal insertTableRows As ArrayList, ByVal guidField As String, ByVal guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
			If insertTableRows.Count = 0 Then Return False
			Dim whereCondition As String = "{0}=''"
			If guidFieldType Is GetType(Integer) Then whereCondition = "{0}=0"

			whereCondition = String.Format(whereCondition, guidField)
			Dim query As String = String.Format("SELECT * FROM `{0}` WHERE {1}", tableName, whereCondition)

			Dim CN As UniConnection = GetConnection()
			Dim DA As New UniDataAdapter(query, CN)
			Dim DT As New DataTable

			If CN.State = ConnectionState.Closed Or CN.State = ConnectionState.Broken Then
				CN.Open()
			End If

			If CN.State = ConnectionState.Open Then
				DA.FillSchema(DT, SchemaType.Mapped)
				DA.Fill(DT)
				For Each tableRow As ArrayList In insertTableRows
					SetRowValues(DT, dbType, tableName, True, tableRow, guidField, "") ' INSERT
				Next

				Dim cb As New UniCommandBuilder(DA)
				cb.SetAllValues = True
				DA.InsertCommand = cb.GetInsertCommand()
				DA.UpdateCommand = cb.GetUpdateCommand()
				DA.DeleteCommand = cb.GetDeleteCommand()

				''-- DIRTY FIX FOR UniCommandBuilder ADDING DB AND TABLE SCHEMA TO TABLE NAME
				Dim dbAndTableName As String = String.Format("main.main.{0}", tableName)
				Dim tableOnly As String = String.Format("main.{0}", tableName)
				DA.InsertCommand.CommandText = Replace(DA.InsertCommand.CommandText, dbAndTableName, tableOnly)
				DA.UpdateCommand.CommandText = Replace(DA.UpdateCommand.CommandText, dbAndTableName, tableOnly)
				DA.DeleteCommand.CommandText = Replace(DA.DeleteCommand.CommandText, dbAndTableName, tableOnly)

				countUpdates = DA.Update(DT)
				DT.AcceptChanges()
				DA.Dispose()
				If AllowCloseDbConnection() Then CN.Close()

			End If

			Return countUpdates > 0
		End Function

#Region "CHECK DB"

		''' <summary>
		''' SQLite counterpart of table checking: missing tables are created and missing columns
		''' added through ALTER TABLE.
		''' </summary>
		Class CheckDB

			Public Shared Sub CheckTable(tableName As String, ByVal tableFields As ArrayList)
				Dim dataT As DataTable = Nothing
				Try
					dataT = SELECT_FROM_TABLE_LIMIT_0(tableName)
					For Each tableField As TableField In tableFields
						If Not dataT.Columns.Contains(tableField.fieldName) Then
							'ALTER TABLE CAN ONLY ADD NEW COLUMN, THUS NO OTHER POSSIBLE OP ON TABLE
							AlterTableAddColumn(tableName, tableField)
						End If
					Next
				Catch ex As Exception When dataT Is Nothing
					CreateTable(tableName, tableFields)
				End Try
			End Sub

#Region "ADMIN DATABASE TABLES"

			''' <summary>
			''' GetFieldType writes member names as type names with underscores removed, so renaming
			''' a member changes the generated SQL; INTEGER_ becomes INTEGER.
			''' </summary>
			Public Enum FieldTypes
				NULL
				INTEGER_
				FLOAT
				TEXT
				BLOB
			End Enum

			Public Structure TableField
				Dim fieldName As String
				Dim fieldType As FieldTypes
				Dim defaultValue As String
				Dim isPrimaryKey As Boolean
				Dim isAutoIncrement As Boolean
				Public Sub New(ByVal inFieldName As String, ByVal inFieldType As FieldTypes, ByVal inDefaultValue As String, Optional ByVal inIsPrimaryKey As Boolean = False, Optional ByVal inIsAutoIncrement As Boolean = False)
					fieldName = inFieldName
					fieldType = inFieldType
					defaultValue = inDefaultValue
					isPrimaryKey = inIsPrimaryKey
					isAutoIncrement = inIsAutoIncrement
				End Sub
			End Structure

			Private Shared Function GetFieldType(ByVal fieldType As FieldTypes) As String
				Dim fieldTypeName As String = [Enum].GetName(GetType(FieldTypes), fieldType)
				fieldTypeName = Replace(fieldTypeName, "_", "")
				Return fieldTypeName
			End Function

			Private Shared Sub AlterTableAddColumn(ByVal tableName As String, ByVal tableField As TableField)
				Dim SQL As New StringBuilder
				' Neither table nor column name is quoted, and no trailing comma is added. For
				' example, table "t" with FLOAT field "Score" gives "ALTER TABLE t ADD COLUMN
				' Score FLOAT".
				SQL.AppendFormat("ALTER TABLE {0} ADD COLUMN {1}", tableName, SetField(tableField, False))
				SQLite.ExecuteCommand(SQL.ToString)
			End Sub

			Private Shared Sub CreateTable(ByVal tableName As String, ByVal tableFields As ArrayList)
				Dim SQL As New StringBuilder
				SQL.AppendFormat("CREATE TABLE {0} (", tableName)
				For Each tF As TableField In tableFields
					SQL.Append(SetField(tF, True))
				Next
				' Drops the trailing comma of the last definition before closing the list.
				SQL.Remove(SQL.Length - 1, 1)
				SQL.Append(")")
				SQLite.ExecuteCommand(SQL.ToString)
			End Sub

			''' <summary>
			''' Example: "id" of type INTEGER_ with isPrimaryKey and isAutoIncrement gives "id
			''' INTEGER PRIMARY KEY AUTOINCREMENT," when appendComma is True. AUTOINCREMENT is
			''' emitted only together with PRIMARY KEY, matching SQLite's rule that it is allowed
			''' only on an INTEGER PRIMARY KEY; defaultValue is not written.
			''' </summary>
			Private Shared Function SetField(ByVal tableField As TableField, ByVal appendComma As Boolean) As String
				Dim SQL As New StringBuilder
				SQL.Append("{0} {1}")
				If tableField.isPrimaryKey Then
					SQL.Append(" PRIMARY KEY")
					If tableField.isAutoIncrement Then
						SQL.Append(" AUTOINCREMENT")
					End If
				End If
				If appendComma Then SQL.Append(",")
				Return String.Format(SQL.ToString, tableField.fieldName, GetFieldType(tableField.fieldType))
			End Function

#End Region

		End Class

#End Region

	End Class

End Class
