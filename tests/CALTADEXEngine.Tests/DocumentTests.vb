Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' The Word and Excel documents: weekly and summary reports, time schedule and works journal,
''' read back from the files they are written to, on an Italian host.
''' </summary>
Public Class DocumentTests
    Implements IClassFixture(Of DatabaseFixture), IDisposable

    ''' <summary>
    ''' Read when the instance is created, before the constructor body switches to it-IT, so Dispose
    ''' can put back the culture that was there before; xUnit builds and disposes a new instance for
    ''' every test.
    ''' </summary>
    Private ReadOnly previousCulture As CultureInfo = CultureInfo.CurrentCulture

    Public Sub New(fixture As DatabaseFixture)
        ' Italian formatting is what the asserted strings expect: dd/MM dates, month names such as
        ' aprile and APRILE, and the decimal comma in € 1234,5. The fixture argument is not used
        ' here; taking it makes xUnit share one DatabaseFixture, and so one database, across the
        ' class.
        CultureInfo.CurrentCulture = New CultureInfo("it-IT")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' CurrentCulture belongs to the thread, so without this it-IT could stay in place for
        ' later tests run on the same thread.
        CultureInfo.CurrentCulture = previousCulture
    End Sub

    <Fact>
    Public Sub WeeklyReportShowsTheSiteTheWeekItsPhotosAndTheSchedule()
        Dim userId = TestData.NewUser("settimana", "pw").Id
        ' The customer's name and office come back in the document as Committente:Comune di Lecco
        ' and Sede: Piazza Diaz 1.
        Dim siteId = NewSite("Ponte sul fiume Adda", "Comune di Lecco", "Piazza Diaz 1")
        Dim enterprise = NewContact("Costruzioni Rossi", "Via Roma 2")
        ' Both dates lie in the past. The end date three days ago is what the schedule shows as
        ' that date followed by 3 in red, and Progress 40 becomes stimato al 40%.
        DatabaseFixture.Exec("UPDATE BuildingSites SET EnterpriseId = @p0, Progress = 40, InsertDate = @p1, EndDate = @p2 WHERE BuildingSiteId = @p3",
                             enterprise, Now.Date.AddDays(-10), Now.Date.AddDays(-3), siteId)
        For Each subcontractor In {"Ponteggi Bianchi", "Scavi Neri"}
            ' The subcontractors appear on one comma-separated line, Ponteggi Bianchi, Scavi Neri.
            DatabaseFixture.Exec("INSERT INTO BuildingSitesSubContractors (BuildingSiteId, ContactId) VALUES (@p0, @p1)", siteId, NewContact(subcontractor, "Lecco"))
        Next
        ' Columns follow the phases' Order, not the order they were made in.
        Dim getti = NewPhase("Getti", 2), scavi = NewPhase("Scavi", 1), finiture = NewPhase("Finiture", 4), varie = NewPhase("Varie", 3)
        ' As the fills asserted below show, status 1 is drawn green (00B050), 3 red (FF0000) and 4
        ' as an unfilled X. Getti starts at 3 but ends amber (FFC000) because the reports below
        ' are saved on it.
        SetPhaseStatus(siteId, scavi, 1) : SetPhaseStatus(siteId, getti, 3) : SetPhaseStatus(siteId, varie, 4) : SetPhaseStatus(siteId, finiture, 3)

        ' Saving a report puts its phase in progress; a blank description is left out of the list.
        Dim week = {NewReport(siteId, userId, New Date(2025, 3, 10), "Getto fondazioni pila 1", getti),
                    NewReport(siteId, userId, New Date(2025, 3, 11), "", getti),
                    NewReport(siteId, userId, New Date(2025, 3, 12), "Armatura pila 2", getti)}
        ' Two photos go on the first report and one on the third, so the photo table needs a full
        ' row of two and a row of one. The second report, the one with the blank description, has
        ' none.
        AddPhoto(week(0).Id, Color.Red, "Scavo lato nord")
        AddPhoto(week(0).Id, Color.Green, "Casseri")
        AddPhoto(week(2).Id, Color.Blue, "Ferri pila 2")
        For Each r In week
            ' Each report is read back after saving and must load without error before it goes
            ' into the weekly report.
            Assert.Equal(200, r.Load().StatusCode)
        Next
        Dim bs As New BuildingSite With {.Id = siteId}
        Assert.Equal(200, bs.LoadBuildingSite(BuildingSite.LoadType.Full).StatusCode)
        ' The scheduler only needs the site id. Its Load must succeed before the weekly report can
        ' draw the schedule table from it.
        Dim ts As New TimeScheduler With {.BuildingSite = New BuildingSite With {.Id = siteId}}
        Assert.Equal(200, ts.Load().StatusCode)

        ' dtFrom and dtTo are plain dd/MM/yyyy strings and reach the document unchanged, in
        ' Settimana dal 10/03/2025 al 16/03/2025.
        Dim wr As New WeeklyReport With {.bs = bs, .reportWeek = week.ToList, .dtFrom = "10/03/2025", .dtTo = "16/03/2025", .timeScheduler = ts}
        ' March 2025 begins on a Saturday: its weeks count from Monday the 3rd, and the 2nd falls
        ' in February's fourth week.
        wr.weekNumber = wr.GetWeekOfMonth(New Date(2025, 3, 12))
        ' With weeks counted from Monday 3 March, 3–9 March is week 1 and 10–16 March is week 2,
        ' so the 12th gives 2, the n° 2 in the document title.
        Assert.Equal(2, wr.weekNumber)
        Assert.Equal(4, wr.GetWeekOfMonth(New Date(2025, 3, 2)))
        ' loadProp has to succeed before createWordWeekly can build the document.
        Assert.Equal(200, wr.loadProp().StatusCode)
        Assert.Equal(200, wr.createWordWeekly().StatusCode)

        ' createWordWeekly leaves the document in wordWeeklyReportStream, which is opened here
        ' read-only (False) only to inspect it.
        Using doc = WordprocessingDocument.Open(wr.wordWeeklyReportStream, False)
            Dim main = doc.MainDocumentPart
            Dim header = main.HeaderParts.Single()
            Assert.Contains("Rapporto Settimanale Cantiere(Direzione Lavori)", header.Header.InnerText)
            ' The header carries two images of its own, separate from the three photos counted in
            ' the main part.
            Assert.Equal(2, header.ImageParts.Count())
            Dim body = main.Document.Body
            Dim text = body.InnerText
            For Each expected In {"Rapporto della settimana n° 2 della Direzione Lavori", "Settimana dal 10/03/2025 al 16/03/2025",
                                  "Committente:Comune di Lecco", "Sede: Piazza Diaz 1", "Ponte sul fiume Adda - Ponte sul fiume Adda",
                                  "Impresa:Costruzioni Rossi", "Contratto:CC-1", "ODL:ODL-1", "Subappaltatori: Ponteggi Bianchi, Scavi Neri", "stimato al 40%"}
                Assert.Contains(expected, text)
            Next
            ' Only list paragraphs carry numbering properties, so this picks out the work
            ' descriptions. The blank one is missing and the other two keep date order.
            Dim bullets = body.Descendants(Of W.Paragraph).Where(Function(p) p.ParagraphProperties?.NumberingProperties IsNot Nothing)
            Assert.Equal({"Getto fondazioni pila 1", "Armatura pila 2"}, bullets.Select(Function(p) p.InnerText))

            ' Three photos, two to a row, each with its caption.
            Assert.Equal(3, main.ImageParts.Count())
            ' The photo table is found by one of its captions rather than by its position among
            ' the body's tables.
            Dim photos = body.Descendants(Of W.Table).Single(Function(t) t.InnerText.Contains("Casseri"))
            ' Three photos at two per row give one row of two cells and one row of one.
            Assert.Equal({2, 1}, photos.Elements(Of W.TableRow).Select(Function(r) r.Elements(Of W.TableCell).Count()))
            Assert.Equal("Scavo lato nordCasseri", String.Concat(photos.Elements(Of W.TableRow).First().Elements(Of W.TableCell).Select(Function(c) c.InnerText)))

            ' The schedule: dates, then one column a phase, coloured by status or marked X.
            Dim schedule = body.Descendants(Of W.Table).Single(Function(t) t.InnerText.StartsWith("data inizio lavori"))
            ' Each row becomes a list of its cells so cells can be picked by index: the first
            ' three cells are the date columns, and the phases start at index 3.
            Dim rows = schedule.Elements(Of W.TableRow).Select(Function(r) r.Elements(Of W.TableCell).ToList()).ToList()
            ' The phases come in their Order (Scavi 1, Getti 2, Varie 3, Finiture 4), although
            ' Getti was created first.
            Assert.Equal({"Scavi", "Getti", "Varie", "Finiture"}, rows(0).Skip(3).Select(Function(c) c.InnerText))
            ' The Nothing is the Varie cell: Fill returns Nothing when a cell has no shading.
            Assert.Equal({"00B050", "FFC000", Nothing, "FF0000"}, rows(1).Skip(3).Select(Function(c) Fill(c)))
            ' Index 5 is Varie, the third phase, marked X for its status 4.
            Assert.Equal("X", rows(1)(5).InnerText)
            ' The first header cell has a fill of its own.
            Assert.Equal("AACBFD", Fill(rows(0)(0)))
            ' Insert and end dates in the past show their days in red.
            Assert.Equal(Now.Date.AddDays(-3).ToString("dd/MM/yy") & "-------3", rows(1)(2).InnerText)
            ' Only the last run, the day count, is checked for the red colour.
            Assert.Equal("FF0000", rows(1)(2).Descendants(Of W.Run).Last().RunProperties.Color.Val.Value)
            ' The legend is the last table that mentions Eseguito, and it lists N.A. for the
            ' not-applicable status.
            Assert.Contains("N.A.", body.Descendants(Of W.Table).Last(Function(t) t.InnerText.Contains("Eseguito")).InnerText)
            ' The body markup must hold a DrawingML colour D3D3D3. The check is on the raw XML
            ' text, so the attribute's exact spelling and spacing matter.
            Assert.Contains("<a:srgbClr val=""D3D3D3"" />", body.OuterXml)
        End Using
    End Sub

    <Fact>
    Public Sub SummaryReportMarksTwoMonthsOfReportsWithTheSiteRoles()
        ' A start on 14 April and an end on 16 May 2025 span two months, giving two month tables.
        Dim siteId = NewSite("Scuola di Via Verdi", "Provincia di Como", "Via Roma 1")
        DatabaseFixture.Exec("UPDATE BuildingSites SET StartDate = @p0, EndDate = @p1, Amount = 1234.5, AvailableDays = 30 WHERE BuildingSiteId = @p2",
                             New Date(2025, 4, 14), New Date(2025, 5, 16), siteId)
        ' Two operators share the DL role, one of them also holds ADL.
        Dim verdi = TestData.NewUser("Verdi", "pw"), neri = TestData.NewUser("Neri", "pw")
        ' Role 2 is held by two users and role 4 by one. The loaded roles come out ordered by role
        ' id, each with the names of its holders.
        TestData.AddSiteRole(siteId, verdi.Id, 2) : TestData.AddSiteRole(siteId, verdi.Id, 4) : TestData.AddSiteRole(siteId, neri.Id, 2)
        For Each d In {New Date(2025, 4, 15), New Date(2025, 4, 22), New Date(2025, 5, 6), New Date(2025, 5, 7)}
            ' Two reports fall in April and two in May, all by the same user and all with phase 0.
            NewReport(siteId, verdi.Id, d, "Sopralluogo", 0)
        Next

        Dim sr As New SummaryReports With {.bsId = siteId}
        ' srLoad must run before createWordFile. It fills bsClient from the site's customer and
        ' bsUserRole from the site roles.
        Assert.Equal(200, sr.srLoad().StatusCode)
        Assert.Equal("Provincia di Como", sr.bsClient.BusinessName)
        Assert.Equal({2, 4}, sr.bsUserRole.Select(Function(r) r.roleId))
        ' The names within a role are sorted before comparing, because only which users hold the
        ' role is checked, not their order.
        Assert.Equal({"Mario Neri", "Mario Verdi"}, sr.bsUserRole(0).userR.Values.Cast(Of String).OrderBy(Function(n) n))
        Assert.Equal({"Mario Verdi"}, sr.bsUserRole(1).userR.Values.Cast(Of String))
        ' createWordFile writes the document into summaryReportStream.
        Assert.Equal(200, sr.createWordFile().StatusCode)

        Using doc = WordprocessingDocument.Open(sr.summaryReportStream, False)
            Dim header = doc.MainDocumentPart.HeaderParts.Single()
            Assert.Contains("info@company.example", header.Header.InnerText)
            ' The summary header holds a single image along with the contact text.
            Assert.Single(header.ImageParts)
            Dim body = doc.MainDocumentPart.Document.Body
            Dim text = body.InnerText
            ' 33 days from start to end, 22 of them working days (Easter Monday, 25 April and
            ' 1 May are holidays).
            For Each expected In {"Riepilogo Rapportini Giornalieri della Direzione Lavori", "Committente:Provincia di Como",
                                  "Inizio lavori:14 aprile 2025Fine lavori:16 maggio 2025Durata cantiere:33Giorni lavorativi:22",
                                  "Importo lavori preventivo:€ 1234,5", "Durata prevista:30",
                                  "Totale mese di APRILE 20252", "Totale mese di MAGGIO 20252", "Totale rapportini presenze4"}
                ' 14–30 April gives 17 days and 1–16 May gives 16, 33 in all. April has 13
                ' weekdays, less the 21st and the 25th, leaving 11; May has 12, less the 1st,
                ' leaving 11; 11 + 11 = 22. The amount shows with a decimal comma because of the
                ' it-IT culture.
                Assert.Contains(expected, text)
            Next
            ' Month tables are recognised by the 31 cells in their first row; a 30-day month still
            ' has 31 columns.
            Dim months = body.Descendants(Of W.Table).Where(Function(t) t.Elements(Of W.TableRow).First().Elements(Of W.TableCell).Count() = 31).ToList()
            Assert.Equal(2, months.Count)
            Dim april = months(0).Elements(Of W.TableRow).Select(Function(r) r.Elements(Of W.TableCell).ToList()).ToList()
            ' Index 29 is day 30, and index 30 stays blank in April.
            Assert.Equal("30", april(0)(29).InnerText)
            Assert.Equal("", april(0)(30).InnerText)
            ' Weekends and holidays yellow, working days blue; an X under each day with a report.
            Assert.Equal({"8EC5FD", "F2C700", "F2C700", "F2C700"}, {16, 19, 21, 25}.Select(Function(d) Fill(april(0)(d - 1))))
            ' Row 1 marks only the days that have a report, the 15th and the 22nd in April.
            Assert.Equal({15, 22}, Enumerable.Range(1, 30).Where(Function(d) april(1)(d - 1).InnerText = "X"))
        End Using
    End Sub

    <Fact>
    Public Sub TimeScheduleWorkbookListsTwoSitesWithTheirPhases()
        Dim siteA = NewSite("Rotatoria SP 72", "Provincia di Lecco", "Via Roma 3")
        Dim siteB = NewSite("Marciapiedi centro", "Comune di Merate", "Via Roma 4")
        ' SELECT @@IDENTITY makes Exec return the new row's id, which is passed on as a parameter
        ' below.
        Dim centre = DatabaseFixture.Exec("INSERT INTO WorkCenters (Code, Description, Color) VALUES ('LC', 'Lecco', '#ffffff'); SELECT @@IDENTITY")
        ' Only site A gets a centre, a progress value and an end date three days past. Site B
        ' keeps its defaults, which show as 0% and as blank role cells.
        DatabaseFixture.Exec("UPDATE BuildingSites SET WorkCenterId = @p0, Progress = 40, EndDate = @p1 WHERE BuildingSiteId = @p2", centre, Now.Date.AddDays(-3), siteA)
        Dim dl = TestData.NewUser("Galli", "pw"), adl = TestData.NewUser("Sala", "pw")
        ' The holders of roles 2 and 4 fill columns O and P of site A's row.
        TestData.AddSiteRole(siteA, dl.Id, 2) : TestData.AddSiteRole(siteA, adl.Id, 4)
        Dim demolizioni = NewPhase("Demolizioni", 1), asfalti = NewPhase("Asfalti", 2), segnaletica = NewPhase("Segnaletica", 3)
        ' Site A covers statuses 1, 2 and 4 and site B covers 2 and 3, so every status colour
        ' appears in the sheet.
        SetPhaseStatus(siteA, demolizioni, 1) : SetPhaseStatus(siteA, asfalti, 2) : SetPhaseStatus(siteA, segnaletica, 4)
        SetPhaseStatus(siteB, demolizioni, 2) : SetPhaseStatus(siteB, asfalti, 3) : SetPhaseStatus(siteB, segnaletica, 3)

        Dim ts As New TimeScheduler
        ' The sites are passed by id, and their order in the list gives the numbering 1 and 2 in
        ' column A.
        Assert.Equal(200, ts.GenerateExcel({siteA, siteB}.ToList, "").StatusCode)

        ' The workbook is read back from ExcelStream with ClosedXML.
        Using book As New XLWorkbook(ts.ExcelStream)
            Dim ws = book.Worksheet("Cronoprogramma")
            Assert.Equal("SITUAZIONE LAVORI AL", ws.Cell("A1").GetString())
            Assert.Equal("A1:C1", Merged(ws.Cell("A1")))
            Assert.Equal({"Numero", "Appaltatore", "ODL", "Descrizione", "CENTRO"}, ws.Range("A2:E2").Cells().Select(Function(c) c.GetString()))
            Assert.Equal({"Demolizioni", "Asfalti", "Segnaletica", "Percentuale avanzamento"}, ws.Range("I2:L2").Cells().Select(Function(c) c.GetString()))
            Assert.Equal("S.L.", ws.Cell("P2").GetString())
            ' The phase headers are rotated 90 degrees.
            Assert.Equal(90, ws.Cell("I2").Style.Alignment.TextRotation)
            Assert.Equal(Color.FromArgb(197, 217, 241).ToArgb(), ws.Cell("A2").Style.Fill.BackgroundColor.Color.ToArgb())

            ' Each site takes two rows; everything but the dates is merged across them.
            Assert.Equal({1.0, 2.0}, {ws.Cell("A3").GetDouble(), ws.Cell("A5").GetDouble()})
            Assert.Equal("A3:A4", Merged(ws.Cell("A3")))
            Assert.False(ws.Cell("F3").IsMerged())
            Assert.Equal({"ODL-1", "Rotatoria SP 72", "LC"}, ws.Range("C3:E3").Cells().Select(Function(c) c.GetString()))
            ' H3 holds the end date as dd/MM/yy, and H4 holds the days past it, 3, in red.
            Assert.Equal(Now.Date.AddDays(-3).ToString("dd/MM/yy"), ws.Cell("H3").GetString())
            Assert.Equal(3.0, ws.Cell("H4").GetDouble())
            Assert.Equal(Color.Red.ToArgb(), ws.Cell("H4").Style.Font.FontColor.Color.ToArgb())
            ' For site A, status 1 is green, 2 amber and 4 grey. For site B, status 2 is amber and
            ' status 3 is red in both of its cells.
            Assert.Equal({"00B050", "FFC000", "D9D9D9", "FFC000", "FF0000", "FF0000"},
                         {"I3", "J3", "K3", "I5", "J5", "K5"}.Select(Function(a) Rgb(ws.Cell(a).Style.Fill.BackgroundColor.Color)))
            ' The not-applicable cell is also marked X and is merged across the site's two rows.
            Assert.Equal("X", ws.Cell("K3").GetString())
            Assert.Equal("K3:K4", Merged(ws.Cell("K3")))
            ' Progress is written as text with a percent sign. Site B never had Progress set and
            ' shows 0%.
            Assert.Equal({"40%", "0%"}, {ws.Cell("L3").GetString(), ws.Cell("L5").GetString()})
            Assert.Equal({"Mario Galli", "Mario Sala", ""}, {ws.Cell("O3").GetString(), ws.Cell("P3").GetString(), ws.Cell("O5").GetString()})
            ' The widths are checked as the set units divided by 256; for example, 1600 gives
            ' 6.25.
            Assert.Equal({1600 / 256, 7000 / 256, 1100 / 256, 8000 / 256}, {"A", "D", "I", "N"}.Select(Function(c) ws.Column(c).Width))

            ' The note on red days, then the legend of the statuses.
            Assert.Equal("In rosso i giorni eccedenti la data prevista", ws.Cell("C8").GetString())
            ' The legend lists the four statuses in id order, 1 to 4.
            Assert.Equal({"Lavoro eseguito", "Lavoro in corso", "Lavoro da fare", "Non applicabile"}, ws.Range("C10:C13").Cells().Select(Function(c) c.GetString()))
            Assert.Equal({"00B050", "D9D9D9"}, {"B10", "B13"}.Select(Function(a) Rgb(ws.Cell(a).Style.Fill.BackgroundColor.Color)))
            Assert.Equal("X", ws.Cell("B13").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub WorksJournalListsEachReportWithItsLaboursAndVehicles()
        ' The user gets the MANAGE_REPORTS_ALL permission and logs in with APP. The token from
        ' that login is what nwrLoad is called with.
        Dim user = TestData.NewUser("giornale", "pw", "MANAGE_REPORTS_ALL")
        Dim login As New User("IT") With {.Username = "giornale", .Password = "pw"}
        Assert.Equal(200, login.Login("APP").StatusCode)
        Dim siteId = NewSite("Fognatura Via Manzoni", "Comune di Lecco", "Piazza Diaz 1")
        Dim scavi = NewPhase("Scavi fognatura", 1)
        Dim truck = DatabaseFixture.Exec("INSERT INTO Vehicles (Description) VALUES ('Autocarro'); SELECT @@IDENTITY")
        ' FatherVehicle makes Gru a child of Autocarro, which the journal shows as Autocarro: Gru.
        Dim crane = DatabaseFixture.Exec("INSERT INTO Vehicles (Description, FatherVehicle) VALUES ('Gru', @p0); SELECT @@IDENTITY", truck)
        Dim digger = DatabaseFixture.Exec("INSERT INTO Vehicles (Description) VALUES ('Escavatore'); SELECT @@IDENTITY")
        Dim mason = DatabaseFixture.Exec("INSERT INTO Labors (Description) VALUES ('Muratore'); SELECT @@IDENTITY")
        Dim carpenter = DatabaseFixture.Exec("INSERT INTO Labors (Description) VALUES ('Carpentiere'); SELECT @@IDENTITY")
        ' Saved out of date order: the journal lists them by report date.
        NewReport(siteId, user.Id, New Date(2025, 6, 5), "Posa tubi", scavi, 2, Sub(r) r.Vehicles.Add(New ReportVehicle With {.Id = digger, .Quantity = 2}))
        NewReport(siteId, user.Id, New Date(2025, 6, 4), "Scavo trincea", scavi, 1,
                  Sub(r)
                      r.Labors.AddRange({New ReportLabor With {.Id = mason, .Quantity = 2}, New ReportLabor With {.Id = carpenter, .Quantity = 1}})
                      r.Vehicles.Add(New ReportVehicle With {.Id = crane, .Quantity = 1})
                  End Sub)

        Dim nwr As New NewspaperWorksReport
        ' nwrLoad needs the login token; createExcelFile then writes the workbook to
        ' newspaperReportStream.
        Assert.Equal(200, nwr.nwrLoad(siteId, login.Token).StatusCode)
        Assert.Equal(200, nwr.createExcelFile().StatusCode)

        Using book As New XLWorkbook(nwr.newspaperReportStream)
            Dim ws = book.Worksheet(1)
            Assert.Equal({"Data", "Meteo", "Descrizioni delle Lavorazioni"}, ws.Range("A1:C1").Cells().Select(Function(c) c.GetString()))
            Assert.Equal("Osservazioni ed istruzioni del Direttore dei Lavori", ws.Cell("S1").GetString())
            Assert.True(ws.Cell("S1").Style.Font.Bold)
            Assert.Equal("C4C4C4", Rgb(ws.Cell("A1").Style.Fill.BackgroundColor.Color))
            ' The widths are again checked as the set units divided by 256.
            Assert.Equal({3000 / 256, 20000 / 256, 9000 / 256}, {"A", "C", "S"}.Select(Function(c) ws.Column(c).Width))

            ' The first report's labours, then its vehicles (a sub-vehicle under its parent's name).
            Assert.Equal({"04/06/2025", "Sereno", "Scavo trincea"}, ws.Range("A2:C2").Cells().Select(Function(c) c.GetString()))
            ' Column P holds the report's phase.
            Assert.Equal("Scavi fognatura", ws.Cell("P2").GetString())
            ' The labours come in the order they were added, then the vehicles. Trailing blanks
            ' are trimmed before comparing.
            Assert.Equal({"Muratore", "Carpentiere", "Autocarro: Gru"}, ws.Range("E2:E4").Cells().Select(Function(c) c.GetString().TrimEnd()))
            ' Column K holds each line's quantity.
            Assert.Equal({"2", "1", "1"}, ws.Range("K2:K4").Cells().Select(Function(c) c.GetString()))
            ' The next report starts below them.
            Assert.Equal({"05/06/2025", "Variabile", "Posa tubi"}, ws.Range("A5:C5").Cells().Select(Function(c) c.GetString()))
            Assert.Equal({"Escavatore", "2"}, {ws.Cell("E5").GetString().TrimEnd(), ws.Cell("K5").GetString()})
            ' Nothing is written after the second report's single vehicle line.
            Assert.True(ws.Cell("A6").IsEmpty())
        End Using
    End Sub

    <Fact>
    Public Sub DocumentsOfAnUnknownSiteGiveTheLoadError()
        ' No site with id 9999 is ever created.
        Dim sr As New SummaryReports With {.bsId = 9999}
        Dim rv = sr.srLoad()
        Assert.Equal(500, rv.StatusCode)
        Assert.Equal("Cantiere non trovato", rv.StatusDescription)
        Dim ts As New TimeScheduler
        ' The scheduler reports the same message and leaves ExcelStream empty.
        rv = ts.GenerateExcel({9999}.ToList, "")
        Assert.Equal("Cantiere non trovato", rv.StatusDescription)
        Assert.Equal(0, ts.ExcelStream.Length)
        ' The weekly report's client comes from the site's CustomerId: none is an error.
        Assert.Equal(500, New WeeklyReport().loadProp().StatusCode)
    End Sub

    ''' <summary>
    ''' Saves a contact and returns the id that SetContact gave it.
    ''' </summary>
    Private Shared Function NewContact(name As String, office As String) As Integer
        Dim c As New Contact With {.BusinessName = name, .Office = office}
        Assert.Equal(200, c.SetContact().StatusCode)
        Return c.Id
    End Function

    ''' <summary>
    ''' Creates a site through TestData and links a new customer contact to it through CustomerId,
    ''' which is where the documents' client comes from.
    ''' </summary>
    Private Shared Function NewSite(description As String, customer As String, office As String) As Integer
        Dim siteId = TestData.NewSite(description, New Date(2025, 3, 3))
        DatabaseFixture.Exec("UPDATE BuildingSites SET CustomerId = @p0 WHERE BuildingSiteId = @p1", NewContact(customer, office), siteId)
        Return siteId
    End Function

    Private Shared Function NewPhase(description As String, order As Integer) As Integer
        ' The id from @@IDENTITY comes back as an Object and is converted to Integer on return.
        Return DatabaseFixture.Exec("INSERT INTO Phases (Description, [Order]) VALUES (@p0, @p1); SELECT @@IDENTITY", description, order)
    End Function

    Private Shared Sub SetPhaseStatus(siteId As Integer, phaseId As Integer, statusId As Integer)
        ' Links a phase to a site with a status id; the tests check ids 1 to 4 against their
        ' colours.
        DatabaseFixture.Exec("INSERT INTO BuildingSitesPhases (BuildingSiteId, PhaseId, PhaseStatusId) VALUES (@p0, @p1, @p2)", siteId, phaseId, statusId)
    End Sub

    Private Shared Function NewReport(siteId As Integer, userId As Integer, day As Date, description As String, phaseId As Integer,
                                      Optional weatherId As Integer = 0, Optional fill As Action(Of Report) = Nothing) As Report
        ' Every report made here gets empty non-compliance texts and the Active status. The
        ' weather defaults to 0.
        Dim r As New Report With {.BuildingSiteId = siteId, .ReportDate = day, .InspectionDescription = description, .WeatherId = weatherId,
            .NonComplianceDescription = "", .NonComplianceRestoreNote = "", .ReportStatusId = Report.ReportStatusEnum.Active}
        ' Only the Id of the report's Phase is set, so a new Report must already carry a Phase
        ' object. The summary test passes 0.
        r.Phase.Id = phaseId
        ' fill runs before the save, so any labours and vehicles it adds are saved with the
        ' report.
        fill?.Invoke(r)
        ' SetReport must answer 200. The caller gets back the same report object, with its Id as
        ' saved.
        Assert.Equal(200, r.SetReport(userId).StatusCode)
        Return r
    End Function

    Private Shared Sub AddPhoto(reportId As Integer, colour As Color, description As String)
        Dim ra As New ReportAttachment With {.ReportId = reportId, .Description = description,
            .ReportPhaseId = ReportAttachment.AttachmentPhaseEnum.Inspection}
        ' The attachment is stored first, and its id is then linked to the report as an inspection
        ' photo. The image is a 400 by 300 PNG of a single colour.
        ra.Attachment.Id = TestData.NewAttachment(description & ".png", TestData.PngBytes(400, 300, colour))
        Assert.Equal(200, ra.InsertReportAttachment().StatusCode)
    End Sub

    Private Shared Function Fill(cell As W.TableCell) As String
        ' A missing set of properties, shading or fill gives Nothing instead of an exception.
        Return cell.TableCellProperties?.Shading?.Fill?.Value
    End Function

    Private Shared Function Merged(cell As IXLCell) As String
        ' Gives the whole merged range in A1 form, for example A3:A4.
        Return cell.MergedRange().RangeAddress.ToString(XLReferenceStyle.A1)
    End Function

    Private Shared Function Rgb(c As Color) As String
        ' Alpha is dropped and each channel is written as two upper-case hex digits, so Color.Red
        ' gives FF0000. This matches the fill strings in the Word checks.
        Return $"{c.R:X2}{c.G:X2}{c.B:X2}"
    End Function

End Class
