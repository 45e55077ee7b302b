' Wraps calls to a remote file server's core endpoints under SettingsManager.FileCloud.HostUrl,
' using the Username and Password values fetched through CloudPath.GetCloudPath. The session lives
' in the shared SettingsManager.FileCloud.Cookies. Login fills it, and CheckCookies calls Login
' only while it is Nothing. DownloadFile, PutFile, ExistFile and DeleteFile each run CheckCookies
' first and then copy every stored cookie onto their own request. Replies are XML, where
' commands/command/result text of 1 means success, and most server-reported failures clear the
' cookies so the next call logs in again.
Imports System
Imports System.IO
Imports System.Collections
Imports System.Text
Imports System.Xml
Imports System.Net.Http
Imports System.Net
Imports RestSharp

Public Class FileCloud

    Dim client As HttpClient = New HttpClient()
    Private cService As RestClient

    ''' <summary>
    ''' Set by DownloadFile to a MemoryStream over the downloaded bytes, rewound to 0. A failed
    ''' download leaves the previous value in place, so read it only after an OK result.
    ''' </summary>
    Public Property StreamDownloadFile As Stream

    ''' <summary>
    ''' Posts the credentials as form values to core/loginguest and reads the XML result: 1 gives
    ''' OK, and anything else gives BadRequest with the server message. A reply without a result
    ''' node, or with non-numeric text, throws and is reported through SetFromException. It never
    ''' touches the shared cookies.
    ''' </summary>
    Public Function TestLogin() As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo

        Try
            ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest

            Using webClient As New System.Net.WebClient
                Dim myParameters As New System.Collections.Specialized.NameValueCollection()
                myParameters("userid") = CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.Username)
                myParameters("password") = CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.Password)

                ' HostUrl is joined with no separator, here and in every Uri below, so it must end
                ' with a path separator.
                Dim response As Byte() = webClient.UploadValues(SettingsManager.FileCloud.HostUrl & "core/loginguest", myParameters)

                ' The body is decoded with Encoding.Default, not with any charset the reply may
                ' declare.
                Dim strResult As String = System.Text.Encoding.Default.GetString(response)
                Dim xmlResult As New XmlDocument
                xmlResult.LoadXml(strResult)

                Dim xmlNode_result As XmlNode
                xmlNode_result = xmlResult.SelectSingleNode("commands/command/result")
                If CInt(xmlNode_result.InnerText) = 1 Then
                    ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK
                Else
                    ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest
                    Dim xmlNode_message As XmlNode
                    xmlNode_message = xmlResult.SelectSingleNode("commands/command/message")
                    ris.StatusDescription = xmlNode_message.InnerText
                End If
            End Using

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function
    ''' <summary>
    ''' Opens the shared session. Cookies from the reply are kept for every later request and
    ''' cleared when the server reports failure or the reply can't be read, so CheckCookies logs in
    ''' again next time.
    ''' </summary>
    Public Shared Function Login() As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo

        Try
            ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest

            ' A new RestClient is built on every call, so nothing but the stored cookies carries
            ' the session between calls.
            Dim uriService As New Uri(SettingsManager.FileCloud.HostUrl & "core")
            Dim cService As RestClient = New RestClient(uriService)

            Dim request As New RestRequest("/loginguest", Method.POST)
            request.RequestFormat = DataFormat.Json
            request.AddParameter("userid", CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.Username))
            request.AddParameter("password", CloudPath.GetCloudPath(CloudPath.CloudSettingEnum.Password))
            Dim response As IRestResponse = cService.Execute(request)

            ' Cookies are stored before the body is parsed; a reply that is not XML clears them in
            ' the Catch.
            SettingsManager.FileCloud.Cookies = response.Cookies

            Dim xmlResult As New XmlDocument
            xmlResult.LoadXml(response.Content)
            Dim xmlNode_result As XmlNode
            xmlNode_result = xmlResult.SelectSingleNode("commands/command/result")
            ' CInt accepts numeric text, so a result of 1 counts as success and any other number
            ' as failure. The message node is read only in that failure case.
            If CInt(xmlNode_result.InnerText) = 1 Then
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK
            Else
                SettingsManager.FileCloud.Cookies = Nothing
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest
                Dim xmlNode_message As XmlNode
                xmlNode_message = xmlResult.SelectSingleNode("commands/command/message")
                ris.StatusDescription = xmlNode_message.InnerText
            End If

        Catch ex As Exception
            SettingsManager.FileCloud.Cookies = Nothing
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function
    ''' <summary>
    ''' Logs in only when Cookies is Nothing. An empty or expired cookie collection is still taken
    ''' as a session, and then the fresh ResponseInfo is returned without contacting the server.
    ''' </summary>
    Public Shared Function CheckCookies() As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo

        Try
            If IsNothing(SettingsManager.FileCloud.Cookies) Then
                ris = FileCloud.Login
            End If
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' This is an instance method because its result is stored in StreamDownloadFile. It stops with
    ''' the CheckCookies result when login fails, then posts filepath and filename to /downloadfile.
    ''' </summary>
    Public Function DownloadFile(filePath As String, fileName As String) As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo

        Try
            ris = FileCloud.CheckCookies
            If Not ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                Return ris
            End If


            Dim uriService As New Uri(SettingsManager.FileCloud.HostUrl & "core")
            Dim cService As RestClient = New RestClient(uriService)

            Dim request As New RestRequest("/downloadfile", Method.POST)
            request.RequestFormat = DataFormat.Json
            request.AddParameter("filepath", filePath)
            request.AddParameter("filename", fileName)
            ' Each stored cookie is copied by name and value onto this request, since the
            ' RestClient is new and holds no session of its own.
            For Each c In SettingsManager.FileCloud.Cookies
                request.AddCookie(c.Name, c.Value)
            Next

            ' The reply bytes go into the stream as received; an HTTP error status (no such file,
            ' expired session) is returned with the server's reply instead, and clears the cookies.
            Dim response As IRestResponse = cService.Execute(request)
            If Not response.IsSuccessful Then
                SettingsManager.FileCloud.Cookies = Nothing
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                ris.StatusDescription = response.Content
                Return ris
            End If

            ' A successful status is treated as file content without looking at the body. Wrapping
            ' RawBytes in a MemoryStream and setting Position to 0 lets callers read it from the
            ' start.
            StreamDownloadFile = New MemoryStream(response.RawBytes)
            StreamDownloadFile.Position = 0

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try
        Return ris
    End Function
    ''' <summary>
    ''' Uploads the whole stream in one POST to /upload, with fixed appname, offset and complete
    ''' values. It returns early with the CheckCookies result when login fails.
    ''' </summary>
    Public Shared Function PutFile(path As String, filename As String, streamFile As MemoryStream) As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo

        Try
            ris = FileCloud.CheckCookies
            If Not ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                Return ris
            End If


            Dim uriService As New Uri(SettingsManager.FileCloud.HostUrl & "core")
            Dim cService As RestClient = New RestClient(uriService)

            Dim request As New RestRequest("/upload", Method.POST)
            request.RequestFormat = DataFormat.Json
            request.AddParameter("appname", "CALTADEX_APP")

            request.AddParameter("path", path)
            request.AddParameter("offset", 0)
            request.AddParameter("complete", 1)
            request.AddParameter("filename", filename)

            For Each c In SettingsManager.FileCloud.Cookies
                request.AddCookie(c.Name, c.Value)
            Next

            ' MemoryStream.ToArray copies the full contents regardless of Position, so a stream
            ' just written need not be rewound. The form field and the file are both named after
            ' filename.
            request.AddFile(filename, streamFile.ToArray, filename)

            Dim response As IRestResponse = cService.Execute(request)

            ' Only a success status whose XML result is 1 means the file was stored.
            Dim xmlResult As New XmlDocument
            ' If a success status comes with a body that is not XML, LoadXml throws. That path
            ' ends in the Catch, which keeps the cookies, unlike the failure branch below.
            If response.IsSuccessful Then xmlResult.LoadXml(response.Content)
            ' The null-conditional read turns a missing result node into a failed comparison. The
            ' exact string test accepts only the text 1, whereas the other methods convert with
            ' CInt.
            If response.IsSuccessful AndAlso xmlResult.SelectSingleNode("commands/command/result")?.InnerText = "1" Then
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK
            Else
                SettingsManager.FileCloud.Cookies = Nothing
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                ris.StatusDescription = response.Content
            End If

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Asks /fileexists about filePath and reports OK only for a result of 1. Any other result
    ''' gives BadRequest with the server message and also clears the cookies, so the next call logs
    ''' in again.
    ''' </summary>
    Public Shared Function ExistFile(filePath As String) As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo

        Try
            ris = FileCloud.CheckCookies
            If Not ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                Return ris
            End If
            ' CheckCookies may have left OK here; resetting to BadRequest means only a result of 1
            ' can turn it back.
            ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest

            Dim uriService As New Uri(SettingsManager.FileCloud.HostUrl & "core")
            Dim cService As RestClient = New RestClient(uriService)

            Dim request As New RestRequest("/fileexists", Method.POST)
            request.RequestFormat = DataFormat.Json
            request.AddParameter("file", filePath)
            For Each c In SettingsManager.FileCloud.Cookies
                request.AddCookie(c.Name, c.Value)
            Next
            Dim response As IRestResponse = cService.Execute(request)

            Dim xmlResult As New XmlDocument
            ' An empty or non-XML reply, such as one from a failed connection, throws here and is
            ' reported through SetFromException with the cookies kept.
            xmlResult.LoadXml(response.Content)

            Dim xmlNode_result As XmlNode
            xmlNode_result = xmlResult.SelectSingleNode("commands/command/result")
            If CInt(xmlNode_result.InnerText) = 1 Then
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK
            Else
                SettingsManager.FileCloud.Cookies = Nothing
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest
                Dim xmlNode_message As XmlNode
                xmlNode_message = xmlResult.SelectSingleNode("commands/command/message")
                ris.StatusDescription = xmlNode_message.InnerText
            End If

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function
    ''' <summary>
    ''' Removes name from the folder path through /deletefile, with the same result handling as
    ''' ExistFile: OK only for 1, otherwise the server message and cleared cookies.
    ''' </summary>
    Public Shared Function DeleteFile(filePath As String, fileName As String) As SSTools.LogHelper.ResponseInfo
        Dim ris As New SSTools.LogHelper.ResponseInfo

        Try
            ris = FileCloud.CheckCookies
            If Not ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                Return ris
            End If
            ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest

            Dim uriService As New Uri(SettingsManager.FileCloud.HostUrl & "core")
            Dim cService As RestClient = New RestClient(uriService)

            Dim request As New RestRequest("/deletefile", Method.POST)
            request.RequestFormat = DataFormat.Json
            request.AddParameter("path", filePath)
            request.AddParameter("name", fileName)
            For Each c In SettingsManager.FileCloud.Cookies
                request.AddCookie(c.Name, c.Value)
            Next
            Dim response As IRestResponse = cService.Execute(request)

            Dim xmlResult As New XmlDocument
            xmlResult.LoadXml(response.Content)

            Dim xmlNode_result As XmlNode
            xmlNode_result = xmlResult.SelectSingleNode("commands/command/result")
            If CInt(xmlNode_result.InnerText) = 1 Then
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.OK
            Else
                SettingsManager.FileCloud.Cookies = Nothing
                ris.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.BadRequest
                Dim xmlNode_message As XmlNode
                xmlNode_message = xmlResult.SelectSingleNode("commands/command/message")
                ris.StatusDescription = xmlNode_message.InnerText
            End If

        Catch ex As Exception
            ris.SetFromException(ex)
        End Try

        Return ris
    End Function

End Class
