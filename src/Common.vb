Imports System.Globalization

Public Class Common

    ''' <summary>
    ''' The value as the given type; where it is Nothing or DBNull, the type's empty value: "" for
    ''' String, 1899-12-31 for Date, the default (0, False) for other value types. A Date as Double is
    ''' its Julian day number, as SQLite keeps dates.
    ''' </summary>
    Public Shared Function NotNullValue(value As Object, type As Type) As Object
        If value Is Nothing OrElse IsDBNull(value) Then
            If type Is GetType(String) Then Return ""
            If type Is GetType(Date) Then Return #12/31/1899#
            If type.IsValueType Then Return Activator.CreateInstance(type)
            Return Nothing
        End If
        If TypeOf value Is Date AndAlso type Is GetType(Double) Then Return Converts.DateToJulian(value)
        If type.IsInstanceOfType(value) OrElse Not TypeOf value Is IConvertible Then Return value
        Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A new unique id of that many characters (32: a GUID's hex digits).</summary>
    Public Shared Function NewGUID(length As Integer) As String
        Dim id As String = ""
        While id.Length < length
            id &= Guid.NewGuid().ToString("N")
        End While
        Return id.Substring(0, length)
    End Function

    ''' <summary>Each item between prefix and suffix, joined by the separator.</summary>
    Public Shared Function ArrayToString(list As ArrayList, separator As String, Optional prefix As String = "", Optional suffix As String = "") As String
        Return String.Join(separator, list.Cast(Of Object).Select(Function(item) prefix & CStr(item) & suffix))
    End Function

    ''' <summary>"yyyy-MM-dd", with withTime "yyyy-MM-dd HH:mm:ss", in any culture.</summary>
    Public Shared Function MySqlDate(value As Date, withTime As Boolean) As String
        Return value.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
    End Function

End Class
