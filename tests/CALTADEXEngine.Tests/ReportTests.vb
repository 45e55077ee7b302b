Imports System.Drawing
Imports System.IO

''' <summary>
''' Daily reports in the database: save, load, delete, the paged list and the stored attachments.
''' </summary>
Public Class ReportTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly Fixture As DatabaseFixture

    Public Sub New(fixture As DatabaseFixture)
        Me.Fixture = fixture
    End Sub

    ''' <summary>
    ''' A phaseId of 0 leaves the report without a phase.
    ''' </summary>
    Private Shared Function NewReport(siteId As Integer, day As Date, Optional phaseId As Integer = 0) As Report
        Dim r As New Report With {.BuildingSiteId = siteId, .ReportDate = day, .InspectionDescription = "Sopralluogo",
            .NonComplianceDescription = "", .NonComplianceRestoreNote = "", .ReportStatusId = Report.ReportStatusEnum.Active}
        r.Phase.Id = phaseId
        Return r
    End Function

    ''' <summary>
    ''' Saves the report, requires 200 and returns the object, which now holds its new Id.
    ''' </summary>
    Private Shared Function Saved(siteId As Integer, day As Date, user As User) As Report
        Dim r = NewReport(siteId, day)
        Assert.Equal(200, r.SetReport(user.Id).StatusCode)
        Return r
    End Function

    <Fact>
    Public Sub SetReportSavesTheReportItsRowsPhaseStatusAndLog()
        Dim user = NewUser("rep_save", "pw", "MANAGE_REPORTS_MY")
        Dim site = NewSite("Cantiere Save", New Date(2025, 1, 1))
        Dim phase = DatabaseFixture.Exec("INSERT INTO Phases (Description) VALUES ('Scavi'); SELECT @@IDENTITY")
        ' The phase is linked to the site with status 3, which saving a report on that phase
        ' changes.
        DatabaseFixture.Exec("INSERT INTO BuildingSitesPhases (BuildingSiteId, PhaseId, PhaseStatusId) VALUES (@p0, @p1, 3)", site, phase)
        Dim vehicle = DatabaseFixture.Exec("INSERT INTO Vehicles (Description) VALUES ('Escavatore'); SELECT @@IDENTITY")
        Dim labor = DatabaseFixture.Exec("INSERT INTO Labors (Description) VALUES ('Muratore'); SELECT @@IDENTITY")

        Dim r = NewReport(site, New Date(2025, 3, 10), phase)
        r.Operators.Add(New ReportOperator With {.Name = "Rossi", .Company = "Edil"})
        ' Two operators with the same name and company are stored as one row.
        r.Operators.Add(New ReportOperator With {.Name = "Rossi", .Company = "Edil"})
        r.Vehicles.Add(New ReportVehicle With {.Id = vehicle, .Quantity = 2})
        r.Labors.Add(New ReportLabor With {.Id = labor, .Quantity = 5})
        Dim resp = r.SetReport(user.Id)

        Assert.Equal(200, resp.StatusCode)
        ' The save still answers 200, and the description reports that the cloud upload could not
        ' be made.
        Assert.Contains("Caricamento nel CLOUD non possibile", resp.StatusDescription)
        ' The first active report on a site gets number 1.
        Assert.Equal(1L, DatabaseFixture.Exec("SELECT ReportNumber FROM Reports WHERE ReportId = @p0", r.Id))
        Assert.Equal(1L, DatabaseFixture.Exec("SELECT count(*) FROM ReportsOperators WHERE ReportId = @p0", r.Id))
        Assert.Equal(2L, DatabaseFixture.Exec("SELECT Quantity FROM ReportsVehicles WHERE ReportId = @p0", r.Id))
        Assert.Equal(5L, DatabaseFixture.Exec("SELECT Quantity FROM ReportsLabors WHERE ReportId = @p0", r.Id))
        ' Saving the report moves the site's phase status from 3 to 2.
        Assert.Equal(2L, DatabaseFixture.Exec("SELECT PhaseStatusId FROM BuildingSitesPhases WHERE BuildingSiteId = @p0", site))
        ' The save is logged with type 4 and a note naming the report's id.
        Assert.Equal(1L, DatabaseFixture.Exec("SELECT count(*) FROM LOGS WHERE LogType = 4 AND UserId = @p0 AND Note = @p1", user.Id, "Inserimento/Modifica Report con ID " & r.Id))
    End Sub

    <Fact>
    Public Sub NumbersAndTheOneReportPerSiteAndDayRule()
        Dim user = NewUser("rep_num", "pw", "MANAGE_REPORTS_MY")
        Dim site = NewSite("Cantiere Num", New Date(2025, 1, 1))
        Dim other = NewSite("Cantiere Altro", New Date(2025, 1, 1))
        ' The first report is saved at 08:00. Duplicates are compared by day, so the 17:30 report
        ' below clashes with it.
        Dim first = Saved(site, New Date(2025, 4, 1, 8, 0, 0), user)
        Dim second = Saved(site, New Date(2025, 4, 2), user)

        ' The same day on the same site, at another hour, is refused; on another site it is free.
        Dim dup = NewReport(site, New Date(2025, 4, 1, 17, 30, 0))
        Dim resp = dup.SetReport(user.Id)
        Assert.Equal(409, resp.StatusCode)
        Assert.Equal("Esiste già un rapportino con la medesima data, cambiarla e salvare nuovamente", resp.StatusDescription)
        ' The refused report keeps Id 0, since no row was written.
        Assert.Equal(0, dup.Id)
        Dim elsewhere = Saved(other, New Date(2025, 4, 1), user)

        ' Saving a report again keeps its number; moving it onto another report's day is refused.
        first.InspectionDescription = "Rivisto"
        Assert.Equal(200, first.SetReport(user.Id).StatusCode)
        second.ReportDate = New Date(2025, 4, 1)
        ' Moving the second report onto the first one's day is refused, and the first report's new
        ' text stays stored.
        Assert.Equal(409, second.SetReport(user.Id).StatusCode)
        Assert.Equal("Rivisto", CStr(DatabaseFixture.Exec("SELECT InspectionDescription FROM Reports WHERE ReportId = @p0", first.Id)))

        ' Numbers run per site over active reports: deleting the highest frees its number and its day.
        Assert.Equal(200, New Report With {.Id = second.Id}.SetAsDeleted(user.Id).StatusCode)
        Dim again = Saved(site, New Date(2025, 4, 2), user)
        Dim third = Saved(site, New Date(2025, 4, 3), user)
        Assert.Equal({1L, 2L, 3L, 1L}, {first.Id, again.Id, third.Id, elsewhere.Id}.Select(Function(id) CLng(DatabaseFixture.Exec("SELECT ReportNumber FROM Reports WHERE ReportId = @p0", id))).ToArray())
    End Sub

    <Fact>
    Public Sub LoadGivesTheReportWithAttachmentsRowsAndEditable()
        Dim owner = NewUser("rep_load", "pw", "MANAGE_REPORTS_MY")
        Dim mine = NewUser("rep_load_my", "pw", "MANAGE_REPORTS_MY")
        Dim all = NewUser("rep_load_all", "pw", "MANAGE_REPORTS_ALL")
        Dim site = NewSite("Cantiere Load", New Date(2025, 1, 1))
        Dim vehicle = DatabaseFixture.Exec("INSERT INTO Vehicles (Description) VALUES ('Gru'); SELECT @@IDENTITY")
        Dim labor = DatabaseFixture.Exec("INSERT INTO Labors (Description) VALUES ('Carpentiere'); SELECT @@IDENTITY")
        Dim r = NewReport(site, New Date(2025, 5, 6))
        r.WeatherId = 2
        r.Operators.Add(New ReportOperator With {.Name = "Bianchi", .Company = "Scavi Srl"})
        r.Vehicles.Add(New ReportVehicle With {.Id = vehicle, .Quantity = 1})
        r.Labors.Add(New ReportLabor With {.Id = labor, .Quantity = 3})
        Assert.Equal(200, r.SetReport(owner.Id).StatusCode)
        Link(r.Id, NewAttachment("foto.png", PngBytes(400, 100, Color.Red)), ReportAttachment.AttachmentPhaseEnum.Inspection, "Facciata")
        Link(r.Id, NewAttachment("nc.png", PngBytes(20, 20, Color.Blue)), ReportAttachment.AttachmentPhaseEnum.NonCompliance, "Crepa")

        Dim loaded As New Report With {.Id = r.Id}
        ' Load is called with the owner's token here. Below, it is called with a user id.
        Assert.Equal(200, loaded.Load(TokenOf(owner)).StatusCode)
        Assert.True(loaded.Editable)
        ' Compared as a tuple: site, day, number 1, weather 2 and phase 0, since none was set.
        Assert.Equal((site, New Date(2025, 5, 6), 1, 2, 0), (loaded.BuildingSiteId, loaded.ReportDate, loaded.ReportNumber, loaded.WeatherId, loaded.Phase.Id))
        Dim photo = Assert.Single(loaded.InspectionAttachments)
        Assert.Equal(("Facciata", "foto.png"), (photo.Description, photo.Attachment.FileName))
        ' The preview is a PNG in base64. For this 400x100 picture it comes back at 200x50.
        Using img As New Bitmap(New MemoryStream(Convert.FromBase64String(photo.Attachment.PreviewBase64)))
            Assert.Equal(New Size(200, 50), img.Size)
        End Using
        ' Attachments are split into three lists by phase, and the verification card list stays
        ' empty.
        Assert.Equal("Crepa", Assert.Single(loaded.NonComplianceAttachments).Description)
        Assert.Empty(loaded.VerificationCardAttachments)
        Assert.Equal(("Bianchi", "Scavi Srl"), (Assert.Single(loaded.Operators).Name, loaded.Operators(0).Company))
        Assert.Equal(("Gru", 1), (Assert.Single(loaded.Vehicles).Description, loaded.Vehicles(0).Quantity))
        Assert.Equal(("Carpentiere", 3), (Assert.Single(loaded.Labors).Description, loaded.Labors(0).Quantity))

        ' MANAGE_REPORTS_MY edits only its own reports, MANAGE_REPORTS_ALL every report.
        Dim other As New Report With {.Id = r.Id}
        ' Another MANAGE_REPORTS_MY user still loads the report with 200, but Editable is false.
        Assert.Equal(200, other.Load(mine.Id).StatusCode)
        Assert.False(other.Editable)
        Dim any As New Report With {.Id = r.Id}
        Assert.Equal(200, any.Load(all.Id).StatusCode)
        Assert.True(any.Editable)

        ' An id with no report and an Id of 0 give different messages.
        Dim missing As New Report With {.Id = r.Id + 100}
        Assert.Equal("Report non trovato", missing.Load().StatusDescription)
        Assert.Equal("Id non valido", New Report().Load().StatusDescription)
    End Sub

    <Fact>
    Public Sub EditAndDeleteRights()
        Dim owner = NewUser("rep_right", "pw", "MANAGE_REPORTS_MY")
        Dim mine = NewUser("rep_right_my", "pw", "MANAGE_REPORTS_MY")
        Dim all = NewUser("rep_right_all", "pw", "MANAGE_REPORTS_ALL")
        Dim always = NewUser("rep_right_always", "pw", "MANAGE_REPORTS_ALL", "DELETE_REPORTS_ALLTIME")
        Dim r = Saved(NewSite("Cantiere Diritti", New Date(2025, 1, 1)), New Date(2025, 7, 1), owner)

        ' Another user's report: MANAGE_REPORTS_MY may neither save nor delete it, and the attempt is logged.
        r.InspectionDescription = "Altro"
        Dim resp = r.SetReport(mine.Id)
        Assert.Equal((409, "Non hai i permessi per modificare questo report"), (resp.StatusCode, resp.StatusDescription))
        resp = New Report With {.Id = r.Id}.SetAsDeleted(mine.Id)
        Assert.Equal((409, "Non hai i permessi per modificare questo report"), (resp.StatusCode, resp.StatusDescription))
        ' Each refused save or delete writes one log with the same note, so two refusals give a
        ' count of 2.
        Assert.Equal(2L, DatabaseFixture.Exec("SELECT count(*) FROM LOGS WHERE UserId = @p0 AND Note = @p1", mine.Id, "L'utente ha provato a modificare un report non suo, con reportId " & r.Id))

        ' A report inserted yesterday: only DELETE_REPORTS_ALLTIME may still delete it.
        DatabaseFixture.Exec("UPDATE Reports SET InsertDate = @p0 WHERE ReportId = @p1", Now.AddDays(-1), r.Id)
        ' Editing is still allowed a day later, while deletion without DELETE_REPORTS_ALLTIME is
        ' kept to the day of insertion.
        Assert.True(Report.CanUserEditReport(all.Id, r.Id).Boolean)
        ' Saved by MANAGE_REPORTS_ALL, the report keeps its author.
        Assert.Equal(200, r.SetReport(all.Id).StatusCode)
        Assert.Equal(owner.Id, CInt(DatabaseFixture.Exec("SELECT UserId FROM Reports WHERE ReportId = @p0", r.Id)))
        Assert.False(Report.CanUserDeleteReport(all.Id, r.Id).Boolean)
        resp = New Report With {.Id = r.Id}.SetAsDeleted(all.Id)
        Assert.Equal(409, resp.StatusCode)
        Assert.EndsWith("Puoi cancellare solo i report creati nella giornata odierna.", resp.StatusDescription)
        Assert.Equal(200, New Report With {.Id = r.Id}.SetAsDeleted(always.Id).StatusCode)
        ' The deleted status is stored as 20.
        Assert.Equal(20L, DatabaseFixture.Exec("SELECT ReportStatusId FROM Reports WHERE ReportId = @p0", r.Id))
        Assert.Equal(1L, DatabaseFixture.Exec("SELECT count(*) FROM LOGS WHERE UserId = @p0 AND Note = @p1", always.Id, "Modifica Report con ID " & r.Id & " Impostato con stato eliminato."))

        Dim bad = Report.CanUserEditReport(0, r.Id)
        ' A user id of 0 gives 500, "Dati non validi" and False.
        Assert.Equal((500, "Dati non validi", False), (bad.Status.StatusCode, bad.Status.StatusDescription, bad.Boolean))
        Assert.Equal("Id non valido", New Report().SetAsDeleted(owner.Id).StatusDescription)
    End Sub

    <Fact>
    Public Sub ReportListLoadsOnePageOfActiveReports()
        Dim owner = NewUser("rep_list", "pw", "MANAGE_REPORTS_MY")
        Dim site = NewSite("Cantiere Lista", New Date(2025, 1, 1))
        Saved(NewSite("Cantiere Fuori", New Date(2025, 1, 1)), New Date(2025, 8, 3), owner)
        ' Days 5, 2, 9 and 7 are saved in that order on the site and day 7 is then deleted. With
        ' the report on the other site filtered out, three active reports remain.
        Dim ids = {5, 2, 9, 7}.Select(Function(d) Saved(site, New Date(2025, 8, d), owner).Id).ToArray()
        Assert.Equal(200, New Report With {.Id = ids(3)}.SetAsDeleted(owner.Id).StatusCode)
        ' Built now with the first report's id and loaded at the end, after a row is inserted
        ' directly for it.
        Dim ops As New ReportOperator With {.ReportId = ids(0)}
        DatabaseFixture.Exec("INSERT INTO ReportsOperators (ReportId, Name, Company) VALUES (@p0, 'Verdi', 'Ponteggi')", ids(0))

        Dim list As New ReportList
        Dim page As New WCF.PaginationClass With {.Page = 1, .PageSize = 2, .OrderField = "ReportDate", .OrderAsc = True}
        Dim search As New ReportList_SearchParameters With {.BuildingSiteId = site}
        Assert.Equal(200, list.Load(search, page, TokenOf(owner)).StatusCode)
        Assert.Equal(3, list.TotalItems)
        ' Page 1 of size 2, ascending by date, gives days 2 and 5.
        Assert.Equal({2, 5}, list.Items.Select(Function(x) x.ReportDate.Day).ToArray())
        Assert.All(list.Items, Sub(x) Assert.True(x.Editable))

        ' Another MANAGE_REPORTS_MY user sees the rows, with their attachments, but may not edit them.
        Link(ids(1), NewAttachment("a.png", PngBytes(10, 10, Color.White)), ReportAttachment.AttachmentPhaseEnum.Inspection, "Cancello")
        Dim seen As New ReportList
        ' With "custom" as the order field and descending order, page 2 of size 2 holds day 2,
        ' which agrees with date order 9, 5, 2.
        Dim byDate As New WCF.PaginationClass With {.Page = 2, .PageSize = 2, .OrderField = "custom", .OrderAsc = False}
        ' The range from the 2nd to the 9th keeps all three active reports.
        search.ReportDateFrom = New Date(2025, 8, 2)
        search.ReportDateTo = New Date(2025, 8, 9)
        search.LoadAttachments = True
        Assert.Equal(200, seen.Load(ThroughService(search), byDate, TokenOf(NewUser("rep_list_my", "pw", "MANAGE_REPORTS_MY"))).StatusCode)
        Assert.Equal(3, seen.TotalItems)
        Assert.Equal({2}, seen.Items.Select(Function(x) x.ReportDate.Day).ToArray())
        Assert.False(seen.Items(0).Editable)
        Assert.Equal("Cancello", Assert.Single(seen.Items(0).InspectionAttachments).Description)

        ' LoadList filters by ReportId and returns the row inserted directly into
        ' ReportsOperators.
        Assert.Equal(200, ops.LoadList().StatusCode)
        Assert.Equal("Verdi", Assert.Single(ops.OperatorList).Name)
    End Sub

    <Fact>
    Public Sub ReportAttachmentsAreLinkedListedAndDeletedWithTheirFile()
        Dim user = NewUser("rep_att", "pw", "MANAGE_REPORTS_MY")
        Dim r = Saved(NewSite("Cantiere Allegati", New Date(2025, 1, 1)), New Date(2025, 9, 1), user)
        Dim bytes = PngBytes(50, 300, Color.Green)
        ' The third argument gives the attachment its description.
        Dim att = NewAttachment("scheda.png", bytes, "Scheda")
        Link(r.Id, att, ReportAttachment.AttachmentPhaseEnum.VerificationCard, "Scheda 1")

        Dim links As New ReportAttachment With {.ReportId = r.Id, .ReportPhaseId = ReportAttachment.AttachmentPhaseEnum.VerificationCard}
        Assert.Equal(200, links.LoadList().StatusCode)
        Dim one = Assert.Single(links.AttachmentList)
        ' StreamFile holds exactly the stored bytes, and a preview is made for the image.
        Assert.Equal(bytes, DirectCast(one.Attachment.StreamFile, MemoryStream).ToArray())
        Assert.NotEmpty(one.Attachment.PreviewBase64)

        ' The signature path of the PDF: only the id known, LoadFile reads the row and the file.
        Dim byId As New Attachment With {.Id = att}
        ' loadFileType.Both reads the row and the stored file, so the name and the length come
        ' back together.
        Assert.Equal(200, byId.LoadFile(Attachment.loadFileType.Both).StatusCode)
        Assert.Equal(("scheda.png", bytes.Length), (byId.FileName, CInt(byId.StreamFile.Length)))

        ' The path of the stored zip is taken before deletion so its removal can be checked.
        Dim zip = Path.Combine(SettingsManager.CustomPaths.Attachment, byId.ZipName)
        ' DeleteReportAttachmentFull removes the link row, the attachment row and the stored file.
        Assert.Equal(200, ReportAttachment.DeleteReportAttachmentFull(att).StatusCode)
        Assert.Equal(0L, DatabaseFixture.Exec("SELECT count(*) FROM ReportsAttachments WHERE AttachmentId = @p0", att))
        Assert.Equal(0L, DatabaseFixture.Exec("SELECT count(*) FROM Attachments WHERE AttachmentId = @p0", att))
        Assert.False(File.Exists(zip))
    End Sub

    <Fact>
    Public Sub AttachmentLoadErrorsAndPreviewOfANonImage()
        Dim missing As New Attachment With {.Id = 9999}
        ' An id with no row gives 500 and "Allegato non trovato".
        Dim resp = missing.LoadAttachment(Attachment.loadDataType.DBDataAndFile)
        Assert.Equal((500, "Allegato non trovato"), (resp.StatusCode, resp.StatusDescription))

        Dim plain As New Attachment With {.Id = NewAttachment("nota.txt", Global.System.Text.Encoding.UTF8.GetBytes("testo"))}
        Assert.Equal(200, plain.LoadAttachment(Attachment.loadDataType.DBDataAndFile).StatusCode)
        Assert.Equal("testo", New StreamReader(plain.StreamFile).ReadToEnd())
        ' A preview of a file that is not an image answers 400 and leaves PreviewBase64 as "".
        Assert.Equal(400, plain.LoadPreviewImage().StatusCode)
        Assert.Equal("", plain.PreviewBase64)

        ' A row whose file was never stored gives an error instead of loading itself again and again.
        Dim noFile As New Attachment With {.Id = DatabaseFixture.Exec("INSERT INTO Attachments (Description) VALUES ('vuoto'); SELECT @@IDENTITY")}
        Assert.Equal(500, noFile.LoadAttachment(Attachment.loadDataType.DBDataAndFile).StatusCode)
    End Sub

    <Fact>
    Public Sub AttachmentListFiltersBySiteAndDescriptionAndPages()
        Dim site = NewSite("Cantiere Doc", New Date(2025, 1, 1))
        ' Three attachments are linked to the site. The fourth, whose description also contains
        ' "Planimetria", is not linked, so the site filter drops it.
        Dim ids = {"Planimetria B", "Planimetria A", "Relazione"}.Select(Function(d) NewAttachment(d & ".pdf", {1, 2, 3}, d)).ToArray()
        For Each id In ids
            DatabaseFixture.Exec("INSERT INTO BuildingSitesAttachments (BuildingSiteId, AttachmentId) VALUES (@p0, @p1)", site, id)
        Next
        NewAttachment("altro.pdf", {1}, "Planimetria altrove")

        Dim list As New AttachmentList("IT")
        Dim page As New WCF.PaginationClass With {.Page = 1, .PageSize = 1, .OrderField = "", .OrderAsc = True}
        ' Filtering by site and description gives the two "Planimetria" rows, counted in
        ' TotalItems even though the page size is 1.
        Assert.Equal(200, list.Load(New AttachmentList_SearchParameters With {.BuildingSiteId = site, .Description = "Planimetria"}, page).StatusCode)
        Assert.Equal(2, list.TotalItems)
        ' Sorted ascending by description, so "Planimetria A" comes first.
        Assert.Equal("Planimetria A", Assert.Single(list.Items).Description)
        ' An empty OrderField is replaced by "Description" on the pagination object that was
        ' passed in.
        Assert.Equal("Description", page.OrderField)
    End Sub

    Private Shared Sub Link(reportId As Integer, attachmentId As Integer, phase As ReportAttachment.AttachmentPhaseEnum, description As String)
        ' Links an existing attachment to a report under the given phase and caption, and requires
        ' 200.
        Dim ra As New ReportAttachment With {.ReportId = reportId, .ReportPhaseId = phase, .Description = description}
        ra.Attachment.Id = attachmentId
        Assert.Equal(200, ra.InsertReportAttachment().StatusCode)
    End Sub

End Class
