' Lists files and folders from the FileCloud server, either for a folder path or for a favourite
' list id, and turns the XML reply into FileCloudXmlResult objects. Both public functions follow
' one flow: check the session cookies, post to an endpoint under HostUrl plus core with the stored
' cookies, load the reply as an XmlDocument and pass it to readItemsFromXml. That parser sets
' parentPath from the reply's meta section and appends one object per entry to itemlist. Errors
' anywhere are caught and returned in a ResponseInfo rather than thrown.
Imports System.Net.Http
Imports SSTools.LogHelper
Imports SSTools
Imports Newtonsoft.Json
Imports System.Xml

Public Class FileCloudNavigation

#Region "Properties"

    Dim client As New HttpClient()
    Public Property parentPath As String
    Public Property htmlFile As String
    Public Property htmlDir As String
    Public Property itemlist As New List(Of FileCloudXmlResult)

#End Region

    ''' <summary>
    ''' path is sent as a request parameter, and the results land in itemlist and parentPath. Once
    ''' the request has been sent, the returned status comes from the parser.
    ''' </summary>
    Function getFileListPOST(path As String) As ResponseInfo
        Dim ri As New ResponseInfo
        Try
            ri = FileCloud.CheckCookies()

            If ri.StatusCode <> EnumResponseInfo_StatusCode.OK Then
                Return ri
            End If

            ' HostUrl is joined to core with no separator, so it must already end in a slash for
            ' the request to reach the core path.
            Dim uri As New Uri(SettingsManager.FileCloud.HostUrl & "core")
            Dim restClient As New RestSharp.RestClient(uri)

            Dim request As New RestSharp.RestRequest("/getfilelist", RestSharp.Method.POST)
            request.RequestFormat = RestSharp.DataFormat.Json
            request.AddHeader("cookies", System.Net.HttpRequestHeader.Cookie) ' = {'CFSESSID':'COOKIE_FROM_LOGIN'}
            request.AddParameter("path", path)

            For Each cookie In SettingsManager.FileCloud.Cookies
                request.AddCookie(cookie.Name, cookie.Value)
            Next
            Dim response As RestSharp.IRestResponse = restClient.Execute(request)

            Dim xmlReturn As New XmlDocument()
            xmlReturn.LoadXml(response.Content)

            ri = readItemsFromXml(xmlReturn)

        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri

    End Function

    ''' <summary>
    ''' Follows the same flow as getFileListPOST, but posts a favourite list id to
    ''' getfavoritesinlist. The entries go through the same readItemsFromXml into the shared
    ''' itemlist.
    ''' </summary>
    Function getFavouriteFileListPOST(favouriteFileListId As String) As ResponseInfo
        Dim ri As New ResponseInfo
        Try
            ri = FileCloud.CheckCookies()

            If ri.StatusCode <> EnumResponseInfo_StatusCode.OK Then
                Return ri
            End If

            Dim uri As New Uri(SettingsManager.FileCloud.HostUrl & "core")
            Dim restClient As New RestSharp.RestClient(uri)

            Dim request As New RestSharp.RestRequest("/getfavoritesinlist", RestSharp.Method.POST)
            request.RequestFormat = RestSharp.DataFormat.Json
            request.AddHeader("cookies", System.Net.HttpRequestHeader.Cookie) ' = {'CFSESSID':'COOKIE_FROM_LOGIN'}
            request.AddParameter("id", favouriteFileListId)

            For Each cookie In SettingsManager.FileCloud.Cookies
                request.AddCookie(cookie.Name, cookie.Value)
            Next
            Dim response As RestSharp.IRestResponse = restClient.Execute(request)

            Dim xmlReturn As New XmlDocument()
            ' A reply that is empty or not XML makes LoadXml throw, and the catch below records
            ' that in ri.
            xmlReturn.LoadXml(response.Content)

            ri = readItemsFromXml(xmlReturn)

        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri

    End Function

    ''' <summary>
    ''' Items are appended to itemlist and never cleared here, so calling both public functions on
    ''' one instance mixes their entries. Entries without a type child, or with type meta, are
    ''' skipped. A missing name, modified, dirpath or fullfilename child throws, which stops the
    ''' loop; earlier entries are kept and the error is placed in ri.
    ''' </summary>
    Private Function readItemsFromXml(xmlobj As Object) As ResponseInfo
        Dim ri As New ResponseInfo

        Try
            Dim entryNode As System.Xml.XmlElement = xmlobj.SelectSingleNode("entries/entry")
            Dim ParentPathNode As System.Xml.XmlElement
            ' When the reply has no entries/meta/parentpath node, SelectSingleNode returns Nothing
            ' and reading InnerText throws. This inner catch turns that into an empty parentPath
            ' instead of failing the whole parse.
            Try
                ParentPathNode = xmlobj.SelectSingleNode("entries/meta/parentpath")
                Me.parentPath = ParentPathNode.InnerText
            Catch e As Exception
                Me.parentPath = ""
            End Try

            ' Visits every child node of entries in document order, and the checks below decide
            ' which ones become items.
            For Each entryNode In xmlobj.SelectSingleNode("entries")
                Dim nodeType As XmlNode = entryNode.SelectSingleNode("type")
                If Not IsNothing(nodeType) Then
                    If entryNode.SelectSingleNode("type").InnerText = "meta" Then Continue For
                    Dim fcxml As New FileCloudXmlResult
                    fcxml.name = entryNode.SelectSingleNode("name").InnerText
                    fcxml.type = entryNode.SelectSingleNode("type").InnerText
                    fcxml.modified = entryNode.SelectSingleNode("modified").InnerText
                    fcxml.dirpath = entryNode.SelectSingleNode("dirpath").InnerText
                    fcxml.fullfilename = entryNode.SelectSingleNode("fullfilename").InnerText
                    itemlist.Add(fcxml)
                End If
            Next

        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function

End Class
' This is the path where we find the path to the file and directory on the server
Public Class FileCloudXmlResult
    ''' <summary>
    ''' Every field holds the raw text of the matching XML child; modified is not parsed into a
    ''' date.
    ''' </summary>
    Public Property type As String
    Public Property name As String
    Public Property modified As String
    Public Property fullfilename As String
    Public Property dirpath As String

End Class
