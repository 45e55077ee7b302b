' Stand-in for the SmartXLS Excel library (not available here), handing the work on to ClosedXML.
Imports System.IO
Imports ClosedXML.Excel

Namespace SmartXLS

    ''' <summary>
    ''' A workbook whose calls act on the current sheet (Sheet). Rows and columns are 0-based.
    ''' </summary>
    Public Class WorkBook
        Private ReadOnly book As New XLWorkbook()

        Public Sub New()
            book.AddWorksheet("Sheet1")
        End Sub

        Public Property Sheet As Integer

        Public Property NumSheets As Integer
            Get
                Return book.Worksheets.Count
            End Get
            Set(value As Integer)
                Do While book.Worksheets.Count < value
                    book.AddWorksheet("Sheet" & (book.Worksheets.Count + 1))
                Loop
                Do While book.Worksheets.Count > value
                    book.Worksheets.Delete(book.Worksheets.Count)
                Loop
            End Set
        End Property

        Private ReadOnly Property Ws As IXLWorksheet
            Get
                Return book.Worksheet(Sheet + 1)
            End Get
        End Property

        Public Property ShowGridLines As Boolean
            Get
                Return Ws.ShowGridLines
            End Get
            Set(value As Boolean)
                Ws.ShowGridLines = value
            End Set
        End Property

        ''' <summary>Zoom of the current sheet, in percent.</summary>
        Public Property ViewScale As Integer
            Get
                Return Ws.SheetView.ZoomScale
            End Get
            Set(value As Integer)
                Ws.SheetView.ZoomScale = value
            End Set
        End Property

        Public Sub setSheetName(index As Integer, name As String)
            book.Worksheet(index + 1).Name = name
        End Sub

        Public Sub setText(row As Integer, col As Integer, text As String)
            Ws.Cell(row + 1, col + 1).Value = If(text, "")
        End Sub

        Public Sub setNumber(row As Integer, col As Integer, number As Double)
            Ws.Cell(row + 1, col + 1).Value = number
        End Sub

        ''' <summary>Width in 1/256 of a character.</summary>
        Public Sub setColWidth(col As Integer, width As Integer)
            Ws.Column(col + 1).Width = width / 256
        End Sub

        ''' <summary>Height in twentieths of a point.</summary>
        Public Sub setRowHeight(row As Integer, height As Integer)
            Ws.Row(row + 1).Height = height / 20
        End Sub

        ''' <summary>A blank style: setRangeStyle changes only what is set on it afterwards.</summary>
        Public Function getRangeStyle(row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer) As RangeStyle
            Return New RangeStyle()
        End Function

        Public Sub setRangeStyle(style As RangeStyle, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer)
            style.ApplyTo(Ws, row1 + 1, col1 + 1, row2 + 1, col2 + 1)
        End Sub

        Public Sub writeXLSX(stream As Stream)
            book.SaveAs(stream)
        End Sub
    End Class

    ''' <summary>
    ''' Formatting for a range. Each property left Nothing keeps the range's own value.
    ''' Numbers follow the spreadsheet file format's order (e.g. border 1 thin, 2 medium, 4 dotted;
    ''' horizontal 1 left, 2 centre, 3 right; vertical 0 top, 1 centre, 2 bottom); sizes are in
    ''' twentieths of a point, colours ARGB, Orientation in degrees, Pattern 0 none and 1 solid.
    ''' </summary>
    Public Class RangeStyle
        Public Property Pattern As Short?
        Public Property PatternFG As Integer?
        Public Property FontName As String
        Public Property FontSize As Integer?
        Public Property FontBold As Boolean?
        Public Property FontColor As Integer?
        Public Property LeftBorder As Short?
        Public Property RightBorder As Short?
        Public Property TopBorder As Short?
        Public Property BottomBorder As Short?
        Public Property VerticalInsideBorder As Short?
        Public Property HorizontalInsideBorder As Short?
        Public Property HorizontalAlignment As Short?
        Public Property VerticalAlignment As Short?
        Public Property Orientation As Short?
        Public Property WordWrap As Boolean?
        Public Property MergeCells As Boolean?
        Public Property CustomFormat As String

        Private Shared ReadOnly Borders As XLBorderStyleValues() = {
            XLBorderStyleValues.None, XLBorderStyleValues.Thin, XLBorderStyleValues.Medium, XLBorderStyleValues.Dashed,
            XLBorderStyleValues.Dotted, XLBorderStyleValues.Thick, XLBorderStyleValues.Double, XLBorderStyleValues.Hair,
            XLBorderStyleValues.MediumDashed, XLBorderStyleValues.DashDot, XLBorderStyleValues.MediumDashDot,
            XLBorderStyleValues.DashDotDot, XLBorderStyleValues.MediumDashDotDot, XLBorderStyleValues.SlantDashDot}
        Private Shared ReadOnly HAligns As XLAlignmentHorizontalValues() = {
            XLAlignmentHorizontalValues.General, XLAlignmentHorizontalValues.Left, XLAlignmentHorizontalValues.Center,
            XLAlignmentHorizontalValues.Right, XLAlignmentHorizontalValues.Fill, XLAlignmentHorizontalValues.Justify,
            XLAlignmentHorizontalValues.CenterContinuous, XLAlignmentHorizontalValues.Distributed}
        Private Shared ReadOnly VAligns As XLAlignmentVerticalValues() = {
            XLAlignmentVerticalValues.Top, XLAlignmentVerticalValues.Center, XLAlignmentVerticalValues.Bottom,
            XLAlignmentVerticalValues.Justify, XLAlignmentVerticalValues.Distributed}

        Friend Sub ApplyTo(ws As IXLWorksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Dim s As IXLStyle = ws.Range(r1, c1, r2, c2).Style
            ' Any Pattern other than 0 gives a solid fill in this stub, while SmartXLS keeps the
            ' spreadsheet format's other fill patterns, such as gray shades and stripes, as their
            ' own.
            If Pattern.HasValue Then s.Fill.PatternType = If(Pattern.Value = 0, XLFillPatternValues.None, XLFillPatternValues.Solid)
            If PatternFG.HasValue Then s.Fill.BackgroundColor = XLColor.FromArgb(PatternFG.Value)
            If FontName IsNot Nothing Then s.Font.FontName = FontName
            If FontSize.HasValue Then s.Font.FontSize = FontSize.Value / 20
            If FontBold.HasValue Then s.Font.Bold = FontBold.Value
            If FontColor.HasValue Then s.Font.FontColor = XLColor.FromArgb(FontColor.Value)
            If HorizontalAlignment.HasValue Then s.Alignment.Horizontal = HAligns(HorizontalAlignment.Value)
            If VerticalAlignment.HasValue Then s.Alignment.Vertical = VAligns(VerticalAlignment.Value)
            If Orientation.HasValue Then s.Alignment.TextRotation = Orientation.Value
            If WordWrap.HasValue Then s.Alignment.WrapText = WordWrap.Value
            If CustomFormat IsNot Nothing Then s.NumberFormat.Format = CustomFormat
            If LeftBorder.HasValue Then ws.Range(r1, c1, r2, c1).Style.Border.LeftBorder = Borders(LeftBorder.Value)
            If RightBorder.HasValue Then ws.Range(r1, c2, r2, c2).Style.Border.RightBorder = Borders(RightBorder.Value)
            If TopBorder.HasValue Then ws.Range(r1, c1, r1, c2).Style.Border.TopBorder = Borders(TopBorder.Value)
            If BottomBorder.HasValue Then ws.Range(r2, c1, r2, c2).Style.Border.BottomBorder = Borders(BottomBorder.Value)
            ' Inside lines are drawn on both cells that meet at them.
            If VerticalInsideBorder.HasValue AndAlso c2 > c1 Then
                ws.Range(r1, c1, r2, c2 - 1).Style.Border.RightBorder = Borders(VerticalInsideBorder.Value)
                ws.Range(r1, c1 + 1, r2, c2).Style.Border.LeftBorder = Borders(VerticalInsideBorder.Value)
            End If
            If HorizontalInsideBorder.HasValue AndAlso r2 > r1 Then
                ws.Range(r1, c1, r2 - 1, c2).Style.Border.BottomBorder = Borders(HorizontalInsideBorder.Value)
                ws.Range(r1 + 1, c1, r2, c2).Style.Border.TopBorder = Borders(HorizontalInsideBorder.Value)
            End If
            If MergeCells.HasValue Then
                If MergeCells.Value Then ws.Range(r1, c1, r2, c2).Merge() Else ws.Range(r1, c1, r2, c2).Unmerge()
            End If
        End Sub
    End Class

End Namespace
