Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' A fresh database from Database/Schema.sql, loaded through the SQL Server stand-in, and folders
''' for attachments, extra files (a copy of the shipped ones) and logs; SettingsManager points at them
''' while the class runs.
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    Public ReadOnly Property Folder As String

    Public Sub New()
        Folder = Directory.CreateTempSubdirectory("caltadex").FullName
        SettingsManager.ConnectionStrings.CALTADEX2_0 = "Data Source=" & Path.Combine(Folder, "caltadex.db")
        SettingsManager.CustomPaths.Attachment = Directory.CreateDirectory(Path.Combine(Folder, "attachments")).FullName
        SettingsManager.CustomPaths.ExtraFiles = Path.Combine(Folder, "extra")
        FileIO.FileSystem.CopyDirectory(Path.Combine(AppContext.BaseDirectory, "ExtraFiles"), SettingsManager.CustomPaths.ExtraFiles)
        SettingsManager.LogSettings.LogFilePath = Directory.CreateDirectory(Path.Combine(Folder, "logs")).FullName
        Dim script = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Database", "Schema.sql"))
        For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If batch.Trim <> "" Then Exec(batch)
        Next
    End Sub

    ''' <summary>
    ''' Runs SQL with parameters @p0, @p1, ... taken from values, and returns the first column of the
    ''' first row (Nothing when there is none).
    ''' </summary>
    Public Shared Function Exec(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

End Class
