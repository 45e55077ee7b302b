Imports System.Security.Cryptography
Imports System.Text
Imports CALTADEX.Engine.WCF

''' <summary>
''' Users and access: login by password and by token, profiles, saving users, preferences, the
''' paged user list, roles, permissions and groups.
''' </summary>
Public Class UserTests
    Implements IClassFixture(Of DatabaseFixture)

    Private Shared Function Db(sql As String, ParamArray values() As Object) As Object
        Return DatabaseFixture.Exec(sql, values)
    End Function

    ''' <summary>
    ''' Builds a role list that carries only ids. That is enough both for SetToUser and for a search
    ''' filter. With no ids the list is empty.
    ''' </summary>
    Private Shared Function RoleList(ParamArray ids() As Integer) As UserRoleList
        Dim l As New UserRoleList
        For Each id In ids
            l.Items.Add(New UserRole With {.Id = id})
        Next
        Return l
    End Function

    <Fact>
    Public Sub LoginWithPasswordLoadsTheProfileGivesATokenAndLogsIt()
        ' The permission reaches the user only through the group level that NewUser creates, so
        ' HasPermission below proves that login loads group-level permissions.
        Dim saved = NewUser("rossi", "Segreta1!", "REPORTING_ENABLED")
        ' Only the credentials are set here. Id, Name and the permissions must all come from the
        ' stored row found by Login.
        Dim u As New User("IT") With {.Username = "rossi", .Password = "Segreta1!"}
        Dim r = u.Login("WEB")

        Assert.Equal(200, r.StatusCode)
        Assert.Equal(saved.Id, u.Id)
        Assert.Equal("Mario", u.Name)
        Assert.True(u.HasPermission("REPORTING_ENABLED"))
        ' Tokens are stored as Guids, so the string token is parsed before it is compared.
        Assert.Equal(saved.Id, Db("SELECT UserId FROM UsersTokens WHERE Token = @p0 AND AppCode = 'WEB'", Guid.Parse(u.Token)))
        ' The login log entry keeps name and surname in Note. NewUser stores the username as the
        ' surname, which gives "Mario rossi".
        Assert.Equal("Mario rossi", CStr(Db("SELECT Note FROM LOGS WHERE LogType = 1 AND UserId = @p0", u.Id)))
    End Sub

    <Fact>
    Public Sub PasswordIsStoredAsUpperHexMd5OfItsUtf16BytesAndKeptWhenLeftBlank()
        Dim u = NewUser("bianchi", "Pàssword€")
        ' Convert.ToHexString gives upper-case hex, and Encoding.Unicode is UTF-16LE. The à and €
        ' make these bytes differ from a UTF-8 encoding, so a hash of the wrong encoding would
        ' fail here.
        Dim expected = "0x" & Convert.ToHexString(MD5.HashData(Encoding.Unicode.GetBytes("Pàssword€")))
        Assert.Equal(expected, CStr(Db("SELECT Password FROM Users WHERE UserId = @p0", u.Id)))

        ' An update with no password keeps the stored hash; a new one replaces it.
        u.Password = ""
        ' Passing the existing Id makes SetUser update the row instead of inserting a new one.
        Assert.Equal(200, u.SetUser(u.Id).StatusCode)
        Assert.Equal(expected, CStr(Db("SELECT Password FROM Users WHERE UserId = @p0", u.Id)))
        u.Password = "nuova"
        Assert.Equal(200, u.SetUser(u.Id).StatusCode)
        ' The old password no longer matches once the new hash replaces it, so login gets 403.
        Assert.Equal(403, New User("IT") With {.Username = "bianchi", .Password = "Pàssword€"}.Login("WEB", UserTypeId.DataBaseLogin).StatusCode)
        Assert.Equal(200, New User("IT") With {.Username = "bianchi", .Password = "nuova"}.Login("WEB", UserTypeId.DataBaseLogin).StatusCode)
    End Sub

    <Fact>
    Public Sub LoginLocksTheAccountOutAfterTooManyFailures()
        ' MaxUserLoginAttempts is process-wide, so it is saved here and put back in Finally.
        ' Otherwise a lower limit would leak into later tests.
        Dim saved = SettingsManager.Login.MaxUserLoginAttempts
        Try
            SettingsManager.Login.MaxUserLoginAttempts = 2
            NewUser("neri", "giusta")
            ' A fresh User is made for each attempt, so no state carries over between calls except
            ' what is in the database.
            Dim attempt = Function(pw As String) New User("IT") With {.Username = "neri", .Password = pw}.Login("WEB", UserTypeId.DataBaseLogin)

            ' A success clears the failures counted so far.
            Assert.Equal(403, attempt("errata").StatusCode)
            Assert.Equal(200, attempt("giusta").StatusCode)
            ' After the success the failure count for "neri" reads 0, so the earlier failure no
            ' longer counts towards the limit.
            Assert.Equal(0, Log.GetLogAttempts("neri").IntNumber)

            ' With the limit at 2, all three wrong passwords still get the plain wrong-credentials
            ' message. The lockout only shows on the next attempt, once three failures are
            ' counted.
            For i = 1 To 3
                Dim r = attempt("errata")
                Assert.Equal(403, r.StatusCode)
                Assert.Equal("Accesso non riuscito: utente o password errati.", r.StatusDescription)
            Next
            Assert.Equal(3, Log.GetLogAttempts("neri").IntNumber)
            ' The right password is now refused with the lock message. Enabled is set to 0 as
            ' well, so the account stays blocked once the failure count changes.
            Dim locked = attempt("giusta")
            Assert.Equal(403, locked.StatusCode)
            Assert.Equal("Troppi tentativi di accesso: account bloccato.", locked.StatusDescription)
            Assert.Equal(0, Db("SELECT Enabled FROM Users WHERE Username = 'neri'"))
        Finally
            ' Restores the setting even when an assertion above throws.
            SettingsManager.Login.MaxUserLoginAttempts = saved
        End Try

        ' A user not yet confirmed is refused with the right password.
        Dim pending As New User("IT") With {.Name = "Anna", .Surname = "Gialli", .Username = "gialli", .Password = "pw", .Mail = "a@b.it",
            .TypeId = UserTypeId.DataBaseLogin, .Description = "", .Phone = "", .Note = "", .Profession = ""}
        ' A NotConfirmed status is accepted on save (200), but login is refused even with the
        ' correct password.
        pending.Status.Id = EnumUserStatus.NotConfirmed
        Assert.Equal(200, pending.SetUser(0).StatusCode)
        Assert.Equal(403, New User("IT") With {.Username = "gialli", .Password = "pw"}.Login("WEB", UserTypeId.DataBaseLogin).StatusCode)
    End Sub

    <Fact>
    Public Sub TokenLoginRefreshesLiveTokensAndPurgesExpiredOnes()
        Dim saved = NewUser("ferri", "pw")
        Dim first As New User("IT") With {.Username = "ferri", .Password = "pw"}
        Assert.Equal(200, first.Login("WEB").StatusCode)
        Dim token = Guid.Parse(first.Token)

        Dim again As New User("IT")
        ' Logging in with an existing token under another app code gives a brand-new token for the
        ' same user, as the next checks show.
        Assert.Equal(200, again.Login("APP", token).StatusCode)
        Assert.Equal(saved.Id, again.Id)
        Assert.Equal("ferri", again.Surname)
        Assert.NotEqual(first.Token, again.Token)
        Assert.Equal(saved.Id, GlobalFunctions.GetUserId(Guid.Parse(again.Token)))
        ' An unknown token maps to user id 0 rather than raising an error.
        Assert.Equal(0, GlobalFunctions.GetUserId(Guid.NewGuid()))

        ' A live token has its last call moved to now.
        Db("UPDATE UsersTokens SET LastCallDate = @p0 WHERE Token = @p1", Date.Now.AddMinutes(-30), token)
        ' Checking a live token also moves its LastCallDate to the present. The next line proves
        ' this because the value was set 30 minutes back.
        Assert.True(GlobalFunctions.IsValidUserToken(token.ToString))
        Assert.True(CDate(Db("SELECT LastCallDate FROM UsersTokens WHERE Token = @p0", token)) > Date.Now.AddMinutes(-1))

        ' Too old since creation, or idle too long: deleted and refused.
        Db("UPDATE UsersTokens SET CreationDate = @p0 WHERE Token = @p1", Date.Now.AddMinutes(-1441), token)
        ' The first token is made 1441 minutes old since creation and the second 1441 minutes
        ' idle, a minute past a full day. Both fall outside what the code accepts.
        Db("UPDATE UsersTokens SET LastCallDate = @p0 WHERE Token = @p1", Date.Now.AddMinutes(-1441), Guid.Parse(again.Token))
        Dim late As New User("IT")
        ' The expired first token is refused with 403 and its own message.
        Dim r = late.Login("APP", token)
        Assert.Equal(403, r.StatusCode)
        Assert.Equal("Token non valido o scaduto.", r.StatusDescription)
        Assert.False(GlobalFunctions.IsValidUserToken(again.Token))
        ' By the end no token row is left for the user, so the expired tokens are deleted, not
        ' just rejected.
        Assert.Equal(0, Db("SELECT COUNT(*) FROM UsersTokens WHERE UserId = @p0", saved.Id))
    End Sub

    <Fact>
    Public Sub LoadUserGivesPermissionsRolesGroupsAndSignature()
        Dim saved = NewUser("verdi", "pw", "MANAGE_REPORTS_MY", "CLOSE_JOB")
        ' The roles are written directly with SetToUser, apart from the permissions, which came
        ' through the group level.
        Assert.Equal(200, RoleList(2, 7).SetToUser(saved.Id).StatusCode)
        Dim png = PngBytes(30, 20, Drawing.Color.Blue)
        ' The signature is kept as a zipped attachment. Its id alone is stored on the user, and
        ' LoadUser must unzip it to give back the same PNG bytes.
        Assert.Equal(200, saved.UpdateSignatureAttachmentId(NewAttachment("firma.png", png)).StatusCode)
        Assert.Equal(200, saved.SetNewToken("WEB").StatusCode)

        Dim u As New User("IT")
        ' GetUserId resolves only the id from the token. LoadUser then fills in the rest of the
        ' profile.
        Assert.Equal(200, u.GetUserId(saved.Token).StatusCode)
        Assert.Equal(saved.Id, u.Id)
        Assert.Equal(200, u.LoadUser().StatusCode)
        Assert.Equal("verdi@example.com", u.Mail)
        Assert.Equal(EnumUserStatus.Active, u.Status.Id)
        Assert.Equal("Attivo", u.Status.Description)
        Assert.True(u.HasPermission("CLOSE_JOB"))
        Assert.False(u.HasPermission("APP_ADMIN"))
        ' Sorted before comparing, because the load order of permissions and roles is not part of
        ' what is checked.
        Assert.Equal({"CLOSE_JOB", "MANAGE_REPORTS_MY"}, u.Permissions.Select(Function(p) p.Code).OrderBy(Function(c) c))
        Assert.Equal({2, 7}, u.Roles.Items.Select(Function(x) x.Id).OrderBy(Function(x) x))
        ' The roles survive a DataContractSerializer round trip, which is what a service client
        ' receives.
        Assert.Equal({2, 7}, ThroughService(u).Roles.Items.Select(Function(x) x.Id).OrderBy(Function(x) x))
        Assert.Equal("G_verdi", u.Groups.Items.Single().Code)
        Assert.Equal("L_verdi", u.Groups.Items.Single().Levels.Single().Description)
        Assert.Equal(Convert.ToBase64String(png), u.SignatureBase64)
    End Sub

    <Fact>
    Public Sub MistakesTheCodeChecksGiveItsOwnErrors()
        Dim unknown As New User("IT") With {.Id = 999}
        Assert.Equal("User not found", unknown.LoadUser().StatusDescription)
        ' A User with no Id fails with 500 rather than the not-found message that an unknown Id
        ' gets.
        Assert.Equal(500, New User("IT").LoadUser().StatusCode)

        ' A surname of only spaces counts as not filled. Password, Description and the other text
        ' fields are left unset, and CheckField still passes once the surname is given.
        Dim u As New User("IT") With {.Name = "Luca", .Surname = " ", .Username = "x", .Mail = "x@y.it", .TypeId = UserTypeId.DataBaseLogin}
        u.Status.Id = EnumUserStatus.Active
        Assert.Equal("Cognome utente non compilato.", u.CheckField().StatusDescription)
        u.Surname = "Blu"
        Assert.Equal(200, u.CheckField().StatusCode)
        ' 99 is not one of the statuses the code recognises.
        u.Status.Id = 99
        Assert.Equal("Lo stato utente non è corretto.", u.CheckField().StatusDescription)

        NewUser("doppio", "pw")
        ' The surrounding spaces are ignored when usernames are compared, so " doppio " clashes
        ' with "doppio" and the save gets 400.
        Dim twin = New User("IT") With {.Name = "B", .Surname = "B", .Username = " doppio ", .Password = "pw", .Mail = "b@b.it",
            .TypeId = UserTypeId.DataBaseLogin, .Description = "", .Phone = "", .Note = "", .Profession = ""}
        Dim r = twin.SetUser(0)
        Assert.Equal(400, r.StatusCode)
        Assert.Equal("Username già in uso.", r.StatusDescription)

        ' The language code is validated before the unknown user Id matters, so the message is
        ' about the code.
        Assert.Equal("Codice lingua non valido.", unknown.SetLanguage(" ").StatusDescription)
        Assert.Equal("Ruolo non trovato", New UserRole With {.Id = 999}.Load().StatusDescription)
        ' DeleteRole returns an object whose Status carries the result. A role with the default Id
        ' is refused before anything is deleted.
        Assert.Equal("Id non valido", New UserRole().DeleteRole().Status.StatusDescription)
    End Sub

    <Fact>
    Public Sub SetUserSavesGroupsAndRolesAndReplacesThem()
        Dim other = NewUser("sartori", "pw", "OPEN_JOB")
        ' Description is left unset, as no load fills it.
        Dim u As New User("IT") With {.Name = "Elena", .Surname = "Conti", .Username = "conti", .Password = "pw", .Mail = "e@c.it",
            .TypeId = UserTypeId.DataBaseLogin, .Phone = "", .Note = "", .Profession = "Geometra", .Roles = RoleList(2, 4)}
        u.Status.Id = EnumUserStatus.Active
        ' Db returns Object, and the implicit conversion turns it into an Integer level id taken
        ' from another user's group.
        Dim sartoriLevel As Integer = Db("SELECT GroupLevelId FROM GroupsLevels WHERE Description = 'L_sartori'")
        ' Level 1 belongs to the SuperAdmin group (see the group list test below). It is paired
        ' here with an ordinary level so that the resave can show which one survives.
        u.Groups.Items.Add(New UserGroup With {.Id = 1, .Levels = {New UserGroupLevel With {.Id = 1}, New UserGroupLevel With {.Id = sartoriLevel}}.ToList})
        Assert.Equal(200, u.SetUser(0).StatusCode)
        Assert.True(u.Id > 0)
        Assert.Equal("Geometra", CStr(Db("SELECT Profession FROM Users WHERE UserId = @p0", u.Id)))
        Assert.Equal(2, Db("SELECT COUNT(*) FROM UsersRoles WHERE UserId = @p0", u.Id))
        Assert.Equal(2, Db("SELECT COUNT(*) FROM UsersGroupsLevels WHERE UserId = @p0", u.Id))

        ' Saving again replaces roles and levels, except the SuperAdmin level, which stays.
        u.Roles = RoleList(4, 9)
        u.Groups.Items.Clear()
        u.Surname = "Conti Rossi"
        Assert.Equal(200, u.SetUser(u.Id).StatusCode)
        Assert.Equal("Conti Rossi", CStr(Db("SELECT Surname FROM Users WHERE UserId = @p0", u.Id)))
        ' 4 + 9 = 13. A sum of 13 over the rows shows that role 2 was removed and role 9 added,
        ' not appended to the old set.
        Assert.Equal(13, Db("SELECT SUM(RoleId) FROM UsersRoles WHERE UserId = @p0", u.Id))
        ' Only level 1 stays although the groups were cleared, while sartori's level is removed.
        Assert.Equal(1, Db("SELECT GroupLevelId FROM UsersGroupsLevels WHERE UserId = @p0", u.Id))
        Assert.Equal(1, Db("SELECT COUNT(*) FROM UsersGroupsLevels WHERE UserId = @p0", u.Id))

        ' The first argument is a user id left out of the check, so a user's own username is not a
        ' clash. With 0 excluded, "conti " matches despite the trailing space.
        Assert.False(u.IsUsernameAlreadyUsed(u.Id, "conti"))
        Assert.True(u.IsUsernameAlreadyUsed(0, "conti "))
        Db("UPDATE Users SET Domain_Username = 'DOM\econti' WHERE UserId = @p0", u.Id)
        Assert.False(u.IsDomainUsernameAlreadyUsed(u.Id, "DOM\econti"))
        ' The domain username is found as used when checked on behalf of another user, and not
        ' when the owner's own id is excluded.
        Assert.True(u.IsDomainUsernameAlreadyUsed(other.Id, "DOM\econti"))
        Assert.False(u.IsDomainUsernameAlreadyUsed(0, "DOM\altro"))
    End Sub

    <Fact>
    Public Sub PreferencesAndAccountAreSaved()
        Dim u = NewUser("galli", "pw"), neighbour = NewUser("gallo", "pw")
        ' Spaces and quotes are stripped and the code is upper-cased, so " 'en' " is stored as
        ' "EN".
        Assert.Equal(200, u.SetLanguage(" 'en' ").StatusCode)
        Assert.Equal(200, u.SetRefreshInterval(45).StatusCode)
        Dim reloaded As New User("IT") With {.Id = u.Id}
        Assert.Equal(200, reloaded.LoadUser().StatusCode)
        Assert.Equal({"EN", "45"}, {reloaded.Language, CStr(reloaded.RefreshInterval)})

        ' A user with no CloudViewMode stored gets KiteBlue. The stored value 20 reads back as
        ' CaltadexView, and an unknown user gives 0.
        Assert.Equal(CloudViewModeEnum.KiteBlue, User.GetCloudViewMode(u.Id))
        Db("UPDATE Users SET CloudViewMode = 20 WHERE UserId = @p0", u.Id)
        Assert.Equal(CloudViewModeEnum.CaltadexView, User.GetCloudViewMode(u.Id))
        Assert.Equal(0, User.GetCloudViewMode(999))

        ' Any id is stored as it is. 77 does not have to be an existing attachment.
        Assert.Equal(200, u.UpdateSignatureAttachmentId(77).StatusCode)
        Assert.Equal(77, Db("SELECT SignatureAttachmentId FROM Users WHERE UserId = @p0", u.Id))
        Assert.Equal(200, User.DeleteSignatureAttachmentId(u.Id).StatusCode)
        Assert.IsType(Of DBNull)(Db("SELECT SignatureAttachmentId FROM Users WHERE UserId = @p0", u.Id))

        ' Only the exact username is disabled. The similar "gallo" keeps Enabled = 1.
        Assert.Equal(200, u.DisableUser("galli").StatusCode)
        Assert.Equal(0, Db("SELECT Enabled FROM Users WHERE UserId = @p0", u.Id))
        Assert.Equal(1, Db("SELECT Enabled FROM Users WHERE UserId = @p0", neighbour.Id))
    End Sub

    <Fact>
    Public Sub UserListPagesAndOrdersUsersWithTheirRolesAndOccupation()
        ' The "zz" surname prefix lets the Surname filter below match just these three users among
        ' all those the other tests create.
        Dim a = NewUser("zzAlfa", "pw"), b = NewUser("zzBeta", "pw"), c = NewUser("zzGamma", "pw")
        RoleList(2, 4).SetToUser(b.Id)
        RoleList(9).SetToUser(c.Id)
        ' Each site runs for a year. Ponte runs from 2024-03-01 to 2025-03-01 and Galleria from
        ' 2024-05-01 to 2025-05-01, until Galleria's end is cleared below.
        Dim s1 = NewSite("Ponte", New Date(2024, 3, 1)), s2 = NewSite("Galleria", New Date(2024, 5, 1))
        AddSiteRole(s1, b.Id, 2)
        AddSiteRole(s1, b.Id, 4)
        AddSiteRole(s2, b.Id, 2)
        Db("UPDATE BuildingSites SET EndDate = NULL WHERE BuildingSiteId = @p0", s2)

        ' Surname descending with pages of 2 gives Gamma and Beta on page 1, while TotalItems
        ' still counts all three matches.
        Dim page As New PaginationClass With {.Page = 1, .PageSize = 2, .OrderField = "surname", .OrderAsc = False}
        Dim list As New UserList("IT")
        Assert.Equal(200, list.Load(New UserList_SearchParameters With {.Surname = "zz", .LoadAlsoUserOccupation = True}, page).StatusCode)
        Assert.Equal(3, list.TotalItems)
        Assert.Equal({"zzGamma", "zzBeta"}, list.Items.Select(Function(x) x.Surname))
        Assert.Equal({2, 4}, list.Items(1).Roles.Items.Select(Function(x) x.Id).OrderBy(Function(x) x))
        Assert.Equal("ADL", list.Items(1).Roles.Items.Single(Function(x) x.Id = 4).Code)
        ' OccupationItems lines up with Items, so index 1 is zzBeta.
        Dim occ = list.OccupationItems(1)
        ' Two roles on Ponte count as one site, so Beta is on 2 sites. Its latest end date is
        ' Ponte's 2025-03-01, because Galleria's NULL end is skipped.
        Assert.Equal(2, occ.BuildingSitesNumber)
        Assert.Equal(New Date?(New Date(2024, 3, 1)), occ.BuildingSitesMinStartDate)
        Assert.Equal(New Date?(New Date(2025, 3, 1)), occ.BuildingSitesMaxEndDate)
        Assert.Equal(0, list.OccupationItems(0).BuildingSitesNumber)

        ' "Mail" is not an accepted order field. Load rewrites it to "NAME" on the caller's
        ' PaginationClass, and page 2 of 3 with a page size of 2 holds 1 user.
        page = New PaginationClass With {.Page = 2, .PageSize = 2, .OrderField = "Mail", .OrderAsc = True}
        list = New UserList("IT")
        Assert.Equal(200, list.Load(New UserList_SearchParameters With {.Surname = "zz"}, page).StatusCode)
        Assert.Equal("NAME", page.OrderField)
        Assert.Equal(3, list.TotalItems)
        Assert.Equal(1, list.Items.Count)

        ' Filters on a role and on a site.
        list = New UserList("IT")
        Dim byRole As New UserList_SearchParameters With {.Surname = "zz", .Roles = RoleList(9)}
        Assert.Equal(200, list.Load(byRole, New PaginationClass With {.OrderField = "NAME"}).StatusCode)
        Assert.Equal(c.Id, list.Items.Single().Id)
        list = New UserList("IT")
        ' No surname filter is set here, so zzBeta must be the only user with any role on
        ' Galleria.
        Assert.Equal(200, list.Load(New UserList_SearchParameters With {.BuildingSiteId = s2}, New PaginationClass With {.OrderField = "NAME"}).StatusCode)
        Assert.Equal(b.Id, list.Items.Single().Id)
    End Sub

    <Fact>
    Public Sub RolesAreSavedLoadedListedAndGuardedOnDelete()
        Dim role As New UserRole With {.Code = "GEO", .Description = "Geologo", .Cost = 12.5, .CalendarDateCategoryId = 20}
        Assert.Equal(200, role.SetRole().StatusCode)
        ' SetRole fills the new Id on insert. The second call, with the Id already set, updates
        ' the same row.
        Assert.True(role.Id > 10)
        role.Cost = 40
        Assert.Equal(200, role.SetRole().StatusCode)
        Dim loaded As New UserRole With {.Id = role.Id}
        Assert.Equal(200, loaded.Load().StatusCode)
        Assert.Equal("Geologo", loaded.Description)
        Assert.Equal(40.0, loaded.Cost)
        Assert.Equal(20, CInt(loaded.CalendarDateCategoryId))

        Dim all As New UserRoleList
        ' TotalItems counts every role, the preset ones plus GEO, while Items holds only the first
        ' page of 3. GEO's cost of 40 puts it first in descending order.
        Assert.Equal(200, all.Load(New UserRoleList_SearchParameters, New PaginationClass With {.Page = 1, .PageSize = 3, .OrderField = "Cost", .OrderAsc = False}).StatusCode)
        Assert.Equal(8, all.TotalItems)
        Assert.Equal(role.Id, all.Items(0).Id)
        Assert.Equal(3, all.Items.Count)

        Dim u = NewUser("moro", "pw")
        Assert.Equal(200, RoleList(role.Id, 5).SetToUser(u.Id).StatusCode)
        Assert.Equal(200, u.SetNewToken("WEB").StatusCode)
        Dim mine As New UserRoleList
        ' The token limits the list to that user's roles. "geo" matches "Geologo" but not role 5,
        ' so one role is left.
        Assert.Equal(200, mine.Load(New UserRoleList_SearchParameters With {.Token = u.Token, .Description = "geo"}, New PaginationClass).StatusCode)
        Assert.Equal(role.Id, mine.Items.Single().Id)
        mine = New UserRoleList
        Assert.Equal(200, mine.Load(New UserRoleList_SearchParameters With {.UserId = u.Id}, New PaginationClass).StatusCode)
        Assert.Equal({role.Id, 5}, mine.Items.Select(Function(x) x.Id).OrderByDescending(Function(x) x))

        ' Deleting a role still assigned to a user is refused with 500. The role is removed only
        ' after SetToUser replaces the user's roles with role 5 alone.
        Dim inUse = role.DeleteRole()
        Assert.Equal(500, inUse.Status.StatusCode)
        Assert.StartsWith("Per poter rimuovere questo ruolo utente", inUse.Status.StatusDescription)
        Assert.Equal(200, RoleList(5).SetToUser(u.Id).StatusCode)
        Assert.Equal(200, role.DeleteRole().Status.StatusCode)
        Assert.Equal(0, Db("SELECT COUNT(*) FROM Roles WHERE RoleId = @p0", role.Id))
    End Sub

    <Fact>
    Public Sub PermissionsAndGroupsAreListedTranslatedAndSet()
        Dim perms As New UserPermissionList("EN")
        Assert.Equal(200, perms.Load().StatusCode)
        ' The English list has 13 permissions, with APP_ADMIN first. The descriptions come
        ' translated for the language given to the list.
        Assert.Equal(13, perms.Permissions.Count)
        Assert.Equal("APP_ADMIN", perms.Permissions(0).Code)
        Assert.Equal("Job closing", perms.Permissions.Single(Function(p) p.Code = "CLOSE_JOB").Description)
        Dim italian As New UserPermissionList("IT")
        Assert.Equal(200, italian.Load().StatusCode)
        Assert.Equal("Unione commesse", italian.Permissions.Single(Function(p) p.Id = 6).Description)

        Dim groups As New UserGroupsPermissionList("EN")
        Assert.Equal(200, groups.Load().StatusCode)
        Assert.Equal({"Administration", "Reports", "Jobs and building sites"}, groups.Groups.Select(Function(g) g.Description))
        ' The third group, "Jobs and building sites", holds permissions 4, 5, 6, 12 and 13.
        Assert.Equal({4, 5, 6, 12, 13}, groups.Groups(2).Permissions.Select(Function(p) p.Id).OrderBy(Function(x) x))

        Dim u = NewUser("costa", "pw", "OPEN_JOB")
        Dim all As New UserGroup_List
        Assert.Equal(200, all.GetGroups().StatusCode)
        Assert.Equal(1, all.Items.Single(Function(g) g.Code = "SuperAdmin").Levels.Single().Id)
        Assert.Equal("L_costa", all.Items.Single(Function(g) g.Code = "G_costa").Levels.Single().Description)
        ' Every loaded group, SuperAdmin included, is given to the user through its levels, which
        ' is how APP_ADMIN appears after the reload.
        Assert.Equal(200, all.SetToUser(u.Id).StatusCode)
        Dim reloaded As New User("IT") With {.Id = u.Id}
        reloaded.LoadUser()
        Assert.True(reloaded.HasPermission("APP_ADMIN"))

        ' IsUserAdministrator is not decided by the group-level APP_ADMIN granted above. A direct
        ' JOIN_USERS_PERMISSIONS row for permission 1 makes it true.
        Assert.False(GlobalFunctions.IsUserAdministrator(u.Id))
        Db("INSERT INTO JOIN_USERS_PERMISSIONS (User_Id, Permission_Id) VALUES (@p0, 1)", u.Id)
        Assert.True(GlobalFunctions.IsUserAdministrator(u.Id))
    End Sub

End Class
