' Stand-in for the Word library: paragraphs and what they hold (text, pictures, the page field, rectangle shapes).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports <xmlns:w="http://schemas.openxmlformats.org/wordprocessingml/2006/main">
Imports <xmlns:r="http://schemas.openxmlformats.org/officeDocument/2006/relationships">
Imports <xmlns:wp="http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing">
Imports <xmlns:a="http://schemas.openxmlformats.org/drawingml/2006/main">
Imports <xmlns:pic="http://schemas.openxmlformats.org/drawingml/2006/picture">
Imports <xmlns:wps="http://schemas.microsoft.com/office/word/2010/wordprocessingShape">

Namespace Syncfusion.DocIO.DLS
    Public Interface IWParagraph
        ReadOnly Property ParagraphFormat As ParagraphFormat
        ReadOnly Property ListFormat As ListFormat
        Function AppendText(text As String) As IWTextRange
        Function AppendPicture(image As Image) As IWPicture
    End Interface

    Public Class WParagraph
        Implements IWParagraph, IBlock

        Friend Owner As WTextBody
        Private ReadOnly items As New List(Of ParagraphItem)

        Public Sub New(document As WordDocument)
        End Sub

        Public ReadOnly Property ParagraphFormat As New ParagraphFormat() Implements IWParagraph.ParagraphFormat
        Public ReadOnly Property ListFormat As New ListFormat() Implements IWParagraph.ListFormat

        Public Function AppendText(text As String) As IWTextRange Implements IWParagraph.AppendText
            Return Append(New WTextRange(text))
        End Function

        Public Function AppendPicture(image As Image) As IWPicture Implements IWParagraph.AppendPicture
            Return Append(New WPicture(image))
        End Function

        ' The page number is the only field type; fieldName names nothing in the file.
        Public Function AppendField(fieldName As String, fieldType As FieldType) As IWField
            Return Append(New WField())
        End Function

        Public Function AppendShape(shapeType As AutoShapeType, width As Single, height As Single) As Shape
            ' shapeType is ignored, so every shape is saved as a rectangle, whereas Syncfusion
            ' DocIO draws the AutoShapeType it is given.
            Return Append(New Shape(width, height))
        End Function

        Private Function Append(Of T As ParagraphItem)(item As T) As T
            items.Add(item)
            Return item
        End Function

        Friend Function ToXml(ctx As SaveContext, width As Single) As XElement Implements IBlock.ToXml
            If ListFormat.IsBullet Then ctx.UsesBullets = True
            Dim format = ParagraphFormat
            ' Of the alignments, only Center is written; left, right and justified all save as the
            ' default left alignment, unlike Syncfusion DocIO, which keeps each
            ' HorizontalAlignment value.
            Return <w:p>
                       <w:pPr>
                           <%= If(ListFormat.IsBullet, <w:numPr><w:ilvl w:val="0"/><w:numId w:val="1"/></w:numPr>, Nothing) %>
                           <%= If(format.Tabs.Stops.Count = 0, Nothing,
                               <w:tabs><%= From t In format.Tabs.Stops Select <w:tab w:val="right" w:leader="none" w:pos=<%= Tw(t) %>/> %></w:tabs>) %>
                           <%= If(format.HorizontalAlignment = HorizontalAlignment.Center, <w:jc w:val="center"/>, Nothing) %>
                       </w:pPr>
                       <%= From item In items Select item.ToXml(ctx) %>
                   </w:p>
        End Function
    End Class

    Public Class ParagraphFormat
        Public Property HorizontalAlignment As HorizontalAlignment
        Public ReadOnly Property Tabs As New TabCollection()
    End Class

    Public Class TabCollection
        Friend ReadOnly Stops As New List(Of Single)

        ' Right-aligned stops without leader are the only kind.
        Public Sub AddTab(position As Single, justification As TabJustification, leader As TabLeader)
            Stops.Add(position)
        End Sub
    End Class

    ''' <summary>Puts the paragraph in the document's one bullet list.</summary>
    Public Class ListFormat
        Friend IsBullet As Boolean

        Public Sub ApplyDefBulletStyle()
            IsBullet = True
        End Sub

        Public Sub ContinueListNumbering()
            IsBullet = True
        End Sub
    End Class

    Public MustInherit Class ParagraphItem
        ' One run or several, as XML.
        Friend MustOverride Function ToXml(ctx As SaveContext) As Object
    End Class

    Public Interface IWTextRange
        ReadOnly Property CharacterFormat As CharacterFormat
    End Interface

    Public Class WTextRange
        Inherits ParagraphItem
        Implements IWTextRange

        Private ReadOnly text As String

        Friend Sub New(text As String)
            Me.text = text
        End Sub

        Public ReadOnly Property CharacterFormat As New CharacterFormat() Implements IWTextRange.CharacterFormat

        Friend Overrides Function ToXml(ctx As SaveContext) As Object
            Return <w:r><%= CharacterFormat.ToXml() %><w:t xml:space="preserve"><%= text %></w:t></w:r>
        End Function
    End Class

    ''' <summary>Unset values (no name, size 0, empty colour) fall back to the document defaults.</summary>
    Public Class CharacterFormat
        Public Property FontName As String
        Public Property FontSize As Single
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property TextColor As Color
        Public Property UnderlineStyle As UnderlineStyle

        Friend Function ToXml() As XElement
            ' Of the underline styles, only Single reaches the file; every other UnderlineStyle
            ' saves as no underline, while Syncfusion DocIO writes the chosen style.
            Return <w:rPr>
                       <%= If(FontName Is Nothing, Nothing, <w:rFonts w:ascii=<%= FontName %> w:hAnsi=<%= FontName %> w:cs=<%= FontName %>/>) %>
                       <%= If(Bold, <w:b/>, Nothing) %>
                       <%= If(Italic, <w:i/>, Nothing) %>
                       <%= If(TextColor.IsEmpty, Nothing, <w:color w:val=<%= RgbHex(TextColor) %>/>) %>
                       <%= If(FontSize > 0, <w:sz w:val=<%= CInt(FontSize * 2) %>/>, Nothing) %>
                       <%= If(UnderlineStyle = UnderlineStyle.Single, <w:u w:val="single"/>, Nothing) %>
                   </w:rPr>
        End Function
    End Class

    Public Interface IWPicture
        Property Width As Single
        Property Height As Single
    End Interface

    ''' <summary>An inline picture; its size starts as the image's own size in points.</summary>
    Public Class WPicture
        Inherits ParagraphItem
        Implements IWPicture

        Private ReadOnly data As Byte()
        Private ReadOnly contentType As String

        Friend Sub New(image As Image)
            Dim jpeg = image.RawFormat.Equals(ImageFormat.Jpeg)
            Using buffer As New MemoryStream()
                image.Save(buffer, If(jpeg, ImageFormat.Jpeg, ImageFormat.Png))
                data = buffer.ToArray()
            End Using
            contentType = If(jpeg, "image/jpeg", "image/png")
            ' An image that tells no resolution is taken at 96 dpi.
            Width = image.Width * 72.0F / If(image.HorizontalResolution > 0, image.HorizontalResolution, 96)
            Height = image.Height * 72.0F / If(image.VerticalResolution > 0, image.VerticalResolution, 96)
        End Sub

        Public Property Width As Single Implements IWPicture.Width
        Public Property Height As Single Implements IWPicture.Height

        Friend Overrides Function ToXml(ctx As SaveContext) As Object
            Dim id = ctx.NextId()
            Return <w:r><w:drawing>
                       <wp:inline distT="0" distB="0" distL="0" distR="0">
                           <wp:extent cx=<%= Emu(Width) %> cy=<%= Emu(Height) %>/>
                           <wp:docPr id=<%= id %> name=<%= "Picture " & id %>/>
                           <a:graphic>
                               <a:graphicData uri="http://schemas.openxmlformats.org/drawingml/2006/picture">
                                   <pic:pic>
                                       <pic:nvPicPr><pic:cNvPr id=<%= id %> name=<%= "Picture " & id %>/><pic:cNvPicPr/></pic:nvPicPr>
                                       <pic:blipFill><a:blip r:embed=<%= ctx.AddImage(data, contentType) %>/><a:stretch><a:fillRect/></a:stretch></pic:blipFill>
                                       <pic:spPr>
                                           <a:xfrm><a:off x="0" y="0"/><a:ext cx=<%= Emu(Width) %> cy=<%= Emu(Height) %>/></a:xfrm>
                                           <a:prstGeom prst="rect"><a:avLst/></a:prstGeom>
                                       </pic:spPr>
                                   </pic:pic>
                               </a:graphicData>
                           </a:graphic>
                       </wp:inline>
                   </w:drawing></w:r>
        End Function
    End Class

    Public Interface IWField
    End Interface

    ''' <summary>The PAGE field; Word and LibreOffice fill in the number.</summary>
    Public Class WField
        Inherits ParagraphItem
        Implements IWField

        Friend Overrides Function ToXml(ctx As SaveContext) As Object
            Return {<w:r><w:fldChar w:fldCharType="begin"/></w:r>,
                    <w:r><w:instrText xml:space="preserve"> PAGE </w:instrText></w:r>,
                    <w:r><w:fldChar w:fldCharType="separate"/></w:r>,
                    <w:r><w:t>1</w:t></w:r>,
                    <w:r><w:fldChar w:fldCharType="end"/></w:r>}
        End Function
    End Class

    ''' <summary>
    ''' A floating rectangle in front of the text, placed from the column's left edge and the
    ''' paragraph's top. Shapes added later lie on top.
    ''' </summary>
    Public Class Shape
        Inherits ParagraphItem

        Private ReadOnly width, height As Single

        Friend Sub New(width As Single, height As Single)
            Me.width = width
            Me.height = height
        End Sub

        Public Property VerticalPosition As Single
        Public Property HorizontalPosition As Single
        Public ReadOnly Property FillFormat As New FillFormat()
        Public ReadOnly Property LineFormat As New LineFormat()

        Friend Overrides Function ToXml(ctx As SaveContext) As Object
            Dim id = ctx.NextId()
            Return <w:r><w:drawing>
                       <wp:anchor distT="0" distB="0" distL="0" distR="0" simplePos="0" relativeHeight=<%= id %> behindDoc="0"
                           locked="0" layoutInCell="1" allowOverlap="1">
                           <wp:simplePos x="0" y="0"/>
                           <wp:positionH relativeFrom="column"><wp:posOffset><%= Emu(HorizontalPosition) %></wp:posOffset></wp:positionH>
                           <wp:positionV relativeFrom="paragraph"><wp:posOffset><%= Emu(VerticalPosition) %></wp:posOffset></wp:positionV>
                           <wp:extent cx=<%= Emu(width) %> cy=<%= Emu(height) %>/>
                           <wp:wrapNone/>
                           <wp:docPr id=<%= id %> name=<%= "Rectangle " & id %>/>
                           <a:graphic>
                               <a:graphicData uri="http://schemas.microsoft.com/office/word/2010/wordprocessingShape">
                                   <wps:wsp>
                                       <wps:cNvSpPr/>
                                       <wps:spPr>
                                           <a:xfrm><a:off x="0" y="0"/><a:ext cx=<%= Emu(width) %> cy=<%= Emu(height) %>/></a:xfrm>
                                           <a:prstGeom prst="rect"><a:avLst/></a:prstGeom>
                                           <a:solidFill><a:srgbClr val=<%= RgbHex(FillFormat.Color) %>/></a:solidFill>
                                           <%= If(LineFormat.Line,
                                               <a:ln w="9525"><a:solidFill><a:srgbClr val="000000"/></a:solidFill></a:ln>,
                                               <a:ln><a:noFill/></a:ln>) %>
                                       </wps:spPr>
                                       <wps:bodyPr/>
                                   </wps:wsp>
                               </a:graphicData>
                           </a:graphic>
                       </wp:anchor>
                   </w:drawing></w:r>
        End Function
    End Class

    Public Class FillFormat
        Public Property Color As Color = Color.White
    End Class

    Public Class LineFormat
        Public Property Line As Boolean = True
    End Class
End Namespace
