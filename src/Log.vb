Imports System.Text
Imports System.Threading
Imports System.Data.SqlClient
Imports SSTools

''' <summary>
''' Holds one row of the LOGS table and provides shared helpers that append text to daily log files
''' and count or delete the login-attempt rows kept for a username.
''' </summary>
Public Class Log
    Public Property Id As Integer
    Public Property Type As LogTypeEnum
    Public Property UserId As Integer
    Public Property [Date] As Date
    Public Property Description As String


    ''' <summary>
    ''' Uses the full ToString text of the exception, with the "EX: " prefix, so the stack trace
    ''' also reaches the file through the string overload's retry logic.
    ''' </summary>
    Public Shared Sub LogError(ex As Exception)
        LogError(String.Format("EX: {0}", ex.ToString))
    End Sub
    ''' <summary>
    ''' Does nothing when no log folder is configured, and the outer Try swallows every failure, so
    ''' logging an error can never throw back into the caller.
    ''' </summary>
    Public Shared Sub LogError(err As String)
        Try
            If Not String.IsNullOrWhiteSpace(SettingsManager.LogSettings.LogFilePath) Then
                Dim c As Integer = 0
                ' c is checked before being incremented, so the body runs for c = 1 through 6,
                ' which is six attempts; if the folder does not exist, the six passes end at once
                ' without writing or sleeping.
                While c <= 5
                    c += 1
                    Try
                        If IO.Directory.Exists(SettingsManager.LogSettings.LogFilePath) Then
                            ' Builds the file name from today's date in dd_MM_yyyy form, so each
                            ' day gets a new file and entries are appended to it.
                            Dim filePath As String = IO.Path.Combine(SettingsManager.LogSettings.LogFilePath, "LogErrors_" & Date.Now.ToString("dd_MM_yyyy") & ".txt")
                            Using sw As New IO.StreamWriter(filePath, True)
                                ' Each entry is a line break, the timestamp to the minute, the
                                ' message, and another line break.
                                sw.Write(String.Format("{0}{1}{2}{3}{4}", vbCrLf, Date.Now.ToString("dd/MM/yyyy HH:mm"), vbCrLf, err, vbCrLf))
                            End Using
                            ' Leaving here after a successful write is what stops the loop;
                            ' without it the same entry would be written six times.
                            Exit Sub
                        End If
                    Catch ex As Exception
                        ' Any write failure, such as another writer holding the file, waits half a
                        ' second and retries; after the sixth failure the entry is dropped.
                        Thread.Sleep(500)
                    End Try
                End While
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same retry scheme as LogError but writes to a separate operations file; numTab tabs
    ''' indent the entry, addLine starts it on a new line, and addDate puts a timestamp in front.
    ''' </summary>
    Public Shared Sub LogOperation(text As String, Optional numTab As Integer = 0, Optional addLine As Boolean = True, Optional addDate As Boolean = True)
        Try
            If Not String.IsNullOrWhiteSpace(SettingsManager.LogSettings.LogFilePath) Then
                Dim c As Integer = 0
                While c <= 5
                    c += 1
                    Try
                        If IO.Directory.Exists(SettingsManager.LogSettings.LogFilePath) Then
                            ' A prefix of "API" gives API_LogOperations_dd_MM_yyyy.txt; a blank
                            ' prefix leaves no leading underscore.
                            Dim fileName As String = String.Format("{0}LogOperations_{1}.txt", If(String.IsNullOrWhiteSpace(SettingsManager.LogSettings.PrefixLogFile), "", SettingsManager.LogSettings.PrefixLogFile & "_"), Date.Now.ToString("dd_MM_yyyy"))
                            Dim filePath As String = IO.Path.Combine(SettingsManager.LogSettings.LogFilePath, fileName)
                            Using sw As New IO.StreamWriter(filePath, True)
                                Dim indent As String = "".PadRight(numTab, vbTab)
                                ' With a date, each CRLF inside the text is followed by the indent
                                ' and 17 spaces, so continuation lines are pushed right; a lone LF
                                ' is not handled, and without a date only the first line is
                                ' indented.
                                Dim indentedText As String = If(addDate, indent & text.Replace(vbCrLf, vbCrLf & indent & "                 "), indent & text)
                                ' Passing addLine False leaves out the leading break, so the text
                                ' continues the line of the previous entry.
                                sw.Write(String.Format("{0}{1}{2}", If(addLine, vbCrLf, ""), If(addDate, String.Format("[{0}] -> ", Date.Now.ToString("dd/MM/yyyy HH:mm")), ""), indentedText))
                            End Using
                            Exit Sub
                        End If
                    Catch ex As Exception
                        Thread.Sleep(500)
                    End Try
                End While
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores Type, UserId and Description in a new row; Id and the Date property are not read,
    ''' because the row gets the local time at insert, and errors come back in the returned
    ''' ResponseInfo rather than being thrown.
    ''' </summary>
    Public Function InsertLog() As LogHelper.ResponseInfo
        Dim r As New LogHelper.ResponseInfo
        Dim sql As New StringBuilder
        Try
            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cm As New SqlCommand("", cn)
                    sql.AppendLine("insert into [dbo].[LOGS] ")
                    sql.AppendLine("([LogType],[UserId],[Date],[Note]) ")
                    sql.AppendLine("VALUES ")
                    sql.AppendLine("(@LogType,@UserId,@Date,@Note) ")
                    cm.Parameters.AddWithValue("@LogType", Me.Type)
                    ' A zero or negative UserId is stored as NULL.
                    cm.Parameters.AddWithValue("@UserId", If(Me.UserId <= 0, DBNull.Value, Me.UserId))
                    cm.Parameters.AddWithValue("@Date", Date.Now)
                    ' GetLogAttempts and DeleteLogAttempts match Note against a username, so
                    ' login-attempt rows have to carry the username as their Description.
                    cm.Parameters.AddWithValue("@Note", Me.Description)
                    cm.CommandText = sql.ToString
                    cm.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            r.SetFromException(ex)
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Counts the LoginAttempts rows whose Note equals username; IntNumber is set to 0 first, so a
    ''' failed query returns 0 with the error in Status.
    ''' </summary>
    Public Shared Function GetLogAttempts(username As String) As SSToolsVariable
        Dim r As New SSToolsVariable
        Dim sql As New StringBuilder
        r.IntNumber = 0
        Try
            sql.AppendLine("select count(log_id) as n ")
            sql.AppendLine("FROM logs ")
            sql.AppendLine("where Note = @usn and LogType = @type;")
            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cm As New SqlCommand(sql.ToString, cn)
                    cm.Parameters.AddWithValue("@usn", username)
                    cm.Parameters.AddWithValue("@type", LogTypeEnum.LoginAttempts)
                    cm.CommandText = sql.ToString
                    Using dr As SqlDataReader = cm.ExecuteReader
                        ' A count query returns exactly one row, so the loop assigns IntNumber
                        ' once and the Else branch only keeps the 0.
                        If dr.HasRows Then
                            Do While dr.Read
                                r.IntNumber = CInt(dr("n"))
                            Loop
                        Else
                            r.IntNumber = 0
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            r.Status.SetFromException(ex)
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Removes every LoginAttempts row for the username, which resets what GetLogAttempts reports;
    ''' IntNumber stays 0 and does not report how many rows were deleted.
    ''' </summary>
    Public Shared Function DeleteLogAttempts(username As String) As SSToolsVariable
        Dim r As New SSToolsVariable
        Dim sql As New StringBuilder
        r.IntNumber = 0
        Try
            sql.AppendLine("delete ")
            sql.AppendLine("FROM logs ")
            sql.AppendLine("where Note = @usn and LogType = @type;")
            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cm As New SqlCommand(sql.ToString, cn)
                    cm.Parameters.AddWithValue("@usn", username)
                    cm.Parameters.AddWithValue("@type", LogTypeEnum.LoginAttempts)
                    cm.CommandText = sql.ToString
                    cm.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            r.Status.SetFromException(ex)
        End Try
        Return r
    End Function
End Class
