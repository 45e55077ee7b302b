Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>
''' The daily report PDF: its pages, its download name, the zip of several reports and the PDF made
''' when a report is saved.
''' </summary>
Public Class PdfTests
    Implements IClassFixture(Of DatabaseFixture)

    ''' <summary>
    ''' 700 distinct words, "parola1" to "parola700", joined by spaces. It is long enough to
    ''' overflow the space a text gets on one page.
    ''' </summary>
    Private Shared ReadOnly LongText As String = String.Join(" ", Enumerable.Range(1, 700).Select(Function(i) "parola" & i))

    Private Shared Function ReadPdf(pdf As MemoryStream) As PdfDocument
        ' ToArray copies the whole buffer whatever its position, so the report's own stream is
        ' read through a copy and left as is.
        Return PdfReader.Open(New MemoryStream(pdf.ToArray()), PdfDocumentOpenMode.Import)
    End Function

    ''' <summary>Images drawn on the page: the two logos and the photos or signature.</summary>
    Private Shared Function ImageCount(page As PdfPage) As Integer
        ' Counts the entries of the page's /XObject resource dictionary.
        Return page.Resources.Elements.GetDictionary("/XObject").Elements.Count
    End Function

    ''' <summary>An unsaved active report on a new site, with a phase and a short inspection text.</summary>
    Private Shared Function NewReport(siteName As String, day As Date) As Report
        ' The site is created ten days before the report day.
        Dim r As New Report With {.BuildingSiteId = NewSite(siteName, day.AddDays(-10)), .ReportDate = day,
            .InspectionDescription = "Getto del solaio.", .NonComplianceDescription = "", .NonComplianceRestoreNote = "",
            .ReportStatusId = Report.ReportStatusEnum.Active}
        ' A fresh phase row is inserted, and its identity is set on the report.
        r.Phase.Id = DatabaseFixture.Exec("INSERT INTO Phases (Description) VALUES ('Strutture'); SELECT @@IDENTITY")
        Return r
    End Function

    Private Shared Sub AddPhoto(r As Report, phase As ReportAttachment.AttachmentPhaseEnum, fileName As String, content As Byte(), caption As String)
        ' The file is stored first as an attachment, then linked to the report under the given
        ' phase with the caption.
        Dim ra As New ReportAttachment With {.ReportId = r.Id, .ReportPhaseId = phase, .Description = caption}
        ra.Attachment.Id = NewAttachment(fileName, content)
        Assert.Equal(200, ra.InsertReportAttachment().StatusCode)
    End Sub

    ''' <summary>Loads the saved report again, as a host does before asking for its PDF.</summary>
    Private Shared Function Saved(r As Report) As Report
        ' Only the Id is set, so Load must read back everything the PDF needs, including the
        ' attachments.
        Dim loaded As New Report With {.Id = r.Id}
        Assert.Equal(200, loaded.Load().StatusCode)
        Return loaded
    End Function

    <Fact>
    Public Sub GeneratePdfDrawsTheWholeReport()
        Dim u = NewUser("rossi", "Pwd-rossi")
        ' The author's signature, a 400x100 image, is set before the report is saved and is drawn
        ' on the last page.
        Assert.Equal(200, u.UpdateSignatureAttachmentId(NewAttachment("firma.png", PngBytes(400, 100, Color.LightYellow))).StatusCode)
        Dim r = NewReport("Scuola elementare via Verdi", New Date(2025, 3, 14))
        Dim customer = DatabaseFixture.Exec("INSERT INTO Contacts (BusinessName, Office) VALUES ('Comune di Milano', 'Piazza della Scala 2'); SELECT @@IDENTITY")
        ' Gives the site a customer, whose data the first page shows.
        DatabaseFixture.Exec("UPDATE BuildingSites SET CustomerId = @p0 WHERE BuildingSiteId = @p1", customer, r.BuildingSiteId)
        r.WeatherId = 1
        r.InspectionDescription = LongText
        r.NonCompliance = True
        r.NonComplianceDescription = "Parapetti mancanti al secondo piano."
        r.NonComplianceRestoreNote = "Montare i parapetti prima del getto."
        r.VerificationCard = True
        r.VerificationCardNumber = 7
        r.Operators.Add(New ReportOperator With {.Name = "Luigi Bianchi", .Company = "Edil Sud"})
        r.Operators.Add(New ReportOperator With {.Name = "Anna Neri", .Company = "Ferri Srl"})
        r.Operators.Add(New ReportOperator With {.Name = "Paolo Russo", .Company = "Edil Sud"})
        Assert.Equal(200, r.SetReport(u.Id).StatusCode)
        For Each c In {Color.LightGreen, Color.Khaki, Color.LightBlue}
            AddPhoto(r, ReportAttachment.AttachmentPhaseEnum.Inspection, c.Name & ".png", PngBytes(640, 480, c), "Foto " & c.Name)
        Next
        AddPhoto(r, ReportAttachment.AttachmentPhaseEnum.NonCompliance, "nc1.png", PngBytes(480, 640, Color.Salmon), "Parapetto")
        AddPhoto(r, ReportAttachment.AttachmentPhaseEnum.NonCompliance, "nc2.png", PngBytes(640, 480, Color.Pink), "Scala")

        Dim report = Saved(r)
        Assert.Equal(200, report.GeneratePdf().StatusCode)

        ' Page 1 header and data, the text runs onto page 2, the three photos fill page 3, and page
        ' 4 holds the two non-compliance photos and the signature.
        Dim pdf = ReadPdf(report.PdfStream)
        ' Every page has the two logos. Page 3 adds three inspection photos, and page 4 adds two
        ' non-compliance photos and the signature, for 2, 2, 5 and 5.
        Assert.Equal({2, 2, 5, 5}, pdf.Pages.Cast(Of PdfPage).Select(AddressOf ImageCount).ToArray())
    End Sub

    <Fact>
    Public Sub LongTextsBreakOntoNewPages()
        Dim r = NewReport("Ponte sul Ticino", New Date(2025, 4, 2))
        r.NonCompliance = True
        ' With the non-compliance texts about three times LongText in all, the PDF runs to four
        ' pages.
        r.NonComplianceDescription = LongText & " " & LongText
        r.NonComplianceRestoreNote = LongText
        Assert.Equal(200, r.SetReport(NewUser("verdi", "Pwd-verdi").Id).StatusCode)
        Dim report = Saved(r)

        Assert.Equal(200, report.GeneratePdf().StatusCode)
        Assert.Equal(4, ReadPdf(report.PdfStream).PageCount)
    End Sub

    <Fact>
    Public Sub UnreadableImagesAndMissingLogo()
        Dim u = NewUser("gialli", "Pwd-gialli")
        Dim r = NewReport("Parcheggio nord", New Date(2025, 5, 6))
        Assert.Equal(200, r.SetReport(u.Id).StatusCode)
        ' A text file saved as an inspection photo, next to a real picture.
        AddPhoto(r, ReportAttachment.AttachmentPhaseEnum.Inspection, "verbale.txt", Encoding.UTF8.GetBytes("non è una foto"), "Verbale")
        AddPhoto(r, ReportAttachment.AttachmentPhaseEnum.Inspection, "scavo.png", PngBytes(640, 480, Color.Tan), "Scavo")

        ' A file that is not a picture is left out and only its caption is drawn.
        Dim report = Saved(r)
        Assert.Equal(200, report.GeneratePdf().StatusCode)
        ' The first page shows the two logos and the picture only, so the text file adds no image.
        Assert.Equal(3, ImageCount(ReadPdf(report.PdfStream).Pages(0)))

        ' A signature that is not a picture fails the whole report, and so does a missing right logo.
        Assert.Equal(200, u.UpdateSignatureAttachmentId(NewAttachment("firma.txt", {1, 2, 3})).StatusCode)
        ' Reloaded so that the new signature id is read.
        report = Saved(r)
        Assert.Equal(500, report.GeneratePdf().StatusCode)
        Assert.Null(report.PdfStream)
        ' The signature is cleared so the next failure comes from the logo alone.
        Assert.Equal(200, u.UpdateSignatureAttachmentId(0).StatusCode)
        Dim logo = Path.Combine(SettingsManager.CustomPaths.ExtraFiles, "PdfFiles", "logo-ixnelio.jpg")
        ' The logo is moved back before the assertion, so a failing assert still leaves the file
        ' in place for other tests.
        File.Move(logo, logo & ".off")
        Dim missingLogo = New PdfManager().GeneratePDFReport(report).StatusCode
        File.Move(logo & ".off", logo)
        Assert.Equal(500, missingLogo)
    End Sub

    <Fact>
    Public Sub DownloadNameFollowsSiteNumberAndDate()
        Dim r = NewReport("Casa di riposo", New Date(2025, 2, 3))
        Assert.Equal(200, r.SetReport(NewUser("neri", "Pwd-neri").Id).StatusCode)

        ' The date is written as dd-MM-yyyy and the site name has spaces turned into underscores.
        ' True adds ".pdf". An id with no report gives "Report_" plus the id.
        Assert.Equal("REL-1-RVC-01-DL-03-02-2025-Casa_di_riposo.pdf", Report.GetPdfDownloadName(r.Id, True))
        Assert.Equal("REL-1-RVC-01-DL-03-02-2025-Casa_di_riposo", Report.GetPdfDownloadName(r.Id, False))
        Assert.Equal("Report_999", Report.GetPdfDownloadName(999, True))
    End Sub

    <Fact>
    Public Sub IsOverHeightListsTheTextsThatDoNotFit()
        ' IsOverHeight lists the indexes of texts too tall to fit, each with a leading space. Only
        ' LongText, at index 1, is listed. The short HTML text and Nothing fit.
        Dim resp = New PdfManager().IsOverHeight(New List(Of String) From {"<h1>Getto</h1> del solaio.", LongText, Nothing})
        Assert.Equal(200, resp.StatusCode)
        Assert.Equal(" 1", resp.StatusDescription)
    End Sub

    <Fact>
    Public Sub ZipHoldsOnePdfPerListedReport()
        ' Sites with the same short name and REL give their reports of one day the same name.
        Dim day As New Date(2025, 6, 2)
        Dim u = NewUser("bruni", "Pwd-bruni")
        ' Three sites with the same name, each with its first report on the same day, so all three
        ' PDFs get the same base name.
        For Each siteName In {"Torre A", "Torre A", "Torre A"}
            Assert.Equal(200, NewReport(siteName, day).SetReport(u.Id).StatusCode)
        Next
        Dim token = Guid.NewGuid()
        ' The token row is written directly so that Load can resolve the user from it.
        DatabaseFixture.Exec("INSERT INTO UsersTokens (Token, UserId) VALUES (@p0, @p1)", token, u.Id)
        Dim list As New ReportList
        Assert.Equal(200, list.Load(New ReportList_SearchParameters With {.ReportDateFrom = day, .ReportDateTo = day},
            New WCF.PaginationClass With {.Page = 1, .PageSize = 10, .OrderField = "id", .OrderAsc = True}, token.ToString()).StatusCode)

        ' Repeated names in the zip get "_1", "_2" and so on. The names are sorted ordinally so
        ' the check does not depend on entry order.
        Assert.Equal(200, list.GenerateZipReportsStream().StatusCode)
        Using zip As New ZipArchive(list.ZipReportsStream)
            Assert.Equal({"REL-1-RVC-01-DL-02-06-2025-Torre_A.pdf", "REL-1-RVC-01-DL-02-06-2025-Torre_A_1.pdf", "REL-1-RVC-01-DL-02-06-2025-Torre_A_2.pdf"},
                zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray())
            For Each entry In zip.Entries
                Using ms As New MemoryStream
                    entry.Open().CopyTo(ms)
                    ' Each of these short reports fits on one page.
                    Assert.Equal(1, ReadPdf(ms).PageCount)
                End Using
            Next
        End Using
        ' The temporary folder and zip are gone, and an empty list is refused.
        Assert.Empty(Directory.GetFileSystemEntries(SettingsManager.CustomPaths.Attachment, "_temp*"))
        ' A list with no loaded reports is refused with 400.
        Dim empty = New ReportList().GenerateZipReportsStream()
        Assert.Equal(400, empty.StatusCode)
        Assert.Equal("Nessun file disponibile nell'intervallo di date selezionato", empty.StatusDescription)
    End Sub

End Class
