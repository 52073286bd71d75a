' Renders HTML held in the shared properties of PDFdevConstructors.XLayout into a PDF with ABCpdf
' and returns its bytes, and also merges several PDF byte arrays into one document. PrintPDF works
' in a fixed order. First it computes the page rectangles in millimetres and converts them. Then
' it lays out the body HTML and chains it across as many pages as it needs. Last it stamps the
' header, footer and watermark onto the pages the body produced. Each step sets the Doc's current
' Rect, PageNumber and drawing settings before drawing, because those are shared by every step.
Imports WebSupergoo.ABCpdf9

Public Class PDFdev

    Public Shared Function PrintPDF(layout As PDFdevConstructors.XLayout) As Byte()

        ' Rectangles are given as left, bottom, right, top, measured from the lower-left corner of
        ' the page. With the defaults the media box is the whole sheet, 0,0 to 210,297 mm.
        Dim mediaBox As String() = {Converts.MilimeterToDidot(0), Converts.MilimeterToDidot(0), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageWidth), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageHeight)}
        ' With the default values this box spans 15 to 200 across and 212 to 287 upward, in
        ' millimetres.
        Dim marginsHead As String() = {Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.Margin.Left), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageHeight - PDFdevConstructors.XLayout.Dimensions.Margin.Top - PDFdevConstructors.XLayout.Header.Height), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageWidth - PDFdevConstructors.XLayout.Dimensions.Margin.Right), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageHeight - PDFdevConstructors.XLayout.Dimensions.Margin.Top)}
        ' The first page's body sits between the footer and the header. With the defaults it spans
        ' 15 to 200 across and 30 to 212 upward.
        Dim marginsContent As String() = {Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.Margin.Left), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.Margin.Bottom + PDFdevConstructors.XLayout.Footer.Height), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageWidth - PDFdevConstructors.XLayout.Dimensions.Margin.Right), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageHeight - PDFdevConstructors.XLayout.Dimensions.Margin.Top - PDFdevConstructors.XLayout.Header.Height)}
        ' Continuation pages reach up to the top margin instead of stopping below the header, so
        ' they span 30 to 287 upward with the defaults.
        Dim marginsNext As String() = {Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.Margin.Left), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.Margin.Bottom + PDFdevConstructors.XLayout.Footer.Height), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageWidth - PDFdevConstructors.XLayout.Dimensions.Margin.Right), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageHeight - PDFdevConstructors.XLayout.Dimensions.Margin.Top)}
        ' The footer band runs from the bottom margin up to the body's lower edge, 10 to 30 mm
        ' with the defaults.
        Dim marginsFoot As String() = {Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.Margin.Left), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.Margin.Bottom), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.PageWidth - PDFdevConstructors.XLayout.Dimensions.Margin.Right), Converts.MilimeterToDidot(PDFdevConstructors.XLayout.Dimensions.Margin.Bottom + PDFdevConstructors.XLayout.Footer.Height)}

        Dim sMediaBox As String = String.Format("{0},{1},{2},{3}", mediaBox)
        Dim sHead As String = String.Format("{0} {1} {2} {3}", marginsHead)
        Dim sFoot As String = String.Format("{0} {1} {2} {3}", marginsFoot)
        Dim sContent As String = String.Format("{0} {1} {2} {3}", marginsContent)
        Dim sNext As String = String.Format("{0} {1} {2} {3}", marginsNext)

        Dim doc As Doc = New Doc()

        Dim id As Integer = 0
        Dim pageCount As Integer = 0

        doc.MediaBox.String = sMediaBox
        doc.Rect.String = sContent

        ' Lays out the CSS and body HTML in the first-page rectangle. The returned id names this
        ' rendering so that later pages can continue it.
        id = doc.AddImageHtml(PDFdevConstructors.XLayout.CSS.Content & PDFdevConstructors.XLayout.Content.Content, True, 0, True)

        ' Chainable stays true while HTML remains that did not fit. Each pass adds a page,
        ' switches to the taller continuation rectangle and places the next portion.
        While (doc.Chainable(id))
            doc.Page = doc.AddPage()
            doc.Rect.String = sNext
            id = doc.AddImageToChain(id)
        End While

        ' Flattening runs only after the chain has ended, and it covers every page the body
        ' produced.
        For i = 1 To doc.PageCount

            doc.PageNumber = i
            doc.Flatten()

        Next

        ' The count is taken before any duplex filler page is added, so the header, footer and
        ' watermark loops below skip that page. For example, 3 body pages gain an empty page 4
        ' that is left bare.
        pageCount = doc.PageCount
        If PDFdevConstructors.XLayout.Content.AddBlankPageForDuplex Then
            If (pageCount Mod 2 = 1) Then
                doc.Page = doc.AddPage()
            End If
        End If


        If PDFdevConstructors.XLayout.Header.Show Then
            doc.Rect.String = sHead
            If PDFdevConstructors.XLayout.Header.ShowOnEveryPage Then

                ' Header HTML is laid out once per body page, unpaged, with the same CSS prefix as
                ' the body. All pages are flattened afterwards.
                For i = 1 To pageCount
                    doc.PageNumber = i
                    id = doc.AddImageHtml(PDFdevConstructors.XLayout.CSS.Content & PDFdevConstructors.XLayout.Header.Content, False, 0, True)
                Next

                For i = 1 To doc.PageCount
                    doc.PageNumber = i
                    doc.Flatten()
                Next

            Else

                ' Otherwise only page 1 receives the header.
                doc.PageNumber = 1
                id = doc.AddImageHtml(PDFdevConstructors.XLayout.CSS.Content & PDFdevConstructors.XLayout.Header.Content, False, 0, True)
                doc.Flatten()

            End If
        End If

        If PDFdevConstructors.XLayout.Footer.Show Then
            doc.Rect.String = sFoot
            If PDFdevConstructors.XLayout.Footer.ShowOnEveryPage Then
                For i = 1 To pageCount
                    doc.PageNumber = i
                    ' Footer HTML is added without the CSS prefix used for the body and the
                    ' header.
                    id = doc.AddImageHtml(PDFdevConstructors.XLayout.Footer.Content, False, 0, True)
                Next
                For i = 1 To doc.PageCount
                    doc.PageNumber = i
                    doc.Flatten()
                Next
            Else
                doc.PageNumber = 1
                id = doc.AddImageHtml(PDFdevConstructors.XLayout.Footer.Content, False, 0, True)
                doc.Flatten()
            End If
        End If

        If PDFdevConstructors.XLayout.Watermark.Show Then
            ' Red text at alpha 128 of 255, centred, bold and 52 points in size.
            doc.Color.String = "210 0 0"
            doc.Color.Alpha = 128
            doc.TextStyle.Justification = 0.5
            doc.TextStyle.Bold = True
            doc.TextStyle.Size = 52
            doc.Font = doc.AddFont("Verdana")
            doc.Rect.String = sMediaBox
            ' The rotation and the offset are applied once and stay in effect, so every body page
            ' gets the watermark in the same place.
            doc.Transform.Rotate(-30, 0, 0)
            doc.Rect.Move(-200, -280)
            For i = 1 To pageCount
                doc.PageNumber = i
                doc.AddText(PDFdevConstructors.XLayout.Watermark.Content)
            Next
        End If

        ' Returns the finished document as a byte array.
        Return doc.GetData

    End Function


    ''' <summary>
    ''' Appends each PDF to a new document in list order. Every list item must be a Byte() or the
    ''' loop throws, and an empty list yields a document with nothing appended.
    ''' </summary>
    Public Shared Function CollectivePDFs(pdfs As ArrayList) As Byte()

        Dim superdoc As Doc = New Doc()

        For Each pdf As Byte() In pdfs

            Dim newdoc As Doc = New Doc()
            newdoc.Read(pdf)
            superdoc.Append(newdoc)

        Next

        Return superdoc.GetData

    End Function

End Class
