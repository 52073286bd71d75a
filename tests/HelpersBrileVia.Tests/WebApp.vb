Imports System.Web

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does what a web app does before it calls the library: a current HttpContext, and the
''' connection settings in its Application state. The MariaDB settings come from the
''' environment (dev.sh), with defaults that point at this machine.
''' </summary>
Friend Module WebApp

    Friend Function Start() As HttpApplicationState
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New IO.StringWriter()))
        HttpContext.Current.Application.Clear()
        Return HttpContext.Current.Application
    End Function

    Friend Function Setting(name As String, defaultValue As String) As String
        Return If(Environment.GetEnvironmentVariable(name), defaultValue)
    End Function

    ''' <summary>The MariaDB connection string, as SQL2_unique_connection_at_application_level builds it.</summary>
    Friend Function MySqlConnectionString(Optional password As String = Nothing) As String
        Return SQL2_unique_connection_at_application_level.BuildConnectionString_MYSQL(Setting("HELPERS_DB_HOST", "127.0.0.1"), CInt(Setting("HELPERS_DB_PORT", "3306")),
            Setting("HELPERS_DB_NAME", "helpers_test"), Setting("HELPERS_DB_USER", "helpers"), If(password, Setting("HELPERS_DB_PASSWORD", "helpers")), 15, True, True)
    End Function

    ''' <summary>An ArrayList of field values, each made from a name, value pair.</summary>
    Friend Function FieldValues(make As Func(Of String, Object, Object), pairs() As Object) As ArrayList
        Dim list As New ArrayList
        For i As Integer = 0 To pairs.Length - 1 Step 2
            list.Add(make(CStr(pairs(i)), pairs(i + 1)))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Runs the work in that many requests at once, each on its own thread with its own
    ''' HttpContext over the same Application state; throws the first error one of them met.
    ''' </summary>
    Friend Sub AtOnce(requests As Integer, work As Action)
        Dim errors As New Concurrent.ConcurrentQueue(Of Exception)
        Dim threads = Enumerable.Range(1, requests).Select(Function(i) New Threading.Thread(
            Sub()
                HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New IO.StringWriter()))
                Try
                    For n As Integer = 1 To 30 : work() : Next
                Catch ex As Exception
                    errors.Enqueue(ex)
                End Try
            End Sub)).ToList()
        threads.ForEach(Sub(t) t.Start())
        threads.ForEach(Sub(t) t.Join())
        If Not errors.IsEmpty Then Throw errors.First()
    End Sub

    ''' <summary>A new SQLite file in a temporary folder.</summary>
    Friend Function TempSqliteFile() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "helpers_" & Guid.NewGuid().ToString("N") & ".db")
    End Function

End Module
