-- Database schema of CALTADEX.Engine (SQL Server, case-insensitive collation). Batches are separated by GO.

-- Lookups

CREATE TABLE [dbo].[LANGUAGES] (
    [Language_Code] nvarchar(10) NOT NULL PRIMARY KEY,
    [Description] nvarchar(50) NOT NULL
)
GO

-- Texts returned by fnGetText, one per id and language.
CREATE TABLE [dbo].[TEXTS] (
    [Text_Id] int NOT NULL,
    [Language_Code] nvarchar(10) NOT NULL,
    [Text] nvarchar(max) NOT NULL,
    CONSTRAINT [PK_TEXTS] PRIMARY KEY ([Text_Id], [Language_Code])
)
GO

CREATE TABLE [dbo].[Settings] (
    [Code] nvarchar(50) NOT NULL PRIMARY KEY,
    [Description] nvarchar(200) NOT NULL,
    [Value] nvarchar(max) NOT NULL,
    [Required] bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[CloudPaths] (
    [CloudPathId] int NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NOT NULL,
    [Description] nvarchar(200) NOT NULL,
    [Path] nvarchar(500) NOT NULL,
    [Order] int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[UsersStatus] (
    [StatusId] int NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NOT NULL
)
GO

-- BuildingSiteId and InsertDate are the names the status list sorts by.
CREATE TABLE [dbo].[BuildingSitesStatus] (
    [StatusId] int NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NOT NULL,
    [BuildingSiteId] AS ([StatusId]),
    [InsertDate] datetime NULL DEFAULT (getdate())
)
GO

CREATE TABLE [dbo].[PhasesStatus] (
    [StatusId] int NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NOT NULL,
    [Color] nvarchar(20) NOT NULL,
    [Order] int NOT NULL
)
GO

CREATE TABLE [dbo].[CalendarDatesCategories] (
    [DateCategoryId] int NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NOT NULL
)
GO

CREATE TABLE [dbo].[CalendarDatesType] (
    [DateTypeId] int NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NOT NULL
)
GO

CREATE TABLE [dbo].[Weather] (
    [WeatherId] int NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NOT NULL
)
GO

-- Users and security

CREATE TABLE [dbo].[Users] (
    [UserId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [user_id] AS ([UserId]),
    [Name] nvarchar(100) NULL,
    [Surname] nvarchar(100) NULL,
    [Username] nvarchar(100) NULL,
    [Password] nvarchar(200) NULL,
    [EMail] nvarchar(200) NULL,
    [Phone] nvarchar(50) NULL,
    [Note] nvarchar(max) NULL,
    [StatusId] int NOT NULL DEFAULT (10),
    [EmailUsername] nvarchar(200) NULL,
    [EmailPassword] nvarchar(200) NULL,
    [CarsId] int NULL,
    [Profession] nvarchar(200) NULL,
    [CloudViewMode] int NOT NULL DEFAULT (10),
    [SignatureAttachmentId] int NULL,
    [Enabled] int NOT NULL DEFAULT (1),
    [Domain_Username] nvarchar(200) NULL,
    [Language] nvarchar(10) NULL,
    [Refresh_Interval] int NULL
)
GO

CREATE TABLE [dbo].[UsersTokens] (
    [Token] uniqueidentifier NOT NULL PRIMARY KEY,
    [UserId] int NOT NULL,
    [AppCode] nvarchar(100) NULL,
    [CreationDate] datetime NOT NULL DEFAULT (getdate()),
    [LastCallDate] datetime NOT NULL DEFAULT (getdate())
)
GO

CREATE TABLE [dbo].[Roles] (
    [RoleId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(200) NOT NULL,
    [Code] nvarchar(20) NOT NULL,
    [Cost] float NOT NULL DEFAULT (0),
    [CalendarDateCategoryId] int NOT NULL DEFAULT (10)
)
GO

-- The foreign key makes deleting a role in use fail with error 547 (UserRole.DeleteRole).
CREATE TABLE [dbo].[UsersRoles] (
    [UserId] int NOT NULL,
    [RoleId] int NOT NULL,
    CONSTRAINT [PK_UsersRoles] PRIMARY KEY ([UserId], [RoleId]),
    CONSTRAINT [FK_UsersRoles_Roles] FOREIGN KEY ([RoleId]) REFERENCES [dbo].[Roles]([RoleId])
)
GO

CREATE TABLE [dbo].[Groups] (
    [GroupId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NOT NULL,
    [Description] nvarchar(200) NULL
)
GO

CREATE TABLE [dbo].[GroupsLevels] (
    [GroupLevelId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupId] int NOT NULL,
    [ProfileLevel] int NOT NULL DEFAULT (1),
    [Description] nvarchar(200) NULL
)
GO

CREATE TABLE [dbo].[UsersGroupsLevels] (
    [UserId] int NOT NULL,
    [GroupLevelId] int NOT NULL,
    CONSTRAINT [PK_UsersGroupsLevels] PRIMARY KEY ([UserId], [GroupLevelId])
)
GO

CREATE TABLE [dbo].[permissions] (
    [permission_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [code] nvarchar(100) NOT NULL,
    [description_id] int NULL,
    [description] nvarchar(500) NULL,
    [ORDER] int NOT NULL DEFAULT (0)
)
GO

-- Permissions granted by a group level (read by fnUser_Permissions).
CREATE TABLE [dbo].[GroupsLevelsPermissions] (
    [GroupLevelId] int NOT NULL,
    [PermissionId] int NOT NULL,
    CONSTRAINT [PK_GroupsLevelsPermissions] PRIMARY KEY ([GroupLevelId], [PermissionId])
)
GO

CREATE TABLE [dbo].[PERMISSIONS_GROUPS] (
    [Permissions_Group_Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [description_id] int NULL,
    [description] nvarchar(500) NULL,
    [order] int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [dbo].[JOIN_PERMISSIONS_PERMISSIONS_GROUPS] (
    [Permission_Id] int NOT NULL,
    [Permissions_Group_Id] int NOT NULL,
    CONSTRAINT [PK_JOIN_PERMISSIONS_PERMISSIONS_GROUPS] PRIMARY KEY ([Permission_Id], [Permissions_Group_Id])
)
GO

CREATE TABLE [dbo].[JOIN_USERS_PERMISSIONS] (
    [User_Id] int NOT NULL,
    [Permission_Id] int NOT NULL,
    CONSTRAINT [PK_JOIN_USERS_PERMISSIONS] PRIMARY KEY ([User_Id], [Permission_Id])
)
GO

CREATE TABLE [dbo].[LOGS] (
    [log_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LogType] int NOT NULL,
    [UserId] int NULL,
    [Date] datetime NOT NULL DEFAULT (getdate()),
    [Note] nvarchar(max) NULL
)
GO

CREATE TABLE [dbo].[PhoneSubscriptions] (
    [UserId] int NOT NULL,
    [KEY] nvarchar(500) NOT NULL,
    [DeviceType] nvarchar(20) NOT NULL,
    [Subscribed] bit NOT NULL DEFAULT (1),
    [SubscribedData] datetime NULL DEFAULT (getdate())
)
GO

-- Registry

CREATE TABLE [dbo].[Contacts] (
    [ContactId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BusinessName] nvarchar(200) NOT NULL,
    [Office] nvarchar(200) NOT NULL
)
GO

CREATE TABLE [dbo].[WorkCenters] (
    [WorkCenterId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NOT NULL,
    [Description] nvarchar(200) NOT NULL,
    [Color] nvarchar(20) NOT NULL
)
GO

CREATE TABLE [dbo].[Vehicles] (
    [VehicleId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(200) NOT NULL,
    [FatherVehicle] int NULL,
    [Status] int NOT NULL DEFAULT (1),
    [InsertDate] datetime NULL DEFAULT (getdate())
)
GO

CREATE TABLE [dbo].[Labors] (
    [LaborId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(200) NOT NULL,
    [Status] int NOT NULL DEFAULT (1)
)
GO

CREATE TABLE [dbo].[Phases] (
    [PhaseId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(200) NOT NULL,
    [Order] int NOT NULL DEFAULT (0),
    [Active] bit NOT NULL DEFAULT (1)
)
GO

CREATE TABLE [dbo].[Attachments] (
    [AttachmentId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(500) NULL,
    [FileName] nvarchar(500) NULL,
    [ZipName] nvarchar(500) NULL
)
GO

-- Building sites

CREATE TABLE [dbo].[BuildingSites] (
    [BuildingSiteId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(500) NOT NULL,
    [DescriptionShort] nvarchar(100) NOT NULL,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [InsertDate] datetime NULL DEFAULT (getdate()),
    [StatusId] int NOT NULL DEFAULT (1),
    [CustomerId] int NULL,
    [EnterpriseId] int NULL,
    [JobCode] nvarchar(100) NULL,
    [ContractCode] nvarchar(100) NULL,
    [REL] nvarchar(100) NULL,
    [ODL] nvarchar(100) NULL,
    [Location] nvarchar(200) NULL,
    [Notes] nvarchar(max) NULL,
    [Amount] numeric(18,2) NULL,
    [WorkCenterId] int NULL,
    [GPSCoord] int NOT NULL DEFAULT (0),
    [GPSCoordString] nvarchar(200) NULL,
    [AvailableDays] numeric(10,2) NOT NULL DEFAULT (0),
    [SpentDays] numeric(10,2) NOT NULL DEFAULT (0),
    [CountedDays] numeric(10,2) NOT NULL DEFAULT (0),
    [Progress] float NOT NULL DEFAULT (0),
    [CloudBSPath] nvarchar(500) NULL,
    [CloudPSCPath] nvarchar(500) NULL
)
GO

CREATE TABLE [dbo].[BuildingSitesPhases] (
    [BuildingSiteId] int NOT NULL,
    [PhaseId] int NOT NULL,
    [PhaseStatusId] int NOT NULL,
    CONSTRAINT [PK_BuildingSitesPhases] PRIMARY KEY ([BuildingSiteId], [PhaseId])
)
GO

CREATE TABLE [dbo].[BuildingSitesAttachments] (
    [BuildingSiteId] int NOT NULL,
    [AttachmentId] int NOT NULL,
    CONSTRAINT [PK_BuildingSitesAttachments] PRIMARY KEY ([BuildingSiteId], [AttachmentId])
)
GO

CREATE TABLE [dbo].[BuildingSitesSubContractors] (
    [BuildingSiteId] int NOT NULL,
    [ContactId] int NOT NULL,
    CONSTRAINT [PK_BuildingSitesSubContractors] PRIMARY KEY ([BuildingSiteId], [ContactId])
)
GO

-- Roles of a user on a site; the foreign key guards role deletion as for UsersRoles.
CREATE TABLE [dbo].[UsersBuildingSiteRoles] (
    [BuildingSiteId] int NOT NULL,
    [UserId] int NOT NULL,
    [RoleId] int NOT NULL,
    CONSTRAINT [PK_UsersBuildingSiteRoles] PRIMARY KEY ([BuildingSiteId], [UserId], [RoleId]),
    CONSTRAINT [FK_UsersBuildingSiteRoles_Roles] FOREIGN KEY ([RoleId]) REFERENCES [dbo].[Roles]([RoleId])
)
GO

-- Day value of a user on a site (BuildingSiteId 0 is written for entries without a site).
CREATE TABLE [dbo].[BuildingSitesWorkUserTime] (
    [BuildingSiteId] int NOT NULL,
    [WorkDate] date NOT NULL,
    [UserId] int NOT NULL,
    [WorkedMinutes] int NOT NULL DEFAULT (0),
    [DayValue] numeric(5,2) NOT NULL DEFAULT (0),
    CONSTRAINT [PK_BuildingSitesWorkUserTime] PRIMARY KEY ([BuildingSiteId], [WorkDate], [UserId])
)
GO

-- GroupReferenceId is the BuildingSiteId of the site the chat belongs to.
CREATE TABLE [dbo].[Chat] (
    [ChatId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupReferenceId] int NOT NULL
)
GO

-- Calendar

CREATE TABLE [dbo].[CalendarDates] (
    [DateId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(500) NOT NULL,
    [UserId] int NOT NULL,
    [DateFrom] datetime NULL,
    [DateTo] datetime NULL,
    [FullDay] bit NOT NULL DEFAULT (0),
    [InsertDate] datetime NULL,
    [InsertUserId] int NULL,
    [DateTypeId] int NOT NULL,
    [BuildingSiteId] int NULL,
    [InProgress] bit NOT NULL DEFAULT (0),
    [DateCategoryId] int NOT NULL,
    [RoleId] int NULL
)
GO

CREATE TABLE [dbo].[CalendarDatesParticipants] (
    [DateId] int NOT NULL,
    [UserId] int NOT NULL,
    CONSTRAINT [PK_CalendarDatesParticipants] PRIMARY KEY ([DateId], [UserId])
)
GO

-- Reports

CREATE TABLE [dbo].[Reports] (
    [ReportId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InsertDate] datetime NOT NULL DEFAULT (getdate()),
    [BuildingSiteId] int NOT NULL,
    [UserId] int NOT NULL,
    [ReportNumber] int NOT NULL,
    [ReportDate] datetime NOT NULL,
    [InspectionDescription] nvarchar(max) NOT NULL,
    [NonCompliance] bit NOT NULL DEFAULT (0),
    [NonComplianceDescription] nvarchar(max) NOT NULL,
    [NonComplianceRestoreNote] nvarchar(max) NOT NULL,
    [VerificationCard] bit NOT NULL DEFAULT (0),
    [VerificationCardNumber] int NOT NULL DEFAULT (0),
    [PhaseId] int NULL,
    [ReportStatusId] int NOT NULL DEFAULT (10),
    [WeatherId] int NULL
)
GO

CREATE TABLE [dbo].[ReportsOperators] (
    [ReportId] int NOT NULL,
    [Name] nvarchar(200) NOT NULL,
    [Company] nvarchar(200) NOT NULL
)
GO

CREATE TABLE [dbo].[ReportsVehicles] (
    [ReportId] int NOT NULL,
    [VehicleId] int NOT NULL,
    [Quantity] int NOT NULL
)
GO

CREATE TABLE [dbo].[ReportsLabors] (
    [ReportId] int NOT NULL,
    [LaborId] int NOT NULL,
    [Quantity] int NOT NULL
)
GO

CREATE TABLE [dbo].[ReportsAttachments] (
    [ReportId] int NOT NULL,
    [AttachmentId] int NOT NULL,
    [ReportPhaseId] int NOT NULL,
    [Description] nvarchar(max) NOT NULL
)
GO

-- Functions

-- Text for an id in a language; NULL when missing.
CREATE FUNCTION [dbo].[fnGetText](@TextId int, @LanguageCode nvarchar(10))
RETURNS nvarchar(max)
AS
BEGIN
    RETURN (SELECT [Text] FROM [dbo].[TEXTS] WHERE [Text_Id] = @TextId AND [Language_Code] = @LanguageCode)
END
GO

-- One user with the description of its status.
CREATE FUNCTION [dbo].[fnUsers_GetUser](@uid int)
RETURNS TABLE
AS
RETURN (
    SELECT u.[UserId], u.[Name], u.[Surname], u.[Username], u.[EMail] AS [Email], u.[Phone], u.[Note],
        u.[StatusId], s.[Description] AS [StatusDescription], u.[EmailUsername], u.[EmailPassword],
        u.[CarsId], u.[Profession], u.[CloudViewMode], u.[SignatureAttachmentId],
        u.[Enabled], u.[Domain_Username], u.[Language], u.[Refresh_Interval]
    FROM [dbo].[Users] u
    LEFT JOIN [dbo].[UsersStatus] s ON s.[StatusId] = u.[StatusId]
    WHERE u.[UserId] = @uid
)
GO

-- Every user with the description of its status.
CREATE FUNCTION [dbo].[fnUsers_GetUsers]()
RETURNS TABLE
AS
RETURN (
    SELECT u.[UserId], u.[Name], u.[Surname], u.[Username], u.[Password], u.[EMail] AS [Email], u.[Phone], u.[Note],
        u.[StatusId], s.[Description] AS [StatusDescription], u.[EmailUsername], u.[EmailPassword],
        u.[CarsId], u.[Profession], u.[CloudViewMode]
    FROM [dbo].[Users] u
    LEFT JOIN [dbo].[UsersStatus] s ON s.[StatusId] = u.[StatusId]
)
GO

-- Permissions granted to a user through the levels of its groups (one row per level that grants it).
CREATE FUNCTION [dbo].[fnUser_Permissions](@UserId int)
RETURNS TABLE
AS
RETURN (
    SELECT p.[permission_id] AS [PermissionId], p.[code] AS [Code], p.[description] AS [Description]
    FROM [dbo].[UsersGroupsLevels] ugl
    INNER JOIN [dbo].[GroupsLevelsPermissions] glp ON glp.[GroupLevelId] = ugl.[GroupLevelId]
    INNER JOIN [dbo].[permissions] p ON p.[permission_id] = glp.[PermissionId]
    WHERE ugl.[UserId] = @UserId
)
GO

-- The groups and levels of a user, one row per level.
CREATE FUNCTION [dbo].[fnUser_GetGroups](@UserId int)
RETURNS TABLE
AS
RETURN (
    SELECT g.[GroupId], g.[Code], g.[Description] AS [GroupDescription],
        gl.[GroupLevelId], gl.[ProfileLevel], gl.[Description] AS [ProfileDescription]
    FROM [dbo].[UsersGroupsLevels] ugl
    INNER JOIN [dbo].[GroupsLevels] gl ON gl.[GroupLevelId] = ugl.[GroupLevelId]
    INNER JOIN [dbo].[Groups] g ON g.[GroupId] = gl.[GroupId]
    WHERE ugl.[UserId] = @UserId
)
GO

-- Every group with its levels, one row per level.
CREATE FUNCTION [dbo].[fnGroups_GetGroups]()
RETURNS TABLE
AS
RETURN (
    SELECT g.[GroupId], g.[Code], g.[Description] AS [GroupDescription],
        gl.[GroupLevelId], gl.[ProfileLevel], gl.[Description] AS [ProfileDescription]
    FROM [dbo].[Groups] g
    INNER JOIN [dbo].[GroupsLevels] gl ON gl.[GroupId] = g.[GroupId]
)
GO

-- Part of a day a user worked on a site, from the counted (category 10) site activities and the permits
-- (either category) of the user starting that day. Each entry is worth 0 under 1 hour, 0.5 from 1 to 4
-- whole hours elapsed, 1 above (CalendarDate.DurationEnum; an entry in progress runs to now). The total on
-- the site is capped at 1, and is 0.5 when the user also has at least half a day elsewhere (another site
-- or a permit), as CalendarDatesList counts a day.
CREATE FUNCTION [dbo].[fnBuildingSite_GetDayValue](@BuildingSiteId int, @UserId int, @WorkDate date)
RETURNS numeric(5,2)
AS
BEGIN
    RETURN (
        SELECT CASE
            WHEN SUM(CASE WHEN e.[BuildingSiteId] = @BuildingSiteId THEN e.[Value] ELSE 0 END) >= 0.5
                AND SUM(CASE WHEN e.[BuildingSiteId] = @BuildingSiteId THEN 0 ELSE e.[Value] END) >= 0.5 THEN 0.5
            WHEN SUM(CASE WHEN e.[BuildingSiteId] = @BuildingSiteId THEN e.[Value] ELSE 0 END) > 1 THEN 1
            ELSE ISNULL(SUM(CASE WHEN e.[BuildingSiteId] = @BuildingSiteId THEN e.[Value] ELSE 0 END), 0)
        END
        FROM (
            SELECT h.[BuildingSiteId],
                CASE WHEN ISNULL(h.[Hours], 0) < 1 THEN 0 WHEN h.[Hours] <= 4 THEN 0.5 ELSE 1 END AS [Value]
            FROM (
                SELECT CASE WHEN [DateTypeId] = 2 THEN [BuildingSiteId] END AS [BuildingSiteId],
                    DATEDIFF(SECOND, [DateFrom], CASE WHEN [InProgress] = 1 THEN GETDATE() ELSE [DateTo] END) / 3600 AS [Hours]
                FROM [dbo].[CalendarDates]
                WHERE [UserId] = @UserId
                    AND ([DateTypeId] = 2 AND [DateCategoryId] = 10 OR [DateTypeId] = 1)
                    AND CAST([DateFrom] AS date) = CAST(@WorkDate AS date)
            ) h
        ) e
    )
END
GO

-- Days spent on a site: the sum of its day values.
CREATE FUNCTION [dbo].[fnBuildingSite_GetSpendDays](@BuildingSiteId int)
RETURNS numeric(10,2)
AS
BEGIN
    RETURN (SELECT ISNULL(SUM([DayValue]), 0) FROM [dbo].[BuildingSitesWorkUserTime] WHERE [BuildingSiteId] = @BuildingSiteId)
END
GO

-- Views

-- Number of calendar entries of every site (0 when none).
CREATE VIEW [dbo].[QBuildingSitesCalendarDateCounter]
AS
SELECT b.[BuildingSiteId],
    (SELECT COUNT(*) FROM [dbo].[CalendarDates] c WHERE c.[BuildingSiteId] = b.[BuildingSiteId]) AS [CalendarDatesCounter]
FROM [dbo].[BuildingSites] b
GO

-- The members of each site chat: the users holding a role on the site of the chat.
CREATE VIEW [dbo].[QChatUserBuildingSites]
AS
SELECT DISTINCT c.[ChatId], c.[GroupReferenceId] AS [BuildingSiteId], r.[UserId]
FROM [dbo].[Chat] c
INNER JOIN [dbo].[UsersBuildingSiteRoles] r ON r.[BuildingSiteId] = c.[GroupReferenceId]
GO

-- Procedure

-- Fills the missing day rows: every site, user and day with calendar entries but no
-- BuildingSitesWorkUserTime row gets one, then SpentDays of every site is recomputed.
-- Returns the number of day rows added.
CREATE PROCEDURE [dbo].[spFillEmptyDays]
AS
BEGIN
    DECLARE @before int;
    SET @before = (SELECT COUNT(*) FROM [dbo].[BuildingSitesWorkUserTime]);

    INSERT INTO [dbo].[BuildingSitesWorkUserTime] ([BuildingSiteId], [WorkDate], [UserId], [WorkedMinutes], [DayValue])
    SELECT d.[BuildingSiteId], d.[WorkDate], d.[UserId], 0,
        [dbo].[fnBuildingSite_GetDayValue](d.[BuildingSiteId], d.[UserId], d.[WorkDate])
    FROM (
        SELECT DISTINCT [BuildingSiteId], [UserId], CAST([DateFrom] AS date) AS [WorkDate]
        FROM [dbo].[CalendarDates]
        WHERE [BuildingSiteId] IS NOT NULL AND [DateFrom] IS NOT NULL
    ) d
    WHERE NOT EXISTS (
        SELECT [BuildingSiteId] FROM [dbo].[BuildingSitesWorkUserTime] w
        WHERE w.[BuildingSiteId] = d.[BuildingSiteId] AND w.[UserId] = d.[UserId] AND w.[WorkDate] = d.[WorkDate]
    );

    UPDATE [dbo].[BuildingSites] SET [SpentDays] = [dbo].[fnBuildingSite_GetSpendDays]([BuildingSiteId]);

    RETURN (SELECT COUNT(*) FROM [dbo].[BuildingSitesWorkUserTime]) - @before
END
GO

-- Lookup rows

INSERT INTO [dbo].[LANGUAGES] ([Language_Code], [Description]) VALUES
    (N'IT', N'Italiano'),
    (N'EN', N'English')
GO

-- Texts asked by User.vb: 10 domain account disabled, 13 empty language code,
-- 49 too many login attempts, 50 login failed, 51 invalid token.
INSERT INTO [dbo].[TEXTS] ([Text_Id], [Language_Code], [Text]) VALUES
    (10, N'IT', N'Account di dominio non abilitato.'),
    (10, N'EN', N'Domain account not enabled.'),
    (13, N'IT', N'Codice lingua non valido.'),
    (13, N'EN', N'Invalid language code.'),
    (49, N'IT', N'Troppi tentativi di accesso: account bloccato.'),
    (49, N'EN', N'Too many login attempts: account locked.'),
    (50, N'IT', N'Accesso non riuscito: utente o password errati.'),
    (50, N'EN', N'Login failed: wrong username or password.'),
    (51, N'IT', N'Token non valido o scaduto.'),
    (51, N'EN', N'Invalid or expired token.')
GO

INSERT INTO [dbo].[Settings] ([Code], [Description], [Value], [Required]) VALUES
    (N'APP_VERSION', N'Versione applicazione', N'1.0.0', 1),
    (N'CLOUD_MINWIDTH', N'Larghezza minima della vista cloud (px)', N'768', 0)
GO

-- Ids are CloudPath.CloudSettingEnum; the cloud account is left blank.
INSERT INTO [dbo].[CloudPaths] ([CloudPathId], [Code], [Description], [Path], [Order]) VALUES
    (1, N'Username', N'Utente cloud', N'', 1),
    (2, N'Password', N'Password cloud', N'', 2),
    (50, N'BasePath', N'Cartella base', N'/', 3),
    (60, N'Documents', N'Documenti', N'Documenti', 4),
    (70, N'Projects', N'Progetti', N'Progetti', 5),
    (80, N'Security', N'Sicurezza', N'Sicurezza', 6),
    (90, N'PSC', N'PSC', N'PSC', 7)
GO

INSERT INTO [dbo].[UsersStatus] ([StatusId], [Description]) VALUES
    (10, N'Non confermato'),
    (20, N'Attivo'),
    (30, N'Disabilitato')
GO

INSERT INTO [dbo].[BuildingSitesStatus] ([StatusId], [Description]) VALUES
    (1, N'Aperto'),
    (2, N'Chiuso'),
    (3, N'Da confermare')
GO

INSERT INTO [dbo].[PhasesStatus] ([StatusId], [Description], [Color], [Order]) VALUES
    (1, N'Lavoro eseguito', N'#00b050', 1),
    (2, N'Lavoro in corso', N'#ffc000', 2),
    (3, N'Lavoro da fare', N'#ff0000', 3),
    (4, N'Non applicabile', N'#d9d9d9', 4)
GO

INSERT INTO [dbo].[CalendarDatesCategories] ([DateCategoryId], [Description]) VALUES
    (10, N'Conteggiata'),
    (20, N'Non conteggiata')
GO

INSERT INTO [dbo].[CalendarDatesType] ([DateTypeId], [Description]) VALUES
    (1, N'Permesso'),
    (2, N'Attività in cantiere')
GO

INSERT INTO [dbo].[Weather] ([WeatherId], [Description]) VALUES
    (1, N'Sereno'),
    (2, N'Variabile'),
    (3, N'Nuvoloso'),
    (4, N'Pioggia'),
    (5, N'Neve')
GO

-- Ids are SummaryReports.RoleEnum.
SET IDENTITY_INSERT [dbo].[Roles] ON
INSERT INTO [dbo].[Roles] ([RoleId], [Description], [Code], [Cost], [CalendarDateCategoryId]) VALUES
    (2, N'Direzione Lavori', N'DL', 0, 10),
    (4, N'Assistente Direzione Lavori', N'ADL', 0, 10),
    (5, N'Ispettore di stabilimento', N'IspS', 0, 10),
    (7, N'Coordinatore sicurezza in esecuzione', N'CSE', 0, 10),
    (8, N'Unità Territoriale Tecnico Prevenzione', N'TP', 0, 10),
    (9, N'Personale Esterno', N'PE', 0, 10),
    (10, N'Ambiente', N'AM', 0, 10)
SET IDENTITY_INSERT [dbo].[Roles] OFF
GO

-- Ids 1-7 are UserPermissionEnum; the others are the codes User.HasPermission is asked for.
SET IDENTITY_INSERT [dbo].[permissions] ON
INSERT INTO [dbo].[permissions] ([permission_id], [code], [description_id], [description], [ORDER]) VALUES
    (1, N'APP_ADMIN', 101, N'Amministratore applicazione', 1),
    (2, N'REPORTING_ENABLED', 102, N'Rapportini abilitati', 2),
    (3, N'WASTE_ENABLED', 103, N'Rifiuti abilitati', 3),
    (4, N'CLOSE_JOB', 104, N'Chiusura commessa', 4),
    (5, N'OPEN_JOB', 105, N'Apertura commessa', 5),
    (6, N'MERGE_JOB', 106, N'Unione commesse', 6),
    (7, N'REVIEW_REPORTS', 107, N'Revisione rapportini', 7),
    (8, N'MANAGE_REPORTS_ALL', 108, N'Gestione di tutti i rapportini', 8),
    (9, N'MANAGE_REPORTS_MY', 109, N'Gestione dei propri rapportini', 9),
    (10, N'DELETE_REPORTS_ALLTIME', 110, N'Cancellazione rapportini in ogni momento', 10),
    (11, N'EDIT_ALL_PERIOD_CALENDARDATES', 111, N'Modifica attività di calendario di ogni periodo', 11),
    (12, N'MANAGE_BUILDSITE_MY', 112, N'Gestione dei propri cantieri', 12),
    (13, N'MANAGE_BUILDINGSITE_ALL', 113, N'Gestione di tutti i cantieri', 13)
SET IDENTITY_INSERT [dbo].[permissions] OFF
GO

-- Texts of the permissions (101-113) and of the permission groups (201-203).
INSERT INTO [dbo].[TEXTS] ([Text_Id], [Language_Code], [Text]) VALUES
    (101, N'IT', N'Amministratore applicazione'),
    (101, N'EN', N'Application administrator'),
    (102, N'IT', N'Rapportini abilitati'),
    (102, N'EN', N'Reports enabled'),
    (103, N'IT', N'Rifiuti abilitati'),
    (103, N'EN', N'Waste enabled'),
    (104, N'IT', N'Chiusura commessa'),
    (104, N'EN', N'Job closing'),
    (105, N'IT', N'Apertura commessa'),
    (105, N'EN', N'Job opening'),
    (106, N'IT', N'Unione commesse'),
    (106, N'EN', N'Job merging'),
    (107, N'IT', N'Revisione rapportini'),
    (107, N'EN', N'Report review'),
    (108, N'IT', N'Gestione di tutti i rapportini'),
    (108, N'EN', N'Management of all reports'),
    (109, N'IT', N'Gestione dei propri rapportini'),
    (109, N'EN', N'Management of own reports'),
    (110, N'IT', N'Cancellazione rapportini in ogni momento'),
    (110, N'EN', N'Report deletion at any time'),
    (111, N'IT', N'Modifica attività di calendario di ogni periodo'),
    (111, N'EN', N'Editing calendar activities of any period'),
    (112, N'IT', N'Gestione dei propri cantieri'),
    (112, N'EN', N'Management of own building sites'),
    (113, N'IT', N'Gestione di tutti i cantieri'),
    (113, N'EN', N'Management of all building sites'),
    (201, N'IT', N'Amministrazione'),
    (201, N'EN', N'Administration'),
    (202, N'IT', N'Rapportini'),
    (202, N'EN', N'Reports'),
    (203, N'IT', N'Commesse e cantieri'),
    (203, N'EN', N'Jobs and building sites')
GO

SET IDENTITY_INSERT [dbo].[PERMISSIONS_GROUPS] ON
INSERT INTO [dbo].[PERMISSIONS_GROUPS] ([Permissions_Group_Id], [description_id], [description], [order]) VALUES
    (1, 201, N'Amministrazione', 1),
    (2, 202, N'Rapportini', 2),
    (3, 203, N'Commesse e cantieri', 3)
SET IDENTITY_INSERT [dbo].[PERMISSIONS_GROUPS] OFF
GO

INSERT INTO [dbo].[JOIN_PERMISSIONS_PERMISSIONS_GROUPS] ([Permission_Id], [Permissions_Group_Id]) VALUES
    (1, 1),
    (2, 2),
    (3, 2),
    (7, 2),
    (8, 2),
    (9, 2),
    (10, 2),
    (11, 2),
    (4, 3),
    (5, 3),
    (6, 3),
    (12, 3),
    (13, 3)
GO

SET IDENTITY_INSERT [dbo].[Groups] ON
INSERT INTO [dbo].[Groups] ([GroupId], [Code], [Description]) VALUES
    (1, N'SuperAdmin', N'Super amministratori')
SET IDENTITY_INSERT [dbo].[Groups] OFF
GO

SET IDENTITY_INSERT [dbo].[GroupsLevels] ON
INSERT INTO [dbo].[GroupsLevels] ([GroupLevelId], [GroupId], [ProfileLevel], [Description]) VALUES
    (1, 1, 1, N'Super amministratore')
SET IDENTITY_INSERT [dbo].[GroupsLevels] OFF
GO

-- The SuperAdmin level grants every permission.
INSERT INTO [dbo].[GroupsLevelsPermissions] ([GroupLevelId], [PermissionId]) VALUES
    (1, 1), (1, 2), (1, 3), (1, 4), (1, 5), (1, 6), (1, 7),
    (1, 8), (1, 9), (1, 10), (1, 11), (1, 12), (1, 13)
GO
