Imports System.Runtime.Serialization
Imports SSTools

''' <summary>
''' A stored file: one Attachments row, with the file kept as entry FileName of the zip ZipName
''' under SettingsManager.CustomPaths.Attachment.
''' </summary>
<DataContract>
Public Class Attachment

    Enum loadDataType
        ''' <summary>The row and the file.</summary>
        DBDataAndFile
    End Enum

    Enum loadFileType
        ''' <summary>The file and its preview.</summary>
        Both
    End Enum

    <DataMember> Public Property Id As Integer
    <DataMember> Public Property Description As String
    <DataMember> Public Property FileName As String
    <DataMember> Public Property ZipName As String
    ''' <summary>
    ''' A PNG thumbnail of an image file, in base 64; empty for other files.
    ''' </summary>
    <DataMember> Public Property PreviewBase64 As String = ""
    ''' <summary>
    ''' The file's content, rewound to 0; not serialized.
    ''' </summary>
    <IgnoreDataMember> Public Property StreamFile As IO.Stream

    Public Function Compile(dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Try
            Me.Id = dr("AttachmentId")
            Me.Description = "" & dr("Description")
            Me.FileName = "" & dr("FileName")
            Me.ZipName = "" & dr("ZipName")
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Reads the row with this Id and then its file; a missing row is InternalServerError.
    ''' </summary>
    Public Function LoadAttachment(dataType As loadDataType) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Try
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("select * from Attachments where AttachmentId = @id", cn)
                    cmd.Parameters.AddWithValue("@id", Me.Id)
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            While dr.Read
                                resp = Compile(dr)
                            End While
                        Else
                            resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            resp.StatusDescription = "Allegato non trovato"
                        End If
                    End Using
                End Using
            End Using
            If resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then resp = LoadFile(loadFileType.Both)
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Unzips the file into StreamFile and builds its preview; the row is read first when only Id
    ''' is known (ZipName not yet set).
    ''' </summary>
    Public Function LoadFile(fileType As loadFileType) As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Try
            If Me.ZipName Is Nothing Then Return LoadAttachment(loadDataType.DBDataAndFile)
            Me.StreamFile = GlobalFunctions.UnZip(IO.Path.Combine(SettingsManager.CustomPaths.Attachment, Me.ZipName), Me.FileName)
            If Me.StreamFile Is Nothing Then
                resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                resp.StatusDescription = "File non trovato"
            ElseIf fileType = loadFileType.Both Then
                LoadPreviewImage()
            End If
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Sets PreviewBase64 to a thumbnail at most 200 points wide or high; a file that is not an
    ''' image leaves it empty and is reported as BadRequest.
    ''' </summary>
    Public Function LoadPreviewImage() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Try
            Me.PreviewBase64 = ""
            If Me.StreamFile Is Nothing Then Return resp
            Me.StreamFile.Position = 0
            Using img As New System.Drawing.Bitmap(Me.StreamFile)
                Dim scale As Double = Math.Min(1, 200 / Math.Max(img.Width, img.Height))
                Using thumb As New System.Drawing.Bitmap(img, Math.Max(1, CInt(img.Width * scale)), Math.Max(1, CInt(img.Height * scale)))
                    Me.PreviewBase64 = GlobalFunctions.ImageToBase64(thumb, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End Using
        Catch ex As Exception
            resp.StatusCode = LogHelper.EnumResponseInfo_StatusCode.BadRequest
            resp.StatusDescription = ex.Message
        Finally
            If Me.StreamFile IsNot Nothing Then Me.StreamFile.Position = 0
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Deletes the row and its zip file.
    ''' </summary>
    Public Function DeleteFullAttachment() As LogHelper.ResponseInfo
        Dim resp As New LogHelper.ResponseInfo
        Try
            Dim zipName As String = ""
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand("select ZipName from Attachments where AttachmentId = @id", cn)
                    cmd.Parameters.AddWithValue("@id", Me.Id)
                    zipName = "" & cmd.ExecuteScalar()
                    cmd.CommandText = "delete from Attachments where AttachmentId = @id"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Dim filePath As String = IO.Path.Combine(SettingsManager.CustomPaths.Attachment, zipName)
            If zipName <> "" AndAlso IO.File.Exists(filePath) Then IO.File.Delete(filePath)
        Catch ex As Exception
            resp.SetFromException(ex)
        End Try
        Return resp
    End Function

End Class
