Imports System.Web
Imports Field = HelpersBrileVia.SQL2_unique_connection_at_application_level.MySQL.CheckDB

''' <summary>
''' Does the web app's part (a current HttpContext and the connection string in its Application
''' state), then stores two rows in MariaDB, reads them back and prints them as a PDF.
''' </summary>
Module Program

    ''' <summary>
    ''' GetEnvironmentVariable gives Nothing for an unset variable, so only then does the default
    ''' apply; a variable that is set to an empty string comes back as "".
    ''' </summary>
    Private Function Setting(name As String, defaultValue As String) As String
        Return If(Environment.GetEnvironmentVariable(name), defaultValue)
    End Function

    Sub Main()
        ' A hand-made request context lets code that reads HttpContext.Current and its Application
        ' state run in a console process. It has to exist before the next statement writes the
        ' connection string into that state.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New IO.StringWriter()))
        ' If HELPERS_DB_PORT is not a whole number, CInt throws before any connection is tried.
        HttpContext.Current.Application(SQL2_unique_connection_at_application_level.ApplicationVariables.ConnectionString) = SQL2_unique_connection_at_application_level.BuildConnectionString_MYSQL(
            Setting("HELPERS_DB_HOST", "127.0.0.1"), CInt(Setting("HELPERS_DB_PORT", "3306")), Setting("HELPERS_DB_NAME", "helpers_test"),
            Setting("HELPERS_DB_USER", "helpers"), Setting("HELPERS_DB_PASSWORD", "helpers"), 15, True, True)

        SQL2_unique_connection_at_application_level.CheckDBTable("example_people", New ArrayList From {
            New Field.TableField("GUID", Field.FieldType.varchar_32, "", inIsPrimaryKey:=True),
            New Field.TableField("name", Field.FieldType.varchar_255, ""),
            New Field.TableField("city", Field.FieldType.varchar_255, "")})
        SQL2_unique_connection_at_application_level.CLEAR_TABLE("example_people")
        For Each person As String() In {New String() {"Ada Lovelace", "London"}, New String() {"Carl Gauss", "Braunschweig"}}
            SQL2_unique_connection_at_application_level.SaveRow("example_people", New ArrayList From {
                New SQL2_unique_connection_at_application_level.FieldValue("name", person(0)),
                New SQL2_unique_connection_at_application_level.FieldValue("city", person(1))}, "GUID", "", False)
        Next

        Dim html As New Text.StringBuilder("<table>")
        For Each row As DataRow In SQL2_unique_connection_at_application_level.SELECT_FROM_TABLE("example_people", "", "").Rows
            Console.WriteLine("{0}  {1}  {2}", row("GUID"), row("name"), row("city"))
            ' HtmlEncode keeps a "<" or "&" in a name or city as text in the PDF. The GUID column
            ' goes only to the console.
            html.AppendFormat("<tr><td>{0}</td><td>{1}</td></tr>", HttpUtility.HtmlEncode(row("name")), HttpUtility.HtmlEncode(row("city")))
        Next
        ' The table and the heading go into the Shared layout that PrintPDF reads, so both must be
        ' set before it is called.
        PDFdevConstructors.XLayout.Content.Content = html.Append("</table>").ToString()
        PDFdevConstructors.XLayout.Header.Content = "<h1>People</h1>"

        Dim file As String = IO.Path.GetFullPath("example.pdf")
        ' WriteAllBytes replaces any example.pdf already in the working directory.
        IO.File.WriteAllBytes(file, PDFdev.PrintPDF(Nothing))
        Console.WriteLine("PDF written to {0}", file)
    End Sub

End Module
