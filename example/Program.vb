Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports CALTADEX.Engine

''' <summary>
''' Creates a database from the schema through the SQL Server stand-in, then saves a user and logs
''' in, saves a daily report for a site, loads it back and makes its PDF.
''' </summary>
Module Program

    ''' <summary>
    ''' Runs the steps in a fixed order: settings first, because Run and the library read the
    ''' connection string and paths from SettingsManager; then the schema; then user, login, report,
    ''' reload and PDF, each using ids produced by the step before.
    ''' </summary>
    Sub Main()
        ' Sets the culture for the rest of the run, so culture-sensitive formatting and
        ' conversions that follow use Italian conventions, except where an explicit format such as
        ' yyyy-MM-dd is given.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("it-IT")
        ' Each run gets a new, empty folder that holds the database file, the attachments and the
        ' log, so the schema is applied to a fresh database.
        Dim folder = Directory.CreateTempSubdirectory("caltadex-example").FullName
        SettingsManager.ConnectionStrings.CALTADEX2_0 = "Data Source=" & Path.Combine(folder, "caltadex.db")
        SettingsManager.CustomPaths.Attachment = folder
        SettingsManager.CustomPaths.ExtraFiles = Path.Combine(AppContext.BaseDirectory, "ExtraFiles")
        SettingsManager.LogSettings.LogFilePath = folder
        ' Multiline makes ^ and $ match at each line, so the text is split at every line that
        ' holds only GO, in any case; each batch then runs as its own command.
        For Each batch In Regex.Split(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Database", "Schema.sql")), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            ' Blank pieces, such as whitespace after a final GO, are skipped rather than sent as
            ' empty commands.
            If batch.Trim <> "" Then Run(batch)
        Next
        Console.WriteLine("Database: " & SettingsManager.ConnectionStrings.CALTADEX2_0)

        Dim newUser As New User("IT") With {.Name = "Mario", .Surname = "Rossi", .Username = "mrossi", .Password = "Cantiere1",
            .Mail = "mario.rossi@example.com", .TypeId = UserTypeId.DataBaseLogin, .Description = "", .Phone = "", .Note = "", .Profession = "Geometra"}
        newUser.Status.Id = EnumUserStatus.Active
        ' The INSERT below uses newUser.Id, so SetUser must have filled it.
        Console.WriteLine("SetUser: " & Show(newUser.SetUser(0)) & ", id " & newUser.Id)
        ' The SuperAdmin level grants every permission.
        Run("INSERT INTO UsersGroupsLevels (UserId, GroupLevelId) VALUES (@p0, 1)", newUser.Id)

        ' A second object carries only the credentials, so the name, token and permissions printed
        ' next can only have come from Login.
        Dim user As New User("IT") With {.Username = "mrossi", .Password = "Cantiere1"}
        ' The concatenation is evaluated left to right, so Login has run before user.Name and the
        ' other fields are read.
        Console.WriteLine("Login: " & Show(user.Login("EXAMPLE")) & ", " & user.Name & " " & user.Surname & ", token " & user.Token & ", " & user.Permissions.Count & " permissions")

        ' Building sites come from outside the library.
        Dim siteId As Integer = Run("INSERT INTO BuildingSites (Description, DescriptionShort, StartDate, REL) VALUES (N'Ponte sul Ticino', N'Ponte', @p0, N'REL-7'); SELECT @@IDENTITY", Today.AddMonths(-1))
        Dim report As New Report With {.BuildingSiteId = siteId, .ReportDate = Today, .InspectionDescription = "Getto del solaio al secondo piano.",
            .NonComplianceDescription = "", .NonComplianceRestoreNote = "", .WeatherId = 1, .ReportStatusId = Report.ReportStatusEnum.Active}
        report.Operators.Add(New ReportOperator With {.Name = "Luigi Bianchi", .Company = "Edil Nord"})
        Console.WriteLine("SetReport: " & Show(report.SetReport(user.Id)) & ", id " & report.Id)

        ' Only Id is set, so every value printed next is what Load reads back from the database.
        Dim loaded As New Report With {.Id = report.Id}
        Console.WriteLine("Load: " & Show(loaded.Load(user.Id)) & ", n. " & loaded.ReportNumber & " of " & loaded.ReportDate.ToString("yyyy-MM-dd") &
            ", """ & loaded.InspectionDescription & """, operators: " & String.Join(", ", loaded.Operators.Select(Function(o) o.Name & " (" & o.Company & ")")) &
            ", editable " & loaded.Editable)
        ' PdfStream is read after GeneratePdf in the same expression, so its length is that of the
        ' PDF just made.
        Console.WriteLine("GeneratePdf: " & Show(loaded.GeneratePdf()) & ", " & loaded.PdfStream.Length & " bytes")
    End Sub

    ''' <summary>
    ''' The description is appended only when it is not empty; for example, a code with no
    ''' description prints as the code alone.
    ''' </summary>
    Private Function Show(r As SSTools.LogHelper.ResponseInfo) As String
        Return r.StatusCode & If(r.StatusDescription <> "", " " & r.StatusDescription, "")
    End Function

    Private Function Run(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                ' With no values, the ParamArray is an empty array and no parameters are added.
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
