''' <exclude />
Public Class PDF__TODO
    ''' <summary>
    ''' Page size in millimetres, kept in shared fields, so every instance and every call to
    ''' PrintPDF reads the same values.
    ''' </summary>
    Public Class Dimensions
        Friend Shared Margin As Margin
        Friend Shared PageWidth As Integer = 210 'in mm, A4
        Friend Shared PageHeight As Integer = 297 'in mm, A4

        ''' <summary>
        ''' The constructor overwrites the shared fields instead of storing per-instance data, so
        ''' creating a Dimensions changes the page size for all later PDFs.
        ''' </summary>
        Public Sub New(aPageWidth As Integer, aPageHeight As Integer)
            PageWidth = aPageWidth
            PageHeight = aPageHeight
        End Sub
    End Class

    ''' <summary>
    ''' Page margins in millimetres, also shared; DefineAreas subtracts them from the page edges to
    ''' place each drawing area.
    ''' </summary>
    Public Class Margin
        Friend Shared Top As Integer = 10 'in mm
        Friend Shared Bottom As Integer = 0 'in mm
        Friend Shared Left As Integer = 15 'in mm
        Friend Shared Right As Integer = 10 'in mm

        ''' <summary>
        ''' Like Dimensions, constructing a Margin replaces the shared values used by every later
        ''' call.
        ''' </summary>
        Public Sub New(aTop As Integer, aBottom As Integer, aLeft As Integer, aRight As Integer)
            Top = aTop
            Bottom = aBottom
            Left = aLeft
            Right = aRight
        End Sub
    End Class

    ''' <summary>
    ''' Header settings are shared properties; Height is the vertical space taken from the top of
    ''' the first content area.
    ''' </summary>
    Public Class Header
        Public Shared Property Show As Boolean = True
        Public Shared Property ShowOnEveryPage As Boolean = False
        Public Shared Property Content As String = "&nbsp;"
        Public Shared Property Height As Integer = 75 'in mm
    End Class

    ''' <summary>
    ''' Holds the main HTML body, which is placed through the chained pages, and the duplex switch
    ''' that pads the document to an even page count.
    ''' </summary>
    Public Class Content
        Public Shared Property ba As String = "&nbsp;"
        Public Shared Property AddBlankPageForDuplex As Boolean = False
    End Class

    Public Class Footer
        Public Shared Property Show As Boolean = True
        Public Shared Property ShowOnEveryPage As Boolean = True
        Public Shared Property Content As String = "&nbsp;"
        Public Shared Property Height As Integer = 20 'in mm
    End Class

    Public Class Watermark
        Public Shared Property Show As Boolean = False
        Public Shared Property Content As String = "&nbsp;"
    End Class

    ''' <summary>
    ''' The constructor only copies references into shared fields; the section classes themselves
    ''' carry all their settings as shared properties.
    ''' </summary>
    Public Class Layout
        Friend Shared header As Header
        Friend Shared content As Content
        Friend Shared footer As Footer
        Friend Shared watermark As Watermark

        Public Sub New(aHeader As Header, aContent As Content, aFooter As Footer, aWatermark As Watermark)
            header = aHeader
            content = aContent
            footer = aFooter
            watermark = aWatermark
        End Sub

        ''' <summary>
        ''' CSS text is prepended to the body and header HTML but not to the footer; while unset it
        ''' is Nothing, which VB concatenation treats as an empty string.
        ''' </summary>
        Public Class CSS
            Public Shared Property Content As String
        End Class
    End Class

    Private Shared pMediaBox As String = ""
    Private Shared pAreaHeader As String = ""
    Private Shared pAreaFooter As String = ""
    Private Shared pAreaContent1 As String = ""
    Private Shared pAreaContent2 As String = ""
    ''' <summary>
    ''' Turns the shared millimetre values into ABCpdf rectangle strings as left, bottom, right and
    ''' top, measured from the bottom-left corner. With the A4 defaults, the header spans 212 to 287
    ''' mm high, the first content area 20 to 212, later content pages 20 to 287, and the footer 0
    ''' to 20, all from 15 to 200 mm across.
    ''' </summary>
    Private Shared Sub DefineAreas(dimensions As Dimensions, margin As Margin, layout As Layout)
        Dim arrMediaBox() As String = {Converts.MilimeterToDidot(0), Converts.MilimeterToDidot(0), Converts.MilimeterToDidot(Dimensions.PageWidth), Converts.MilimeterToDidot(Dimensions.PageHeight)}
        Dim arrAreaHeader() As String = {Converts.MilimeterToDidot(Margin.Left), Converts.MilimeterToDidot(Dimensions.PageHeight - Margin.Top - Header.Height), Converts.MilimeterToDidot(Dimensions.PageWidth - Margin.Right), Converts.MilimeterToDidot(Dimensions.PageHeight - Margin.Top)}
        Dim arrAreaContent1() As String = {Converts.MilimeterToDidot(Margin.Left), Converts.MilimeterToDidot(Margin.Bottom + Footer.Height), Converts.MilimeterToDidot(Dimensions.PageWidth - Margin.Right), Converts.MilimeterToDidot(Dimensions.PageHeight - Margin.Top - Header.Height)}
        ' Later content pages reuse the header's vertical space, because the header may be drawn
        ' only on page 1.
        Dim arrAreaContent2() As String = {Converts.MilimeterToDidot(Margin.Left), Converts.MilimeterToDidot(Margin.Bottom + Footer.Height), Converts.MilimeterToDidot(Dimensions.PageWidth - Margin.Right), Converts.MilimeterToDidot(Dimensions.PageHeight - Margin.Top)}
        Dim arrAreaFooter() As String = {Converts.MilimeterToDidot(Margin.Left), Converts.MilimeterToDidot(Margin.Bottom), Converts.MilimeterToDidot(Dimensions.PageWidth - Margin.Right), Converts.MilimeterToDidot(Margin.Bottom + Footer.Height)}
        pMediaBox = String.Format("{0},{1},{2},{3}", arrMediaBox)
        pAreaHeader = String.Format("{0} {1} {2} {3}", arrAreaHeader)
        pAreaContent1 = String.Format("{0} {1} {2} {3}", arrAreaContent1)
        pAreaContent2 = String.Format("{0} {1} {2} {3}", arrAreaContent2)
        pAreaFooter = String.Format("{0} {1} {2} {3}", arrAreaFooter)
    End Sub

    ''' <summary>
    ''' DefineAreas must run first, because every Rect assignment below reads the strings it builds.
    ''' </summary>
    Public Shared Function PrintPDF(dimensions As Dimensions, margin As Margin, layout As Layout) As Byte()
        DefineAreas(dimensions, margin, layout)
        Dim doc As New WebSupergoo.ABCpdf9.Doc
        Dim id As Integer = 0
        Dim pageCount As Integer = 0
        Dim page As Integer = 0

        doc.MediaBox.String = pMediaBox 'set page size
        doc.Rect.String = pAreaContent1 ''Set the initial rectangle

        'add the HTML to the document, using the rectangle's frame
        'returns the last page to which text was added if you want to do more stuff
        id = doc.AddImageHtml(PDF__TODO.Layout.CSS.Content & Content.ba, True, 0, True)

        'loop, adding pages...
        While doc.Chainable(id)
            ' Each added page gets the taller second content area, and the remaining HTML flows
            ' into it until nothing is left to chain.
            doc.Page = doc.AddPage()
            doc.Rect.String = pAreaContent2
            id = doc.AddImageToChain(id)
        End While

        'flatten pages to be able to add footer
        For page = 1 To doc.PageCount
            doc.PageNumber = page
            doc.Flatten()
        Next

        'IMPORTANT: pageCount starts counting from 1
        pageCount = doc.PageCount
        ' pageCount was read before the blank page is added, so the header, footer and watermark
        ' loops stop before it; for example, 3 content pages get a blank page 4 that stays empty.
        If Content.AddBlankPageForDuplex = True Then
            If pageCount Mod 2 = 1 Then
                doc.Page = doc.AddPage()
            End If
        End If

        'HEADER
        If Header.Show = True Then
            doc.Rect.String = pAreaHeader
            ' When the header goes only on page 1, the content there already starts below the
            ' header area, so nothing overlaps.
            If Header.ShowOnEveryPage = True Then
                For page = 1 To pageCount
                    doc.PageNumber = page
                    id = doc.AddImageHtml(PDF__TODO.Layout.CSS.Content & Header.Content, False, 0, True)
                Next

                'flatten the pages so that additional drawing is possible
                For page = 1 To doc.PageCount
                    doc.PageNumber = page
                    doc.Flatten()
                Next
            Else
                ' The header is added and flattened on page 1 only.
                doc.PageNumber = 1
                id = doc.AddImageHtml(PDF__TODO.Layout.CSS.Content & Header.Content, False, 0, True)
                doc.Flatten()
            End If
        End If

        'FOOTER
        If Footer.Show = True Then
            If Footer.ShowOnEveryPage = True Then
                ' Footer HTML is added without the CSS prefix.
                doc.Rect.String = pAreaFooter
                For page = 1 To pageCount
                    doc.PageNumber = page
                    id = doc.AddImageHtml(Footer.Content, False, 0, True)
                Next
                For page = 1 To doc.PageCount
                    doc.PageNumber = page
                    doc.Flatten()
                Next
            Else
                doc.Rect.String = pAreaFooter
                doc.PageNumber = 1
                id = doc.AddImageHtml(Footer.Content, False, 0, True)
                doc.Flatten()
            End If
        End If

        'WATERMARK
        If Watermark.Show = True Then
            ' Colour, alpha, text style and font are document settings, so they apply to every
            ' watermark text added in the loop below.
            doc.Color.String = "210 0 0" 'red
            doc.Color.Alpha = 128 '50%
            doc.TextStyle.Justification = 0.5 ' centered
            doc.TextStyle.Bold = True
            doc.TextStyle.Size = 52.0
            doc.Font = doc.AddFont("Verdana")
            ' The rectangle starts as the whole media box, then the drawing is rotated by 30
            ' degrees about the origin, and the rectangle is moved so the rotated text lands on
            ' the page.
            doc.Rect.String = pMediaBox
            doc.Transform.Rotate(-30, 0, 0)
            doc.Rect.Move(-200, -280)

            ' The watermark is drawn on each counted page without flattening, so it stays on top
            ' of the already flattened header, body and footer.
            For page = 1 To pageCount
                doc.PageNumber = page
                doc.AddText(Watermark.Content)
            Next
        End If

        Return doc.GetData()
    End Function

    ''' <summary>
    ''' Each list item must be a Byte array holding a PDF, or the loop fails at the cast; the files
    ''' are appended in list order into one document.
    ''' </summary>
    Public Shared Function CollectivePDFs(pdfs As ArrayList) As Byte()
        Dim origin As New WebSupergoo.ABCpdf9.Doc
        For Each file As Byte() In pdfs
            Dim doc As New WebSupergoo.ABCpdf9.Doc
            doc.Read(file)
            origin.Append(doc)
        Next

        Return origin.GetData()
    End Function

End Class
