' Stand-in for Devart dotConnect Universal (Devart.Data.Universal), a commercial library that
' no registry serves. A small working replacement with only the members that HelpersBrileVia
' calls: "provider=MySQL" hands the work on to MySqlConnector, "provider=SQLite" to Mono's
' Mono.Data.Sqlite. A "provider=MS Access" string only keeps its text (SQL2___old opens that
' file through System.Data.OleDb itself).
Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace Devart.Data.Universal

    Public Class UniConnection
        Friend ReadOnly Factory As DbProviderFactory
        Friend ReadOnly Inner As DbConnection
        Friend ReadOnly Marker As String = ":"
        Private ReadOnly pConnectionString As String

        Public Sub New(connectionString As String)
            pConnectionString = connectionString
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part As String In connectionString.Split(";"c)
                Dim i As Integer = part.IndexOf("="c)
                If i > 0 Then values(part.Substring(0, i).Trim()) = part.Substring(i + 1).Trim()
            Next
            Dim provider As String = If(values.ContainsKey("provider"), values("provider"), "")
            Select Case provider.ToLower
                Case "mysql"
                    Factory = MySqlConnector.MySqlConnectorFactory.Instance
                    Marker = "@"
                    Dim csb As New MySqlConnector.MySqlConnectionStringBuilder
                    If values.ContainsKey("Host") Then csb.Server = values("Host")
                    If values.ContainsKey("Port") Then csb.Port = CUInt(values("Port"))
                    If values.ContainsKey("Database") Then csb.Database = values("Database")
                    If values.ContainsKey("User") Then csb.UserID = values("User")
                    If values.ContainsKey("Pwd") Then csb.Password = values("Pwd")
                    If values.ContainsKey("Connect Timeout") Then csb.ConnectionTimeout = CUInt(values("Connect Timeout"))
                    If values.ContainsKey("Pooling") Then csb.Pooling = CBool(values("Pooling"))
                    Inner = Factory.CreateConnection()
                    Inner.ConnectionString = csb.ConnectionString
                Case "sqlite"
                    Factory = Mono.Data.Sqlite.SqliteFactory.Instance
                    Inner = Factory.CreateConnection()
                    ' Only the Data Source reaches SQLite, and every other key in the string is
                    ' dropped here. Devart applies the string's other options as well.
                    Inner.ConnectionString = String.Format("Data Source={0}", values("Data Source"))
            End Select
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return pConnectionString
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Inner Is Nothing, ConnectionState.Closed, Inner.State)
            End Get
        End Property

        ''' <summary>The version as the server reports it in its greeting (MariaDB: 5.5.5-10.x-MariaDB-...).</summary>
        Public ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public Sub Open()
            ' Every provider other than MySQL and SQLite, MS Access included, leaves Inner empty
            ' and fails here. Devart would open that database.
            If Inner Is Nothing Then Throw New NotSupportedException("This provider is not served here: " & pConnectionString)
            Inner.Open()
        End Sub

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Close()
        End Sub
    End Class

    Public Class UniCommand
        Implements IDisposable
        Friend ReadOnly Inner As DbCommand
        Friend ReadOnly Connection As UniConnection

        Public Sub New(commandText As String, connection As UniConnection)
            Me.Connection = connection
            If connection IsNot Nothing AndAlso connection.Inner IsNot Nothing Then Inner = connection.Inner.CreateCommand()
            Me.CommandText = commandText
        End Sub

        Friend Sub New(inner As DbCommand, connection As UniConnection)
            Me.Inner = inner
            Me.Connection = connection
        End Sub

        ''' <summary>Parameters are written as :name; MySQL gets its own @name.</summary>
        Public Property CommandText As String
            Get
                Return If(Inner Is Nothing, "", Inner.CommandText)
            End Get
            Set(value As String)
                If Inner Is Nothing Then Return
                If Connection.Marker <> ":" Then value = Regex.Replace(value, "('[^']*'|`[^`]*`|""[^""]*"")|(?<![\w:]):(?=[A-Za-z_])", Function(m) If(m.Groups(1).Success, m.Value, Connection.Marker))
                Inner.CommandText = value
            End Set
        End Property

        Public ReadOnly Property Parameters As New UniParameterCollection(Me)

        Public Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As UniDataReader
            Return New UniDataReader(Inner.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Inner IsNot Nothing Then Inner.Dispose()
        End Sub
    End Class

    Public Class UniParameterCollection
        Private ReadOnly pCommand As UniCommand

        Friend Sub New(command As UniCommand)
            pCommand = command
        End Sub

        Public Sub AddWithValue(parameterName As String, value As Object)
            ' This stub returns nothing and silently drops the value when there is no inner
            ' command. Devart's AddWithValue returns the UniParameter it adds.
            If pCommand.Inner Is Nothing Then Return
            Dim p As DbParameter = pCommand.Inner.CreateParameter()
            p.ParameterName = pCommand.Connection.Marker & parameterName
            p.Value = If(value, DBNull.Value)
            pCommand.Inner.Parameters.Add(p)
        End Sub
    End Class

    Public Class UniDataReader
        Private ReadOnly pInner As DbDataReader

        Friend Sub New(inner As DbDataReader)
            pInner = inner
        End Sub

        Public Function Read() As Boolean
            Return pInner.Read()
        End Function

        Public Function GetValue(i As Integer) As Object
            Return pInner.GetValue(i)
        End Function

        Public Sub Close()
            pInner.Close()
        End Sub
    End Class

    Public Class UniDataAdapter
        Implements IDisposable
        Friend ReadOnly Inner As DbDataAdapter
        Friend ReadOnly Connection As UniConnection
        Private pSelectCommand, pInsertCommand, pUpdateCommand, pDeleteCommand As UniCommand

        Public Sub New(selectCommandText As String, connection As UniConnection)
            Me.Connection = connection
            pSelectCommand = New UniCommand(selectCommandText, connection)
            If connection IsNot Nothing AndAlso connection.Factory IsNot Nothing Then
                Inner = connection.Factory.CreateDataAdapter()
                Inner.SelectCommand = pSelectCommand.Inner
            End If
        End Sub

        Public ReadOnly Property SelectCommand As UniCommand
            Get
                Return pSelectCommand
            End Get
        End Property

        Public Property InsertCommand As UniCommand
            Get
                Return pInsertCommand
            End Get
            Set(value As UniCommand)
                pInsertCommand = value : Inner.InsertCommand = value.Inner
            End Set
        End Property

        Public Property UpdateCommand As UniCommand
            Get
                Return pUpdateCommand
            End Get
            Set(value As UniCommand)
                pUpdateCommand = value : Inner.UpdateCommand = value.Inner
            End Set
        End Property

        Public Property DeleteCommand As UniCommand
            Get
                Return pDeleteCommand
            End Get
            Set(value As UniCommand)
                pDeleteCommand = value : Inner.DeleteCommand = value.Inner
            End Set
        End Property

        Public Property ContinueUpdateOnError As Boolean
            Get
                Return Inner.ContinueUpdateOnError
            End Get
            Set(value As Boolean)
                Inner.ContinueUpdateOnError = value
            End Set
        End Property

        Public Function Fill(dataTable As DataTable) As Integer
            Return Inner.Fill(dataTable)
        End Function

        ''' <summary>An auto-increment key whose type the DataTable can't number (an unsigned one) comes as a numbered Int64.</summary>
        Public Function FillSchema(dataTable As DataTable, schemaType As SchemaType) As DataTable
            Dim result As DataTable = Inner.FillSchema(dataTable, schemaType)
            Using reader As DbDataReader = pSelectCommand.Inner.ExecuteReader(CommandBehavior.SchemaOnly Or CommandBehavior.KeyInfo)
                For Each row As DataRow In reader.GetSchemaTable().Rows
                    Dim column As DataColumn = result.Columns(CStr(row("ColumnName")))
                    If True.Equals(row("IsAutoIncrement")) AndAlso Not column.AutoIncrement Then column.DataType = GetType(Long) : column.AutoIncrement = True
                Next
            End Using
            Return result
        End Function

        Public Function Update(dataTable As DataTable) As Integer
            Return Inner.Update(dataTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Inner IsNot Nothing Then Inner.Dispose()
        End Sub
    End Class

    Public Class UniCommandBuilder
        Implements IDisposable
        Private ReadOnly pInner As DbCommandBuilder
        Private ReadOnly pAdapter As UniDataAdapter

        Public Sub New(adapter As UniDataAdapter)
            pAdapter = adapter
            pInner = adapter.Connection.Factory.CreateCommandBuilder()
            pInner.DataAdapter = adapter.Inner
        End Sub

        ''' <summary>False: an UPDATE sets only the columns whose value changed.</summary>
        Public Property SetAllValues As Boolean
            Get
                Return pInner.SetAllValues
            End Get
            Set(value As Boolean)
                pInner.SetAllValues = value
            End Set
        End Property

        Public Function GetInsertCommand() As UniCommand
            Return New UniCommand(pInner.GetInsertCommand(), pAdapter.Connection)
        End Function

        Public Function GetUpdateCommand() As UniCommand
            Return New UniCommand(pInner.GetUpdateCommand(), pAdapter.Connection)
        End Function

        Public Function GetDeleteCommand() As UniCommand
            Return New UniCommand(pInner.GetDeleteCommand(), pAdapter.Connection)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            pInner.Dispose()
        End Sub
    End Class

End Namespace
