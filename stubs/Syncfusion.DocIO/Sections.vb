' Stand-in for the Word library: sections, headers and footers, and the bodies that hold paragraphs and tables.
Imports DocumentFormat.OpenXml.Packaging
Imports <xmlns:w="http://schemas.openxmlformats.org/wordprocessingml/2006/main">
Imports <xmlns:r="http://schemas.openxmlformats.org/officeDocument/2006/relationships">

Namespace Syncfusion.DocIO.DLS
    Public Interface IWSection
        ReadOnly Property PageSetup As PageSetup
        ReadOnly Property HeadersFooters As HeadersFooters
        Function AddParagraph() As IWParagraph
        Function AddTable() As IWTable
    End Interface

    Public Class WSection
        Implements IWSection

        Friend ReadOnly Body As New WTextBody()
        Public ReadOnly Property PageSetup As New PageSetup() Implements IWSection.PageSetup
        Public ReadOnly Property HeadersFooters As New HeadersFooters() Implements IWSection.HeadersFooters

        Public Function AddParagraph() As IWParagraph Implements IWSection.AddParagraph
            Return Body.AddParagraph()
        End Function

        Public Function AddTable() As IWTable Implements IWSection.AddTable
            Return Body.AddTable()
        End Function

        Friend Function SectionXml(ctx As SaveContext, main As MainDocumentPart) As XElement
            Dim m = PageSetup.Margins
            ' Header and footer distances are always written as 720 twips (36 points) here, while
            ' Syncfusion's PageSetup lets them be set through HeaderDistance and FooterDistance.
            Return <w:sectPr>
                       <%= HeaderFooterXml(ctx, main, HeadersFooters.Header, True) %>
                       <%= HeaderFooterXml(ctx, main, HeadersFooters.Footer, False) %>
                       <w:pgSz w:w=<%= Tw(PageSetup.PageWidth) %> w:h=<%= Tw(PageSetup.PageHeight) %>/>
                       <w:pgMar w:top=<%= Tw(m.Top) %> w:right=<%= Tw(m.Right) %> w:bottom=<%= Tw(m.Bottom) %> w:left=<%= Tw(m.Left) %>
                           w:header="720" w:footer="720" w:gutter="0"/>
                       <w:pgNumType w:fmt="decimal"/>
                   </w:sectPr>
        End Function

        Private Function HeaderFooterXml(ctx As SaveContext, main As MainDocumentPart, content As HeaderFooter, isHeader As Boolean) As XElement
            If content.Items.Count = 0 Then Return Nothing
            Dim part As OpenXmlPart = If(isHeader, CType(main.AddNewPart(Of HeaderPart)(), OpenXmlPart), main.AddNewPart(Of FooterPart)())
            ctx.Part = part
            Dim blocks = content.BodyXml(ctx, PageSetup.ClientWidth)
            ctx.Part = main
            Dim id = main.GetIdOfPart(part)
            Using s = part.GetStream(IO.FileMode.Create, IO.FileAccess.Write)
                If isHeader Then
                    Dim hdr = <w:hdr><%= blocks %></w:hdr>
                    hdr.Save(s, SaveOptions.DisableFormatting)
                    Return <w:headerReference w:type="default" r:id=<%= id %>/>
                End If
                Dim ftr = <w:ftr><%= blocks %></w:ftr>
                ftr.Save(s, SaveOptions.DisableFormatting)
                Return <w:footerReference w:type="default" r:id=<%= id %>/>
            End Using
        End Function
    End Class

    Public Class PageSetup
        Public ReadOnly Property Margins As New Margins()
        ' Only Arabic numbering exists, and it is always written.
        Public Property PageNumberStyle As PageNumberStyle
        ''' <summary>
        ''' The page is fixed at A4 (595.3 by 841.9 points) and cannot be changed in this stub,
        ''' while Syncfusion's PageSetup has a settable PageSize.
        ''' </summary>
        Friend ReadOnly PageWidth As Single = 595.3F
        Friend ReadOnly PageHeight As Single = 841.9F

        Friend ReadOnly Property ClientWidth As Single
            Get
                Return PageWidth - Margins.Left - Margins.Right
            End Get
        End Property
    End Class

    Public Class Margins
        Friend Top As Single = 72, Left As Single = 72, Bottom As Single = 72, Right As Single = 72

        Public Property All As Single
            Get
                Return Left
            End Get
            Set(value As Single)
                Top = value : Left = value : Bottom = value : Right = value
            End Set
        End Property
    End Class

    Public Class HeadersFooters
        Public ReadOnly Property Header As New HeaderFooter()
        Public ReadOnly Property Footer As New HeaderFooter()

        ' One header serves every page, so the odd-page header is the same one.
        Public ReadOnly Property OddHeader As HeaderFooter
            Get
                Return Header
            End Get
        End Property
    End Class

    Public Class HeaderFooter
        Inherits WTextBody

        Public ReadOnly Property Paragraphs As ParagraphCollection
            Get
                Return New ParagraphCollection(Me)
            End Get
        End Property
    End Class

    Public Class ParagraphCollection
        Private ReadOnly owner As WTextBody

        Friend Sub New(owner As WTextBody)
            Me.owner = owner
        End Sub

        Public Sub Add(paragraph As IWParagraph)
            owner.Adopt(DirectCast(paragraph, WParagraph))
        End Sub
    End Class

    Friend Interface IBlock
        Function ToXml(ctx As SaveContext, width As Single) As XElement
    End Interface

    ''' <summary>
    ''' Paragraphs and tables in order. A paragraph sits in one body at a time: adding it to
    ''' another moves it there.
    ''' </summary>
    Public Class WTextBody
        Friend ReadOnly Items As New List(Of IBlock)

        Public Function AddParagraph() As IWParagraph
            Dim paragraph As New WParagraph(Nothing)
            Adopt(paragraph)
            Return paragraph
        End Function

        Public Function AddTable() As IWTable
            Dim table As New WTable()
            Items.Add(table)
            Return table
        End Function

        Friend Sub Adopt(paragraph As WParagraph)
            paragraph.Owner?.Items.Remove(paragraph)
            Items.Add(paragraph)
            paragraph.Owner = Me
        End Sub

        ' A body must end with a paragraph, so one follows a closing table.
        Friend Function BodyXml(ctx As SaveContext, width As Single) As List(Of XElement)
            Dim blocks = Items.Select(Function(b) b.ToXml(ctx, width)).Where(Function(x) x IsNot Nothing).ToList()
            If blocks.Count = 0 OrElse blocks.Last().Name = GetXmlNamespace(w) + "tbl" Then blocks.Add(<w:p/>)
            Return blocks
        End Function
    End Class
End Namespace
