' Wraps a set of shared helpers around the CALTADEX2_0 database, zip archives and images. The
' database helpers look up text resources, map session tokens to users, expire and refresh tokens,
' check the administrator permission and ping the database. AddPagination turns any SELECT into a
' numbered, counted and optionally page-filtered query that list loaders run as is. Most helpers
' catch every exception and return a fallback value ("", 0, -1, False or Nothing) instead of
' throwing, so callers must test for those values.
Imports System.IO
Imports System.Text
Imports System.Transactions
Imports CALTADEX.Engine.WCF
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports SSTools.DatabaseHelper
Imports SSTools.FTPHelper
Imports SSTools.ImageHandler
Imports SSTools.LogHelper
Imports SSTools.MailSender
Imports SSTools.PathHelper

''' <summary>
''' Each database helper opens its own connection from the CALTADEX2_0 connection string and
''' closes it before returning.
''' </summary>
Public Module GlobalFunctions

    ''' <summary>
    ''' Runs the database function fnGetText for one text id and language and returns its value. A
    ''' missing or blank language falls back to "EN", and the code is trimmed and upper-cased before
    ''' it is bound. If several rows come back, the last one wins. Any failure, including a
    ''' connection error, returns "".
    ''' </summary>
    Public Function GetResource(textId As Integer, languageCode As String) As String
        Dim Result As String = ""
        Dim sqlCmd As New StringBuilder
        Try
            If IsNothing(languageCode) OrElse languageCode.Trim.Length = 0 Then languageCode = "EN"
            sqlCmd.AppendLine("select [dbo].[fnGetText](@tid, @lang) as value ")

            Using mySQLConnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                mySQLConnection.Open()
                Using mySQLCommand As New SqlClient.SqlCommand(sqlCmd.ToString, mySQLConnection)
                    mySQLCommand.Parameters.AddWithValue("@tid", textId)
                    mySQLCommand.Parameters.AddWithValue("@lang", languageCode.Trim.ToUpper)
                    mySQLCommand.CommandText = sqlCmd.ToString
                    Using rdr As SqlClient.SqlDataReader = mySQLCommand.ExecuteReader()
                        If rdr.HasRows Then
                            While rdr.Read
                                Result = rdr("value")
                            End While
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Result = ""
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the user id stored for a token in UsersTokens. It returns 0 when no row matches and
    ''' -1 when the query fails, so callers can tell an unknown token from a database error. If
    ''' several rows match, the last one read wins.
    ''' </summary>
    Public Function GetUserId(token As Guid) As Integer
        Dim Result As Integer = 0
        Dim sqlCmd As New StringBuilder
        Try
            sqlCmd.AppendLine("select [userid] ")
            sqlCmd.AppendLine("from [UsersTokens] ")
            sqlCmd.AppendLine("where [Token] = @token")

            Using mySQLConnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                Using mySQLCommand As New SqlClient.SqlCommand(sqlCmd.ToString, mySQLConnection)
                    mySQLCommand.Parameters.AddWithValue("token", token)
                    mySQLConnection.Open()
                    Using rdr As SqlClient.SqlDataReader = mySQLCommand.ExecuteReader()
                        While rdr.Read()
                            Result = rdr("userid")
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return -1
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Runs one batch that first deletes every expired token, then refreshes LastCallDate and
    ''' selects 1 if the token still exists, or selects 0 if it does not. Because the purge runs
    ''' first, a token past either limit counts as invalid on the same call. For example, a token
    ''' older than MaxMinutesTokenValidity minutes since creation is deleted, then reported as 0.
    ''' </summary>
    Public Function IsValidUserToken(token As String) As Boolean
        Try
            Dim sqlCmd As New Text.StringBuilder()
            sqlCmd.Append(" DELETE FROM UsersTokens WHERE (DATEDIFF(minute,CreationDate,getdate()) > @maxValue OR DATEDIFF(minute,LastCallDate,getdate()) > @rennovateValue);")
            sqlCmd.Append(" IF EXISTS(SELECT userId FROM UsersTokens WHERE TOKEN = @token) BEGIN")
            sqlCmd.Append(" UPDATE UsersTokens SET LastCallDate = GETDATE() WHERE TOKEN = @token;")
            sqlCmd.Append(" select 1 as IsValid")
            sqlCmd.Append(" end else begin")
            sqlCmd.Append(" select 0 as IsValid ")
            sqlCmd.Append(" end")

            Using mySqlCommand As New SqlClient.SqlCommand(sqlCmd.ToString)
                mySqlCommand.Parameters.AddWithValue("@maxValue", SettingsManager.Login.MaxMinutesTokenValidity)
                mySqlCommand.Parameters.AddWithValue("@rennovateValue", SettingsManager.Login.MinutestTokenValidity)
                mySqlCommand.Parameters.AddWithValue("@token", token)
                Dim exec As New SSTools.DatabaseHelper.TransactionExecutor()
                Dim resp As SSTools.LogHelper.ResponseInfo = exec.StoreDataIntoSQLDB(mySqlCommand, SettingsManager.ConnectionStrings.CALTADEX2_0, SSTools.DatabaseHelper.TransactionExecutor.EnumTipoEsecuzione.Scalare)
                ' The scalar 1 or 0 is converted to Boolean. If the status is not OK, execution
                ' falls off the end of the function, which returns the Boolean default, False.
                If resp.StatusCode = EnumResponseInfo_StatusCode.OK Then Return exec.RisultatoQueryScalare
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the query in a CTE named tblOriginal, numbers its rows as NumRiga in orderBy order,
    ''' and cross-joins the total row count as totalRecords on every row. Callers read totalRecords
    ''' from any returned row. A blank orderBy returns the query unchanged, without NumRiga or
    ''' totalRecords. A missing pagination object also returns the query unchanged, through the
    ''' catch.
    ''' </summary>
    Public Function AddPagination(query As String, orderBy As String, pagination As WCF.IPaginationParameters) As String

        Dim sbPages As New StringBuilder
        Try
            If Not String.IsNullOrWhiteSpace(orderBy) Then
                sbPages.Append("with tblOriginal as (")
                sbPages.Append(query)
                sbPages.Append(") ")
                sbPages.Append(" select * from (select tblOriginal.*, ROW_NUMBER() OVER(").Append(orderBy).Append(") AS NumRiga from tblOriginal) as tblNumerata")
                sbPages.Append(" cross join (select count(*) as totalRecords from tblOriginal) as tblConteggio ")
                If pagination.Page > 0 And pagination.PageSize > 0 Then
                    ' Keeps one page of rows. For example, Page 3 and PageSize 20 keep NumRiga 41
                    ' through 60. If either value is 0 or less, every row is returned.
                    sbPages.Append(" WHERE NumRiga BETWEEN (((" & pagination.Page & " - 1) * " & pagination.PageSize & " )+ 1) AND " & pagination.Page & "*" & pagination.PageSize & "")
                End If
                Return sbPages.ToString
            Else
                Return query
            End If
        Catch ex As Exception
            Return query
        End Try

    End Function

    ''' <summary>
    ''' Builds the same wrapper as the overload above, but lets the caller replace the select list
    ''' and add joins. A non-blank customSelect replaces " * from ", so it must itself end with the
    ''' keyword FROM, because the numbered derived table follows it directly.
    ''' </summary>
    Public Function AddPagination(query As String, orderBy As String, pagination As IPaginationParameters, customSelect As String, customInnerJoin As String) As String
        Dim sbPages As New StringBuilder

        sbPages.Append("with tblOriginal as (")
        sbPages.Append(query)
        sbPages.Append(") ")
        sbPages.Append(" select ")
        If Not String.IsNullOrWhiteSpace(customSelect) Then
            sbPages.Append(customSelect)
        Else
            sbPages.Append(" * from ")
        End If
        ' A blank orderBy numbers the rows in no set order, as OVER() needs an ORDER BY; only the
        ' page filter below depends on it being non-blank.
        sbPages.Append(" (select tblOriginal.*, ROW_NUMBER() OVER(").Append(If(String.IsNullOrWhiteSpace(orderBy), "ORDER BY (SELECT NULL)", orderBy)).Append(") AS NumRiga from tblOriginal) as tblNumerata")
        sbPages.Append(" cross join (select count(*) as totalRecords from tblOriginal) as tblConteggio ")
        ' Joins text goes after the count cross join and before the optional WHERE. It can
        ' therefore refer to tblNumerata and tblConteggio.
        sbPages.Append(customInnerJoin)
        If Not String.IsNullOrWhiteSpace(orderBy) AndAlso pagination.Page > 0 AndAlso pagination.PageSize > 0 Then
            sbPages.Append(" WHERE NumRiga BETWEEN " & (((pagination.Page - 1) * pagination.PageSize) + 1) & " AND " & (pagination.Page * pagination.PageSize) & "")
        End If

        Return sbPages.ToString
    End Function

    ''' <summary>
    ''' The Double minutes value is converted to Integer with banker's rounding. For example, 90
    ''' seconds is 1.5 minutes and gives 2, while 150 seconds is 2.5 minutes and also gives 2.
    ''' </summary>
    Public Function GetTotalMinuteFromSeconds(seconds As Integer) As Integer
        Try
            Return TimeSpan.FromSeconds(seconds).TotalMinutes
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a JOIN_USERS_PERMISSIONS row pairs the user with the AppAdmin
    ''' permission. Query errors return False, the same as a missing permission.
    ''' </summary>
    Public Function IsUserAdministrator(userId As Integer) As Boolean
        Dim Result As Boolean = False
        Try
            Using mySQLConnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                mySQLConnection.Open()
                Using mySQLCommand As New SqlClient.SqlCommand("SELECT [User_Id],[Permission_Id] FROM [JOIN_USERS_PERMISSIONS] where User_Id = @userId and Permission_Id = @permissionId", mySQLConnection)
                    mySQLCommand.Parameters.AddWithValue("@userId", userId)
                    mySQLCommand.Parameters.AddWithValue("@permissionId", UserPermissionEnum.AppAdmin)
                    Using rdr As SqlClient.SqlDataReader = mySQLCommand.ExecuteReader()
                        If rdr.HasRows Then
                            Result = True
                        Else
                            Result = False
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Rescales a value from one total to another and rounds it to two decimals, with midpoints
    ''' rounded away from zero. For example, 30 out of 50 rescaled to a total of 100 gives 60.
    ''' Double division by zero gives Infinity or NaN instead of throwing, so a zero total does not
    ''' reach the catch.
    ''' </summary>
    Public Function ChangeScalePercentage(percentageToTransform As Double, percerntageTotal As Double, newPercentageTotal As Double) As Double
        Dim Result As Double = 0.0
        Try
            Result = (percentageToTransform * newPercentageTotal) / percerntageTotal
            Result = Math.Round(Result, 2, MidpointRounding.AwayFromZero)
        Catch ex As Exception
            Return 0.0
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Opens a connection and runs a trivial query without reading it, only to prove the database
    ''' is reachable. Success returns a default ResponseInfo, and any failure is copied into it.
    ''' </summary>
    Public Function AliveDummyCall() As ResponseInfo
        Dim ris As New ResponseInfo
        Try
            Using mySQLConnection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                mySQLConnection.Open()
                Using mySQLCommand As New SqlClient.SqlCommand("SELECT top(1) Language_Code from LANGUAGES", mySQLConnection)
                    Using rdr As SqlClient.SqlDataReader = mySQLCommand.ExecuteReader()

                    End Using
                End Using
            End Using

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try
        Return ris
    End Function

#Region "FileHandling"

    ''' <summary>
    ''' Builds an in-memory zip, using compression level 3, with one entry per input stream. Each
    ''' entry takes the name at the same index of zipEntryName, so that array must be at least as
    ''' long as memStreamIn. Each input is copied from its current position onward. On any exception
    ''' the function returns Nothing.
    ''' </summary>
    Public Function CreateZipFromMemoryStream(memStreamIn() As MemoryStream, zipEntryName() As String) As MemoryStream
        Try
            Dim outStream As New MemoryStream()
            Dim zipStream As New ZipOutputStream(outStream)
            zipStream.SetLevel(3)
            For i = 0 To memStreamIn.Length - 1
                Dim newEntry As New ZipEntry(zipEntryName(i))
                newEntry.DateTime = DateTime.Now
                zipStream.PutNextEntry(newEntry)
                StreamUtils.Copy(memStreamIn(i), zipStream, New Byte(4095) {})
            Next
            zipStream.CloseEntry()
            ' Clearing ownership lets Close write the zip's central directory without closing
            ' outStream. The returned stream stays usable and is rewound to its start.
            zipStream.IsStreamOwner = False
            zipStream.Close()
            outStream.Position = 0
            Return outStream
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Scans every entry and copies each one whose name matches fileTarget, ignoring case, into a
    ''' single memory stream. If no entry matches, the result is an empty stream. Errors while
    ''' reading return Nothing. A failure to open the file is raised before the Try, so it reaches
    ''' the caller.
    ''' </summary>
    Public Function UnZip(filepath As String, fileTarget As String) As System.IO.Stream
        Dim s As New ZipInputStream(New System.IO.FileStream(filepath, IO.FileMode.Open))
        Try
            Dim oMemoryStream As New System.IO.MemoryStream
            Dim oZipEntry As ZipEntry
            Dim size As Integer = 2048
            oZipEntry = s.GetNextEntry()

            While Not oZipEntry Is Nothing
                If oZipEntry.Name.ToLower = fileTarget.ToLower Then
                    Dim data(2047) As Byte
                    While True
                        size = s.Read(data, 0, data.Length)
                        If size > 0 Then
                            oMemoryStream.Write(data, 0, size)
                        Else
                            Exit While
                        End If
                    End While
                End If
                oZipEntry = s.GetNextEntry()
            End While
            oMemoryStream.Position = 0
            Return oMemoryStream
        Catch ex As Exception

        Finally
            s.Close()
            s.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike UnZip, this copies every entry of the archive, back to back, into one memory stream
    ''' with no separators. It is meant for archives whose content is read as a single stream.
    ''' </summary>
    Public Function UnZipGeo(filepath As String) As System.IO.Stream
        Dim s As New ZipInputStream(New System.IO.FileStream(filepath, IO.FileMode.Open))
        Try
            Dim oMemoryStream As New System.IO.MemoryStream
            Dim oZipEntry As ZipEntry
            Dim size As Integer = 2048
            oZipEntry = s.GetNextEntry()

            While Not oZipEntry Is Nothing
                Dim data(2047) As Byte
                While True
                    size = s.Read(data, 0, data.Length)
                    If size > 0 Then
                        oMemoryStream.Write(data, 0, size)
                    Else
                        Exit While
                    End If
                End While
                oZipEntry = s.GetNextEntry()
            End While
            oMemoryStream.Position = 0
            Return oMemoryStream
        Catch ex As Exception

        Finally
            s.Close()
            s.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same extraction as the path overload, but it reads from a stream the caller supplies. That
    ''' stream should be positioned at the start of the archive.
    ''' </summary>
    Public Function UnZipGeo(fileStr As System.IO.Stream) As System.IO.Stream
        Dim s As New ZipInputStream(fileStr)
        Try
            Dim oMemoryStream As New System.IO.MemoryStream
            Dim oZipEntry As ZipEntry
            Dim size As Integer = 2048
            oZipEntry = s.GetNextEntry()

            While Not oZipEntry Is Nothing
                Dim data(2047) As Byte
                While True
                    size = s.Read(data, 0, data.Length)
                    If size > 0 Then
                        oMemoryStream.Write(data, 0, size)
                    Else
                        Exit While
                    End If
                End While
                oZipEntry = s.GetNextEntry()
            End While
            oMemoryStream.Position = 0
            Return oMemoryStream
        Catch ex As Exception

        Finally
            s.Close()
            s.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Encodes the image in the given format and returns the Base64 text of those bytes. Any
    ''' failure, such as a null image or an unsupported format, returns "".
    ''' </summary>
    Public Function ImageToBase64(image As System.Drawing.Image, format As System.Drawing.Imaging.ImageFormat) As String
        Try
            Using ms As New MemoryStream()
                image.Save(ms, format)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Scans the reader's column names and compares each with the = operator. It returns True on
    ''' the first match and False when no column matches, including when there are no columns.
    ''' </summary>
    Public Function isFieldInDataReader(dr As SqlClient.SqlDataReader, FieldName As String) As Boolean

        For k = 0 To dr.FieldCount - 1
            If dr.GetName(k) = FieldName Then Return True
        Next

        Return False
    End Function
End Module
