Imports CALTADEX.Engine.Calendar

''' <summary>
''' Calendar entries, their day values and spent days, the calendar search with its day strip, the
''' lookups, the fill of missing day rows and the last worked day of a user.
''' </summary>
Public Class CalendarTests
    Implements IClassFixture(Of DatabaseFixture)

    ''' <summary>
    ''' The ids match the lookup rows checked in the lookups test: type 1 is a permit, type 2 is
    ''' site activity, category 10 is counted and category 20 is not counted.
    ''' </summary>
    Private Const Permit As Integer = 1, SiteActivity As Integer = 2, Counted As Integer = 10, NotCounted As Integer = 20

    Public Sub New(fixture As DatabaseFixture)
    End Sub

    ''' <summary>
    ''' Builds an unsaved entry that ends the given number of hours after it starts, so a fractional
    ''' value such as 4 + 40/60 gives an end time with minutes. It sets only the Id on Type,
    ''' Category and BuildingSite, which relies on a new CalendarDate already holding those three
    ''' objects.
    ''' </summary>
    Private Shared Function Entry(userId As Integer, siteId As Integer, typeId As Integer, categoryId As Integer, from As Date, hours As Double) As CalendarDate
        Dim d As New CalendarDate With {.Description = "Attività " & from.ToString("s"), .UserId = userId, .DateFrom = from, .DateTo = from.AddHours(hours)}
        d.Type.Id = typeId
        d.Category.Id = categoryId
        d.BuildingSite.Id = siteId
        Return d
    End Function

    ''' <summary>
    ''' Saves an entry through SetCalendarDate(), which skips the edit checks of the token form.
    ''' </summary>
    Private Shared Function Saved(userId As Integer, siteId As Integer, typeId As Integer, categoryId As Integer, from As Date, hours As Double) As CalendarDate
        Dim d = Entry(userId, siteId, typeId, categoryId, from, hours)
        ' Asserting inside the helper stops the test at a setup save that fails, rather than at a
        ' later and less telling value check.
        Assert.Equal(200, d.SetCalendarDate().StatusCode)
        Return d
    End Function

    ''' <summary>
    ''' Reads the row kept for one user on one site on one day, which holds the share of a day the
    ''' entries are worth (0, 0.5 or 1 in these tests); the time of day is cut off before the
    ''' lookup.
    ''' </summary>
    Private Shared Function DayValue(siteId As Integer, userId As Integer, day As Date) As Double
        Return CDbl(DatabaseFixture.Exec("SELECT DayValue FROM BuildingSitesWorkUserTime WHERE BuildingSiteId = @p0 AND UserId = @p1 AND WorkDate = @p2", siteId, userId, day.Date))
    End Function

    Private Shared Function SpentDays(siteId As Integer) As Double
        Return CDbl(DatabaseFixture.Exec("SELECT SpentDays FROM BuildingSites WHERE BuildingSiteId = @p0", siteId))
    End Function

    ''' <summary>
    ''' This test uses the token form of SetCalendarDate on today's date, since the edit window test
    ''' shows that form refusing entries older than seven days or in the future. A 9 hour entry from
    ''' 08:00 is a full day.
    ''' </summary>
    <Fact>
    Public Sub SetCalendarDateSavesTheEntryWithItsDayValueAndDeleteTakesThemBack()
        Dim u = TestData.NewUser("calsave", "pw")
        Dim tk = TokenOf(u)
        Dim site = TestData.NewSite("Cantiere Uno", #2025-01-01#)
        Dim today = Now.Date
        Dim d = Entry(u.Id, site, SiteActivity, Counted, today.AddHours(8), 9)
        Assert.Equal(200, d.SetCalendarDate(tk).StatusCode)
        Assert.True(d.Id > 0)
        Assert.Equal(1.0, DayValue(site, u.Id, today))
        Assert.Equal(1.0, SpentDays(site))

        ' Loading into a fresh object checks what was stored, not what d still holds, including
        ' the site description and total that the load brings along.
        Dim loaded As New CalendarDate
        Assert.Equal(200, loaded.Load(d.Id).StatusCode)
        Assert.Equal(d.Description, loaded.Description)
        Assert.Equal(CalendarDate.DurationEnum.FullDay, loaded.Duration)
        Assert.Equal(9D, loaded.HoursDuration)
        Assert.Equal("Cantiere Uno", loaded.BuildingSite.Description)
        Assert.Equal(1.0, loaded.BuildingSite.SpentDays)

        ' Shortened to four hours the entry is half a day, and the site's days follow.
        loaded.DateTo = loaded.DateFrom.Value.AddHours(4)
        Assert.Equal(200, loaded.SetCalendarDate(tk).StatusCode)
        ' The kept Id shows that the second save updated the same row instead of adding one, which
        ' is why the site total falls to 0.5 rather than rising to 1.5.
        Assert.Equal(d.Id, loaded.Id)
        Assert.Equal(0.5, DayValue(site, u.Id, today))
        Assert.Equal(0.5, SpentDays(site))

        Assert.Equal(200, loaded.DeleteCalendarDate().StatusCode)
        Assert.Equal(0.0, SpentDays(site))
        Dim gone = New CalendarDate().Load(d.Id)
        ' A missing entry answers with 500 and a message, not with an empty object, so callers
        ' must read the status before the fields.
        Assert.Equal(500, gone.StatusCode)
        Assert.Equal("Attività non trovata", gone.StatusDescription)
    End Sub

    <Fact>
    Public Sub DayValueCountsWholeHoursAndHalvesADaySharedWithAPermit()
        Dim u = TestData.NewUser("calvalue", "pw")
        Dim site = TestData.NewSite("Cantiere Valori", #2025-01-01#)
        ' 4 hours 40 minutes are 4 whole hours: half a day, as the entry's own Duration says.
        Dim d = Saved(u.Id, site, SiteActivity, Counted, #2025-03-03 08:30#, 4 + 40 / 60)
        Assert.Equal(0.5, DayValue(site, u.Id, #2025-03-03#))
        Dim loaded As New CalendarDate
        loaded.Load(d.Id)
        Assert.Equal(CalendarDate.DurationEnum.HalfDay, loaded.Duration)

        ' A full day with half a day of permit, even a not counted one, leaves half a day on the
        ' site once the site's row is worked out again (the row exists, so it is updated).
        Saved(u.Id, site, SiteActivity, Counted, #2025-03-04 08:00#, 9)
        Assert.Equal(1.0, DayValue(site, u.Id, #2025-03-04#))
        ' The permit is saved with site 0, so it has no site row of its own; its half day only
        ' shows on the site once that day's site row is saved again.
        Saved(u.Id, 0, Permit, NotCounted, #2025-03-04 14:00#, 4)
        ' WorkDate carries 18:00, yet the row read back for the bare date is the one that changes,
        ' so the time of day does not stop the update from finding that day's row.
        Dim wt As New BuildingSiteWorkUserTime With {.BuildingSiteId = site, .UserId = u.Id, .WorkDate = #2025-03-04 18:00#}
        Assert.Equal(200, wt.SetBuildingSiteWorkUserTime().StatusCode)
        Assert.Equal(0.5, DayValue(site, u.Id, #2025-03-04#))

        ' Two full entries on the site are still one day; not counted site activity is worth nothing.
        Saved(u.Id, site, SiteActivity, Counted, #2025-03-05 08:00#, 9)
        ' This entry runs from 18:00 to 23:00 on the same day; with the first one the day still
        ' reads 1.0, so a user's day on a site is capped at one.
        Saved(u.Id, site, SiteActivity, Counted, #2025-03-05 18:00#, 5)
        Assert.Equal(1.0, DayValue(site, u.Id, #2025-03-05#))
        Saved(u.Id, site, SiteActivity, NotCounted, #2025-03-06 08:00#, 9)
        Assert.Equal(0.0, DayValue(site, u.Id, #2025-03-06#))
        ' The site total sums the four day rows above: 0.5 + 0.5 + 1.0 + 0.0 = 2.0.
        Assert.Equal(2.0, SpentDays(site))
    End Sub

    ''' <summary>
    ''' Without EDIT_ALL_PERIOD_CALENDARDATES a user may only save site activity from seven days
    ''' back up to today; a user holding it may also save older entries.
    ''' </summary>
    <Fact>
    Public Sub SetCalendarDateKeepsTheEditWindow()
        Dim plain = TestData.NewUser("calplain", "pw")
        Dim admin = TestData.NewUser("caladmin", "pw", "EDIT_ALL_PERIOD_CALENDARDATES")
        Dim site = TestData.NewSite("Cantiere Finestra", #2025-01-01#)
        Dim old = Entry(plain.Id, site, SiteActivity, Counted, Now.Date.AddDays(-10).AddHours(8), 9)
        Dim ri = old.SetCalendarDate(TokenOf(plain))
        Assert.Equal(500, ri.StatusCode)
        Assert.Equal("Non hai i permessi per modificare un'attività più vecchia di 7 giorni.", ri.StatusDescription)
        ' The refused entry gets no Id, because nothing was written.
        Assert.Equal(0, old.Id)

        ri = Entry(plain.Id, site, SiteActivity, Counted, Now.Date.AddDays(3).AddHours(8), 9).SetCalendarDate(plain.Token)
        Assert.Equal(500, ri.StatusCode)
        Assert.Equal("Non hai i permessi per modificare un'attività futura.", ri.StatusDescription)
        ' Holidays ahead may be asked for by anyone.
        Assert.Equal(200, Entry(plain.Id, 0, Permit, Counted, Now.Date.AddDays(3).AddHours(8), 9).SetCalendarDate(plain.Token).StatusCode)
        ' Only the permit reached the table: one row after two refusals.
        Assert.Equal(1, CInt(DatabaseFixture.Exec("SELECT COUNT(*) FROM CalendarDates WHERE UserId = @p0", plain.Id)))

        Dim byAdmin = Entry(admin.Id, site, SiteActivity, Counted, Now.Date.AddDays(-10).AddHours(8), 9)
        Assert.Equal(200, byAdmin.SetCalendarDate(TokenOf(admin)).StatusCode)
        Assert.True(byAdmin.CanEdit)
    End Sub

    ''' <summary>
    ''' The limit counts distinct counted sites per user per day, not entries. A and B fill the day,
    ''' so a counted entry on C is refused, while a third entry on A passes.
    ''' </summary>
    <Fact>
    Public Sub SetCalendarDateKeepsTheDailyLimitOfTwoCountedSites()
        Dim u = TestData.NewUser("callimit", "pw")
        Dim tk = TokenOf(u)
        Dim siteA = TestData.NewSite("Cantiere A", #2025-01-01#)
        Dim siteB = TestData.NewSite("Cantiere B", #2025-01-01#)
        Dim siteC = TestData.NewSite("Cantiere C", #2025-01-01#)
        Dim day = Now.Date
        Assert.Equal(200, Entry(u.Id, siteA, SiteActivity, Counted, day.AddHours(8), 2).SetCalendarDate(tk).StatusCode)
        ' b is kept so that it can be saved again; since it then has an Id, that save is an update
        ' and is not held to the limit.
        Dim b = Entry(u.Id, siteB, SiteActivity, Counted, day.AddHours(10), 2)
        Assert.Equal(200, b.SetCalendarDate(tk).StatusCode)

        Dim ri = Entry(u.Id, siteC, SiteActivity, Counted, day.AddHours(13), 2).SetCalendarDate(tk)
        Assert.Equal(500, ri.StatusCode)
        Assert.Equal("In questa giornata è stato raggiunto il limite di attività conteggiate", ri.StatusDescription)
        ' Not counted activity and a change to an entry already in the day pass.
        Assert.Equal(200, Entry(u.Id, siteC, SiteActivity, NotCounted, day.AddHours(13), 2).SetCalendarDate(tk).StatusCode)
        b.Description = "Sopralluogo"
        Assert.Equal(200, b.SetCalendarDate(tk).StatusCode)
        ' Another counted entry on a site already booked that day keeps two sites and passes.
        Assert.Equal(200, Entry(u.Id, siteA, SiteActivity, Counted, day.AddHours(15), 2).SetCalendarDate(tk).StatusCode)
        ' The four rows are the two on A, the one on B and the not counted one on C.
        Assert.Equal(4, CInt(DatabaseFixture.Exec("SELECT COUNT(*) FROM CalendarDates WHERE UserId = @p0", u.Id)))
        Assert.Equal("Sopralluogo", CStr(DatabaseFixture.Exec("SELECT Description FROM CalendarDates WHERE DateId = @p0", b.Id)))
    End Sub

    <Fact>
    Public Sub CalendarDatesListClassifiesEachDayAndDrawsTheStrip()
        Dim u = TestData.NewUser("callist", "pw")
        Dim siteA = TestData.NewSite("Cantiere Lista", #2025-01-01#)
        Dim siteB = TestData.NewSite("Cantiere Altro", #2025-01-01#)
        Saved(u.Id, siteA, SiteActivity, Counted, #2025-03-03 08:00#, 9)
        Saved(u.Id, siteA, SiteActivity, Counted, #2025-03-04 08:00#, 4)
        Saved(u.Id, siteB, SiteActivity, Counted, #2025-03-04 13:00#, 4)
        Saved(u.Id, 0, Permit, Counted, #2025-03-05 08:00#, 9)
        Saved(u.Id, siteA, SiteActivity, Counted, #2025-03-06 08:00#, 4)
        Saved(u.Id, 0, Permit, Counted, #2025-03-06 13:00#, 4)
        Saved(u.Id, siteB, SiteActivity, NotCounted, #2025-03-07 08:00#, 9)
        Saved(u.Id, siteB, SiteActivity, Counted, #2025-03-09 08:00#, 9)

        Dim week As New CalendarDatesList_SearchParameters With {.DateFrom = #2025-03-03#, .DateTo = #2025-03-10#, .UserIds = {u.Id}.ToList, .BuildingSiteIdForDayRepresentation = siteA}
        Dim list As New CalendarDatesList
        Assert.Equal(200, list.Load(week).StatusCode)
        ' All eight entries fall between the bounds; the last item is the 9 March entry on the
        ' other site.
        Assert.Equal(8, list.Items.Count)
        Assert.Equal("Cantiere Altro", list.Items.Last.BuildingSite.Description)
        ' Six days hold entries (3 to 7 and 9 March), yet the strip below also draws the empty
        ' Saturday the 8th, so the strip covers every day in the range.
        Assert.Equal(6, list.DayRepresentation.Count)
        Dim html = list.HtmlCubeCalendar
        ' Each cell carries the date as dd/MM/yyyy, an Italian weekday and the day number. Its
        ' class tells how the day splits: half on A and half on B gives cantiere-con-altro, and
        ' half on A with half a permit gives cantiere-permesso.
        Assert.Contains("<div class=""day cantiere-1"" data-day=""03/03/2025""><div class=""letter"">Lun</div><div class=""number"">3</div></div>", html)
        Assert.Contains("<div class=""day cantiere-con-altro"" data-day=""04/03/2025"">", html)
        Assert.Contains("<div class=""day permesso-1"" data-day=""05/03/2025"">", html)
        Assert.Contains("<div class=""day cantiere-permesso"" data-day=""06/03/2025"">", html)
        Assert.Contains("<div class=""day non-conteggiate-1"" data-day=""07/03/2025"">", html)
        ' Weekend days get holiday, placed after the day's own class when the day has entries, as
        ' on Sunday the 9th.
        Assert.Contains("<div class=""day holiday"" data-day=""08/03/2025""><div class=""letter"">Sab</div>", html)
        Assert.Contains("<div class=""day cantiere-altro-1 holiday"" data-day=""09/03/2025"">", html)
        Assert.DoesNotContain("10/03/2025", html)

        ' With no site for the strip, the two half days on two sites make a whole site day.
        week.BuildingSiteIdForDayRepresentation = 0
        Dim anySite As New CalendarDatesList
        Assert.Equal(200, anySite.Load(week).StatusCode)
        ' Index 1 is 4 March, the second day with entries; with no chosen site, both halves count
        ' as site work.
        Assert.Equal(CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_1, anySite.DayRepresentation(1).DisplayType)

        ' A search from a date onwards lists the entries without drawing a strip.
        Dim fromOnly As New CalendarDatesList
        Assert.Equal(200, fromOnly.Load(New CalendarDatesList_SearchParameters With {.DateFrom = #2025-03-07#, .UserIds = {u.Id}.ToList}).StatusCode)
        ' With only a start date, the search returns the entries of the 7th and the 9th.
        Assert.Equal(2, fromOnly.Items.Count)
    End Sub

    <Fact>
    Public Sub CalendarLookupsListCategoriesAndTypes()
        Dim categories As New CalendarDateCategoryList
        Assert.Equal(200, categories.Load().StatusCode)
        Assert.Equal({"10 Conteggiata", "20 Non conteggiata"}, categories.Items.Select(Function(x) x.Id & " " & x.Description).ToArray)
        Dim types As New CalendarDateTypeList
        Assert.Equal(200, types.Load().StatusCode)
        Assert.Equal({"1 Permesso", "2 Attività in cantiere"}, types.Items.Select(Function(x) x.Id & " " & x.Description).ToArray)
    End Sub

    <Fact>
    Public Sub FillEmptyDaysWritesTheMissingDayRows()
        Dim u = TestData.NewUser("calfill", "pw")
        Dim site = TestData.NewSite("Cantiere Importato", #2025-01-01#)
        ' Entries written straight into the table, as an import leaves them: no day rows yet.
        Const insert = "INSERT INTO CalendarDates (Description, UserId, DateFrom, DateTo, DateTypeId, BuildingSiteId, DateCategoryId) VALUES ('Importata', @p0, @p1, @p2, @p3, @p4, 10)"
        DatabaseFixture.Exec(insert, u.Id, #2025-04-07 08:00#, #2025-04-07 17:00#, SiteActivity, site)
        DatabaseFixture.Exec(insert, u.Id, #2025-04-08 08:00#, #2025-04-08 12:00#, SiteActivity, site)
        DatabaseFixture.Exec(insert, u.Id, #2025-04-09 08:00#, #2025-04-09 17:00#, Permit, Nothing)

        ' The description carries the number of day rows written: one for each site entry and none
        ' for the permit with no site.
        Dim ri = CalendarDate.FillEmptyDaysSP()
        Assert.Equal(200, ri.StatusCode)
        Assert.Equal("2", ri.StatusDescription)
        Assert.Equal(1.0, DayValue(site, u.Id, #2025-04-07#))
        Assert.Equal(0.5, DayValue(site, u.Id, #2025-04-08#))
        ' The fill also updates the site total: 1.0 for the 9 hour day plus 0.5 for the 4 hour
        ' day.
        Assert.Equal(1.5, SpentDays(site))
        ' A second run finds nothing missing, so the fill can be repeated without writing the rows
        ' twice.
        Assert.Equal("0", CalendarDate.FillEmptyDaysSP().StatusDescription)
    End Sub

    <Fact>
    Public Sub UserLastWorkedDayTakesTheLatestCountedSiteDay()
        Dim u = TestData.NewUser("callast", "pw")
        Dim site = TestData.NewSite("Cantiere Ultimo", #2025-01-01#)
        Dim worked = Now.Date.AddDays(-2)
        ' 2.5 hours plus 2 hours make 270 minutes on that day, which comes out as half a day.
        Saved(u.Id, site, SiteActivity, Counted, worked.AddHours(8), 2.5)
        Saved(u.Id, site, SiteActivity, Counted, worked.AddHours(13), 2)
        ' Later days without counted site activity, and days still to come, are passed over.
        Saved(u.Id, site, SiteActivity, NotCounted, worked.AddDays(1).AddHours(8), 9)
        Saved(u.Id, 0, Permit, Counted, worked.AddDays(1).AddHours(8), 9)
        Saved(u.Id, site, SiteActivity, Counted, worked.AddDays(5).AddHours(8), 9)

        Dim last As New UserLastWorkedDay
        Assert.Equal(200, last.Load(TokenOf(u)).StatusCode)
        Assert.Equal(u.Id, last.UserId)
        Assert.Equal(worked, last.LastWorkedDay.Value)
        Assert.Equal(270, last.DailyWorkedMinutes)
        Assert.Equal(CalendarDate.DurationEnum.HalfDay, last.Duration)

        Dim unknown As New UserLastWorkedDay
        ' An unknown token gives 500 and leaves LastWorkedDay empty.
        Assert.Equal(500, unknown.Load(Guid.NewGuid.ToString).StatusCode)
        Assert.Null(unknown.LastWorkedDay)
    End Sub

End Class
