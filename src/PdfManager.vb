' Builds a site-visit report as an A4 PDF with the PDF4NET library and leaves the finished bytes
' in StreamPDF. GeneratePDFReport drives the work. It gets a configured document from InitPdf and
' calls AddPage for the framed header. It then stacks sections downward by advancing a running Y
' in points, and breaks to new pages through CheckAutoChangePage or through inline text-flow
' loops. Last, it stamps page numbers and saves. Most sizes go through SetDim, which turns
' millimetres into points, and the fonts, brushes and text formats are instance fields shared by
' every drawing call. IsOverHeight is a separate pre-check that measures strings against a fixed
' box without touching any document.
Imports System.IO
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Shapes
Imports SSTools

''' <summary>
''' One instance holds the page counters and StreamPDF for the report it generates, so the fields
''' below are read and written across AddPage and GeneratePDFReport calls on the same object.
''' </summary>
Public Class PdfManager
    ''' <summary>
    ''' Each font wraps a System.Drawing.Font in the library's TrueType font, so the point size and
    ''' style are the ones given to System.Drawing.Font; Font_Text10, for example, renders Arial at
    ''' 10 points.
    ''' </summary>
    Private Font_Header As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 20, System.Drawing.FontStyle.Bold), True, True)
    Private Font_PageNumber As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 8), True, True)
    Private Font_Text3 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 3, System.Drawing.FontStyle.Regular), True, True)
    Private Font_Text6 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 6, System.Drawing.FontStyle.Regular), True, True)
    Private Font_Text8 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 8, System.Drawing.FontStyle.Regular), True, True)
    Private Font_Text10 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular), True, True)
    Private Font_Text12 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular), True, True)
    Private Font_TextItalic10 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Italic), True, True)
    Private Font_TextBoldItalic10 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), True, True)
    Private Font_TextBold10 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Bold), True, True)
    Private Font_TextBold12 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold), True, True)
    Private Font_TextBold14 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 14, System.Drawing.FontStyle.Bold), True, True)
    Private Font_Barcode39 As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("C39HrP36DlTt", 40), True, True)
    Private Font_TextSmall As New Graphics.Fonts.TrueTypeFont(New System.Drawing.Font("Arial", 8), True, True)

    ''' <summary>
    ''' Brushes are CMYK fills with components from 0 to 1. Brush_Black is 80 percent key rather
    ''' than full black, and Brush_Red marks the report number and the checklist number against the
    ''' black body text.
    ''' </summary>
    Private Brush_White As New PDFBrush(New PDFCmykColor(0, 0, 0, 0))
    Private Brush_Gray As New PDFBrush(New PDFCmykColor(0.05, 0, 0, 0.6))
    Private Brush_Black As New PDFBrush(New PDFCmykColor(0, 0, 0, 0.8))
    Private Brush_Blue As New PDFBrush(New PDFCmykColor(1, 0.6, 0, 0.2))
    Private Brush_Red As New PDFBrush(New PDFCmykColor(0.05, 0.99, 0.82, 0.01))

    ''' <summary>
    ''' The alignment places text inside the box given to DrawTextBox. A TopRight or MiddleRight
    ''' format is how this class puts a value against the right margin without measuring it first.
    ''' All of these formats use line spacing 1.5.
    ''' </summary>
    Private TextFormat_Left As New PDFTextFormatOptions With {.Align = PDFTextAlign.TopLeft, .LineSpacing = 1.5}
    Private TextFormat_BottomLeft As New PDFTextFormatOptions With {.Align = PDFTextAlign.BottomLeft, .LineSpacing = 1.5}
    Private TextFormat_MiddleLeft As New PDFTextFormatOptions With {.Align = PDFTextAlign.MiddleLeft, .LineSpacing = 1.5}
    Private TextFormat_Right As New PDFTextFormatOptions With {.Align = PDFTextAlign.TopRight, .LineSpacing = 1.5}
    Private TextFormat_BottomRight As New PDFTextFormatOptions With {.Align = PDFTextAlign.BottomRight, .LineSpacing = 1.5}
    Private TextFormat_MiddleRight As New PDFTextFormatOptions With {.Align = PDFTextAlign.MiddleRight, .LineSpacing = 1.5}
    Private TextFormat_Center As New PDFTextFormatOptions With {.Align = PDFTextAlign.TopCenter, .LineSpacing = 1.5}
    ''' <summary>
    ''' Same alignment as TextFormat_Left but with line spacing 0.
    ''' </summary>
    Private TextFormat_LeftCondensed As New PDFTextFormatOptions With {.Align = PDFTextAlign.TopLeft, .LineSpacing = 0}

    Private PathImmagini As String = ""

    ''' <summary>
    ''' CurPage counts pages created through AddPage, and CurrentItemPerPage is set back to 1 on
    ''' each new page.
    ''' </summary>
    Private CurPage As New Integer
    Private MaxPage As Integer
    Private CurrentItem As Integer = 1
    Private CurrentItemPerPage As Integer = 1
    Private MaxItemPerPage As Integer

    ''' <summary>
    ''' GeneratePDFReport saves the document into this stream and rewinds it to position 0, so a
    ''' caller can read it from the start right after a successful call.
    ''' </summary>
    Public Property StreamPDF As New MemoryStream

    Public Property LanguageCode() As String = ""

