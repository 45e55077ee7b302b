' Fetches the FileCloud favourite lists from the core/getallfavoritelists endpoint and turns the
' XML reply into FileCloudFavouriteXmlResult objects. getFavouriteListPOST checks the session
' cookies first and then posts the request with the stored cookies attached. It loads the reply as
' an XmlDocument and hands it to readItemsFromXml, which appends one object per list to itemlist.
' Failures at any step are caught and reported in the returned ResponseInfo rather than thrown.
Imports System.Net.Http
Imports SSTools.LogHelper
Imports SSTools
Imports Newtonsoft.Json
Imports System.Xml

Public Class FileCloudFavouritesNavigation

#Region "Properties"

    Dim client As New HttpClient()
    Public Property parentPath As String
    Public Property htmlFile As String
    Public Property htmlDir As String
    Public Property itemlist As New List(Of FileCloudFavouriteXmlResult)

#End Region

    ''' <summary>
    ''' Once the request is sent, the returned ResponseInfo is the one from readItemsFromXml, so the
    ''' cookie check's result is replaced; callers read the lists from itemlist, not from the return
    ''' value.
    ''' </summary>
    Function getFavouriteListPOST() As ResponseInfo
        Dim ri As New ResponseInfo
        Try
            ri = FileCloud.CheckCookies()

            If ri.StatusCode <> EnumResponseInfo_StatusCode.OK Then
                Return ri
            End If

            Dim uri As New Uri(SettingsManager.FileCloud.HostUrl & "core")
            Dim restClient As New RestSharp.RestClient(uri)

            Dim request As New RestSharp.RestRequest("/getallfavoritelists", RestSharp.Method.POST)
            request.RequestFormat = RestSharp.DataFormat.Json
            request.AddHeader("cookies", System.Net.HttpRequestHeader.Cookie) ' = {'CFSESSID':'COOKIE_FROM_LOGIN'}
            request.AddParameter("type", 1)

            ' Every cookie held in SettingsManager.FileCloud.Cookies is copied onto this request.
            For Each cookie In SettingsManager.FileCloud.Cookies
                request.AddCookie(cookie.Name, cookie.Value)
            Next
            Dim response As RestSharp.IRestResponse = restClient.Execute(request)

            Dim xmlReturn As New XmlDocument()
            ' LoadXml throws if the reply is empty or not XML, and the catch below turns that into
            ' the returned status.
            xmlReturn.LoadXml(response.Content)

            ri = readItemsFromXml(xmlReturn)

        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri

    End Function

    ''' <summary>
    ''' Walks the child nodes of favoritelists and skips any without a type child or with type meta.
    ''' The rest are appended to itemlist without clearing it first, so a second call adds to
    ''' earlier results. A missing name, id, count or parentid child throws, which stops the loop;
    ''' lists already added stay in itemlist and ri carries the error.
    ''' </summary>
    Private Function readItemsFromXml(xmlobj As Object) As ResponseInfo
        Dim ri As New ResponseInfo

        Try
            Dim favouriteListNode As System.Xml.XmlElement = xmlobj.SelectSingleNode("favoritelists/favoritelist")
            ' parentPath is reset to empty on every parse, because nothing in this reply sets it.
            parentPath = ""

            For Each favouriteListNode In xmlobj.SelectSingleNode("favoritelists")
                Dim nodeType As XmlNode = favouriteListNode.SelectSingleNode("type")
                If Not IsNothing(nodeType) Then
                    If favouriteListNode.SelectSingleNode("type").InnerText = "meta" Then Continue For
                    Dim fcFavLst As New FileCloudFavouriteXmlResult
                    fcFavLst.name = favouriteListNode.SelectSingleNode("name").InnerText
                    fcFavLst.type = favouriteListNode.SelectSingleNode("type").InnerText
                    fcFavLst.id = favouriteListNode.SelectSingleNode("id").InnerText
                    fcFavLst.count = favouriteListNode.SelectSingleNode("count").InnerText
                    fcFavLst.parentid = favouriteListNode.SelectSingleNode("parentid").InnerText
                    itemlist.Add(fcFavLst)
                End If
            Next

        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function

End Class

''' <summary>
''' Holds one favourite list as raw text copied from the XML; id and count are kept as strings and
''' not parsed.
''' </summary>
Public Class FileCloudFavouriteXmlResult
    Public Property type As String
    Public Property name As String
    Public Property id As String
    Public Property parentid As String
    Public Property count As String

End Class
