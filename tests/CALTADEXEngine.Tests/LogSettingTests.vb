Imports System.IO

''' <summary>
''' Logs (daily files and LOGS rows) and settings and texts.
''' </summary>
Public Class LogSettingTests
    Implements IClassFixture(Of DatabaseFixture)

    <Fact>
    Public Sub LogsGoToDailyFilesAndToTheLogsTable()
        ' The daily file name carries the current day as dd_MM_yyyy, so both error calls go to the
        ' same LogErrors_ file under LogFilePath.
        Dim day = Date.Now.ToString("dd_MM_yyyy")
        ' The exception form writes "EX: " followed by the exception's type and message. The
        ' string form writes only the text.
        Log.LogError(New InvalidOperationException("disco pieno"))
        Log.LogError("secondo errore")
        Dim errors = File.ReadAllText(Path.Combine(SettingsManager.LogSettings.LogFilePath, "LogErrors_" & day & ".txt"))
        Assert.Contains("EX: System.InvalidOperationException: disco pieno", errors)
        Assert.Contains("secondo errore", errors)

        ' The date is written with the culture's separator: "/" under the host's it-IT.
        Dim savedCulture = Globalization.CultureInfo.CurrentCulture
        ' The culture and file prefix are process-wide. Both are restored in Finally so later
        ' tests see them as before, even if a log call throws.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("it-IT")
        SettingsManager.LogSettings.PrefixLogFile = "svc"
        Try
            ' The regex expects a leading CRLF, the stamp in brackets, " -> " and a tab before the
            ' first line. Each following line starts with a tab and 17 spaces.
            Log.LogOperation("inizio" & vbCrLf & "fine", 1)
            ' With addLine and addDate off, "+" is appended bare, so the file ends in "fine+".
            Log.LogOperation("+", addLine:=False, addDate:=False)
        Finally
            SettingsManager.LogSettings.PrefixLogFile = ""
            Globalization.CultureInfo.CurrentCulture = savedCulture
        End Try
        Dim ops = File.ReadAllText(Path.Combine(SettingsManager.LogSettings.LogFilePath, "svc_LogOperations_" & day & ".txt"))
        Assert.Matches("^\r\n\[\d\d/\d\d/\d{4} \d\d:\d\d\] -> \tinizio\r\n\t {17}fine\+$", ops)

        ' Two LoginAttempts rows and one Login row share the note. GetLogAttempts counts only the
        ' attempts, 2. DeleteLogAttempts removes only those, which leaves the Login row as the
        ' single remaining row.
        Dim failed As New Log With {.Type = LogTypeEnum.LoginAttempts, .Description = "ospite"}
        Assert.Equal(200, failed.InsertLog().StatusCode)
        Assert.Equal(200, failed.InsertLog().StatusCode)
        Assert.Equal(200, New Log With {.Type = LogTypeEnum.Login, .UserId = 5, .Description = "ospite"}.InsertLog().StatusCode)
        ' A log saved without a UserId stores NULL, which Exec returns as DBNull.
        Assert.IsType(Of DBNull)(DatabaseFixture.Exec("SELECT UserId FROM LOGS WHERE LogType = 2 AND Note = 'ospite'"))
        Assert.Equal(2, Log.GetLogAttempts("ospite").IntNumber)
        Assert.Equal(200, Log.DeleteLogAttempts("ospite").Status.StatusCode)
        Assert.Equal(0, Log.GetLogAttempts("ospite").IntNumber)
        Assert.Equal(1, DatabaseFixture.Exec("SELECT COUNT(*) FROM LOGS WHERE Note = 'ospite'"))
    End Sub

    <Fact>
    Public Sub SettingsAndTextsAreRead()
        Dim s As New Setting
        ' GetSettingCode turns the enum into the setting's code. LoadSetting then fills Value and
        ' Required from the stored row.
        Assert.Equal(200, s.LoadSetting(s.GetSettingCode(Setting.settingEnum.CLOUD_MINWIDTH)).StatusCode)
        Assert.Equal("768", s.Value)
        Assert.False(s.Required)
        Assert.Equal(200, s.LoadSetting(s.GetSettingCode(Setting.settingEnum.APP_VERSION)).StatusCode)
        Assert.Equal("1.0.0", s.Value)
        Assert.True(s.Required)
        ' An enum value with no mapping gives an empty code.
        Assert.Equal("", CStr(s.GetSettingCode(CType(99, Setting.settingEnum))))

        ' The language argument is trimmed and its case ignored, so " it " picks Italian. Nothing
        ' falls back to English, and an unknown resource id gives "".
        Assert.Equal("Token non valido o scaduto.", GlobalFunctions.GetResource(51, " it "))
        Assert.Equal("Invalid or expired token.", GlobalFunctions.GetResource(51, Nothing))
        Assert.Equal("", GlobalFunctions.GetResource(12345, "IT"))
        Assert.Equal(200, GlobalFunctions.AliveDummyCall().StatusCode)
    End Sub

End Class
