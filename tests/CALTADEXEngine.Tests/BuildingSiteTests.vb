Imports System.Globalization
Imports System.IO

''' <summary>
''' Building sites: the search with the permission filter of the token's user, paging, the
''' operator view, one site loaded, and the site position read from a KMZ attachment.
''' </summary>
Public Class BuildingSiteTests
    Implements IClassFixture(Of DatabaseFixture)

    ''' <summary>
    ''' Runs a search with the given token and orders by description ascending when no page is
    ''' passed. It fails the test unless the load returns 200, and gives back the site descriptions
    ''' in the order they were loaded.
    ''' </summary>
    Private Shared Function Search(token As String, filter As BuildingSiteList_SearchParameters, Optional page As WCF.PaginationClass = Nothing) As List(Of String)
        Dim list As New BuildingSiteList
        Assert.Equal(200, list.Load(filter, If(page, New WCF.PaginationClass With {.OrderField = "Description", .OrderAsc = True}), token).StatusCode)
        Return list.Items.Select(Function(s) s.Description).ToList()
    End Function

    <Fact>
    Public Sub SearchAndLoadAllGiveTheSitesWithTheirStatus()
        ' Beta is created before Alfa, so the expected order Alfa, Beta comes from the description
        ' ordering, not from insertion.
        NewSite("Cerca Beta", New Date(2025, 4, 1))
        Dim alfa = NewSite("Cerca Alfa", New Date(2025, 3, 1))
        Dim boss = NewUser("cerca.boss", "pw", "MANAGE_BUILDINGSITE_ALL")
        Dim op = NewUser("cerca.op", "pw")
        ' Role 2 puts the operator user on Alfa only, which the operator filter and the loaded
        ' Operators below depend on.
        AddSiteRole(alfa, op.Id, 2)

        Dim list As New BuildingSiteList
        Assert.Equal(200, list.Load(New BuildingSiteList_SearchParameters With {.Description = "Cerca", .LoadOperators = True},
            New WCF.PaginationClass With {.OrderField = "Description", .OrderAsc = True}, TokenOf(boss)).StatusCode)
        Assert.Equal({"Cerca Alfa", "Cerca Beta"}, list.Items.Select(Function(s) s.Description))
        Assert.Equal("Aperto", list.Items(0).Status.Description)
        Assert.Equal("cerca.op", list.Items(0).Operators.Single().Surname)
        ' The list passed through ThroughService must keep both items and report TotalItems 2.
        Dim received = ThroughService(list)
        Assert.Equal({"Cerca Alfa", "Cerca Beta"}, received.Items.Select(Function(s) s.Description))
        Assert.Equal(2, received.TotalItems)
        Assert.Equal({"Cerca Alfa"}, Search(TokenOf(boss), New BuildingSiteList_SearchParameters With {.Operators = New List(Of Integer) From {op.Id}}))

        Dim all As New BuildingSiteList
        ' LoadAllBS gets no token or filter. The test expects the sites ordered by description
        ' ignoring case, so it compares them against an OrdinalIgnoreCase sort of what came back.
        Assert.Equal(200, all.LoadAllBS("Description").StatusCode)
        Dim names = all.Items.Select(Function(s) s.Description).ToList()
        Assert.Equal(names.Order(StringComparer.OrdinalIgnoreCase), names)
        Dim site = all.Items.Single(Function(s) s.Id = alfa)
        Assert.Equal(("Cerca Alfa", "REL-1", New Date(2025, 3, 1), "Aperto"), (site.Description, site.REL, site.StartDate.Value, site.Status.Description))
    End Sub

    <Fact>
    Public Sub OwnSitesPermissionLimitsTheSearchToTheUsersSites()
        Dim mine = NewSite("Perm Mio", Today)
        NewSite("Perm Altro", Today)
        Dim all = NewUser("perm.all", "pw", "MANAGE_BUILDINGSITE_ALL", "MANAGE_BUILDSITE_MY")
        Dim my = NewUser("perm.my", "pw", "MANAGE_BUILDSITE_MY")
        Dim none = NewUser("perm.none", "pw")
        ' Two roles on one site still give the site once.
        AddSiteRole(mine, my.Id, 2)
        AddSiteRole(mine, my.Id, 4)
        Dim filter As New BuildingSiteList_SearchParameters With {.Description = "Perm"}

        ' The user with both permissions sees both sites, so the ALL permission is expected to
        ' override the own-sites limit.
        Assert.Equal({"Perm Altro", "Perm Mio"}, Search(TokenOf(all), filter))
        Assert.Equal({"Perm Mio"}, Search(TokenOf(my), filter))
        ' A user with neither permission is not limited at all. The test expects the own-sites
        ' filter to apply only when MANAGE_BUILDSITE_MY is held without the ALL permission.
        Assert.Equal({"Perm Altro", "Perm Mio"}, Search(TokenOf(none), filter))
    End Sub

    <Fact>
    Public Sub SearchPagesTheSortedSitesAndCountsThemAll()
        For Each name In {"Pag C", "Pag A", "Pag E", "Pag B", "Pag D"}
            NewSite(name, Today)
        Next
        Dim boss = NewUser("pag.boss", "pw", "MANAGE_BUILDINGSITE_ALL")
        Dim list As New BuildingSiteList
        ' Sorted descending, the five names give E, D, C, B, A. Page 2 of size 2 therefore holds C
        ' and B, while TotalItems still counts all five matches.
        Dim page As New WCF.PaginationClass With {.OrderField = "Description", .OrderAsc = False, .Page = 2, .PageSize = 2}
        Assert.Equal(200, list.Load(New BuildingSiteList_SearchParameters With {.Description = "Pag "}, page, TokenOf(boss)).StatusCode)
        Assert.Equal({"Pag C", "Pag B"}, list.Items.Select(Function(s) s.Description))
        Assert.Equal((5, 2, 2), (list.TotalItems, list.Page, list.PageSize))
    End Sub

    <Fact>
    Public Sub OperatorListPutsTheMostRecentlyWorkedSitesFirst()
        Dim op = NewUser("recent.op", "pw")
        Dim other = NewUser("recent.other", "pw")
        Dim ids As New Dictionary(Of String, Integer)
        For Each name In {"Rec A", "Rec B", "Rec C", "Rec D"}
            ids(name) = NewSite(name, New Date(2025, 1, 1))
            ' Role 4 is what later shows as ADL on the operator. Every site gets the operator, and
            ' the test expects all four to be listed.
            AddSiteRole(ids(name), op.Id, 4)
        Next
        AddSiteRole(ids("Rec A"), other.Id, 2)
        ' Adds one calendar entry for a user on a site for a single day. DateFrom and DateTo both
        ' take @p1, and the in-progress flag is the fourth argument.
        Dim entry = Sub(site As String, user As Integer, day As Date, inProgress As Boolean) DatabaseFixture.Exec(
            "INSERT INTO CalendarDates (Description, UserId, DateFrom, DateTo, DateTypeId, BuildingSiteId, InProgress, DateCategoryId) VALUES ('x', @p0, @p1, @p1, 2, @p2, @p3, 10)",
            user, day, ids(site), inProgress)
        entry("Rec B", op.Id, New Date(2025, 5, 2), False)
        entry("Rec D", op.Id, New Date(2025, 5, 9), True)
        entry("Rec C", op.Id, New Date(2025, 4, 1), False)
        entry("Rec C", op.Id, New Date(2025, 3, 1), False)
        entry("Rec A", other.Id, New Date(2025, 6, 1), False)

        Dim list As New BuildingSiteList
        Assert.Equal(200, list.Load(New BuildingSiteList_SearchParameters With {.OperatorSearch = True, .OperatorRecent = 2},
            New WCF.PaginationClass With {.OrderField = "Description", .OrderAsc = True}, TokenOf(op)).StatusCode)
        ' Expected order: D (9 May) and B (2 May), the operator's two latest sites with
        ' OperatorRecent = 2, then the rest by description, A and C. The other user's June entry
        ' does not lift A ahead.
        Assert.Equal({"Rec D", "Rec B", "Rec A", "Rec C"}, list.Items.Select(Function(s) s.Description))
        Assert.Equal({True, False, False, False}, list.Items.Select(Function(s) s.InProgressCalendarDateActivity))
        ' The counter counts the entries on the site whatever their user: A's single entry belongs
        ' to the other user, and C has two.
        Assert.Equal({1, 1, 1, 2}, list.Items.Select(Function(s) s.CalendarDatesCounter))
        ' Only the user's own role is loaded as operator.
        Assert.Equal("ADL", list.Items(2).Operators.Single().Roles.Items.Single().Code)
        Assert.Equal(4, list.TotalItems)
    End Sub

    <Fact>
    Public Sub LoadBuildingSiteReadsTheRowAndInFullItsWorkCentreAndOperators()
        Dim wc As New WorkCenter With {.Code = "WC-N", .Description = "Nord", .Color = "#000"}
        Assert.Equal(200, wc.SetWC().StatusCode)
        Dim customer As New Contact With {.BusinessName = "Comune", .Office = "Milano"}
        customer.SetContact()
        Dim firm As New Contact With {.BusinessName = "Scavi srl", .Office = "Lodi"}
        firm.SetContact()
        Dim id = NewSite("Carica", New Date(2025, 2, 1), "cloud/carica")
        ' The work centre, the customer and the amounts are written straight to the row, and a
        ' subcontractor link row is added, so the loads below read them back from the database.
        DatabaseFixture.Exec("UPDATE BuildingSites SET WorkCenterId = @p0, CustomerId = @p1, Amount = 1234.5, AvailableDays = 12.5 WHERE BuildingSiteId = @p2", wc.Id, customer.Id, id)
        DatabaseFixture.Exec("INSERT INTO BuildingSitesSubContractors (BuildingSiteId, ContactId) VALUES (@p0, @p1)", id, firm.Id)
        Dim dl = NewUser("carica.dl", "pw")
        AddSiteRole(id, dl.Id, 2)
        ' Two roles for the same user are expected to give one operator holding both roles, DL
        ' then ADL.
        AddSiteRole(id, dl.Id, 4)

        Dim row As New BuildingSite With {.Id = id}
        ' DataBaseFields loads the row only. The work centre carries just its Id, its Description
        ' stays Nothing, and Operators is empty until a full load.
        Assert.Equal(200, row.LoadBuildingSite(BuildingSite.LoadType.DataBaseFields).StatusCode)
        Assert.Equal(("Carica", "cloud/carica", "ODL-1", 1234.5D, 12.5, wc.Id), (row.Description, row.CloudBSPath, row.ODL, row.Amount, row.AvaiableDays, row.WorkCenter.Id))
        Assert.Null(row.WorkCenter.Description)
        Assert.Equal("Comune", Contact.GetBusinessNameOrEmpty(row.CustomerId))
        Assert.Equal(200, row.LoadSubContractors().StatusCode)
        Assert.Equal("Scavi srl", row.SubContractors.Single().BusinessName)
        Assert.Empty(row.Operators)

        Dim full As New BuildingSite With {.Id = id}
        Assert.Equal(200, full.LoadBuildingSite(BuildingSite.LoadType.Full).StatusCode)
        Assert.Equal("WC-N", full.WorkCenter.Code)
        Assert.Equal({"DL", "ADL"}, full.Operators.Single().Roles.Items.Select(Function(r) r.Code))

        ' An Id 100 above the created site is taken as one that does not exist. The load reports
        ' 500 with its own message instead of throwing.
        Dim missing = New BuildingSite With {.Id = id + 100}.LoadBuildingSite(BuildingSite.LoadType.Full)
        Assert.Equal((500, "Cantiere non trovato"), (missing.StatusCode, missing.StatusDescription))
    End Sub

    Private Shared Function KmzAttachment(kml As String) As Integer
        ' Zips the KML as doc.kml and stores the archive as an attachment named site.kmz. The
        ' attachment Id that comes back is what the caller stores in GPSCoord.
        Dim kmz = GlobalFunctions.CreateZipFromMemoryStream({New MemoryStream(Text.Encoding.UTF8.GetBytes(kml))}, {"doc.kml"})
        Return NewAttachment("site.kmz", kmz.ToArray())
    End Function

    Private Shared Function GeoOf(siteId As Integer) As BuildingSiteGeo
        Using cn As New Data.SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
            cn.Open()
            ' The inner join finds the attachment through GPSCoord, so a site whose GPSCoord
            ' matches no attachment gives no row and fails the Read assertion.
            Using cmd As New Data.SqlClient.SqlCommand("SELECT b.BuildingSiteId, b.GPSCoord, a.FileName, a.ZipName FROM BuildingSites b INNER JOIN Attachments a ON a.AttachmentId = b.GPSCoord WHERE b.BuildingSiteId = @id", cn)
                cmd.Parameters.AddWithValue("@id", siteId)
                Using dr = cmd.ExecuteReader()
                    Assert.True(dr.Read())
                    Dim geo As New BuildingSiteGeo
                    Assert.Equal(200, geo.Compile(dr).StatusCode)
                    Return geo
                End Using
            End Using
        End Using
    End Function

    <Fact>
    Public Sub KmzAttachmentGivesTheSitePositionAndIsDeleted()
        Dim saved = CultureInfo.CurrentCulture
        ' The Italian culture uses a comma as its decimal separator, and the KML's dotted numbers
        ' must still be read right. The Finally restores this thread's culture so that later tests
        ' running on the thread are not affected.
        CultureInfo.CurrentCulture = New CultureInfo("it-IT")
        Try
            Dim id = NewSite("Geo", Today)
            Dim att = KmzAttachment("<kml xmlns=""http://www.opengis.net/kml/2.2""><Placemark><LookAt><longitude>9.19</longitude><latitude>-45.4642</latitude></LookAt></Placemark></kml>")
            DatabaseFixture.Exec("UPDATE BuildingSites SET GPSCoord = @p0 WHERE BuildingSiteId = @p1", att, id)

            Dim geo = GeoOf(id)
            Assert.Equal(("site.kmz", att), (geo.FileName, geo.gpsCoord))
            Assert.Equal(200, geo.extractFileGeo().StatusCode)
            Assert.Equal(200, geo.readKmlFile().StatusCode)
            Assert.Equal(200, geo.updateBSCoordString().StatusCode)
            ' Latitude -45.4642 gives 45°, then 0.4642 × 60 = 27.852, so 27', and 0.852 × 60 =
            ' 51.12"; the minus sign becomes S. Longitude 9.19 gives 9°, 0.19 × 60 = 11.4, so 11',
            ' and 0.4 × 60 = 24.00" E. The seconds keep a dot even under it-IT.
            Assert.Equal("45° 27' 51.12"" S, 9° 11' 24.00"" E", CStr(DatabaseFixture.Exec("SELECT GPSCoordString FROM BuildingSites WHERE BuildingSiteId = @p0", id)))
            ' A host with a dotted decimal culture reads the same position.
            CultureInfo.CurrentCulture = New CultureInfo("en-US")
            Assert.Equal(200, geo.updateBSCoordString().StatusCode)
            Assert.Equal("45° 27' 51.12"" S, 9° 11' 24.00"" E", CStr(DatabaseFixture.Exec("SELECT GPSCoordString FROM BuildingSites WHERE BuildingSiteId = @p0", id)))

            ' Deleting the geo file is expected to reset GPSCoord to 0 and remove the attachment
            ' row, so the lookup by its Id returns Nothing.
            Assert.Equal(200, geo.deleteGeoFile().StatusCode)
            Assert.Equal(0L, CLng(DatabaseFixture.Exec("SELECT GPSCoord FROM BuildingSites WHERE BuildingSiteId = @p0", id)))
            Assert.Null(DatabaseFixture.Exec("SELECT AttachmentId FROM Attachments WHERE AttachmentId = @p0", att))

            ' A KML without a position is refused with the code's own message.
            DatabaseFixture.Exec("UPDATE BuildingSites SET GPSCoord = @p0 WHERE BuildingSiteId = @p1", KmzAttachment("<kml><Placemark/></kml>"), id)
            Dim bad = GeoOf(id)
            ' The status of the extraction is not checked here. Only the read is expected to
            ' refuse the KML that has no LookAt position.
            bad.extractFileGeo()
            Dim refused = bad.readKmlFile()
            Assert.Equal((400, "Non è stato possibile leggere i dati"), (refused.StatusCode, refused.StatusDescription))
        Finally
            CultureInfo.CurrentCulture = saved
        End Try
    End Sub

End Class
