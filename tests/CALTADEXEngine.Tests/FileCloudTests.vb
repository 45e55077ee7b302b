Imports System.IO

''' <summary>
''' The cloud settings and the file server client, against the file server stand-in started on a free
''' loopback port over a folder of its own for each test.
''' </summary>
Public Class FileCloudTests
    Implements IClassFixture(Of DatabaseFixture), IDisposable

    ''' <summary>
    ''' Each test gets its own folder, named by a new GUID, under the fixture's temporary folder, so
    ''' files from one test never show up in another.
    ''' </summary>
    Private ReadOnly root As String
    Private ReadOnly server As FileCloudServer.Server

    Public Sub New(fixture As DatabaseFixture)
        root = Directory.CreateDirectory(Path.Combine(fixture.Folder, "cloud", Guid.NewGuid().ToString("N"))).FullName
        ' Port 0 lets the server take any free port, and server.Url then gives its address. The
        ' last two arguments are the user and password it accepts.
        server = FileCloudServer.Server.Start(0, root, "cantiere", "Segreta1")
        SettingsManager.FileCloud.HostUrl = server.Url
        ' The cookies live in SettingsManager, outside this instance, so they are cleared here and
        ' again in Dispose to keep one test's session from reaching the next.
        SettingsManager.FileCloud.Cookies = Nothing
        ' The client takes its credentials from these cloud settings: changing the password
        ' setting alone makes the login fail in the tests below.
        SetSetting(CloudPath.CloudSettingEnum.Username, "cantiere")
        SetSetting(CloudPath.CloudSettingEnum.Password, "Segreta1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
        SettingsManager.FileCloud.Cookies = Nothing
    End Sub

    ''' <summary>
    ''' Loads the existing row first, so that only Path changes when it is saved back.
    ''' </summary>
    Private Shared Sub SetSetting(id As CloudPath.CloudSettingEnum, value As String)
        Dim setting As New CloudPath
        setting.LoadCloudPath(id)
        setting.Path = value
        Assert.Equal(200, setting.SetCloudPath().StatusCode)
    End Sub

    Private Sub WriteFile(cloudPath As String, text As String)
        ' Cloud paths start with a slash; trimming it stops Path.Combine from treating the path as
        ' rooted and dropping root.
        Dim local = Path.Combine(root, cloudPath.TrimStart("/"c))
        Directory.CreateDirectory(Path.GetDirectoryName(local))
        File.WriteAllText(local, text)
    End Sub

    <Fact>
    Public Sub CloudPathsAreReadUpdatedAndInserted()
        Assert.Equal("Documenti", CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.Documents))
        ' The spaces around the value are trimmed on save, as the read-back shows.
        SetSetting(CloudPath.CloudSettingEnum.Documents, " Rapportini ")
        Dim loaded As New CloudPath
        Assert.Equal(200, loaded.LoadCloudPath(CloudPath.CloudSettingEnum.Documents).StatusCode)
        ' The Documents row keeps its code, Documents, and its order, 4.
        Assert.Equal({"Documents", "Rapportini", "4"}, {loaded.Code, loaded.Path, CStr(loaded.Order)})
        Assert.Equal("Rapportini", CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.Documents))

        ' A negative id is a new row, written with that id and read back.
        Dim favourites As New CloudPath With {.Id = CloudPath.CloudSettingEnum.Favourites, .Code = "Favourites", .Description = "Preferiti", .Path = "Preferiti", .Order = 8}
        ' Loading an id that has no row yet still answers 200. The save then inserts the row, and
        ' the object's id stays Favourites.
        Assert.Equal(200, favourites.LoadCloudPath(CloudPath.CloudSettingEnum.Favourites).StatusCode)
        Dim saved = favourites.SetCloudPath()
        Assert.Equal(200, saved.StatusCode)
        Assert.Equal(CloudPath.CloudSettingEnum.Favourites, favourites.Id)
        Assert.Equal("Preferiti", CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.Favourites))
        ' An id without a row reads as an empty string.
        Assert.Equal("", CloudPath.GetCloudPath(CType(99, CloudPath.CloudSettingEnum)))
    End Sub

    <Fact>
    Public Sub LoginOpensTheSessionThatCheckCookiesKeeps()
        ' TestLogin checks the credentials without keeping a session.
        Assert.Equal(200, New FileCloud().TestLogin().StatusCode)
        Assert.Null(SettingsManager.FileCloud.Cookies)
        ' With no session kept, CheckCookies logs in and stores exactly one cookie, the server's
        ' session cookie.
        Assert.Equal(200, FileCloud.CheckCookies().StatusCode)
        Dim session = SettingsManager.FileCloud.Cookies
        Assert.Equal(FileCloudServer.Server.SessionCookie, Assert.Single(session).Name)
        ' With a session already kept, CheckCookies leaves the same cookie collection in place.
        Assert.Equal(200, FileCloud.CheckCookies().StatusCode)
        Assert.Same(session, SettingsManager.FileCloud.Cookies)
        ' Login starts a new session and replaces the cookie value.
        Assert.Equal(200, FileCloud.Login().StatusCode)
        Assert.NotEqual(session(0).Value, SettingsManager.FileCloud.Cookies(0).Value)
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefused()
        SetSetting(CloudPath.CloudSettingEnum.Password, "Sbagliata")
        Dim test = New FileCloud().TestLogin()
        ' TestLogin and CheckCookies both pass on the server's message with status 400.
        Assert.Equal({"400", "invalid user or password"}, {CStr(test.StatusCode), test.StatusDescription})
        Dim check = FileCloud.CheckCookies()
        Assert.Equal({"400", "invalid user or password"}, {CStr(check.StatusCode), check.StatusDescription})
        Assert.Null(SettingsManager.FileCloud.Cookies)
        ' PutFile fails at the login, and no folder is created on the server.
        Assert.Equal(400, FileCloud.PutFile("/A", "a.txt", New MemoryStream({1})).StatusCode)
        Assert.False(Directory.Exists(Path.Combine(root, "A")))
    End Sub

    <Fact>
    Public Sub FilesArePutDownloadedFoundAndDeleted()
        Dim content = Text.Encoding.UTF8.GetBytes("verbale di cantiere")
        ' The missing folders along the path are created on the server.
        Assert.Equal(200, FileCloud.PutFile("/Cantiere 1/Documenti", "verbale.txt", New MemoryStream(content)).StatusCode)
        Dim local = Path.Combine(root, "Cantiere 1", "Documenti", "verbale.txt")
        Assert.Equal(content, File.ReadAllBytes(local))

        Dim cloud As New FileCloud
        Assert.Equal(200, cloud.DownloadFile("/Cantiere 1/Documenti", "verbale.txt").StatusCode)
        ' DownloadFile fills StreamDownloadFile with a MemoryStream holding the file's bytes.
        Assert.Equal(content, CType(cloud.StreamDownloadFile, MemoryStream).ToArray())
        ' ExistFile takes the full path, while DeleteFile takes the folder and the name
        ' separately.
        Assert.Equal(200, FileCloud.ExistFile("/Cantiere 1/Documenti/verbale.txt").StatusCode)
        Assert.Equal(200, FileCloud.DeleteFile("/Cantiere 1/Documenti", "verbale.txt").StatusCode)
        Assert.False(File.Exists(local))
    End Sub

    <Fact>
    Public Sub AMissingFileIsReportedAndEndsTheSession()
        ' Both calls log in through CheckCookies: the first one after start, the second one after the session ended.
        Dim exist = FileCloud.ExistFile("/Cantiere 1/manca.txt")
        Assert.Equal({"400", "file not found"}, {CStr(exist.StatusCode), exist.StatusDescription})
        ' A refused request drops the session.
        Assert.Null(SettingsManager.FileCloud.Cookies)
        Assert.Equal(400, FileCloud.DeleteFile("/Cantiere 1", "manca.txt").StatusCode)
        Assert.Null(SettingsManager.FileCloud.Cookies)
        Dim download = New FileCloud().DownloadFile("/Cantiere 1", "manca.txt")
        ' A failed download answers 500, with the server's message inside a longer description.
        Assert.Equal(500, download.StatusCode)
        Assert.Contains("file not found", download.StatusDescription)
        Assert.Null(SettingsManager.FileCloud.Cookies)
    End Sub

    <Fact>
    Public Sub ASessionTheServerNoLongerKnowsOrAnUnreadableLoginIsDropped()
        ' The server restarted: the kept session is refused, the upload is not reported as stored, and
        ' the next call logs in again.
        Assert.Equal(200, FileCloud.Login().StatusCode)
        Using restarted = FileCloudServer.Server.Start(0, root, "cantiere", "Segreta1")
            SettingsManager.FileCloud.HostUrl = restarted.Url
            ' The new server does not know the kept cookie, so the upload answers 500 and the
            ' cookie is cleared.
            Assert.Equal(500, FileCloud.PutFile("/A", "a.txt", New MemoryStream({1})).StatusCode)
            Assert.Null(SettingsManager.FileCloud.Cookies)
            ' The retry logs in again and stores the file.
            Assert.Equal(200, FileCloud.PutFile("/A", "a.txt", New MemoryStream({1})).StatusCode)
        End Using

        ' No server answers the login: no session is kept, so the next call logs in.
        Dim stopped = FileCloudServer.Server.Start(0, root, "cantiere", "Segreta1")
        ' Disposing stops the server, so nothing answers at its Url.
        stopped.Dispose()
        SettingsManager.FileCloud.HostUrl = stopped.Url
        ' The failed login leaves no session behind.
        Assert.Equal(500, FileCloud.Login().StatusCode)
        SettingsManager.FileCloud.HostUrl = server.Url
        ' Back on the first server, ExistFile logs in again and finds a.txt, which the restarted
        ' server wrote into the same root.
        Assert.Equal(200, FileCloud.ExistFile("/A/a.txt").StatusCode)
    End Sub

    <Fact>
    Public Sub FoldersAndFavouritesAreListed()
        WriteFile("/Cantiere 1/Documenti/rvc.pdf", "pdf")
        WriteFile("/Cantiere 1/psc.txt", "psc")
        ' The server reads the favourite lists from this file in its root. List 3 is type 1 and
        ' list 4 is type 2.
        File.WriteAllText(Path.Combine(root, FileCloudServer.Server.FavouritesFile),
            "<favoritelists><favoritelist id=""3"" name=""Docs"" type=""1"" parentid=""0""><file>/Cantiere 1/psc.txt</file><file>/Cantiere 1/Documenti</file></favoritelist>" &
            "<favoritelist id=""4"" name=""Altro"" type=""2"" parentid=""0""><file>/Cantiere 1/psc.txt</file></favoritelist></favoritelists>")

        Dim folder As New FileCloudNavigation
        Assert.Equal(200, folder.getFileListPOST("/Cantiere 1").StatusCode)
        ' parentPath comes back with a trailing slash.
        Assert.Equal("/Cantiere 1/", folder.parentPath)
        ' A folder is reported with the type dir and a file with the type file.
        Assert.Equal({"Documenti dir", "psc.txt file"}, folder.itemlist.Select(Function(i) i.name & " " & i.type))
        Assert.Equal("/Cantiere 1/psc.txt", folder.itemlist(1).fullfilename)

        Dim lists As New FileCloudFavouritesNavigation
        Assert.Equal(200, lists.getFavouriteListPOST().StatusCode)
        Dim docs = Assert.Single(lists.itemlist)
        ' Only the type 1 list is returned; its count is the number of its entries, 2.
        Assert.Equal({"3", "Docs", "1", "2", "0"}, {docs.id, docs.name, docs.type, docs.count, docs.parentid})

        Dim favourites As New FileCloudNavigation
        Assert.Equal(200, favourites.getFavouriteFileListPOST(docs.id).StatusCode)
        ' The entries come back in the order of the file, whether they are files or folders.
        Assert.Equal({"/Cantiere 1/psc.txt", "/Cantiere 1/Documenti"}, favourites.itemlist.Select(Function(i) i.fullfilename))
    End Sub

    <Fact>
    Public Sub SetReportUploadsThePdfToTheSiteDocuments()
        Dim user = TestData.NewUser("rossi", "Password1")
        ' The third argument gives the site the cloud folder under which the PDF lands, inside
        ' Documenti.
        Dim site = TestData.NewSite("Scuola Verdi", New Date(2025, 3, 3), "Scuola Verdi")
        Dim saved = NewReport(site, New Date(2025, 3, 10)).SetReport(user.Id)
        ' Saving a report also produces a PDF and uploads it, as the file checked below shows.
        Assert.Equal({"200", "Rapportino salvato e caricato nel cloud."}, {CStr(saved.StatusCode), saved.StatusDescription})
        ' The file name carries the report date as 10-03-2025 and the site name with its space
        ' turned into an underscore.
        Dim pdf = File.ReadAllBytes(Path.Combine(root, "Scuola Verdi", "Documenti", "REL-1-RVC-01-DL-10-03-2025-Scuola_Verdi.pdf"))
        ' The uploaded file starts with the %PDF marker.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(pdf, 0, 4))

        ' The report is saved all the same when the upload fails or the site has no cloud folder.
        SetSetting(CloudPath.CloudSettingEnum.Password, "Sbagliata")
        SettingsManager.FileCloud.Cookies = Nothing ' so that the upload logs in again
        saved = NewReport(site, New Date(2025, 3, 11)).SetReport(user.Id)
        ' The save still answers 200 and carries the login error in its description.
        Assert.Equal({"200", "Report salvato.<br />Caricamento nel CLOUD fallito per il seguente errore: invalid user or password"}, {CStr(saved.StatusCode), saved.StatusDescription})
        Dim bare = TestData.NewSite("Ponte Nord", New Date(2025, 3, 3))
        Dim bareReport = NewReport(bare, New Date(2025, 3, 10))
        saved = bareReport.SetReport(user.Id)
        ' A site made without a cloud folder gets no PDF at all.
        Assert.EndsWith("non è stata configurata la cartella di salvataggio PDF", saved.StatusDescription)
        Assert.Null(bareReport.PdfStream)
        ' All three reports are stored, but only the first upload reached the server.
        Assert.Equal(3L, DatabaseFixture.Exec("SELECT COUNT(*) FROM Reports"))
        Assert.Single(Directory.GetFiles(root, "*.pdf", SearchOption.AllDirectories))
    End Sub

    Private Shared Function NewReport(site As Integer, day As Date) As Report
        ' Builds a report without saving it, so each test can check what SetReport returns.
        Return New Report With {.BuildingSiteId = site, .ReportDate = day, .InspectionDescription = "Getto solaio",
            .NonComplianceDescription = "", .NonComplianceRestoreNote = "", .ReportStatusId = Report.ReportStatusEnum.Active}
    End Function

End Class
