''' <summary>
''' Holds the layout settings that PDFdev.PrintPDF reads, as shared properties grouped in nested
''' classes. A value set here applies across the whole process, and every later call sees it. Sizes
''' are whole millimetres: an A4 page of 210 by 297 with 10 mm margins except 15 mm on the left, a
''' 75 mm header band and a 20 mm footer band. HTML content defaults to a non-breaking space, CSS
''' and watermark text default to empty, and header and footer show on page 1 only.
''' </summary>
Public Class PDFdevConstructors

    Class XLayout

        Class Dimensions

            Public Shared Property PageWidth As Integer = 210

            Public Shared Property PageHeight As Integer = 297

            Class Margin

                Public Shared Property Top As Integer = 10
                Public Shared Property Bottom As Integer = 10
                Public Shared Property Left As Integer = 15
                Public Shared Property Right As Integer = 10

            End Class

        End Class

        Class CSS

            Public Shared Property Content As String = ""

        End Class

        Class Content

            Public Shared Property Content As String = "&nbsp;"
            Public Shared Property AddBlankPageForDuplex As Boolean = False

        End Class

        Class Header

            Public Shared Property Show As Boolean = True
            Public Shared Property ShowOnEveryPage As Boolean = False
            Public Shared Property Content As String = "&nbsp;"
            Public Shared Property Height As Integer = 75

        End Class

        Class Footer

            Public Shared Property Show As Boolean = True
            Public Shared Property ShowOnEveryPage As Boolean = False
            Public Shared Property Content As String = "&nbsp;"
            Public Shared Property Height As Integer = 20

        End Class

        Class Watermark

            Public Shared Property Show As Boolean = False
            Public Shared Property Content As String = ""

        End Class

    End Class

End Class
