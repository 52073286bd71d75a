Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

''' <summary>PDFdev and PDF__TODO through the ABCpdf stand-in, read back with PdfPig.</summary>
Public Class PdfTests
    Implements IDisposable

    ''' <summary>
    ''' The body is 120 paragraphs "&lt;p&gt;RowN of the body&lt;/p&gt;", each 22 characters plus
    ''' the digits of N, 2892 characters in all. Each paragraph becomes its own text line once the
    ''' paragraph tags turn into line breaks.
    ''' </summary>
    Private Shared ReadOnly LongBody As String = String.Concat(Enumerable.Range(1, 120).Select(Function(i) String.Format("<p>Row{0} of the body</p>", i)))

    Public Sub New()
        ' The layout settings are Shared and outlive each test. So they are first reset to their
        ' defaults, whatever the previous test left, and only then given this test's values.
        Dispose()
        PDFdevConstructors.XLayout.CSS.Content = "<style>p { margin: 0 }</style>"
        PDFdevConstructors.XLayout.Content.Content = LongBody
        PDFdevConstructors.XLayout.Header.Content = "<b>HEADER</b>"
        PDFdevConstructors.XLayout.Footer.Content = "FOOTER"
    End Sub

    ''' <summary>Puts the Shared settings back to their defaults.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        PDFdevConstructors.XLayout.CSS.Content = ""
        PDFdevConstructors.XLayout.Content.Content = "&nbsp;"
        PDFdevConstructors.XLayout.Content.AddBlankPageForDuplex = False
        PDFdevConstructors.XLayout.Header.Show = True : PDFdevConstructors.XLayout.Header.ShowOnEveryPage = False : PDFdevConstructors.XLayout.Header.Content = "&nbsp;"
        PDFdevConstructors.XLayout.Footer.Show = True : PDFdevConstructors.XLayout.Footer.ShowOnEveryPage = False : PDFdevConstructors.XLayout.Footer.Content = "&nbsp;"
        PDFdevConstructors.XLayout.Watermark.Show = False : PDFdevConstructors.XLayout.Watermark.Content = ""
        PDF__TODO.Layout.CSS.Content = Nothing
        PDF__TODO.Content.ba = "&nbsp;" : PDF__TODO.Header.Content = "&nbsp;" : PDF__TODO.Footer.Content = "&nbsp;"
    End Sub

    Private Shared Function ReadPages(pdf As Byte()) As List(Of Page)
        Return PdfDocument.Open(pdf).GetPages().ToList()
    End Function

    ''' <summary>The baselines of a word on a page.</summary>
    Private Shared Function Ys(page As Page, word As String) As List(Of Double)
        Return page.GetWords().Where(Function(w) w.Text = word).Select(Function(w) w.BoundingBox.Bottom).ToList()
    End Function

    Private Shared Function Count(pages As List(Of Page), word As String) As Integer()
        ' The word is used as a regular expression, so it must hold no pattern characters. The
        ' result has one count per page, in page order.
        Return pages.Select(Function(p) Text.RegularExpressions.Regex.Matches(p.Text, word).Count).ToArray()
    End Function

    <Fact>
    Public Sub PrintPDF_FlowsTheHtmlOverA4Pages()
        Dim pages = ReadPages(PDFdev.PrintPDF(Nothing))
        Assert.Equal(3, pages.Count)
        ' 595 x 842 points is A4: 210 x 297 mm at 72 points to the inch, rounded.
        Assert.All(pages, Sub(p) Assert.Equal({595.0, 842.0}, {p.Width, p.Height}))
        ' The header is also on page 1 and may come before the body in the page text. It is
        ' removed so the check is that the body's first row leads.
        Assert.StartsWith("Row1 of the body", pages(0).Text.Replace("HEADER", ""))
        Assert.Contains("Row120 of the body", pages(2).Text)
        ' The constructor's CSS sits in a style element, whose content is dropped before drawing.
        ' If "margin" appeared, the stylesheet would have been printed as text.
        Assert.DoesNotContain("margin", String.Concat(pages.Select(Function(p) p.Text)))
    End Sub

    <Fact>
    Public Sub HeaderContentAndFooterEachInTheirOwnBox()
        Dim pages = ReadPages(PDFdev.PrintPDF(Nothing))
        ' Points: top margin 814, header bottom 601, footer top 85, bottom margin 28.
        Assert.InRange(Ys(pages(0), "HEADER").Single(), 601, 814)
        Assert.InRange(Ys(pages(0), "Row1").Single(), 85, 601)
        Assert.InRange(Ys(pages(0), "FOOTER").Single(), 28, 85)
        ' Page 2 has no header or footer by default. Its rows must still start below the top
        ' margin and stop above the footer box.
        Dim page2 = pages(1).GetWords().Where(Function(w) w.Text.StartsWith("Row")).Select(Function(w) w.BoundingBox.Bottom).ToList()
        Assert.InRange(page2.Max(), 790, 814)
        Assert.InRange(page2.Min(), 85, 120)
    End Sub

    <Fact>
    Public Sub HeaderAndFooterOnPageOneEveryPageOrNowhere()
        ' By default the footer appears on page 1 only.
        Assert.Equal({1, 0, 0}, Count(ReadPages(PDFdev.PrintPDF(Nothing)), "FOOTER"))
        PDFdevConstructors.XLayout.Content.AddBlankPageForDuplex = True
        PDFdevConstructors.XLayout.Header.ShowOnEveryPage = True
        PDFdevConstructors.XLayout.Footer.ShowOnEveryPage = True
        Dim pages = ReadPages(PDFdev.PrintPDF(Nothing))
        ' The fourth page is the duplex padding page, which gets neither header nor footer even
        ' with ShowOnEveryPage.
        Assert.Equal({1, 1, 1, 0}, Count(pages, "HEADER"))
        Assert.Equal({1, 1, 1, 0}, Count(pages, "FOOTER"))
        PDFdevConstructors.XLayout.Header.Show = False
        PDFdevConstructors.XLayout.Footer.Show = False
        pages = ReadPages(PDFdev.PrintPDF(Nothing))
        Assert.Equal({0, 0, 0, 0}, Count(pages, "HEADER"))
        Assert.Equal({0, 0, 0, 0}, Count(pages, "FOOTER"))
    End Sub

    <Fact>
    Public Sub WatermarkOnEachContentPageAndDuplexPaddingToAnEvenCount()
        PDFdevConstructors.XLayout.Watermark.Show = True
        PDFdevConstructors.XLayout.Watermark.Content = "DRAFT"
        PDFdevConstructors.XLayout.Content.AddBlankPageForDuplex = True
        Dim pages = ReadPages(PDFdev.PrintPDF(Nothing))
        Assert.Equal({1, 1, 1, 0}, Count(pages, "DRAFT"))
        ' The padding page carries no text at all, not even the watermark.
        Assert.Equal("", pages(3).Text)
        ' This appends rows 1 to 50 and the start of row 51 again (1200 characters), and four
        ' pages are still expected.
        PDFdevConstructors.XLayout.Content.Content = LongBody & LongBody.Substring(0, 1200)
        Assert.Equal(4, ReadPages(PDFdev.PrintPDF(Nothing)).Count)
    End Sub

    Private Shared Function OnePdf(text As String) As Byte()
        PDFdevConstructors.XLayout.Content.Content = text
        Return PDFdev.PrintPDF(Nothing)
    End Function

    <Fact>
    Public Sub CollectivePDFs_AllPagesInListOrder()
        ' 2400 of the 2892 characters hold rows 1 to 100 whole (2392 characters) plus a cut
        ' "<p>Row10". With one-page FIRST and LAST, the four pages expected mean this body takes
        ' two.
        PDFdevConstructors.XLayout.Content.Content = LongBody.Substring(0, 2400)
        Dim two As Byte() = PDFdev.PrintPDF(Nothing)
        Dim pages = ReadPages(PDFdev.CollectivePDFs(New ArrayList From {OnePdf("FIRST"), two, OnePdf("LAST")}))
        Assert.Equal(4, pages.Count)
        Assert.Contains("FIRST", pages(0).Text)
        Assert.Contains("Row1 ", pages(1).Text)
        Assert.Contains("LAST", pages(3).Text)
    End Sub

    Private Shared Function TodoPdf() As Byte()
        PDF__TODO.Content.ba = LongBody
        PDF__TODO.Header.Content = "HEADER"
        PDF__TODO.Footer.Content = "FOOTER"
        ' 210 x 297 mm rounds to 595 x 842 points, which the test below expects of the first page.
        Return PDF__TODO.PrintPDF(New PDF__TODO.Dimensions(210, 297), New PDF__TODO.Margin(10, 0, 15, 10), New PDF__TODO.Layout(New PDF__TODO.Header, New PDF__TODO.Content, New PDF__TODO.Footer, New PDF__TODO.Watermark))
    End Function

    <Fact>
    Public Sub PDF__TODO_PrintPDF()
        Dim pages = ReadPages(TodoPdf())
        Assert.Equal(3, pages.Count)
        Assert.Equal({595.0, 842.0}, {pages(0).Width, pages(0).Height})
        Assert.Equal({1, 0, 0}, Count(pages, "HEADER"))
        ' Here the footer is expected on all three pages, and the header only on the first.
        Assert.Equal({1, 1, 1}, Count(pages, "FOOTER"))
        Assert.InRange(Ys(pages(2), "FOOTER").Single(), 0, 57)
        Assert.Contains("Row120 of the body", pages(2).Text)
    End Sub

    <Fact>
    Public Sub PDF__TODO_CollectivePDFs()
        Dim pages = ReadPages(PDF__TODO.CollectivePDFs(New ArrayList From {OnePdf("FIRST"), TodoPdf()}))
        Assert.Equal(4, pages.Count)
        Assert.Contains("FIRST", pages(0).Text)
        Assert.Contains("Row120", pages(3).Text)
    End Sub

End Class
