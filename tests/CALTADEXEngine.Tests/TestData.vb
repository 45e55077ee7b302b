Imports System.Drawing
Imports System.IO

''' <summary>
''' Rows the tests start from. Users go through User.SetUser; sites and stored files, which the
''' library only reads, are written directly.
''' </summary>
Public Module TestData

    ''' <summary>
    ''' An active database-login user; permissionCodes are granted through a group level of its own.
    ''' </summary>
    Public Function NewUser(username As String, password As String, ParamArray permissionCodes() As String) As User
        Dim u As New User("IT") With {.Name = "Mario", .Surname = username, .Username = username, .Password = password,
            .Mail = username & "@example.com", .TypeId = UserTypeId.DataBaseLogin, .Description = "", .Phone = "", .Note = "", .Profession = ""}
        u.Status.Id = EnumUserStatus.Active
        Assert.Equal(200, u.SetUser(0).StatusCode)
        If permissionCodes.Length > 0 Then
            Dim group = DatabaseFixture.Exec("INSERT INTO Groups (Code, Description) VALUES (@p0, @p0); SELECT @@IDENTITY", "G_" & username)
            Dim level = DatabaseFixture.Exec("INSERT INTO GroupsLevels (GroupId, ProfileLevel, Description) VALUES (@p0, 1, @p1); SELECT @@IDENTITY", group, "L_" & username)
            For Each code In permissionCodes
                DatabaseFixture.Exec("INSERT INTO GroupsLevelsPermissions (GroupLevelId, PermissionId) SELECT @p0, permission_id FROM permissions WHERE code = @p1", level, code)
            Next
            DatabaseFixture.Exec("INSERT INTO UsersGroupsLevels (UserId, GroupLevelId) VALUES (@p0, @p1)", u.Id, level)
        End If
        Return u
    End Function

    ''' <summary>
    ''' Runs action while the database can't be opened (its folder is missing), then points back at it.
    ''' </summary>
    Public Function WithoutDatabase(action As Func(Of SSTools.LogHelper.ResponseInfo)) As SSTools.LogHelper.ResponseInfo
        Dim database = SettingsManager.ConnectionStrings.CALTADEX2_0
        SettingsManager.ConnectionStrings.CALTADEX2_0 = "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "caltadex.db")
        Try
            Return action()
        Finally
            SettingsManager.ConnectionStrings.CALTADEX2_0 = database
        End Try
    End Function

    ''' <summary>
    ''' What a service client receives: the value written and read back by the data contract serializer.
    ''' </summary>
    Public Function ThroughService(Of T)(value As T) As T
        Dim serializer As New Runtime.Serialization.DataContractSerializer(GetType(T))
        Using ms As New IO.MemoryStream
            serializer.WriteObject(ms, value)
            ms.Position = 0
            Return CType(serializer.ReadObject(ms), T)
        End Using
    End Function

    ''' <summary>
    ''' A new token of the user, as a login gives one.
    ''' </summary>
    Public Function TokenOf(u As User) As String
        Assert.Equal(200, u.SetNewToken("APP").StatusCode)
        Return u.Token
    End Function

    ''' <summary>
    ''' A building site running from startDate for a year; returns its id.
    ''' </summary>
    Public Function NewSite(description As String, startDate As Date, Optional cloudPath As String = "") As Integer
        Return DatabaseFixture.Exec("INSERT INTO BuildingSites (Description, DescriptionShort, StartDate, EndDate, JobCode, REL, ODL, ContractCode, Location, CloudBSPath) " &
            "VALUES (@p0, @p1, @p2, @p3, 'JC-1', 'REL-1', 'ODL-1', 'CC-1', 'Milano', @p4); SELECT @@IDENTITY",
            description, Left(description, 20), startDate, startDate.AddYears(1), cloudPath)
    End Function

    ''' <summary>
    ''' Gives the user a role (a Roles id) on the site.
    ''' </summary>
    Public Sub AddSiteRole(siteId As Integer, userId As Integer, roleId As Integer)
        DatabaseFixture.Exec("INSERT INTO UsersBuildingSiteRoles (BuildingSiteId, UserId, RoleId) VALUES (@p0, @p1, @p2)", siteId, userId, roleId)
    End Sub

    ''' <summary>
    ''' A stored file: an Attachments row and its zip under CustomPaths.Attachment; returns its id.
    ''' </summary>
    Public Function NewAttachment(fileName As String, content As Byte(), Optional description As String = "") As Integer
        Dim zipName = Guid.NewGuid().ToString("N") & ".zip"
        Dim zip = GlobalFunctions.CreateZipFromMemoryStream({New MemoryStream(content)}, {fileName})
        File.WriteAllBytes(Path.Combine(SettingsManager.CustomPaths.Attachment, zipName), zip.ToArray())
        Return DatabaseFixture.Exec("INSERT INTO Attachments (Description, FileName, ZipName) VALUES (@p0, @p1, @p2); SELECT @@IDENTITY", description, fileName, zipName)
    End Function

    ''' <summary>
    ''' A PNG picture of one colour with a black diagonal.
    ''' </summary>
    Public Function PngBytes(width As Integer, height As Integer, colour As Color) As Byte()
        Using bmp As New Bitmap(width, height), g = Graphics.FromImage(bmp), ms As New MemoryStream()
            g.Clear(colour)
            g.DrawLine(Pens.Black, 0, 0, width, height)
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

End Module
