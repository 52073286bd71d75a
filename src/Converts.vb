Imports System.Globalization

Public Class Converts

    ''' <summary>Millimetres in PDF points (1/72 inch), to the nearest point: 210 x 297 mm is 595 x 842.</summary>
    Public Shared Function MilimeterToDidot(mm As Double) As String
        Return Math.Round(mm * 72 / 25.4).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The Julian day number as SQLite's julianday() counts it: 2000-01-01 12:00 is 2451545.0.</summary>
    Public Shared Function DateToJulian(value As Date) As Double
        Return value.ToOADate() + 2415018.5
    End Function

    ''' <summary>The date of a Julian day number; 0, an empty value, is the empty date 1899-12-31.</summary>
    Public Shared Function JulianToDate(julian As Double) As Date
        If julian = 0 Then Return #12/31/1899#
        Return Date.FromOADate(julian - 2415018.5)
    End Function

End Class
