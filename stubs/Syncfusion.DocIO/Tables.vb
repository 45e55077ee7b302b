' Stand-in for the Word library: tables, rows, cells and their formats.
Imports System.Drawing
Imports <xmlns:w="http://schemas.openxmlformats.org/wordprocessingml/2006/main">

Namespace Syncfusion.DocIO.DLS
    Public Interface IWTable
        Default ReadOnly Property Item(row As Integer, column As Integer) As WTableCell
        ReadOnly Property Rows As List(Of WTableRow)
        ReadOnly Property TableFormat As RowFormat
        Sub ResetCells(rowsCount As Integer, columnsCount As Integer)
    End Interface

    ''' <summary>
    ''' Widths are in points. A cell left at width 0 shares what its row leaves of the width
    ''' available (the page's, or the enclosing cell's). A table with no rows is not written.
    ''' </summary>
    Public Class WTable
        Implements IWTable, IBlock

        Public ReadOnly Property Rows As New List(Of WTableRow) Implements IWTable.Rows
        Public ReadOnly Property TableFormat As New RowFormat() Implements IWTable.TableFormat

        Default Public ReadOnly Property Item(row As Integer, column As Integer) As WTableCell Implements IWTable.Item
            Get
                Return Rows(row).Cells(column)
            End Get
        End Property

        Public Sub ResetCells(rowsCount As Integer, columnsCount As Integer) Implements IWTable.ResetCells
            Rows.Clear()
            For r = 1 To rowsCount
                Dim row = AddRow(False, False)
                For c = 1 To columnsCount
                    row.AddCell()
                Next
            Next
        End Sub

        Public Function AddRow() As WTableRow
            Return AddRow(True, True)
        End Function

        ' Copies from the last row its height and format, and, with autoPopulateCells, its cells' widths.
        Public Function AddRow(isCopyFormat As Boolean, autoPopulateCells As Boolean) As WTableRow
            Dim row As New WTableRow()
            Dim last = Rows.LastOrDefault()
            If last IsNot Nothing AndAlso isCopyFormat Then
                row.Height = last.Height
                row.RowFormat.IsBreakAcrossPages = last.RowFormat.IsBreakAcrossPages
                row.RowFormat.CellSpacing = last.RowFormat.CellSpacing
            End If
            If last IsNot Nothing AndAlso autoPopulateCells Then
                For Each cell In last.Cells
                    row.AddCell().Width = cell.Width
                Next
            End If
            Rows.Add(row)
            Return row
        End Function

        Friend Function ToXml(ctx As SaveContext, width As Single) As XElement Implements IBlock.ToXml
            Dim written = Rows.Where(Function(r) r.Cells.Count > 0).ToList()
            If written.Count = 0 Then Return Nothing
            ' Twips per cell, row by row; the grid's columns lie between every cell edge of every row.
            Dim widths = written.Select(Function(r) CellWidths(r, width)).ToList()
            Dim edges As New SortedSet(Of Integer) From {0}
            For Each rowWidths In widths
                Dim x = 0
                For Each cellWidth In rowWidths
                    x += cellWidth
                    edges.Add(x)
                Next
            Next
            Dim grid = edges.ToList()
            Dim format = TableFormat
            Return <w:tbl>
                       <w:tblPr>
                           <w:tblW w:w="0" w:type="auto"/>
                           <%= If(format.HorizontalAlignment = RowAlignment.Right, <w:jc w:val="right"/>, Nothing) %>
                           <w:tblInd w:w=<%= Tw(format.LeftIndent) %> w:type="dxa"/>
                           <%= format.Borders.ToXml("tblBorders") %>
                           <w:tblLayout w:type="fixed"/>
                           <%= format.Paddings.ToXml("tblCellMar") %>
                       </w:tblPr>
                       <w:tblGrid><%= From i In Enumerable.Range(1, grid.Count - 1) Select <w:gridCol w:w=<%= grid(i) - grid(i - 1) %>/> %></w:tblGrid>
                       <%= From i In Enumerable.Range(0, written.Count) Select written(i).ToXml(ctx, widths(i), grid) %>
                   </w:tbl>
        End Function

        Private Shared Function CellWidths(row As WTableRow, width As Single) As List(Of Integer)
            Dim unset = row.Cells.Where(Function(c) c.Width <= 0).Count()
            Dim share = If(unset = 0, 0, Math.Max(width - row.Cells.Where(Function(c) c.Width > 0).Sum(Function(c) c.Width), 20 * unset) / unset)
            Return row.Cells.Select(Function(c) Tw(If(c.Width > 0, c.Width, share))).ToList()
        End Function
    End Class

    Public Class WTableRow
        Public ReadOnly Property Cells As New List(Of WTableCell)
        Public Property Height As Single
        Public ReadOnly Property RowFormat As New RowFormat()

        Public Function AddCell() As WTableCell
            Dim cell As New WTableCell(Me)
            Cells.Add(cell)
            Return cell
        End Function

        Friend Function ToXml(ctx As SaveContext, widths As List(Of Integer), grid As List(Of Integer)) As XElement
            Dim cellsXml As New List(Of XElement)
            Dim x = 0
            For i = 0 To Cells.Count - 1
                Dim start = x, finish = x + widths(i)
                cellsXml.Add(Cells(i).ToXml(ctx, widths(i), grid.Where(Function(g) g > start AndAlso g <= finish).Count()))
                x = finish
            Next
            ' A row shorter than the grid says what it leaves empty.
            Dim after = grid.Where(Function(g) g > x).Count()
            Return <w:tr>
                       <w:trPr>
                           <%= If(after = 0, Nothing, {<w:gridAfter w:val=<%= after %>/>, <w:wAfter w:w=<%= grid.Last() - x %> w:type="dxa"/>}) %>
                           <%= If(RowFormat.IsBreakAcrossPages, Nothing, <w:cantSplit/>) %>
                           <%= If(Height > 0, <w:trHeight w:val=<%= Tw(Height) %>/>, Nothing) %>
                           <%= If(RowFormat.CellSpacing > 0, <w:tblCellSpacing w:w=<%= Tw(RowFormat.CellSpacing) %> w:type="dxa"/>, Nothing) %>
                       </w:trPr>
                       <%= cellsXml %>
                   </w:tr>
        End Function
    End Class

    Public Class WTableCell
        Inherits WTextBody

        Friend Sub New(ownerRow As WTableRow)
            Me.OwnerRow = ownerRow
        End Sub

        Public ReadOnly Property OwnerRow As WTableRow
        Public Property Width As Single
        Public ReadOnly Property CellFormat As New CellFormat()

        Friend Function ToXml(ctx As SaveContext, width As Integer, span As Integer) As XElement
            Dim format = CellFormat
            Return <w:tc>
                       <w:tcPr>
                           <w:tcW w:w=<%= width %> w:type="dxa"/>
                           <%= If(span > 1, <w:gridSpan w:val=<%= span %>/>, Nothing) %>
                           <%= format.Borders.ToXml("tcBorders") %>
                           <%= If(format.BackColor.IsEmpty, Nothing, <w:shd w:val="clear" w:color="auto" w:fill=<%= RgbHex(format.BackColor) %>/>) %>
                           <%= If(format.SamePaddingsAsTable, Nothing, format.Paddings.ToXml("tcMar")) %>
                           <%= If(format.TextDirection = TextDirection.VerticalBottomToTop, <w:textDirection w:val="btLr"/>, Nothing) %>
                           <w:vAlign w:val=<%= {"top", "center", "bottom"}(format.VerticalAlignment) %>/>
                       </w:tcPr>
                       <%= BodyXml(ctx, width / 20.0F) %>
                   </w:tc>
        End Function
    End Class

    ''' <summary>The format of a table (borders, paddings, placement) or of one row.</summary>
    Public Class RowFormat
        Public ReadOnly Property Borders As New Borders(BorderStyle.Single)
        Public ReadOnly Property Paddings As New Paddings()
        Public Property LeftIndent As Single
        Public Property HorizontalAlignment As RowAlignment
        Public Property IsBreakAcrossPages As Boolean = True
        Public Property CellSpacing As Single
    End Class

    ''' <summary>SamePaddingsAsTable must be turned off for the cell's own paddings to count.</summary>
    Public Class CellFormat
        Public Property SamePaddingsAsTable As Boolean = True
        Public ReadOnly Property Paddings As New Paddings()
        Public Property VerticalAlignment As VerticalAlignment
        Public Property BackColor As Color
        ' Unset, the cell shows the table's borders.
        Public ReadOnly Property Borders As New Borders(Nothing)
        Public Property TextDirection As TextDirection
    End Class

    Public Class Borders
        Private type As BorderStyle?

        Friend Sub New(type As BorderStyle?)
            Me.type = type
        End Sub

        Public Property BorderType As BorderStyle
            Get
                Return type.GetValueOrDefault()
            End Get
            Set(value As BorderStyle)
                type = value
            End Set
        End Property

        ''' <summary>
        ''' Every side, inner lines included, gets the same style with a fixed width and black
        ''' colour. Syncfusion's Borders also has per-side borders and Color and LineWidth, which
        ''' this stub lacks.
        ''' </summary>
        Friend Function ToXml(name As String) As XElement
            If type Is Nothing Then Return Nothing
            Dim style = {"none", "single", "double"}(type.Value)
            Return <<%= GetXmlNamespace(w) + name %>>
                       <%= From side In {"top", "left", "bottom", "right", "insideH", "insideV"}
                           Select <<%= GetXmlNamespace(w) + side %> w:val=<%= style %> w:sz="4" w:space="0" w:color="000000"/> %>
                   </>
        End Function
    End Class

    ''' <summary>Only the sides that were set are written; the others keep the defaults.</summary>
    Public Class Paddings
        ''' <summary>
        ''' This stub has no Right property, so a right padding can be set only through All.
        ''' Syncfusion's Paddings also exposes Right.
        ''' </summary>
        Private ReadOnly sides(3) As Single?  ' top, left, bottom, right

        Public Property Top As Single
            Get
                Return sides(0).GetValueOrDefault()
            End Get
            Set(value As Single)
                sides(0) = value
            End Set
        End Property

        Public Property Left As Single
            Get
                Return sides(1).GetValueOrDefault()
            End Get
            Set(value As Single)
                sides(1) = value
            End Set
        End Property

        Public Property Bottom As Single
            Get
                Return sides(2).GetValueOrDefault()
            End Get
            Set(value As Single)
                sides(2) = value
            End Set
        End Property

        Public Property All As Single
            Get
                Return Left
            End Get
            Set(value As Single)
                For i = 0 To 3
                    sides(i) = value
                Next
            End Set
        End Property

        Friend Function ToXml(name As String) As XElement
            If sides.All(Function(s) s Is Nothing) Then Return Nothing
            Dim names = {"top", "left", "bottom", "right"}
            Return <<%= GetXmlNamespace(w) + name %>>
                       <%= From i In Enumerable.Range(0, 4) Where sides(i).HasValue
                           Select <<%= GetXmlNamespace(w) + names(i) %> w:w=<%= Tw(sides(i).Value) %> w:type="dxa"/> %>
                   </>
        End Function
    End Class
End Namespace
