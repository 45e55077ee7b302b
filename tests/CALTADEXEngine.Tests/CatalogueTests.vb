''' <summary>
''' The catalogues a site and a report draw on: site statuses, work centres, vehicles, contacts,
''' weather, labours and phases.
''' </summary>
Public Class CatalogueTests
    Implements IClassFixture(Of DatabaseFixture)

    ''' <summary>
    ''' Builds the sort and page request the list loads take. Pages are numbered from 1: page 2 of
    ''' size 2 over five weather rows returns the third and fourth rows.
    ''' </summary>
    Private Shared Function Sorted(field As String, Optional asc As Boolean = True, Optional page As Integer = 0, Optional size As Integer = 0) As WCF.PaginationClass
        Return New WCF.PaginationClass With {.OrderField = field, .OrderAsc = asc, .Page = page, .PageSize = size}
    End Function

    <Fact>
    Public Sub SiteStatusesAreListedByIdNewestFirst()
        Dim list As New BuildingSiteStatusList
        ' Sorting on id descending gives the statuses in reverse id order, and the order and the
        ' total of three also hold after ThroughService.
        Assert.Equal(200, list.Load(New BuildingSiteStatusList_SearchParameters With {.Description = ""}, Sorted("id", False)).StatusCode)
        Assert.Equal({"Da confermare", "Chiuso", "Aperto"}, list.Items.Select(Function(s) s.Description))
        Dim received = ThroughService(list)
        Assert.Equal({"Da confermare", "Chiuso", "Aperto"}, received.Items.Select(Function(s) s.Description))
        Assert.Equal(3, received.TotalItems)
    End Sub

    <Fact>
    Public Sub WeatherListPagesTheSortedRowsAndDescriptionFallsBack()
        Assert.Equal("Nuvoloso", Weather.GetDescription(3))
        ' An id with no weather row returns the fallback text passed in.
        Assert.Equal("n/d", Weather.GetDescription(99, "n/d"))
        Dim list As New WeatherList
        Assert.Equal(200, list.Load(Sorted("Description", True, 2, 2)).StatusCode)
        Assert.Equal({"Pioggia", "Sereno"}, list.Items.Select(Function(w) w.Description))
        ' TotalItems counts all five rows, not only the two on the page.
        Assert.Equal((5, 2, 2), (list.TotalItems, list.Page, list.PageSize))
        Dim received = ThroughService(list)
        Assert.Equal({"Pioggia", "Sereno"}, received.Items.Select(Function(w) w.Description))
        Assert.Equal((5, 2, 2), (received.TotalItems, received.Page, received.PageSize))
    End Sub

    ''' <summary>
    ''' A second SetWC on the same object updates the stored row, as the reload shows the new
    ''' description.
    ''' </summary>
    <Fact>
    Public Sub WorkCentreIsSavedListedAndDeletedOnlyWhenNoSiteUsesIt()
        Dim wc As New WorkCenter With {.Code = "S", .Description = "Sud", .Color = "#f00"}
        Assert.Equal(200, wc.SetWC().StatusCode)
        wc.Description = "Sud Est"
        Assert.Equal(200, wc.SetWC().StatusCode)
        Dim loaded As New WorkCenter With {.Id = wc.Id}
        Assert.Equal(200, loaded.Load().StatusCode)
        Assert.Equal(("S", "Sud Est", "#f00"), (loaded.Code, loaded.Description, loaded.Color))
        Dim list As New WorkCenterList
        ' The search matches part of the description, so "Est" finds "Sud Est".
        Assert.Equal(200, list.Load(New WorkCenterList_SearchParameters With {.Description = "Est"}, Sorted("Description")).StatusCode)
        Assert.Equal(wc.Id, list.Items.Single().Id)

        Dim site = NewSite("Centro", Today)
        ' The link is written straight to the table, so the delete rule is checked without saving
        ' the site.
        DatabaseFixture.Exec("UPDATE BuildingSites SET WorkCenterId = @p0 WHERE BuildingSiteId = @p1", wc.Id, site)
        Assert.Equal(1, wc.GetNumberOfLinkedBuildingSite())
        Dim refused = wc.DeleteWC()
        ' While a site uses the centre, the delete is refused with 400, a status kept apart from
        ' the 500 of a failed call.
        Assert.Equal((400, "Il centro di lavoro è associato ad uno o più cantieri. Impossibile eliminare."), (refused.StatusCode, refused.StatusDescription))
        DatabaseFixture.Exec("UPDATE BuildingSites SET WorkCenterId = NULL WHERE BuildingSiteId = @p0", site)
        ' The delete wrapped in WithoutDatabase returns 500 and leaves the centre in place,
        ' because the next plain delete still succeeds.
        Assert.Equal(500, WithoutDatabase(Function() wc.DeleteWC()).StatusCode)
        Assert.Equal(200, wc.DeleteWC().StatusCode)
        Dim gone = New WorkCenter With {.Id = wc.Id}.Load()
        Assert.Equal((500, "Centro di lavoro non trovato"), (gone.StatusCode, gone.StatusDescription))
    End Sub

    <Fact>
    Public Sub VehicleKeepsItsSubVehiclesInStepWithTheSavedList()
        Dim truck As New Vehicle With {.Description = "Autocarro", .Status = Vehicle.StatusEnum.Active}
        truck.SubVehicles.Add(New Vehicle With {.Description = "Rimorchio"})
        truck.SubVehicles.Add(New Vehicle With {.Description = "Gru"})
        Assert.Equal(200, truck.SetVehicle().StatusCode)
        Dim loaded As New Vehicle With {.Id = truck.Id}
        Assert.Equal(200, loaded.Load(Vehicle.LoadType.WithSubVehicles).StatusCode)
        ' Sub-vehicles come back sorted by description, Gru before Rimorchio, whatever order they
        ' were added in.
        Assert.Equal({"Gru", "Rimorchio"}, loaded.SubVehicles.Select(Function(v) v.Description))

        ' Saved without the crane and with a new body: the crane is marked deleted, the trailer stays.
        loaded.SubVehicles.RemoveAll(Function(v) v.Description = "Gru")
        loaded.SubVehicles.Add(New Vehicle With {.Description = "Cassone"})
        Assert.Equal(200, loaded.SetVehicle().StatusCode)
        ' Saved again as it stands: the body inserted just now is kept, not deleted and inserted anew.
        Assert.Equal(200, loaded.SetVehicle().StatusCode)
        ' Three child rows remain: the trailer, the crane, which is marked deleted but kept as a
        ' row, and the body, which was added only once.
        Assert.Equal(3, CInt(DatabaseFixture.Exec("SELECT COUNT(*) FROM Vehicles WHERE FatherVehicle = @p0", truck.Id)))
        Dim list As New VehicleList
        Assert.Equal(200, list.Load(New VehicleList_SearchParameters With {.Description = ""}, Sorted("Description")).StatusCode)
        Assert.Equal("Autocarro", list.Items.Single().Description)
        ' The list holds only the top vehicle, with its sub-vehicles nested inside it and the
        ' deleted crane left out.
        Assert.Equal({"Cassone", "Rimorchio"}, list.Items.Single().SubVehicles.Select(Function(v) v.Description))
        Dim received = ThroughService(list)
        Assert.Equal("Autocarro", received.Items.Single().Description)
        Assert.Equal(1, received.TotalItems)

        Assert.Equal(200, truck.DeleteVehicle().Status.StatusCode)
        ' After DeleteVehicle, its sub-vehicles load empty, and a list loaded with no search
        ' parameters at all is empty.
        Assert.Equal(200, truck.LoadSubVehicles().StatusCode)
        Assert.Empty(truck.SubVehicles)
        Dim after As New VehicleList
        after.Load(Nothing, Sorted("Description"))
        Assert.Empty(after.Items)

        ' A body without a description fails and rolls the whole save back; the next save stores all.
        Dim van As New Vehicle With {.Description = "Furgone", .Status = Vehicle.StatusEnum.Active}
        van.SubVehicles.Add(New Vehicle)
        Assert.Equal(500, van.SetVehicle().StatusCode)
        van.SubVehicles(0).Description = "Sponda"
        Assert.Equal(200, van.SetVehicle().StatusCode)
        ' After the second save, both the vehicle and its body are stored under the Id that the
        ' save assigned.
        Assert.Equal("Furgone", CStr(DatabaseFixture.Exec("SELECT Description FROM Vehicles WHERE VehicleId = @p0", van.Id)))
        Assert.Equal("Sponda", CStr(DatabaseFixture.Exec("SELECT Description FROM Vehicles WHERE FatherVehicle = @p0", van.Id)))
    End Sub

    <Fact>
    Public Sub ContactIsSavedListedAndDeletedOnlyWhenNoSiteHasItAsCustomer()
        Dim c As New Contact With {.BusinessName = "Edil Rossi", .Office = "Pavia"}
        Assert.Equal(200, c.SetContact().StatusCode)
        c.Office = "Como"
        Assert.Equal(200, c.SetContact().StatusCode)
        Dim loaded As New Contact With {.Id = c.Id}
        Assert.Equal(200, loaded.Load().StatusCode)
        Assert.Equal(("Edil Rossi", "Como"), (loaded.BusinessName, loaded.Office))
        Assert.Equal("Edil Rossi", Contact.GetBusinessNameOrEmpty(c.Id))
        ' An id with no contact gives an empty string rather than a failure.
        Assert.Equal("", Contact.GetBusinessNameOrEmpty(c.Id + 100))
        Dim list As New ContactList
        ' "rossi" finds "Edil Rossi", so the name search takes part of the name and ignores case.
        Assert.Equal(200, list.Load(New ContactList_SearchParameters With {.BusinessName = "rossi"}, Sorted("BusinessName")).StatusCode)
        Assert.Equal(c.Id, list.Items.Single().Id)
        Dim all As New ContactList
        Assert.Equal(200, all.Load(New ContactList_SearchParameters, Sorted("BusinessName")).StatusCode)
        Assert.Contains(all.Items, Function(x) x.Id = c.Id)

        Dim site = NewSite("Cliente", Today)
        DatabaseFixture.Exec("UPDATE BuildingSites SET CustomerId = @p0 WHERE BuildingSiteId = @p1", c.Id, site)
        ' While a site has the contact as its customer, the delete is refused with 400.
        Assert.Equal(400, c.DeleteContact().StatusCode)
        DatabaseFixture.Exec("UPDATE BuildingSites SET CustomerId = NULL WHERE BuildingSiteId = @p0", site)
        Assert.Equal(500, WithoutDatabase(Function() c.DeleteContact()).StatusCode)
        Assert.Equal(200, c.DeleteContact().StatusCode)
        Assert.Equal("Contatto non trovato", New Contact With {.Id = c.Id}.Load().StatusDescription)
    End Sub

    ''' <summary>
    ''' Deleting a labour only marks it: the list leaves it out, but Load still finds it with the
    ''' Deleted status.
    ''' </summary>
    <Fact>
    Public Sub LabourIsSavedListedAndSoftDeleted()
        Dim l As New Labor With {.Description = "Scavo a mano", .Status = Labor.StatusEnum.Active}
        Assert.Equal(200, l.SetLabor().StatusCode)
        l.Description = "Scavo a macchina"
        Assert.Equal(200, l.SetLabor().StatusCode)
        Dim list As New LaborList
        Assert.Equal(200, list.Load(New LaborList_SearchParameters With {.Description = "Scavo"}, Sorted("Description")).StatusCode)
        Assert.Equal((l.Id, "Scavo a macchina"), (list.Items.Single().Id, list.Items.Single().Description))

        Assert.Equal(200, l.DeleteLabor().Status.StatusCode)
        Dim after As New LaborList
        after.Load(New LaborList_SearchParameters With {.Description = ""}, Sorted("Description"))
        Assert.Empty(after.Items)
        Dim loaded As New Labor With {.Id = l.Id}
        Assert.Equal(200, loaded.Load().StatusCode)
        Assert.Equal(Labor.StatusEnum.Deleted, loaded.Status)
    End Sub

    <Fact>
    Public Sub NewPhaseIsAddedToEverySiteAndDeletedPhasesLeaveTheList()
        Dim site = NewSite("Fasi", Today)
        Dim dig As New Phase With {.Description = "Scavo", .Order = 2}
        ' The site exists before the phase, and SetPhase gives it a row for the new phase with
        ' status Non applicabile.
        Assert.Equal(200, dig.SetPhase().StatusCode)
        Dim pour As New Phase With {.Description = "Getto", .Order = 1}
        Assert.Equal(200, pour.SetPhase().StatusCode)
        Dim statusOf = Function(s As Integer, p As Integer) DatabaseFixture.Exec("SELECT PhaseStatusId FROM BuildingSitesPhases WHERE BuildingSiteId = @p0 AND PhaseId = @p1", s, p)
        Assert.Equal(CInt(PhaseStatus.StatusEnum.NA), CInt(statusOf(site, dig.Id)))

        Dim list As New PhaseList
        ' With an empty order field, the phases still come in Order sequence, Getto (1) before
        ' Scavo (2), though Scavo was saved first.
        Assert.Equal(200, list.Load(New PhaseList_SearchParameters, Sorted("")).StatusCode)
        Assert.Equal({"Getto", "Scavo"}, list.Items.Select(Function(p) p.Description))

        Assert.Equal(200, pour.DeletePhase().Status.StatusCode)
        Dim later = NewSite("Fasi dopo", Today)
        ' The newer site gets rows for active phases only: Scavo gets one, and the deleted Getto
        ' gets none, so statusOf returns Nothing.
        Assert.Equal(200, New TimeScheduler().AddNewPhasesToBuildingSite().StatusCode)
        Assert.Equal(CInt(PhaseStatus.StatusEnum.NA), CInt(statusOf(later, dig.Id)))
        Assert.Null(statusOf(later, pour.Id))
        Dim loaded As New Phase With {.Id = pour.Id}
        Assert.Equal(200, loaded.Load().StatusCode)
        ' The deleted phase can still be loaded, with Active set to False.
        Assert.False(loaded.Active)

        Dim statuses As New PhaseStatusList
        Assert.Equal(200, statuses.Load(New PhaseStatusList_SearchParameters).StatusCode)
        Assert.Equal({"Lavoro eseguito", "Lavoro in corso", "Lavoro da fare", "Non applicabile"}, statuses.Items.Select(Function(s) s.Description))
    End Sub

    <Fact>
    Public Sub TimeScheduleLoadsAndSavesThePhaseStatusesAndProgress()
        Dim site = NewSite("Crono", Today)
        Dim walls As New Phase With {.Description = "Muri", .Order = 1}
        Assert.Equal(200, walls.SetPhase().StatusCode)
        Dim roof As New Phase With {.Description = "Tetto", .Order = 2}
        Assert.Equal(200, roof.SetPhase().StatusCode)

        Dim ts As New TimeScheduler
        ts.BuildingSite.Id = site
        ' Load fills Phases with each phase's status on the site and brings the site's Progress.
        Assert.Equal(200, ts.Load().StatusCode)
        ' Other tests of the class add phases too; every active phase reaches every site.
        ts.Phases.RemoveAll(Function(p) p.Id <> walls.Id AndAlso p.Id <> roof.Id)
        Assert.Equal({"Muri", "Tetto"}, ts.Phases.Select(Function(p) p.Description))
        Assert.All(ts.Phases, Sub(p) Assert.Equal(CInt(PhaseStatus.StatusEnum.NA), p.Status.Id))

        ' LavoroEseguito and LavoroInCorso are stored as 1 and 2, the ids compared after the
        ' reload.
        ts.Phases(0).Status.Id = PhaseStatus.StatusEnum.LavoroEseguito
        ts.Phases(1).Status.Id = PhaseStatus.StatusEnum.LavoroInCorso
        ts.BuildingSite.Progress = 62.5
        Assert.Equal(200, ts.SavePhasesAndProgress().StatusCode)
        Dim reloaded As New TimeScheduler
        reloaded.BuildingSite.Id = site
        Assert.Equal(200, reloaded.Load().StatusCode)
        Assert.Equal(1, reloaded.Phases.Find(Function(p) p.Id = walls.Id).Status.Id)
        Assert.Equal(2, reloaded.Phases.Find(Function(p) p.Id = roof.Id).Status.Id)
        Assert.Equal(62.5, reloaded.BuildingSite.Progress)

        ' A scheduler given only a site, with no Load, is refused with "Dati non validi"; one with
        ' no site answers "Nessun cantiere associato".
        Assert.Equal("Dati non validi", New TimeScheduler With {.BuildingSite = New BuildingSite With {.Id = site}}.SavePhasesAndProgress().StatusDescription)
        Assert.Equal("Nessun cantiere associato", New TimeScheduler().Load().StatusDescription)
    End Sub

End Class
