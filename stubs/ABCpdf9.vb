' Stand-in for ABCpdf 9 (WebSupergoo.ABCpdf9), a commercial HTML-to-PDF renderer that no
' registry serves. It renders no HTML: it draws the HTML's text, wrapped at one font size,
' into the Rect of the current page, and keeps what doesn't fit for the next page of the chain.
' The PDF file work (writing with the standard 14 fonts, reading, copying pages) is PdfPig's.
' Only the members that HelpersBrileVia calls are here. Color.Alpha is kept but not drawn.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Graphics.Operations.SpecialGraphicsState
Imports UglyToad.PdfPig.Writer

Namespace WebSupergoo.ABCpdf9

    ''' <summary>A rectangle in points: left, bottom, right, top, up from the bottom-left corner.</summary>
    Public Class XRect
        Friend Left, Bottom, Right, Top As Double

        Public Property [String] As String
            Get
                Return String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}", Left, Bottom, Right, Top)
            End Get
            Set(value As String)
                Dim n() As Double = value.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
                Left = n(0) : Bottom = n(1) : Right = n(2) : Top = n(3)
            End Set
        End Property

        Public Sub Move(dx As Double, dy As Double)
            Left += dx : Right += dx : Bottom += dy : Top += dy
        End Sub
    End Class

    Public Class XColor
        Friend Red, Green, Blue As Byte
        Public Property Alpha As Integer = 255

        ''' <summary>"r g b", each 0 to 255.</summary>
        Public Property [String] As String
            Get
                Return String.Format("{0} {1} {2}", Red, Green, Blue)
            End Get
            Set(value As String)
                Dim n() As String = value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Red = CByte(n(0)) : Green = CByte(n(1)) : Blue = CByte(n(2))
            End Set
        End Property
    End Class

    Public Class XTextStyle
        Public Property Size As Double = 10
        Public Property Bold As Boolean
        ''' <summary>0 left, 0.5 centre, 1 right.</summary>
        Public Property Justification As Double
    End Class

    Public Class XTransform
        Friend Angle, X, Y As Double

        ''' <summary>Turns what is drawn next by the angle in degrees (anticlockwise) around x, y.</summary>
        Public Sub Rotate(angle As Double, x As Double, y As Double)
            ' Each call adds its angle to the total but replaces the centre, so two turns about
            ' different points end as one turn about the last point. ABCpdf composes every
            ' rotation into its transformation matrix.
            Me.Angle += angle : Me.X = x : Me.Y = y
        End Sub
    End Class

    Public Class Doc
        Private Const HtmlFontSize As Double = 10

        Private Class DrawnText
            Friend Text As String
            Friend X, Y, Size, Angle, OriginX, OriginY As Double
            Friend Bold As Boolean
            Friend Red, Green, Blue As Byte
        End Class

        Private Class DocPage
            Friend Width, Height As Double
            Friend Source As Byte()
            Friend SourceNumber As Integer
            Friend Items As New List(Of DrawnText)
        End Class

        Private ReadOnly pPages As New List(Of DocPage)
        Private pCurrent As Integer = -1
        Private ReadOnly pChains As New Dictionary(Of Integer, Queue(Of String))

        Public ReadOnly Property MediaBox As New XRect With {.Right = 612, .Top = 792}
        Public ReadOnly Property Rect As New XRect With {.Right = 612, .Top = 792}
        Public ReadOnly Property Color As New XColor
        Public ReadOnly Property TextStyle As New XTextStyle
        Public ReadOnly Property Transform As New XTransform
        Public Property Font As Integer

        ''' <summary>The id of the current page, which is its page number here.</summary>
        Public Property Page As Integer
            Get
                Return PageNumber
            End Get
            Set(value As Integer)
                PageNumber = value
            End Set
        End Property

        Public Property PageNumber As Integer
            Get
                Return pCurrent + 1
            End Get
            Set(value As Integer)
                pCurrent = value - 1
            End Set
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                Return pPages.Count
            End Get
        End Property

        ''' <summary>Adds a page of the MediaBox size after the others and returns its id.</summary>
        Public Function AddPage() As Integer
            pPages.Add(New DocPage With {.Width = MediaBox.Right - MediaBox.Left, .Height = MediaBox.Top - MediaBox.Bottom})
            Return pPages.Count
        End Function

        ''' <summary>Every font is Helvetica here.</summary>
        Public Function AddFont(name As String) As Integer
            Return 1
        End Function

        ''' <summary>Draws the HTML's text into the Rect; what doesn't fit stays under the returned id.</summary>
        Public Function AddImageHtml(html As String, paged As Boolean, width As Integer, disableCache As Boolean) As Integer
            ' In this stub, paged, width and disableCache are ignored. In ABCpdf, width is the
            ' browser width in pixels that the HTML is laid out at.
            Dim id As Integer = pChains.Count + 1
            pChains(id) = New Queue(Of String)(Wrap(HtmlToText(html), HtmlFontSize, False))
            Return AddImageToChain(id)
        End Function

        Public Function AddImageToChain(id As Integer) As Integer
            DrawLines(pChains(id), HtmlFontSize, False, 0, 0, 0, 0)
            Return id
        End Function

        Public Function Chainable(id As Integer) As Boolean
            Return pChains.ContainsKey(id) AndAlso pChains(id).Count > 0
        End Function

        Public Function AddText(text As String) As Integer
            DrawLines(New Queue(Of String)(Wrap(text, TextStyle.Size, TextStyle.Bold)), TextStyle.Size, TextStyle.Bold, TextStyle.Justification, Color.Red, Color.Green, Color.Blue)
            Return PageNumber
        End Function

        ''' <summary>What was drawn stays as it is.</summary>
        Public Sub Flatten()
        End Sub

        Public Sub Read(data As Byte())
            pPages.Clear()
            Using pdf As PdfDocument = PdfDocument.Open(data)
                For n As Integer = 1 To pdf.NumberOfPages
                    Dim p As Content.Page = pdf.GetPage(n)
                    pPages.Add(New DocPage With {.Width = p.Width, .Height = p.Height, .Source = data, .SourceNumber = n})
                Next
            End Using
            pCurrent = 0
        End Sub

        Public Sub Append(doc As Doc)
            ' The other Doc's page objects are shared rather than copied, so later drawing on such
            ' a page shows in both Docs. ABCpdf copies the appended pages into this document.
            pPages.AddRange(doc.pPages)
        End Sub

        Public Function GetData() As Byte()
            Dim opened As New Dictionary(Of Byte(), PdfDocument)
            Using builder As New PdfDocumentBuilder()
                Dim regular As PdfDocumentBuilder.AddedFont = builder.AddStandard14Font(Standard14Font.Helvetica)
                Dim bold As PdfDocumentBuilder.AddedFont = builder.AddStandard14Font(Standard14Font.HelveticaBold)
                For Each p As DocPage In pPages
                    Dim pb As PdfPageBuilder
                    If p.Source Is Nothing Then
                        pb = builder.AddPage(p.Width, p.Height)
                    Else
                        If Not opened.ContainsKey(p.Source) Then opened(p.Source) = PdfDocument.Open(p.Source)
                        pb = builder.AddPage(opened(p.Source), p.SourceNumber)
                    End If
                    For Each t As DrawnText In p.Items
                        If t.Angle <> 0 Then
                            Dim a As Double = t.Angle * Math.PI / 180, c As Double = Math.Cos(a), s As Double = Math.Sin(a)
                            pb.CurrentStream.Operations.Add(Push.Value)
                            pb.CurrentStream.Operations.Add(New ModifyCurrentTransformationMatrix({c, s, -s, c, t.OriginX - c * t.OriginX + s * t.OriginY, t.OriginY - s * t.OriginX - c * t.OriginY}))
                        End If
                        pb.SetTextAndFillColor(t.Red, t.Green, t.Blue)
                        pb.AddText(t.Text, t.Size, New PdfPoint(t.X, t.Y), If(t.Bold, bold, regular))
                        If t.Angle <> 0 Then pb.CurrentStream.Operations.Add(Pop.Value)
                    Next
                Next
                Dim data As Byte() = builder.Build()
                For Each pdf As PdfDocument In opened.Values : pdf.Dispose() : Next
                Return data
            End Using
        End Function

        Private Shared Function HtmlToText(html As String) As String
            Dim s As String = Regex.Replace(html, "<(style|script|head)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            s = Regex.Replace(s, "\s+", " ")
            s = Regex.Replace(s, "<(br|p|div|/p|/div|/tr|/li)\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "</t[dh]\s*>", " ", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]*>", "")
            Return Net.WebUtility.HtmlDecode(s).Replace(ChrW(160), " "c)
        End Function

        ''' <summary>An average Helvetica letter's width at that size.</summary>
        Private Shared Function LetterWidth(size As Double, bold As Boolean) As Double
            Return size * If(bold, 0.62, 0.56)
        End Function

        ''' <summary>Lines that fit across the Rect, at an average Helvetica letter width.</summary>
        Private Function Wrap(text As String, size As Double, bold As Boolean) As List(Of String)
            Dim lines As New List(Of String)
            Dim maxChars As Integer = Math.Max(1, CInt(Math.Floor((Rect.Right - Rect.Left) / LetterWidth(size, bold))))
            For Each paragraph As String In text.Split(ControlChars.Lf)
                Dim line As String = ""
                For Each word As String In paragraph.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If line <> "" AndAlso line.Length + 1 + word.Length > maxChars Then lines.Add(line) : line = ""
                    line = If(line = "", word, line & " " & word)
                Next
                If line <> "" Then lines.Add(line)
            Next
            Return lines
        End Function

        ''' <summary>Draws lines from the top of the Rect down while they fit, always at least one.</summary>
        Private Sub DrawLines(lines As Queue(Of String), size As Double, bold As Boolean, justification As Double, red As Byte, green As Byte, blue As Byte)
            If pPages.Count = 0 Then pCurrent = AddPage() - 1
            Dim y As Double = Rect.Top - size
            Dim drawn As Integer = 0
            While lines.Count > 0 AndAlso (drawn = 0 OrElse y >= Rect.Bottom)
                Dim line As String = lines.Dequeue()
                Dim free As Double = Math.Max(0, Rect.Right - Rect.Left - line.Length * LetterWidth(size, bold))
                pPages(pCurrent).Items.Add(New DrawnText With {.Text = line, .X = Rect.Left + free * justification, .Y = y, .Size = size, .Bold = bold,
                    .Red = red, .Green = green, .Blue = blue, .Angle = Transform.Angle, .OriginX = Transform.X, .OriginY = Transform.Y})
                y -= size * 1.2 : drawn += 1
            End While
        End Sub

    End Class

End Namespace
