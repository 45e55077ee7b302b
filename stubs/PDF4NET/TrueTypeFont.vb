' Stand-in for the PDF library that PdfManager uses (fonts), resolved to the system's font files.
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace O2S.Components.PDF4NET.Graphics.Fonts

    ''' <summary>
    ''' A TrueType font taken from a System.Drawing font: its requested family, size in points and
    ''' bold/italic style. The font is always embedded; subset chooses a subset or the whole file.
    ''' </summary>
    Public Class TrueTypeFont
        Friend ReadOnly Font As XFont

        Public Sub New(font As System.Drawing.Font, embed As Boolean, subset As Boolean)
            FontFileResolver.Register()
            Dim style = If(font.Bold, XFontStyleEx.Bold, XFontStyleEx.Regular) Or If(font.Italic, XFontStyleEx.Italic, XFontStyleEx.Regular)
            Dim embedding = If(subset, PdfFontEmbedding.TryComputeSubset, PdfFontEmbedding.EmbedCompleteFontFile)
            Me.Font = New XFont(If(font.OriginalFontName, font.Name), font.SizeInPoints, style, New XPdfFontOptions(PdfFontEncoding.Unicode, embedding))
        End Sub
    End Class

    ''' <summary>
    ''' Finds font files with fontconfig's fc-match, which maps Arial to its metric-compatible
    ''' Liberation Sans and a family that is not installed to the default one.
    ''' </summary>
    Friend Class FontFileResolver
        Implements IFontResolver

        Private Shared ReadOnly RegisterLock As New Object

        Friend Shared Sub Register()
            SyncLock RegisterLock
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FontFileResolver
            End SyncLock
        End Sub

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim start As New ProcessStartInfo("fc-match") With {.RedirectStandardOutput = True}
            For Each argument In {"-f", "%{file}", familyName & If(bold, ":bold", "") & If(italic, ":italic", "")}
                start.ArgumentList.Add(argument)
            Next
            Using fcMatch = Process.Start(start)
                Dim file = fcMatch.StandardOutput.ReadToEnd()
                fcMatch.WaitForExit()
                Return If(file = "", Nothing, New FontResolverInfo(file))
            End Using
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return System.IO.File.ReadAllBytes(faceName)
        End Function
    End Class

End Namespace