#Region "Funzioni Comuni"
    ''' <summary>
    ''' Builds a string of intLength characters, each drawn from strAllowedCharacters with the VB
    ''' Rnd generator. A length of 0 returns an empty string without drawing anything.
    ''' </summary>
    Friend Function RandomString(ByVal intLength As Integer, _
        Optional ByVal strAllowedCharacters As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789") _
        As String
        ' Randomize reseeds Rnd from the system timer on every call, so successive calls do not
        ' continue one shared sequence.
        Randomize()

        ' Convert the allowed characters to an array of characters.
        Dim chars() As Char = strAllowedCharacters.ToCharArray
        Dim sbNewString As New Text.StringBuilder
        Dim int_Character As Integer

        ' One character is appended per pass, and the loop stops when the built length equals
        ' intLength exactly.
        Do Until Len(sbNewString.ToString) = intLength
            ' Pick a random character from the allowed characters
            int_Character = Int(Rnd() * chars.Length)

            ' Add the character to the string
            sbNewString.Append(chars(int_Character))
        Loop

        ' Return the random alphanumeric string.
        Return sbNewString.ToString
    End Function
    ''' <summary>
    ''' Converts millimetres to PDF points on the A4 scale, where the 210 mm width maps to 595
    ''' points. For example, SetDim(12) = 12 * 595 / 210 = 34 (the page margin) and SetDim(297) =
    ''' 841.5 (the full page height).
    ''' </summary>
    Friend Shared Function SetDim(Millimetri As Single) As Single
        Return (Millimetri * 595 / 210)
    End Function
    ''' <summary>
    ''' Multiplies a pixel count by 0.2646, so a 150-pixel-tall logo gives 39.69. Callers pass the
    ''' result straight into canvas coordinates and y offsets.
    ''' </summary>
    Friend Shared Function PixelToMillimeter(pixel As Double) As Single
        Return pixel * 0.2646
    End Function
    ''' <summary>
    ''' Creates an empty A4 document with its licence, PDF format, author metadata and viewer
    ''' preferences set. Pages are added later through AddPage.
    ''' </summary>
    Friend Function InitPdf() As PDFDocument
        Dim obj_MyPDF As New PDFDocument
        obj_MyPDF.SerialNumber = "YOUR-PDF4NET-SERIAL-NUMBER"
        obj_MyPDF.PageSize = PDFPageSize.A4
        obj_MyPDF.PDFVersion = PDFVersion.V1_3
        obj_MyPDF.DocumentInformation = New PDFDocumentInformation
        obj_MyPDF.DocumentInformation.Author = "Example Company"
        obj_MyPDF.DocumentInformation.Creator = "Example Company"
        ' CreationDate is the local time at the moment the document object is built.
        obj_MyPDF.DocumentInformation.CreationDate = Now

        ' These flags ask a viewer to open the file with the toolbar, menu bar and window controls
        ' hidden.
        obj_MyPDF.ViewerPreferences = New PDFViewerPreferences
        obj_MyPDF.ViewerPreferences.HideToolbar = True
        obj_MyPDF.ViewerPreferences.HideMenubar = True
        obj_MyPDF.ViewerPreferences.HideWindowUI = True
        Return obj_MyPDF
    End Function
#End Region

    ''' <summary>
    ''' Reports which entries of testi would not fit in three successive 44 by 55 mm boxes of
    ''' Font_TextSmall. Each overflowing entry appends a space and its list position to
    ''' StatusDescription, so the first and fourth entries add " 0" and " 3". Entries that fit,
    ''' Nothing entries and an empty list add nothing. An exception is recorded on the response
    ''' instead of being thrown.
    ''' </summary>
    Public Function IsOverHeight(testi As List(Of String)) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Try

            For Each performed In testi
                ' Nothing entries are skipped entirely and never reported.
                If performed IsNot Nothing Then
                    ' The box is SetDim(44) = 124.67 points wide, and its height below is
                    ' SetDim(55) = 155.83 points.
                    Dim Item_MaxWidth As Double = PdfManager.SetDim(44)

                    Dim Dim_TextHeight As Single
                    Dim Item_TextBlock As String = ""
                    Dim topMargin As Integer = 53
                    ' This page object exists only to reach a Canvas for FitText measuring. It is
                    ' never added to a document or drawn on.
                    Dim obj_NewPage As New PDFPage

                    Item_TextBlock = performed
                    ' The h1 tags are removed before measuring, so their markup characters do not
                    ' count toward the fitted length.
                    Item_TextBlock = Item_TextBlock.Replace("<h1>", "")
                    Item_TextBlock = Item_TextBlock.Replace("</h1>", "")
                    Dim_TextHeight = PdfManager.SetDim(55)
                    ' FitText returns how many leading characters fit in the box, and Left takes
                    ' that prefix as the first block.
                    Dim Item_Row As String = Left(Item_TextBlock, obj_NewPage.Canvas.FitText(Item_TextBlock, Font_TextSmall, Item_MaxWidth, Dim_TextHeight, TextFormat_Left))
                    ' The fitted prefix is cut off and the rest trimmed, so the next FitText
                    ' starts at the next word rather than at leading spaces.
                    Item_TextBlock = Item_TextBlock.Remove(0, Len(Item_Row)).Trim
                    Dim Item_Row_2 = Left(Item_TextBlock, obj_NewPage.Canvas.FitText(Item_TextBlock, Font_TextSmall, Item_MaxWidth, Dim_TextHeight, TextFormat_Left))
                    Item_TextBlock = Item_TextBlock.Remove(0, Len(Item_Row_2)).Trim
                    Dim Item_Row_3 As String = Left(Item_TextBlock, obj_NewPage.Canvas.FitText(Item_TextBlock, Font_TextSmall, Item_MaxWidth, Dim_TextHeight, TextFormat_Left))
                    ' Whatever is left after the third block is overflow, and a non-empty
                    ' remainder marks the entry as too long.
                    Dim Item_TextBlock_Remaining = Item_TextBlock.Remove(0, Len(Item_Row_3)).Trim
                    If Item_TextBlock_Remaining.Length > 0 Then
                        ' IndexOf gives the position of the first string in the list equal to this
                        ' one.
                        response.StatusDescription &= " " & testi.IndexOf(performed)
                    End If
                End If
            Next
        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Appends a new page to MyPdf, draws the framed header band with two logos and the report
    ''' title, and returns the page. y is reset to the band's top line and handed back through
    ''' ByRef. Every caller in this class replaces it with its own starting Y right after the call.
    ''' </summary>
    Public Function AddPage(ByRef MyPdf As PDFDocument, HeaderText As String, ByRef y As Integer) As PDFPage
        Dim MyPage = MyPdf.AddPage()

        ' All header frame lines use this 0.5-point black pen.
        Dim Page_Pen As New PDFPen(New PDFRgbColor(0, 0, 0), 0.5)
        ' The margin is SetDim(12) = 34 points, so the left border sits at x = 34.
        Dim Page_Margin As Double = PdfManager.SetDim(12)
        Dim Page_SX As Double = Page_Margin
        Dim Page_Width As Double = PdfManager.SetDim(210)
        ' Page_Width is SetDim(210), the A4 width, so Page_DX is the inner width 527 and the
        ' right border sits at 561.
        Dim Page_DX As Double = Page_Width - Page_Margin * 2

        ' CurPage grows by one per call, and the per-page item counter restarts at 1.
        CurPage += 1
        CurrentItemPerPage = 1
        Dim headerHeight As New Integer
        headerHeight = 0
        ' y is an Integer, so SetDim(10) = 28.33 is stored as 28. The header top line and every
        ' later y in this method are whole points.
        y = PdfManager.SetDim(10)

        Dim obj_TextBlock As String
        ' Page_Top keeps that first y, so the vertical borders and the title can be drawn back up
        ' from the bottom of the band.
        Dim Page_Top As Double = y
        Dim Page_Bottom As Double = 0
        ' Top border of the header band, from x = 34 to x = 561.
        MyPage.Canvas.DrawLine(Page_Pen, Page_SX, y, Page_DX + Page_Margin, y)
        Dim HeaderText_DX As Double = 0

        ' The left logo is optional. When its file is missing, HeaderText_DX stays 0, the band
        ' height comes only from the text below, and the title box and its divider start at the
        ' page's left edge.
        If System.IO.File.Exists(System.IO.Path.Combine(SettingsManager.CustomPaths.ExtraFiles, "PdfFiles", "logo-weltelin.jpg")) Then
            Dim Header_Img As New System.Drawing.Bitmap(System.IO.Path.Combine(SettingsManager.CustomPaths.ExtraFiles, "PdfFiles", "logo-weltelin.jpg"))
            ' Only images wider than 800 or taller than 200 pixels are shrunk, and ScaleImage
            ' keeps the aspect ratio, so a 1600 by 300 logo becomes 800 by 150.
            If Header_Img.Width > 800 Or Header_Img.Height > 200 Then
                Header_Img = ScaleImage(Header_Img, 800, 200)
            End If
            ' The logo is placed 2 mm inside the margin and 12 mm from the top. It is drawn at its
            ' pixel size plus 40, converted by PixelToMillimeter, so the 800 by 150 example is
            ' drawn at 222.26 by 50.27 points.
            MyPage.Canvas.DrawImage(Header_Img, Page_Margin + PdfManager.SetDim(2), PdfManager.SetDim(12), PdfManager.PixelToMillimeter(Header_Img.Width + 40), PdfManager.PixelToMillimeter(Header_Img.Height + 40))
            headerHeight = PdfManager.PixelToMillimeter(Header_Img.Height)
            ' y moves down by the image height alone, without the 40-pixel padding used when
            ' drawing. A 150-pixel image adds 39.69, so the Integer y goes from 28 to 68.
            y += PdfManager.PixelToMillimeter(Header_Img.Height)
            ' The title column starts 6 mm right of the logo's converted width plus the margin;
            ' for an 800-pixel logo that is 211.68 + 34 + 17 = 262.68.
            HeaderText_DX = PdfManager.PixelToMillimeter(Header_Img.Width) + Page_Margin + PdfManager.SetDim(6)
            Header_Img.Dispose()
        End If

        ' A further 6 mm separates the logo area from the bottom of the band.
        y += PdfManager.SetDim(6)
        obj_TextBlock = "Via Esempio 1 - 00000 CITTÀ (XX) tel. 000 0000000"
        ' Only the height of this line matters here: it is measured in Font_Text6 at width
        ' HeaderText_DX, and y then grows by that height plus 1 mm to reach the bottom border.
        Dim Text_Height As Double = MyPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text6, HeaderText_DX, TextFormat_Center)
        y += Text_Height + PdfManager.SetDim(1)
        ' Bottom border of the band. Page_Bottom keeps this y for the column separator drawn
        ' later.
        MyPage.Canvas.DrawLine(Page_Pen, Page_SX, y, Page_DX + Page_Margin, y)
        Page_Bottom = y
        ' The left border, the right border and the logo/title divider run from the bottom border
        ' back up to Page_Top, closing the frame.
        MyPage.Canvas.DrawLine(Page_Pen, Page_Margin, y, Page_Margin, Page_Top)
        MyPage.Canvas.DrawLine(Page_Pen, Page_DX + Page_Margin, y, Page_DX + Page_Margin, Page_Top)
        MyPage.Canvas.DrawLine(Page_Pen, HeaderText_DX, y, HeaderText_DX, Page_Top)
        Dim HeaderTextBox_Left As Double = HeaderText_DX
        ' The title column ends 2.5 margins (85 points) left of the right border, at 561 - 85 =
        ' 476. HeaderTextBox_Middle is 1 mm less, 473.17, where the separator is drawn.
        Dim HeaderTextBox_Right As Double = Page_DX + Page_Margin - Page_Margin * 2.5
        Dim HeaderTextBox_Middle As Double = HeaderTextBox_Right - PdfManager.SetDim(1)
        ' y goes back to the band's top, so the two title lines are laid out from 4 mm below it
        ' whatever the logo height was.
        y = Page_Top
        y += PdfManager.SetDim(4)
        obj_TextBlock = "Rapporto Visita Cantiere"
        ' The title is measured and drawn in the same width, from HeaderText_DX to 473.17, so a
        ' title that wraps gets a box tall enough for all its lines.
        Text_Height = MyPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold14, HeaderTextBox_Middle - HeaderTextBox_Left, TextFormat_Center)
        MyPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold14, Brush_Black, HeaderTextBox_Left, y, HeaderTextBox_Middle - HeaderTextBox_Left, Text_Height, TextFormat_Center)
        ' The subtitle goes 1 mm under the title's measured height.
        y += Text_Height + PdfManager.SetDim(1)
        obj_TextBlock = "(Direzione Lavori)"
        Text_Height = MyPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text12, HeaderTextBox_Middle - HeaderTextBox_Left, TextFormat_Center)
        MyPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text12, Brush_Black, HeaderTextBox_Left, y, HeaderTextBox_Middle - HeaderTextBox_Left, Text_Height, TextFormat_Center)
        ' y is put back to the band top, so the value returned to the caller through ByRef is
        ' Page_Top, 28 points.
        y = Page_Top
        ' Separator between the title column and the right logo column at x = 561 - 85 - 2.83 =
        ' 473.17, from the band bottom to its top.
        MyPage.Canvas.DrawLine(Page_Pen, Page_DX + Page_Margin - Page_Margin * 2.5 - PdfManager.SetDim(1), Page_Bottom, Page_DX + Page_Margin - Page_Margin * 2.5 - PdfManager.SetDim(1), Page_Top)
        ' The right logo is opened without an existence check, so a missing file raises an
        ' exception out of AddPage.
        Dim img As New System.Drawing.Bitmap(System.IO.Path.Combine(SettingsManager.CustomPaths.ExtraFiles, "PdfFiles", "logo-ixnelio.jpg"))
        ' The size test uses 200 pixels but the target height is 150. A 700 by 180 image is drawn
        ' as it is, while a 700 by 250 one is fitted into 800 by 150 with ratio min(1.14, 0.6) =
        ' 0.6, giving 420 by 150.
        If img.Width > 800 Or img.Height > 200 Then
            img = ScaleImage(img, 800, 150)
        End If
        ' The right logo sits 6 mm right of x = 476, at x = 493 and 12 mm from the top, drawn at
        ' its converted pixel size without padding.
        MyPage.Canvas.DrawImage(img, Page_DX + Page_Margin - Page_Margin * 2.5 + PdfManager.SetDim(6), PdfManager.SetDim(12), PdfManager.PixelToMillimeter(img.Width), PdfManager.PixelToMillimeter(img.Height))
        img.Dispose()

        Return MyPage

    End Function

    ''' <summary>
    ''' Lays out the whole report for one Report: header, project and customer data, operators grid,
    ''' weather, inspection text and photos, the optional non-compliance block, the optional
    ''' checklist reference and the signature area. Page_Y is the running top of the next item in
    ''' points. Each block measures its text with GetTextBoxHeight, draws it, then advances Page_Y.
    ''' On an exception, SetFromException records it on the response and the method returns
    ''' normally.
    ''' </summary>
    Public Function GeneratePDFReport(report As Report) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Try
            ' Only the id is set here; LoadBuildingSite fills in the rest. Its response becomes
            ' this method's response and is what gets returned unless the catch block records an
            ' exception on a later step.
            Dim building As New BuildingSite With {.Id = report.BuildingSiteId}
            response = building.LoadBuildingSite(BuildingSite.LoadType.DataBaseFields)

            ' InitPdf returns a document with no pages; the first page comes from AddPage below.
            Dim obj_MyPDF As PDFDocument = InitPdf()

            ' Page_Margin is 34 points and Horz_Margin, the gap between rows, is SetDim(4) =
            ' 11.33. fatherText_Width is the full 595-point page width used for most measuring.
            Dim Page_Margin As Double = PdfManager.SetDim(12)
            Dim Page_SX As Double = Page_Margin
            Dim Page_Y As Double = PdfManager.SetDim(50)
            Dim Horz_Margin As Double = PdfManager.SetDim(4)
            Dim fatherText_Width As Double = PdfManager.SetDim(210)
            ' The usable bottom is SetDim(297) - 2 * 34 = 773.5. A page break is taken whenever
            ' the next block would end below this y.
            Dim Page_MaxHeigth As Double = PdfManager.SetDim(297) - Page_Margin * 2

            Dim obj_TextBlock As String = ""
            Dim obj_TextBlock_Height As Double
            Dim Horz_Row_x As Double
            Dim obj_CurrentPage As PDFPage

            ' PDFRgbColor gets 0-255 components here. Pen_Green_Thin draws the separators between
            ' sections, and Pen_Black_Thin draws the table grids.
            Dim Pen_Blue_1 As New PDFPen(New PDFRgbColor(0, 81, 146), 1)
            Dim Pen_Black_Thin As New PDFPen(New PDFRgbColor(0, 0, 0), 0.5)
            Dim Pen_Blue_1_5 As New PDFPen(New PDFRgbColor(0, 81, 146), 1.5)
            Dim Pen_Red_1_5 As New PDFPen(New PDFRgbColor(175, 11, 64), 1.5)
            Dim Pen_Green_Thin As New PDFPen(New PDFRgbColor(10, 175, 134), 0.7)

            ' Same inner width as the header frame. Page_DX + Page_Margin is the right content
            ' edge reached by every full-width rule below.
            Dim Page_DX As Double = fatherText_Width - Page_Margin * 2
            Dim TitleSubjectHeight As Double

            ' The Y handed back by AddPage is discarded, because each page's content starts at the
            ' fixed SetDim(33) = 93.5 set next.
            obj_CurrentPage = AddPage(obj_MyPDF, "", Page_Y)

            ''Codice Progetto
            Page_Y = PdfManager.SetDim(33)
            ' The project code and the job code share one row. Both boxes start at the left margin
            ' with the same Y and width; one is drawn TopLeft and the other TopRight.
            obj_TextBlock = "Riferimento - Codice progetto: " & building.REL
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            ''Commessa
            obj_TextBlock = "Commessa: " & building.JobCode
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Right)
            ' The row advances by the job code's height, the last one measured.
            Page_Y += obj_TextBlock_Height + Horz_Margin
            ' TitleSubjectHeight collects the tallest piece of a row built from several boxes, so
            ' the next row clears whichever piece wrapped the most.
            TitleSubjectHeight = 0
            ''Rapporto giornaliero della Direzione Lavori
            obj_TextBlock = "Rapporto giornaliero n° "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            ' Horz_Row_x holds the end of the label here, where the red number starts.
            Horz_Row_x = Page_Margin + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height

            ' Concatenating an empty string turns ReportNumber into a string, and a Nothing into
            ' an empty one.
            obj_TextBlock = report.ReportNumber & ""
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Red, Horz_Row_x, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            ' The suffix starts after the number's last-line width plus a 1 mm gap, continuing the
            ' title on the same line.
            Horz_Row_x = Horz_Row_x + PdfManager.SetDim(1) + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height

            obj_TextBlock = " della Direzione Lavori"
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Horz_Row_x, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height
            ''Data
            obj_TextBlock = report.ReportDate.ToString("dd/MM/yyyy") & ""
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text12, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text12, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Right)
            ' Horz_Row_x is reused here as the date's width, not as an x position, so the label
            ' can be placed relative to the right margin.
            Horz_Row_x = obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(obj_TextBlock, Font_Text12, fatherText_Width, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height

            obj_TextBlock = "Data "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            ' The label box is narrowed by the date width plus 1 mm and right-aligned, so it ends
            ' just before the date. With a 60-point date, the box runs from 34 to 498.17 and the
            ' date starts at 501.
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX - Horz_Row_x - PdfManager.SetDim(1), obj_TextBlock_Height, TextFormat_MiddleRight)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height
            ' The row height is the tallest of the four pieces, plus the 4 mm row gap.
            Page_Y += TitleSubjectHeight + Horz_Margin

            ' Green rule across the content width, with a row gap on each side.
            obj_CurrentPage.Canvas.DrawLine(Pen_Green_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
            Page_Y += Horz_Margin
            ''Committente
            obj_TextBlock = "Committente: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_MiddleLeft)
            Horz_Row_x = Page_Margin + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)

            ' The customer name is drawn right after the label, using the label's last-line width
            ' as its x.
            obj_TextBlock = Contact.GetBusinessNameOrEmpty(building.CustomerId)
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Horz_Row_x, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            ' The work centre is loaded before its description is read. The description is
            ' right-aligned on the same row as the customer.
            building.WorkCenter.Load()
            obj_TextBlock = building.WorkCenter.Description & ""
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Right)
            ' When the description is blank, the width of a single "." is measured instead, so the
            ' label still gets a small offset from the right margin.
            Horz_Row_x = obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(If((obj_TextBlock & "").Trim().Length > 0, obj_TextBlock, "."), Font_TextBold12, fatherText_Width, TextFormat_Left)

            obj_TextBlock = "Centro: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            ' As in the date row, the label box width is Page_DX minus the right-aligned value's
            ' width and 1 mm, which places the label just left of the value.
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX - Horz_Row_x - PdfManager.SetDim(1), obj_TextBlock_Height, TextFormat_MiddleRight)
            ' The office row is added only when the customer loads with status OK and has a
            ' non-blank Office; otherwise the section closes after the customer row.
            Dim cliente = New Contact() With {.Id = building.CustomerId}
            If cliente.Load().StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                If Not String.IsNullOrWhiteSpace(cliente.Office) Then
                    ' Moving Page_Y here opens a second row, so the advance after the If block
                    ' covers the office text instead of the label.
                    Page_Y += obj_TextBlock_Height + Horz_Margin
                    obj_TextBlock = "Sede: "
                    obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
                    obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_MiddleLeft)
                    Horz_Row_x = Page_Margin + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)

                    obj_TextBlock = cliente.Office
                    obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
                    obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Horz_Row_x, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                End If
            End If
            ' obj_TextBlock_Height here is the last measured text: the office value when that row
            ' was drawn, otherwise the centre label.
            Page_Y += obj_TextBlock_Height + Horz_Margin
            obj_CurrentPage.Canvas.DrawLine(Pen_Green_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
            Page_Y += Horz_Margin
            ''Descrizione lavori
            obj_TextBlock = "Descrizione del lavoro: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_MiddleLeft)
            Horz_Row_x = Page_Margin + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)

            obj_TextBlock = building.Description & ""
            ' The description wraps inside a box that starts after the label. Its width, Page_DX -
            ' Horz_Row_x, puts the right edge at x = 527, and its measured height drives the
            ' advance, so a long description pushes the rest down.
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, Page_DX - Horz_Row_x, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Horz_Row_x, Page_Y, Page_DX - Horz_Row_x, obj_TextBlock_Height, TextFormat_Left)
            Page_Y += obj_TextBlock_Height + Horz_Margin
            obj_CurrentPage.Canvas.DrawLine(Pen_Green_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
            Page_Y += Horz_Margin
            TitleSubjectHeight = 0
            ''Impresa
            obj_TextBlock = "Impresa: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_MiddleLeft)
            Horz_Row_x = Page_Margin + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height

            obj_TextBlock = Contact.GetBusinessNameOrEmpty(building.EnterpriseId)
            ' The enterprise name wraps in a box one third of the content width plus 20 mm: 175.67
            ' + 56.67 = 232.33 points.
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, Page_DX / 3 + PdfManager.SetDim(20), TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Horz_Row_x, Page_Y, Page_DX / 3 + PdfManager.SetDim(20), obj_TextBlock_Height, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height
            ''Contratto
            obj_TextBlock = "Contratto: "
            ' Here Horz_Row_x is the width of the label, used to right-align it by hand in front
            ' of the contract column.
            Horz_Row_x = obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(If((obj_TextBlock & "").Trim().Length > 0, obj_TextBlock, "."), Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            ' The contract column starts at two thirds of 561, which is 374. The label starts at
            ' 374 minus its own width, so it ends exactly there.
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, (Page_DX + Page_Margin) / 3 * 2 - Horz_Row_x, Page_Y, Page_DX / 2, obj_TextBlock_Height, TextFormat_MiddleLeft)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height

            obj_TextBlock = building.ContractCode
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            ' The contract code starts at x = 374, right after its label.
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, (Page_DX + Page_Margin) / 3 * 2, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height
            ''ODL
            obj_TextBlock = building.ODL
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            ' ODL is right-aligned on the same row, and its width again positions the label to its
            ' left.
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Right)
            Horz_Row_x = obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(If((obj_TextBlock & "").Trim().Length > 0, obj_TextBlock, "."), Font_TextBold12, fatherText_Width, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height

            obj_TextBlock = "ODL: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX - Horz_Row_x - PdfManager.SetDim(1), obj_TextBlock_Height, TextFormat_MiddleRight)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height
            ' The row advances by the tallest of the enterprise, contract and ODL pieces.
            Page_Y += TitleSubjectHeight + Horz_Margin
            TitleSubjectHeight = 0
            ''Subappaltatori
            obj_TextBlock = "Subappaltatori: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_MiddleLeft)
            Horz_Row_x = Page_Margin + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(If((obj_TextBlock & "").Trim().Length > 0, obj_TextBlock, "."), Font_TextItalic10, fatherText_Width, TextFormat_MiddleLeft)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height

            building.LoadSubContractors()
            ' Subcontractors are loaded on demand and listed as one comma-separated string; an
            ' empty list prints "-".
            obj_TextBlock = String.Join(", ", building.SubContractors.Select(Function(k) k.BusinessName).ToList())
            If obj_TextBlock = "" Then obj_TextBlock = "-"
            ' The list wraps from after the label to the right border at 561.
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, Page_DX + Page_Margin - Horz_Row_x)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Horz_Row_x, Page_Y, Page_DX + Page_Margin - Horz_Row_x, obj_TextBlock_Height, TextFormat_Left)
            If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height
            Page_Y += obj_TextBlock_Height + Horz_Margin
            obj_CurrentPage.Canvas.DrawLine(Pen_Green_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
            Page_Y += Horz_Margin
            ''Operatori
            If report.Operators Is Nothing OrElse report.Operators.Count = 0 Then
                ''Nessuno in cantiere
                obj_TextBlock = "Nessuno presente in cantiere al momento del sopralluogo. "
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBoldItalic10, fatherText_Width, TextFormat_Left)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBoldItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                Page_Y += obj_TextBlock_Height + Horz_Margin
            Else
                ''Presenti in cantiere
                obj_TextBlock = "Presenti in cantiere al momento del sopralluogo: "
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBoldItalic10, fatherText_Width, TextFormat_Left)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBoldItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                Page_Y += obj_TextBlock_Height + Horz_Margin

                ' The operators table has four equal columns of Page_DX / 4 = 131.75 points,
                ' holding two name/company pairs per row. The column lines fall at x = 34, 165.75,
                ' 297.5, 429.25 and 561.
                Dim outerSpace As Double = Page_DX / 4
                Dim outerSpace_SX = Page_Margin
                Dim outerSpace_Name = Page_DX / 4 + Page_Margin
                Dim outerSpace_Company = outerSpace_Name
                Dim outerSpace_DX = Page_DX / 2 + Page_Margin

                ' Header row: the name and company labels are centred over the left pair of
                ' columns, then again over the right pair.
                obj_TextBlock = "Nominativo"
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, outerSpace_SX, Page_Y, outerSpace, obj_TextBlock_Height, TextFormat_Center)
                obj_TextBlock = "Ditta"
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, outerSpace_Company, Page_Y, outerSpace, obj_TextBlock_Height, TextFormat_Center)
                outerSpace_SX = Page_DX / 2 + Page_Margin
                outerSpace_Name = Page_DX / 4 * 3 + Page_Margin
                outerSpace_Company = outerSpace_Name
                outerSpace_DX = Page_DX + Page_Margin
                obj_TextBlock = "Nominativo"
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, outerSpace_SX, Page_Y, outerSpace, obj_TextBlock_Height, TextFormat_Center)
                obj_TextBlock = "Ditta"
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, outerSpace_Company, Page_Y, outerSpace, obj_TextBlock_Height, TextFormat_Center)
                ' Page_Y moves past the header labels only; the row gap is added when the first
                ' operator row opens.
                Page_Y += obj_TextBlock_Height
                ' operRow_Y is the y of the first grid line, where the vertical lines start. A
                ' value of 0 means no row has been opened yet.
                Dim operRow_Y As Double = 0
                Dim Ver_Margin As Double = PdfManager.SetDim(1)
                ' TitleSubjectHeight is reset, so the first row's top line is drawn one row gap
                ' below the header.
                TitleSubjectHeight = 0
                For Each oper In report.Operators
                    Dim opIndex = report.Operators.IndexOf(oper)
                    ' Operators at even indexes (0, 2, 4) open a new row on the left pair, and odd
                    ' indexes fill the right pair of the same row. With three operators, indexes 0
                    ' and 1 fill row one and index 2 starts row two alone.
                    If (opIndex + 1) Mod 2 <> 0 Then
                        ' The previous row's tallest cell plus the row gap sets the new row's top
                        ' line.
                        Page_Y += TitleSubjectHeight + Horz_Margin
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                        If operRow_Y = 0 Then operRow_Y = Page_Y
                        Page_Y += Horz_Margin
                        TitleSubjectHeight = 0
                        outerSpace_SX = Page_Margin
                        outerSpace_Name = Page_DX / 4 + Page_Margin
                        outerSpace_Company = outerSpace_Name
                        outerSpace_DX = Page_DX / 2 + Page_Margin
                    Else
                        ' The right pair reuses the current Page_Y, so both operators of a row
                        ' share the same top.
                        outerSpace_SX = Page_DX / 2 + Page_Margin
                        outerSpace_Name = Page_DX / 4 * 3 + Page_Margin
                        outerSpace_Company = outerSpace_Name
                        outerSpace_DX = Page_DX + Page_Margin
                    End If
                    obj_TextBlock = oper.Name
                    ' Names and companies wrap inside their column, inset 1 mm on each side, so
                    ' the text is 131.75 - 5.67 = 126.08 points wide.
                    obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text10, outerSpace - Ver_Margin * 2, TextFormat_Left)
                    obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text10, Brush_Black, outerSpace_SX + Ver_Margin, Page_Y, outerSpace - Ver_Margin * 2, obj_TextBlock_Height, TextFormat_Left)
                    If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height
                    obj_TextBlock = oper.Company
                    obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text10, outerSpace - Ver_Margin * 2, TextFormat_Left)
                    obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text10, Brush_Black, outerSpace_Company + Ver_Margin, Page_Y, outerSpace - Ver_Margin * 2, obj_TextBlock_Height, TextFormat_Left)
                    If obj_TextBlock_Height > TitleSubjectHeight Then TitleSubjectHeight = obj_TextBlock_Height
                Next
                ' To close the table, the last row's height plus the gap gives the bottom line,
                ' and five verticals run from it up to operRow_Y.
                Page_Y += TitleSubjectHeight + Horz_Margin
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_Margin, operRow_Y)
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX / 4 + Page_Margin, Page_Y, Page_DX / 4 + Page_Margin, operRow_Y)
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX / 2 + Page_Margin, Page_Y, Page_DX / 2 + Page_Margin, operRow_Y)
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX / 4 * 3 + Page_Margin, Page_Y, Page_DX / 4 * 3 + Page_Margin, operRow_Y)
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX + Page_Margin, Page_Y, Page_DX + Page_Margin, operRow_Y)
                Page_Y += Horz_Margin
            End If
            ''Meteo
            obj_TextBlock = "Condizioni meteo: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_MiddleLeft)
            Horz_Row_x = Page_Margin + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
            ' "n.d." is passed to Weather.GetDescription as its fallback text.
            obj_TextBlock = Weather.GetDescription(report.WeatherId, "n.d.")
            ' The weather value is drawn with the label's height, not its own, and the row
            ' advances by that same height.
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text12, Brush_Black, Horz_Row_x, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            Page_Y += obj_TextBlock_Height + Horz_Margin
            obj_CurrentPage.Canvas.DrawLine(Pen_Green_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
            Page_Y += Horz_Margin
            ''Situazione del cantiere
            obj_TextBlock = "Situazione del cantiere al momento del sopralluogo: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBoldItalic10, fatherText_Width, TextFormat_Left)
            ' This is the first page-break check in the method. If the heading would cross 773.5,
            ' a new page is started and Page_Y becomes 93.5 before drawing.
            CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBoldItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            Page_Y += obj_TextBlock_Height + Horz_Margin

            ' Appending "" makes a Nothing description count as empty, so the block is skipped for
            ' Nothing, empty or blank text.
            If (report.InspectionDescription & "").Trim().Length > 0 Then
                Dim reportInspectionDescription As String = (report.InspectionDescription & "").Trim()
                ' The text flows across pages. Each pass fits as much as the space left on the
                ' current page allows, draws it, and starts a new page only while text remains.
                While Not String.IsNullOrEmpty(reportInspectionDescription)

                    ' This is the space left on the page; at Page_Y = 700 it is 773.5 - 700 = 73.5
                    ' points.
                    Dim maxHeight As Double = Page_MaxHeigth - Page_Y

                    ' FitText gives the count of leading characters that fit in a 527-point-wide
                    ' box of that height. If it returns 0, nothing is drawn and the whole text
                    ' carries over to the next page.
                    Dim intIndexFit As Integer = obj_CurrentPage.Canvas.FitText(reportInspectionDescription, Font_Text10, Page_DX, maxHeight)

                    Dim subString As String = reportInspectionDescription.Substring(0, intIndexFit)
                    ' The fitted chunk is measured again, so Page_Y advances by its real height
                    ' rather than by all the space that was available.
                    Dim subStringHeight As Double = obj_CurrentPage.Canvas.GetTextBoxHeight(subString, Font_Text10, Page_DX)

                    ' Trim drops the spaces and line breaks at the cut, so the next page does not
                    ' start with blank space, and a whitespace-only tail ends the loop.
                    reportInspectionDescription = reportInspectionDescription.Remove(0, intIndexFit).Trim()

                    ' Body text is indented 3 points from the margin but keeps the full 527-point
                    ' width.
                    obj_CurrentPage.Canvas.DrawTextBox(subString, Font_Text10, Brush_Black, Page_Margin + 3, Page_Y, Page_DX, subStringHeight)
                    Page_Y += subStringHeight

                    If Not String.IsNullOrWhiteSpace(reportInspectionDescription) Then
                        obj_CurrentPage = AddPage(obj_MyPDF, "", Page_Y)
                        Page_Y = PdfManager.SetDim(33)
                    End If

                End While

                ' After the text, Page_Y advances again by the section heading's height plus the
                ' row gap, leaving space before the photos.
                Page_Y += obj_TextBlock_Height + Horz_Margin
            End If
            ''Allegati Ispezione
            If report.InspectionAttachments IsNot Nothing AndAlso report.InspectionAttachments.Count > 0 Then
                ' Inspection photos are laid out two per row in half-width cells. attach_Row_y is
                ' the top line of the open row (0 when none is open), attach_Row_y2 is the height
                ' used by the current cell, and TitleSubjectHeight is the tallest cell in the row.
                Dim attach_Horz_Margin As Double = PdfManager.SetDim(1)
                Dim attach_Row_y As Double = 0
                TitleSubjectHeight = 0
                Dim attach_Row_y2 As Double = 0
                For Each attach In report.InspectionAttachments
                    ' The position in the list decides the column: indexes 0, 2, 4 go left and
                    ' start a row, and 1, 3, 5 go right.
                    Dim attachNumber = report.InspectionAttachments.IndexOf(attach)
                    Dim attachOuterSpace As Double = Page_DX / 2
                    Dim attachOuterSpace_SX As Double
                    If (attachNumber + 1) Mod 2 <> 0 Then
                        attachOuterSpace_SX = Page_Margin
                        TitleSubjectHeight = 0
                        If attach_Row_y = 0 Then attach_Row_y = Page_Y
                    Else
                        attachOuterSpace_SX = Page_DX / 2 + Page_Margin
                    End If
                    ' Each cell is inset 1 mm, so x moves right by 2.83 and the width shrinks from
                    ' 263.5 to 257.83.
                    attachOuterSpace_SX += attach_Horz_Margin
                    attachOuterSpace -= attach_Horz_Margin * 2

                    attach_Row_y2 = 0
                    Try
                        ' The image comes from the attachment's stored stream. Any failure while
                        ' loading, scaling or drawing it is caught below, and the caption is still
                        ' drawn.
                        Dim attachImg = New System.Drawing.Bitmap(attach.Attachment.StreamFile)
                        ' The height limit SetDim(5000000) is so large that only the width binds.
                        ' The cell width converts to 258 pixels, so a 1000 by 750 photo becomes
                        ' 258 by 194. Smaller photos are enlarged to the same width.
                        attachImg = ScaleImage(attachImg, attachOuterSpace, PdfManager.SetDim(5000000))
                        attach_Row_y2 += attachImg.Height
                        Dim attachCaptionHeight As Double = 0
                        ' A caption adds its measured height, plus a 3 mm gap above it when the
                        ' image has height.
                        If attach.Description.Trim().Length > 0 Then
                            obj_TextBlock = attach.Description
                            If attach_Row_y2 > 0 Then
                                attachCaptionHeight = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, attachOuterSpace, TextFormat_Center) + PdfManager.SetDim(3)
                            Else
                                attachCaptionHeight = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, attachOuterSpace, TextFormat_Center)
                            End If
                        End If
                        ' outside_Y is where this cell would end on the page: the top, plus the
                        ' image, plus the caption, plus 3 mm.
                        Dim outside_Y As Double = Page_Y + attachImg.Height + attachCaptionHeight + PdfManager.SetDim(3)
                        ' For a row's left cell, the right neighbour is measured too, so the page
                        ' break is decided for the whole row and both photos stay on the same
                        ' page. If reading the neighbour fails, outside_Y keeps the value computed
                        ' for this cell.
                        If (attachNumber + 1) Mod 2 <> 0 Then
                            If report.InspectionAttachments.Count > (attachNumber + 1) Then
                                Try
                                    Dim outside_Y2 As Double = 0
                                    Dim attachImg2 = New System.Drawing.Bitmap(report.InspectionAttachments(attachNumber + 1).Attachment.StreamFile)
                                    attachImg2 = ScaleImage(attachImg2, attachOuterSpace, PdfManager.SetDim(5000000))
                                    outside_Y2 += attachImg2.Height
                                    If report.InspectionAttachments(attachNumber + 1).Description.Trim().Length > 0 Then
                                        Dim nextDescription As String = report.InspectionAttachments(attachNumber + 1).Description
                                        If attach_Row_y2 > 0 Then
                                            outside_Y2 += obj_CurrentPage.Canvas.GetTextBoxHeight(nextDescription, Font_TextItalic10, attachOuterSpace, TextFormat_Center) + PdfManager.SetDim(3)
                                        Else
                                            outside_Y2 += obj_CurrentPage.Canvas.GetTextBoxHeight(nextDescription, Font_TextItalic10, attachOuterSpace, TextFormat_Center)
                                        End If
                                    End If
                                    outside_Y2 += Page_Y
                                    outside_Y2 += PdfManager.SetDim(3)
                                    ' The taller of the two cells decides.
                                    If outside_Y2 > outside_Y Then
                                        outside_Y = outside_Y2
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                        ' When the row would cross 773.5, a new page starts, and its top line at
                        ' 93.5 becomes the row's start for the vertical lines.
                        If outside_Y > Page_MaxHeigth Then
                            obj_CurrentPage = AddPage(obj_MyPDF, "", Page_Y)
                            Page_Y = PdfManager.SetDim(33)
                            obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                            attach_Row_y = Page_Y
                            Page_Y += attach_Horz_Margin
                        Else
                            ' Without a page break, only a left cell draws the row's top line; a
                            ' right cell shares it.
                            If (attachNumber + 1) Mod 2 <> 0 Then
                                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                                Page_Y += attach_Horz_Margin
                            End If
                        End If
                        ' The bitmap's pixel size is used directly as the drawn size in points, so
                        ' the 258 by 194 example is drawn 258 by 194 points.
                        obj_CurrentPage.Canvas.DrawImage(attachImg, attachOuterSpace_SX, Page_Y, attachImg.Width, attachImg.Height)
                    Catch ex As Exception
                        ' Beep sounds the system beep; the photo is left out and the loop carries
                        ' on to the caption.
                        Beep()
                    End Try
                    ' The caption goes under the image after a 3 mm gap. If loading failed before
                    ' the image height was recorded, it goes at the cell top. Either way its
                    ' height is added to the cell.
                    If attach.Description.Trim().Length > 0 Then
                        If attach_Row_y2 > 0 Then attach_Row_y2 += PdfManager.SetDim(3)
                        obj_TextBlock = attach.Description
                        obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, attachOuterSpace, TextFormat_Center)
                        obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, attachOuterSpace_SX, Page_Y + attach_Row_y2, attachOuterSpace, obj_TextBlock_Height, TextFormat_Center)
                        attach_Row_y2 += obj_TextBlock_Height
                    End If
                    ' The row's height is the taller of its two cells.
                    If attach_Row_y2 > TitleSubjectHeight Then TitleSubjectHeight = attach_Row_y2
                    ' A right cell closes the row: the bottom line goes at the tallest cell plus
                    ' the row gap, and three verticals at x = 34, 297.5 and 561 run back up to the
                    ' row top.
                    If (attachNumber + 1) Mod 2 = 0 Then
                        Page_Y += TitleSubjectHeight + Horz_Margin
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_Margin, attach_Row_y)
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX / 2 + Page_Margin, Page_Y, Page_DX / 2 + Page_Margin, attach_Row_y)
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX + Page_Margin, Page_Y, Page_DX + Page_Margin, attach_Row_y)
                        attach_Row_y = 0
                    End If
                Next
                ' An odd count leaves the last row open with only a left cell. It is closed at
                ' that cell's height plus the row gap, with the empty right cell boxed too; three
                ' photos close row one in the loop and row two here. With an even count this
                ' addition is undone, so Page_Y stays on the last bottom line.
                Page_Y += attach_Row_y2 + Horz_Margin
                If report.InspectionAttachments.Count Mod 2 <> 0 Then
                    obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                    obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_Margin, attach_Row_y)
                    obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX / 2 + Page_Margin, Page_Y, Page_DX / 2 + Page_Margin, attach_Row_y)
                    obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX + Page_Margin, Page_Y, Page_DX + Page_Margin, attach_Row_y)
                Else
                    Page_Y -= attach_Row_y2 + Horz_Margin
                End If
            End If
            ''Rilevate inosservanze - non conformità
            CheckAutoChangePage(Page_Y, PdfManager.SetDim(2), Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
            Page_Y += Horz_Margin

            ' Green separator; the heading that follows is checked against the page bottom using
            ' its real height.
            obj_CurrentPage.Canvas.DrawLine(Pen_Green_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
            Page_Y += Horz_Margin
            obj_TextBlock = "Rilevate inosservanze - non conformità: "
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBoldItalic10, fatherText_Width, TextFormat_Left)
            CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBoldItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_MiddleLeft)
            ' The answer is drawn right after the heading, on the same row.
            Horz_Row_x = Page_Margin + obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(If((obj_TextBlock & "").Trim().Length > 0, obj_TextBlock, "."), Font_TextBoldItalic10, fatherText_Width, TextFormat_Left)
            ' NonCompliance is printed as Sì or No, and only True leads to the description, photos
            ' and restore note below.
            obj_TextBlock = If(report.NonCompliance, "Sì", "No")
            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
            CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Black, Horz_Row_x, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
            Page_Y += obj_TextBlock_Height + Horz_Margin
            If report.NonCompliance Then
                obj_TextBlock = "Descrizione inosservanze - non conformità: "
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
                CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                Page_Y += obj_TextBlock_Height
                Page_Y += PdfManager.SetDim(1)

                ' The description flows across pages with the same fit, draw and break loop as the
                ' inspection text. A Nothing description skips the loop through IsNullOrEmpty.
                Dim txt_Block_Process As String = report.NonComplianceDescription
                While Not String.IsNullOrEmpty(txt_Block_Process)

                    Dim maxHeight As Double = Page_MaxHeigth - Page_Y

                    Dim intIndexFit As Integer = obj_CurrentPage.Canvas.FitText(txt_Block_Process, Font_Text10, Page_DX, maxHeight)

                    Dim subString As String = txt_Block_Process.Substring(0, intIndexFit)
                    Dim subStringHeight As Double = obj_CurrentPage.Canvas.GetTextBoxHeight(subString, Font_Text10, Page_DX)

                    txt_Block_Process = txt_Block_Process.Remove(0, intIndexFit).Trim()

                    obj_CurrentPage.Canvas.DrawTextBox(subString, Font_Text10, Brush_Black, Page_Margin + 3, Page_Y, Page_DX, subStringHeight)
                    Page_Y += subStringHeight

                    If Not String.IsNullOrWhiteSpace(txt_Block_Process) Then
                        obj_CurrentPage = AddPage(obj_MyPDF, "", Page_Y)
                        Page_Y = PdfManager.SetDim(33)
                    End If

                End While

                ' As in the inspection block, the heading height plus the row gap is added after
                ' the text.
                Page_Y += obj_TextBlock_Height + Horz_Margin
                ''Allegati Inosservanze
                If report.NonComplianceAttachments IsNot Nothing AndAlso report.NonComplianceAttachments.Count > 0 Then
                    ' Non-compliance photos use the same two-column grid, pairing and page-break
                    ' rule as the inspection photos.
                    Dim attach_Horz_Margin As Double = PdfManager.SetDim(1)
                    Dim attach_Row_y As Double = 0
                    TitleSubjectHeight = 0
                    Dim attach_Row_y2 As Double = 0
                    For Each attach In report.NonComplianceAttachments
                        Dim attachNumber = report.NonComplianceAttachments.IndexOf(attach)
                        Dim attachOuterSpace_SX As Double
                        Dim attachOuterSpace As Double = Page_DX / 2
                        If (attachNumber + 1) Mod 2 <> 0 Then
                            attachOuterSpace_SX = Page_Margin
                            TitleSubjectHeight = 0
                            If attach_Row_y = 0 Then attach_Row_y = Page_Y
                        Else
                            attachOuterSpace_SX = Page_DX / 2 + Page_Margin
                        End If
                        attachOuterSpace_SX += attach_Horz_Margin
                        attachOuterSpace -= attach_Horz_Margin * 2

                        attach_Row_y2 = 0
                        Try
                            Dim attachImg = New System.Drawing.Bitmap(attach.Attachment.StreamFile)
                            attachImg = ScaleImage(attachImg, attachOuterSpace, PdfManager.SetDim(5000000))
                            attach_Row_y2 += attachImg.Height
                            Dim attachCaptionHeight As Double = 0
                            If attach.Description.Trim().Length > 0 Then
                                obj_TextBlock = attach.Description
                                If attach_Row_y2 > 0 Then
                                    attachCaptionHeight = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, attachOuterSpace, TextFormat_Center) + PdfManager.SetDim(3)
                                Else
                                    attachCaptionHeight = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, attachOuterSpace, TextFormat_Center)
                                End If
                            End If
                            Dim outside_Y As Double = Page_Y + attachImg.Height + attachCaptionHeight + PdfManager.SetDim(3)
                            If (attachNumber + 1) Mod 2 <> 0 Then
                                If report.NonComplianceAttachments.Count > (attachNumber + 1) Then
                                    Try
                                        Dim outside_Y2 As Double = 0
                                        Dim attachImg2 = New System.Drawing.Bitmap(report.NonComplianceAttachments(attachNumber + 1).Attachment.StreamFile)
                                        attachImg2 = ScaleImage(attachImg2, attachOuterSpace, PdfManager.SetDim(5000000))
                                        outside_Y2 += attachImg2.Height
                                        If report.NonComplianceAttachments(attachNumber + 1).Description.Trim().Length > 0 Then
                                            Dim nextDescription As String = report.NonComplianceAttachments(attachNumber + 1).Description
                                            If attach_Row_y2 > 0 Then
                                                outside_Y2 += obj_CurrentPage.Canvas.GetTextBoxHeight(nextDescription, Font_TextItalic10, attachOuterSpace, TextFormat_Center) + PdfManager.SetDim(3)
                                            Else
                                                outside_Y2 += obj_CurrentPage.Canvas.GetTextBoxHeight(nextDescription, Font_TextItalic10, attachOuterSpace, TextFormat_Center)
                                            End If
                                        End If
                                        outside_Y2 += Page_Y
                                        outside_Y2 += PdfManager.SetDim(3)
                                        If outside_Y2 > outside_Y Then
                                            outside_Y = outside_Y2
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                            If outside_Y > Page_MaxHeigth Then
                                obj_CurrentPage = AddPage(obj_MyPDF, "", Page_Y)
                                Page_Y = PdfManager.SetDim(33)
                                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                                attach_Row_y = Page_Y
                                Page_Y += attach_Horz_Margin
                            Else
                                If (attachNumber + 1) Mod 2 <> 0 Then
                                    obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                                    ' In this branch attach_Row_y is also set at the top line, to
                                    ' the same Page_Y already recorded when the left cell opened
                                    ' the row.
                                    attach_Row_y = Page_Y
                                    Page_Y += attach_Horz_Margin
                                End If
                            End If
                            obj_CurrentPage.Canvas.DrawImage(attachImg, attachOuterSpace_SX, Page_Y, attachImg.Width, attachImg.Height)
                        Catch ex As Exception
                            Beep()
                        End Try
                        If attach.Description.Trim().Length > 0 Then
                            If attach_Row_y2 > 0 Then attach_Row_y2 += PdfManager.SetDim(3)
                            obj_TextBlock = attach.Description
                            obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, attachOuterSpace, TextFormat_Center)
                            obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, attachOuterSpace_SX, Page_Y + attach_Row_y2, attachOuterSpace, obj_TextBlock_Height, TextFormat_Center)
                            attach_Row_y2 += obj_TextBlock_Height
                        End If
                        If attach_Row_y2 > TitleSubjectHeight Then TitleSubjectHeight = attach_Row_y2
                        If (attachNumber + 1) Mod 2 = 0 Then
                            Page_Y += TitleSubjectHeight + Horz_Margin
                            obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                            obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_Margin, attach_Row_y)
                            obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX / 2 + Page_Margin, Page_Y, Page_DX / 2 + Page_Margin, attach_Row_y)
                            obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX + Page_Margin, Page_Y, Page_DX + Page_Margin, attach_Row_y)
                            attach_Row_y = 0
                        End If
                    Next
                    Page_Y += attach_Row_y2 + Horz_Margin
                    If report.NonComplianceAttachments.Count Mod 2 <> 0 Then
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_Margin, attach_Row_y)
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX / 2 + Page_Margin, Page_Y, Page_DX / 2 + Page_Margin, attach_Row_y)
                        obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX + Page_Margin, Page_Y, Page_DX + Page_Margin, attach_Row_y)
                    Else
                        Page_Y -= attach_Row_y2 + Horz_Margin
                    End If
                End If
                ''Descrizione del ripristino
                CheckAutoChangePage(Page_Y, PdfManager.SetDim(2), Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
                ' A row gap and a green separator come before the restore note, which flows with
                ' the same loop as the description.
                Page_Y += Horz_Margin
                obj_CurrentPage.Canvas.DrawLine(Pen_Green_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                Page_Y += Horz_Margin
                obj_TextBlock = "Descrizioni - prescrizioni per il ripristino: "
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextItalic10, fatherText_Width, TextFormat_Left)
                CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextItalic10, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                Page_Y += obj_TextBlock_Height
                Page_Y += PdfManager.SetDim(1)

                ' txt_Block_Process is reused; the previous loop left it empty or Nothing.
                txt_Block_Process = report.NonComplianceRestoreNote
                While Not String.IsNullOrEmpty(txt_Block_Process)

                    Dim maxHeight As Double = Page_MaxHeigth - Page_Y

                    Dim intIndexFit As Integer = obj_CurrentPage.Canvas.FitText(txt_Block_Process, Font_Text10, Page_DX, maxHeight)

                    Dim subString As String = txt_Block_Process.Substring(0, intIndexFit)
                    Dim subStringHeight As Double = obj_CurrentPage.Canvas.GetTextBoxHeight(subString, Font_Text10, Page_DX)

                    txt_Block_Process = txt_Block_Process.Remove(0, intIndexFit).Trim()

                    obj_CurrentPage.Canvas.DrawTextBox(subString, Font_Text10, Brush_Black, Page_Margin + 3, Page_Y, Page_DX, subStringHeight)
                    Page_Y += subStringHeight

                    If Not String.IsNullOrWhiteSpace(txt_Block_Process) Then
                        obj_CurrentPage = AddPage(obj_MyPDF, "", Page_Y)
                        Page_Y = PdfManager.SetDim(33)
                    End If

                End While

                Page_Y += obj_TextBlock_Height + Horz_Margin
            End If
            ''Scheda di verifica puntuale
            If report.VerificationCard Then
                ' The checklist sentence appears only when VerificationCard is True. Its number is
                ' drawn in red on the next line, between "n° " and the closing text.
                obj_TextBlock = "Durante il sopralluogo è stata eseguita la verifica puntuale delle attività descritte nella checklist"
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text12, fatherText_Width, TextFormat_Left)
                CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text12, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                Horz_Row_x = obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(If((obj_TextBlock & "").Trim().Length > 0, obj_TextBlock, "."), Font_TextBold12, fatherText_Width, TextFormat_Left)
                Page_Y += obj_TextBlock_Height
                obj_TextBlock = "n° "
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text12, fatherText_Width, TextFormat_Left)
                CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text12, Brush_Black, Page_Margin, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                ' Horz_Row_x becomes the width of "n° " measured in the bold 12-point font, and
                ' the number is drawn that far right of the margin.
                Horz_Row_x = obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(If((obj_TextBlock & "").Trim().Length > 0, obj_TextBlock, "."), Font_TextBold12, fatherText_Width, TextFormat_Left)
                obj_TextBlock = report.VerificationCardNumber
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_TextBold12, fatherText_Width, TextFormat_Left)
                CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_TextBold12, Brush_Red, Page_Margin + Horz_Row_x, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                ' The closing text starts after the number's width plus 1 mm.
                Horz_Row_x += obj_CurrentPage.Canvas.GetTextBoxLastLineWidth(If((obj_TextBlock & "").Trim().Length > 0, obj_TextBlock, "."), Font_TextBold12, fatherText_Width, TextFormat_Left) + PdfManager.SetDim(1)

                obj_TextBlock = "della Direzione Lavori che viene allegata la presente verbale. "
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text12, fatherText_Width, TextFormat_Left)
                CheckAutoChangePage(Page_Y, obj_TextBlock_Height, Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text12, Brush_Black, Page_Margin + Horz_Row_x, Page_Y, Page_DX, obj_TextBlock_Height, TextFormat_Left)
                Page_Y += obj_TextBlock_Height + Horz_Margin
            End If
            ''Firme
            Page_Y += PdfManager.SetDim(6)
            ' writeFirmaOper and writeFirmaTrasm choose the layout of the signature area. The
            ' operator signature grid and labels are drawn only when writeFirmaOper is True, and
            ' writeFirmaTrasm picks how the user signature image is sized.
            Dim writeFirmaOper As Boolean = False
            ' The area needs 23 mm. If Page_Y plus 65.17 would cross 773.5, a new page is started
            ' first.
            CheckAutoChangePage(Page_Y, PdfManager.SetDim(23), Page_MaxHeigth, obj_CurrentPage, obj_MyPDF)
            ' After the check Page_Y is at most 708.33, or 93.5 on a new page. Either way it is
            ' raised here to 773.5 - 48.17 = 725.33, so the signature area always starts at
            ' exactly that y.
            If Page_Y < Page_MaxHeigth - PdfManager.SetDim(17) Then Page_Y = Page_MaxHeigth - PdfManager.SetDim(17)
            If writeFirmaOper Then
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
            End If
            ' Page_Y moves 2 mm down to 731 for the labels and the signature image.
            Page_Y += PdfManager.SetDim(2)
            If writeFirmaOper Then
                obj_TextBlock = "A.D.L."
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text12, fatherText_Width, TextFormat_Center)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text12, Brush_Black, Page_Margin, Page_Y, Page_DX / 2, obj_TextBlock_Height, TextFormat_Center)
                obj_TextBlock = "D.L."
                obj_TextBlock_Height = obj_CurrentPage.Canvas.GetTextBoxHeight(obj_TextBlock, Font_Text12, fatherText_Width, TextFormat_Center)
                obj_CurrentPage.Canvas.DrawTextBox(obj_TextBlock, Font_Text12, Brush_Black, Page_Margin + Page_DX / 2, Page_Y, Page_DX / 2, obj_TextBlock_Height, TextFormat_Center)
            End If
            Dim writeFirmaTrasm As Boolean = False
            ' The signature image is added only when the report has a user id above 0, the user
            ' loads with status OK, and the user has a signature attachment id above 0.
            If report.UserId > 0 Then
                Dim trasm As New User With {.Id = report.UserId}
                If trasm.LoadUser().StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                    If trasm.SignatureAttachmentId > 0 Then
                        Dim attachSignatureUser As New Attachment With {.Id = trasm.SignatureAttachmentId}
                        attachSignatureUser.LoadFile(Attachment.loadFileType.Both)
                        ' The bitmap is read from the attachment stream loaded by LoadFile just
                        ' above.
                        Dim attachSignatureUserImg As New System.Drawing.Bitmap(attachSignatureUser.StreamFile)
                        ' attachSignatureUserImg_SX = 34 + 263.5 = 297.5, the start of the right
                        ' half.
                        Dim attachSignatureUserImg_SX = Page_SX + Page_DX / 2
                        Dim attachSignatureUserImg_X As Double
                        Dim attachSignatureUserImg_Y As Double
                        If writeFirmaTrasm Then
                            Dim imgMaxWidth As Double = Page_DX / 2
                            Dim imgMaxHeight As Double = PdfManager.SetDim(14)
                            ' With writeFirmaTrasm True, the image is fitted into half the content
                            ' width by 14 mm (263.5 by 39.67 points), keeping its aspect ratio.
                            Dim ratioX As Double = imgMaxWidth / attachSignatureUserImg.Width
                            Dim ratioY As Double = imgMaxHeight / attachSignatureUserImg.Height
                            Dim ratio As Double = Math.Min(ratioX, ratioY)
                            attachSignatureUserImg_X = CInt(attachSignatureUserImg.Width * ratio)
                            attachSignatureUserImg_Y = CInt(attachSignatureUserImg.Height * ratio)
                            Dim attachSignatureUserImg_Left_Margin As Double = attachSignatureUserImg_SX - attachSignatureUserImg_X - Page_Margin
                            attachSignatureUserImg_Left_Margin = attachSignatureUserImg_Left_Margin / 2
                            obj_CurrentPage.Canvas.DrawImage(attachSignatureUserImg, Page_Margin + Page_DX / 2 + attachSignatureUserImg_Left_Margin, Page_Y + obj_TextBlock_Height, attachSignatureUserImg_X, attachSignatureUserImg_Y)
                        Else
                            Dim imgMaxWidth As Double = Page_DX / 2
                            Dim imgMaxHeight As Double = PdfManager.SetDim(14)
                            ' Otherwise the image is fitted into a 200 by 200 square: a 400 by 100
                            ' signature gets ratio min(0.5, 2) = 0.5 and becomes 200 by 50.
                            Dim ratioX As Double = 200 / attachSignatureUserImg.Width
                            Dim ratioY As Double = 200 / attachSignatureUserImg.Height
                            Dim ratio As Double = Math.Min(ratioX, ratioY)
                            attachSignatureUserImg_X = CInt(attachSignatureUserImg.Width * ratio)
                            attachSignatureUserImg_Y = CInt(attachSignatureUserImg.Height * ratio)
                            ' The offset (297.5 - width - 34) / 2 centres the image in the right
                            ' half. For a 200-wide image, (263.5 - 200) / 2 = 31.75, so x =
                            ' 329.25.
                            Dim attachSignatureUserImg_Left_Margin As Double = attachSignatureUserImg_SX - attachSignatureUserImg_X - Page_Margin
                            attachSignatureUserImg_Left_Margin = attachSignatureUserImg_Left_Margin / 2
                            ' obj_TextBlock_Height still holds the last text height measured
                            ' earlier in the method. The image top is raised by its height / 1.9,
                            ' so a 50-point signature moves up about 26.3.
                            obj_CurrentPage.Canvas.DrawImage(attachSignatureUserImg, Page_Margin + Page_DX / 2 + attachSignatureUserImg_Left_Margin, Page_Y + obj_TextBlock_Height - attachSignatureUserImg_Y / 1.9, attachSignatureUserImg_X, attachSignatureUserImg_Y)
                        End If
                    End If
                End If
            End If
            ' Page_Y moves 20 mm down to 787.67, and the optional grid verticals rise 22 mm from
            ' there back to 725.33, the area's top line.
            Page_Y += PdfManager.SetDim(20)
            If writeFirmaOper Then
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y)
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_Margin, Page_Y, Page_Margin, Page_Y - PdfManager.SetDim(22))
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX + Page_Margin, Page_Y, Page_DX + Page_Margin, Page_Y - PdfManager.SetDim(22))
                obj_CurrentPage.Canvas.DrawLine(Pen_Black_Thin, Page_DX / 2 + Page_Margin, Page_Y, Page_DX / 2 + Page_Margin, Page_Y - PdfManager.SetDim(22))
            End If

            ' Page numbers go on last because the footer text needs the final page count.
            WritePageNumberOnFooter(obj_MyPDF)
            obj_MyPDF.Save(StreamPDF)
            ' Rewinding lets the caller read the saved PDF from its first byte.
            StreamPDF.Position = 0

        Catch ex As Exception
            response.SetFromException(ex)
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Decodes a base64 image string into a MemoryStream rewound to 0. A PNG data-URI prefix is
    ''' removed first, and spaces are turned back into '+', so a payload whose '+' characters became
    ''' spaces still decodes. Any decoding failure returns an empty stream instead of throwing.
    ''' </summary>
    Private Function Base64ImageToStream(ByVal base64 As String) As System.IO.Stream
        Try
            Dim stream As MemoryStream = New MemoryStream()
            Dim bytes As Byte()

            bytes = Convert.FromBase64String(base64.Replace("data:image/png;base64,", "").Replace(" ", "+"))
            stream = New MemoryStream(bytes)
            stream.Position = 0

            Return stream
        Catch ex As Exception
            Return New MemoryStream
        End Try
    End Function
    ''' <summary>
    ''' Funzione che ridimensiona l'immagine in base alle dimensioni del contenitore
    ''' </summary>
    ''' <param name="image">Immagine sorgente</param>
    ''' <param name="maxWidth">larghezza massima</param>
    ''' <param name="maxHeight">altezza massima</param>
    Private Function ScaleImage(ByVal image As System.Drawing.Image, ByVal maxWidth As Integer, ByVal maxHeight As Integer) As System.Drawing.Image
        ' Computes the one scale that fits both limits and applies it to both sides, so the aspect
        ' ratio is kept. The result is larger than the source when both ratios exceed 1. A 1600 by
        ' 300 image fitted into 800 by 200 gets min(0.5, 0.667) = 0.5 and becomes 800 by 150.
        Dim ratioX As Double = maxWidth / image.Width
        Dim ratioY As Double = maxHeight / image.Height
        Dim ratio As Double = Math.Min(ratioX, ratioY)
        Dim newWidth As Integer = CInt(image.Width * ratio)
        Dim newHeight As Integer = CInt(image.Height * ratio)
        ' The scaled copy is a new bitmap, and the source image is left as it was.
        Dim newImage As New System.Drawing.Bitmap(newWidth, newHeight)
        Using graphics As Drawing.Graphics = Drawing.Graphics.FromImage(newImage)
            graphics.DrawImage(image, 0, 0, newWidth, newHeight)
        End Using
        Return newImage
    End Function
#Region "Test Gestione Pagine"
    ''' <summary>
    ''' Starts a new page when an item of toWriteHeight starting at y would end below maxPageSize. y
    ''' and myPage are ByRef, so the caller's Page_Y becomes 93.5 and its current page becomes the
    ''' new one. For example, y = 760 plus a 20-point heading gives 780 &gt; 773.5, so the heading
    ''' moves to the next page.
    ''' </summary>
    Private Sub CheckAutoChangePage(ByRef y As Double, toWriteHeight As Double, maxPageSize As Double, ByRef myPage As PDFPage, ByRef myPdf As PDFDocument)
        If y + toWriteHeight > maxPageSize Then
            myPage = AddPage(myPdf, "", y)
            ' The y returned by AddPage is replaced with the fixed content start under the header.
            y = PdfManager.SetDim(33)
        End If
    End Sub
    ''' <summary>
    ''' Writes "Pagina n di N" at x = 34, y = SetDim(285) = 807.5 on every page, numbering in the
    ''' order of the Pages collection. Errors are swallowed, so a failure leaves the remaining pages
    ''' unnumbered without stopping the save.
    ''' </summary>
    Private Sub WritePageNumberOnFooter(ByRef myDocument As PDFDocument)
        Try
            Dim pageNumber As Integer
            Dim pageText As String
            pageNumber = 1
            pageText = "Pagina "
            For Each myPage In myDocument.Pages
                ' The same text is measured first so the 8-point line gets a box of its own
                ' height. N comes from Pages.Count, so the third of five pages reads Pagina 3 di
                ' 5.
                Dim textHeight As Double = myPage.Canvas.GetTextBoxHeight(
                    pageText & pageNumber & " di " & myDocument.Pages.Count,
                    Font_PageNumber, PdfManager.SetDim(210),
                    TextFormat_Left)
                myPage.Canvas.DrawTextBox(
                    pageText & pageNumber & " di " & myDocument.Pages.Count,
                    Font_PageNumber, Brush_Black,
                    PdfManager.SetDim(12), PdfManager.SetDim(285),
                    PdfManager.SetDim(210), textHeight,
                    TextFormat_Left)
                pageNumber = pageNumber + 1
            Next
        Catch ex As Exception

        End Try

    End Sub
#End Region

End Class
