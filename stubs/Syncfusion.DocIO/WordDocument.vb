' Stand-in for the Word library: the document, its enums and the .docx writer, handing on to DocumentFormat.OpenXml.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports <xmlns:w="http://schemas.openxmlformats.org/wordprocessingml/2006/main">
Imports <xmlns:r="http://schemas.openxmlformats.org/officeDocument/2006/relationships">

Namespace Syncfusion.DocIO
    Public Enum FormatType
        Docx
    End Enum

    Public Enum FieldType
        FieldPage
    End Enum
End Namespace

Namespace Syncfusion.DocIO.DLS
    ' Values left at 0 where the enum has no member for it stand for "not set".
    Public Enum BorderStyle
        None
        [Single]
        [Double]
    End Enum

    Public Enum HorizontalAlignment
        Left
        Center
    End Enum

    Public Enum VerticalAlignment
        Top
        Middle
        Bottom
    End Enum

    Public Enum UnderlineStyle
        [Single] = 1
    End Enum

    Public Enum TextDirection
        VerticalBottomToTop = 1
    End Enum

    Public Enum RowAlignment
        Right = 2
    End Enum

    Public Enum AutoShapeType
        Rectangle
    End Enum

    Public Enum TabJustification
        Right
    End Enum

    Public Enum TabLeader
        NoLeader
    End Enum

    Public Enum PageNumberStyle
        Arabic
    End Enum

    ''' <summary>
    ''' Holds the sections in memory and writes them as WordprocessingML parts at Save.
    ''' Sizes are in points throughout; pages are A4.
    ''' </summary>
    Public Class WordDocument
        Private ReadOnly sections As New List(Of WSection)

        Public Function AddSection() As IWSection
            Dim section As New WSection()
            sections.Add(section)
            Return section
        End Function

        ''' <summary>
        ''' formatType is ignored and the output is always .docx, whereas Syncfusion's Save writes
        ''' the format it is given.
        ''' </summary>
        Public Sub Save(stream As Stream, formatType As FormatType)
            ' The package is built in a buffer so that closing it leaves the caller's stream open.
            Using buffer As New MemoryStream()
                Using package = WordprocessingDocument.Create(buffer, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                    Dim main = package.AddMainDocumentPart()
                    Dim ctx As New SaveContext With {.Part = main}
                    Dim body As New List(Of XElement)
                    For i = 0 To sections.Count - 1
                        body.AddRange(sections(i).Body.BodyXml(ctx, sections(i).PageSetup.ClientWidth))
                        Dim sectPr = sections(i).SectionXml(ctx, main)
                        ' A section other than the last ends with a paragraph carrying its properties.
                        body.Add(If(i < sections.Count - 1, <w:p><w:pPr><%= sectPr %></w:pPr></w:p>, sectPr))
                    Next
                    WritePart(main, <w:document><w:body><%= body %></w:body></w:document>)
                    WritePart(main.AddNewPart(Of StyleDefinitionsPart)(),
                        <w:styles>
                            <w:docDefaults>
                                <w:rPrDefault><w:rPr><w:rFonts w:ascii="Times New Roman" w:hAnsi="Times New Roman" w:cs="Times New Roman"/><w:sz w:val="20"/></w:rPr></w:rPrDefault>
                                <w:pPrDefault><w:pPr><w:spacing w:after="0" w:line="240" w:lineRule="auto"/></w:pPr></w:pPrDefault>
                            </w:docDefaults>
                            <w:style w:type="paragraph" w:default="1" w:styleId="Normal"><w:name w:val="Normal"/></w:style>
                            <w:style w:type="table" w:default="1" w:styleId="TableNormal">
                                <w:name w:val="Normal Table"/>
                                <w:tblPr><w:tblCellMar><w:top w:w="0" w:type="dxa"/><w:left w:w="108" w:type="dxa"/><w:bottom w:w="0" w:type="dxa"/><w:right w:w="108" w:type="dxa"/></w:tblCellMar></w:tblPr>
                            </w:style>
                        </w:styles>)
                    WritePart(main.AddNewPart(Of DocumentSettingsPart)(),
                        <w:settings><w:compat><w:compatSetting w:name="compatibilityMode" w:uri="http://schemas.microsoft.com/office/word" w:val="15"/></w:compat></w:settings>)
                    If ctx.UsesBullets Then
                        WritePart(main.AddNewPart(Of NumberingDefinitionsPart)(),
                            <w:numbering>
                                <w:abstractNum w:abstractNumId="0">
                                    <w:lvl w:ilvl="0"><w:start w:val="1"/><w:numFmt w:val="bullet"/><w:lvlText w:val="•"/><w:lvlJc w:val="left"/><w:pPr><w:ind w:left="720" w:hanging="360"/></w:pPr></w:lvl>
                                </w:abstractNum>
                                <w:num w:numId="1"><w:abstractNumId w:val="0"/></w:num>
                            </w:numbering>)
                    End If
                End Using
                buffer.WriteTo(stream)
            End Using
        End Sub

        Public Sub Close()
            sections.Clear()
        End Sub

        Private Shared Sub WritePart(part As OpenXmlPart, root As XElement)
            Using s = part.GetStream(FileMode.Create, FileAccess.Write)
                root.Save(s, SaveOptions.DisableFormatting)
            End Using
        End Sub
    End Class

    ''' <summary>What the writer carries while it turns the model into parts.</summary>
    Friend Class SaveContext
        ' The part being written: pictures are related from it.
        Public Part As OpenXmlPart
        Public UsesBullets As Boolean
        Private lastId As Integer

        Public Function NextId() As Integer
            lastId += 1
            Return lastId
        End Function

        Public Function AddImage(data As Byte(), contentType As String) As String
            Dim image = Part.AddNewPart(Of ImagePart)(contentType, Nothing)
            Using s = image.GetStream(FileMode.Create, FileAccess.Write)
                s.Write(data, 0, data.Length)
            End Using
            Return Part.GetIdOfPart(image)
        End Function
    End Class

    Friend Module Units
        Public Function Tw(points As Single) As Integer
            Return CInt(Math.Round(points * 20))
        End Function

        Public Function Emu(points As Single) As Long
            Return CLng(Math.Round(points * 12700))
        End Function

        Public Function RgbHex(color As System.Drawing.Color) As String
            Return $"{color.R:X2}{color.G:X2}{color.B:X2}"
        End Function
    End Module
End Namespace
