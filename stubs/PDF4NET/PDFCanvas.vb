' Stand-in for the PDF library that PdfManager uses (drawing and text boxes), written on PDFsharp.
Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports PdfSharp.Drawing

Namespace O2S.Components.PDF4NET.Graphics

    ''' <summary>Vertical (Top, Middle, Bottom) and horizontal (Left, Center, Right) place of text in its box.</summary>
    Public Enum PDFTextAlign
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleRight
        BottomLeft
        BottomRight
    End Enum

    Public Class PDFTextFormatOptions
        Public Property Align As PDFTextAlign = PDFTextAlign.TopLeft
        ''' <summary>Extra space in points between two lines of a box.</summary>
        Public Property LineSpacing As Double
    End Class

    Public Class PDFRgbColor
        Friend ReadOnly Color As XColor

        ''' <summary>Components 0 to 255.</summary>
        Public Sub New(r As Integer, g As Integer, b As Integer)
            Color = XColor.FromArgb(r, g, b)
        End Sub
    End Class

    Public Class PDFCmykColor
        Friend ReadOnly Color As XColor

        ''' <summary>Components 0 to 1.</summary>
        Public Sub New(c As Double, m As Double, y As Double, k As Double)
            Color = XColor.FromCmyk(c, m, y, k)
        End Sub
    End Class

    Public Class PDFBrush
        Friend ReadOnly Brush As XSolidBrush

        Public Sub New(color As PDFCmykColor)
            Brush = New XSolidBrush(color.Color)
        End Sub
    End Class

    Public Class PDFPen
        Friend ReadOnly Pen As XPen

        Public Sub New(color As PDFRgbColor, width As Double)
            Pen = New XPen(color.Color, width)
        End Sub
    End Class

    ''' <summary>
    ''' Draws on a page in points, origin at the top left, y growing downward. Text goes in boxes:
    ''' lines break at explicit line breaks, at spaces, and inside words wider than the box (a
    ''' width of 0 or less does not wrap); each line is as high as the font's line spacing, with
    ''' LineSpacing points between lines.
    ''' </summary>
    Public Class PDFCanvas
        Private Shared ReadOnly DefaultFormat As New PDFTextFormatOptions
        Private ReadOnly page As PdfSharp.Pdf.PdfPage
        Private pageGraphics As XGraphics
        Private measureGraphics As XGraphics

        Private Structure TextLine
            ''' <summary>Characters of the text taken by the line, spaces where it wrapped included.</summary>
            Dim Start, Length As Integer
            Dim Text As String
            Dim Width As Double
        End Structure

        Friend Sub New(page As PdfSharp.Pdf.PdfPage)
            Me.page = page
        End Sub

        ''' <summary>Drawing context, opened at the first drawing and closed when the document is saved.</summary>
        Private ReadOnly Property Target As XGraphics
            Get
                If page Is Nothing Then Throw New InvalidOperationException("The page is not part of a document.")
                If pageGraphics Is Nothing Then pageGraphics = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append)
                Return pageGraphics
            End Get
        End Property

        Friend Sub Close()
            pageGraphics?.Dispose()
            pageGraphics = Nothing
        End Sub

        Public Sub DrawLine(pen As PDFPen, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            Target.DrawLine(pen.Pen, x1, y1, x2, y2)
        End Sub

        Public Sub DrawImage(image As System.Drawing.Image, x As Double, y As Double, width As Double, height As Double)
            Dim png As New System.IO.MemoryStream
            image.Save(png, System.Drawing.Imaging.ImageFormat.Png)
            png.Position = 0
            Target.DrawImage(XImage.FromStream(png), x, y, width, height)
        End Sub

        Public Sub DrawTextBox(text As String, font As TrueTypeFont, brush As PDFBrush, x As Double, y As Double, width As Double, height As Double)
            DrawTextBox(text, font, brush, x, y, width, height, DefaultFormat)
        End Sub

        ''' <summary>Draws the lines that fit in the box, and at least the first.</summary>
        Public Sub DrawTextBox(text As String, font As TrueTypeFont, brush As PDFBrush, x As Double, y As Double, width As Double, height As Double, format As PDFTextFormatOptions)
            Dim lines = Layout(text, font, width)
            Dim count = Math.Min(lines.Count, Math.Max(1, Fitting(height, font, format)))
            Dim align = format.Align.ToString()
            Dim top = y + (height - BoxHeight(count, font, format)) * If(align.StartsWith("Bottom"), 1, If(align.StartsWith("Middle"), 0.5, 0))
            Dim across = If(align.EndsWith("Right"), 1, If(align.EndsWith("Center"), 0.5, 0))
            For i = 0 To count - 1
                If lines(i).Text.Length = 0 Then Continue For
                Target.DrawString(lines(i).Text, font.Font, brush.Brush, x + (width - lines(i).Width) * across, top + i * (font.Font.GetHeight() + format.LineSpacing), XStringFormats.TopLeft)
            Next
        End Sub

        Public Function GetTextBoxHeight(text As String, font As TrueTypeFont, width As Double) As Double
            Return GetTextBoxHeight(text, font, width, DefaultFormat)
        End Function

        ''' <summary>Height of all the lines of the text in a box of this width.</summary>
        Public Function GetTextBoxHeight(text As String, font As TrueTypeFont, width As Double, format As PDFTextFormatOptions) As Double
            Return BoxHeight(Layout(text, font, width).Count, font, format)
        End Function

        ''' <summary>Width of the last line, its ending spaces included.</summary>
        Public Function GetTextBoxLastLineWidth(text As String, font As TrueTypeFont, width As Double, format As PDFTextFormatOptions) As Double
            Dim lines = Layout(text, font, width)
            Return If(lines.Count = 0, 0, lines(lines.Count - 1).Width)
        End Function

        Public Function FitText(text As String, font As TrueTypeFont, width As Double, height As Double) As Integer
            Return FitText(text, font, width, height, DefaultFormat)
        End Function

        ''' <summary>
        ''' Number of characters, from the start, whose lines fit in the box: the whole text, or up
        ''' to the end of the last line that fits (0 if not even one does).
        ''' </summary>
        Public Function FitText(text As String, font As TrueTypeFont, width As Double, height As Double, format As PDFTextFormatOptions) As Integer
            Dim lines = Layout(text, font, width)
            Dim count = Fitting(height, font, format)
            If count >= lines.Count Then Return If(text, "").Length
            If count = 0 Then Return 0
            Return lines(count - 1).Start + lines(count - 1).Length
        End Function

        Private Shared Function BoxHeight(lineCount As Integer, font As TrueTypeFont, format As PDFTextFormatOptions) As Double
            Return If(lineCount = 0, 0, lineCount * font.Font.GetHeight() + (lineCount - 1) * format.LineSpacing)
        End Function

        ''' <summary>How many lines fit in the height.</summary>
        Private Shared Function Fitting(height As Double, font As TrueTypeFont, format As PDFTextFormatOptions) As Integer
            Return CInt(Math.Max(0, Math.Floor((height + format.LineSpacing + 0.001) / (font.Font.GetHeight() + format.LineSpacing))))
        End Function

        Private Function Measure(text As String, font As TrueTypeFont) As Double
            If text.Length = 0 Then Return 0
            If measureGraphics Is Nothing Then measureGraphics = XGraphics.CreateMeasureContext(New XSize(595, 842), XGraphicsUnit.Point, XPageDirection.Downwards)
            Return measureGraphics.MeasureString(text, font.Font).Width
        End Function

        ''' <summary>Breaks the text into the lines of a box this wide.</summary>
        Private Function Layout(text As String, font As TrueTypeFont, width As Double) As List(Of TextLine)
            Dim lines As New List(Of TextLine)
            If String.IsNullOrEmpty(text) Then Return lines
            Dim paragraphStart = 0
            Do
                Dim paragraphEnd = text.IndexOfAny({ChrW(13), ChrW(10)}, paragraphStart)
                If paragraphEnd < 0 Then paragraphEnd = text.Length
                Dim position = paragraphStart
                Do
                    Dim lineStart = position
                    Dim lineEnd = position
                    ' Takes a word and the spaces after it while the words fit.
                    Do While position < paragraphEnd
                        Dim wordEnd = position
                        Do While wordEnd < paragraphEnd AndAlso text(wordEnd) <> " "c
                            wordEnd += 1
                        Loop
                        Dim spacesEnd = wordEnd
                        Do While spacesEnd < paragraphEnd AndAlso text(spacesEnd) = " "c
                            spacesEnd += 1
                        Loop
                        If width <= 0 OrElse Measure(text.Substring(lineStart, wordEnd - lineStart), font) <= width Then
                            position = spacesEnd
                            lineEnd = spacesEnd
                        ElseIf lineEnd > lineStart Then
                            Exit Do
                        Else
                            ' A word wider than the box is cut after the last character that fits, at least one.
                            Dim cut = 1
                            Do While lineStart + cut < wordEnd AndAlso Measure(text.Substring(lineStart, cut + 1), font) <= width
                                cut += 1
                            Loop
                            position = lineStart + cut
                            lineEnd = position
                            Exit Do
                        End If
                    Loop
                    Dim shown = text.Substring(lineStart, lineEnd - lineStart)
                    If lineEnd < paragraphEnd Then shown = shown.TrimEnd(" "c)
                    lines.Add(New TextLine With {.Start = lineStart, .Length = lineEnd - lineStart, .Text = shown, .Width = Measure(shown, font)})
                Loop While position < paragraphEnd
                If paragraphEnd = text.Length Then Return lines
                ' CR LF counts as one break.
                paragraphStart = paragraphEnd + If(text(paragraphEnd) = ChrW(13) AndAlso paragraphEnd + 1 < text.Length AndAlso text(paragraphEnd + 1) = ChrW(10), 2, 1)
            Loop
        End Function
    End Class

End Namespace
