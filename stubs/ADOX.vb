' Stand-in for the ADOX COM library (Microsoft ADO Ext. for DDL and Security), which can't be
' had here. Catalog.Create makes the empty file named by the string's Data Source; it writes
' no Jet database structure.
Namespace ADOX

    Public Class Catalog
        Public Sub Create(connectionString As String)
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(connectionString, "Data Source=([^;]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            IO.File.WriteAllBytes(m.Groups(1).Value.Trim(), New Byte() {})
        End Sub
    End Class

End Namespace
