' Stand-in for the cloud file server that src/FileCloud*.vb talk to: serves its core/ commands from a local folder.
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Answers form POSTs to core/&lt;command&gt; on http://127.0.0.1:port/ with XML replies, keeping the
''' files under one folder. Every command but loginguest needs the CFSESSID cookie that a login hands out.
''' Favourite lists are read from favorites.xml in that folder when it is there.
''' </summary>
Public Class Server
    Implements IDisposable

    Public Const SessionCookie As String = "CFSESSID"
    Public Const FavouritesFile As String = "favorites.xml"

    Private ReadOnly listener As New HttpListener
    Private ReadOnly root As String
    Private ReadOnly user As String
    Private ReadOnly password As String
    Private ReadOnly sessions As New ConcurrentDictionary(Of String, Boolean)

    ''' <summary>The base address, ending with "/", as SettingsManager.FileCloud.HostUrl wants it.</summary>
    Public ReadOnly Property Url As String

    Public Shared Sub Main(args As String())
        If args.Length <> 4 Then
            Console.Error.WriteLine("usage: FileCloudServer <port> <folder> <user> <password>")
            Environment.Exit(2)
        End If
        Dim server = Start(CInt(args(0)), args(1), args(2), args(3))
        Console.WriteLine("listening on " & server.Url)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts serving folder (created if missing); port 0 takes a free port, see Url.</summary>
    Public Shared Function Start(port As Integer, folder As String, user As String, password As String) As Server
        Return New Server(port, folder, user, password)
    End Function

    Private Sub New(port As Integer, folder As String, user As String, password As String)
        If port = 0 Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        root = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar)
        Directory.CreateDirectory(root)
        Me.user = user
        Me.password = password
        Url = "http://127.0.0.1:" & port & "/"
        listener.Prefixes.Add(Url)
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        If listener.IsListening Then listener.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub Listen()
        While listener.IsListening
            Try
                Dim context = listener.GetContext()
                Threading.ThreadPool.QueueUserWorkItem(Sub(state) Handle(context))
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Exit While
            End Try
        End While
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim response = context.Response
        Dim command = request.Url.AbsolutePath.ToLowerInvariant().Replace("/core/", "")
        Dim body As Byte()
        Try
            Dim upload As Byte() = Nothing
            Dim uploadName As String = Nothing
            Dim form = ReadForm(request, upload, uploadName)
            Dim session = request.Cookies(SessionCookie)
            Dim reply As XElement
            If command = "loginguest" Then
                reply = Login(form, response)
            ElseIf session Is Nothing OrElse Not sessions.ContainsKey(session.Value) Then
                response.StatusCode = 401
                reply = Result(command, False, "not logged in")
            Else
                Select Case command
                    Case "upload"
                        reply = SaveUpload(form, upload, uploadName)
                    Case "downloadfile"
                        Dim file = Local(form("filepath") & "/" & form("filename"))
                        If IO.File.Exists(file) Then
                            response.ContentType = "application/octet-stream"
                            body = IO.File.ReadAllBytes(file)
                            response.OutputStream.Write(body, 0, body.Length)
                            response.Close()
                            Return
                        End If
                        response.StatusCode = 404
                        reply = Result(command, False, "file not found")
                    Case "fileexists"
                        Dim found = IO.File.Exists(Local(form("file")))
                        reply = Result(command, found, If(found, "", "file not found"))
                    Case "deletefile"
                        Dim file = Local(form("path") & "/" & form("name"))
                        Dim found = IO.File.Exists(file)
                        If found Then IO.File.Delete(file)
                        reply = Result(command, found, If(found, "", "file not found"))
                    Case "getfilelist"
                        reply = FileList(form("path"))
                    Case "getallfavoritelists"
                        reply = FavouriteLists(form("type"))
                    Case "getfavoritesinlist"
                        reply = FavouritesInList(form("id"))
                    Case Else
                        response.StatusCode = 404
                        reply = Result(command, False, "unknown command")
                End Select
            End If
            body = Encoding.UTF8.GetBytes(reply.ToString(SaveOptions.DisableFormatting))
        Catch ex As Exception
            response.StatusCode = 500
            body = Encoding.UTF8.GetBytes(Result(command, False, ex.Message).ToString(SaveOptions.DisableFormatting))
        End Try
        response.ContentType = "text/xml; charset=utf-8"
        response.OutputStream.Write(body, 0, body.Length)
        response.Close()
    End Sub

    Private Shared Function Result(command As String, ok As Boolean, message As String) As XElement
        Return <commands><command><type><%= command %></type><result><%= If(ok, 1, 0) %></result><message><%= message %></message></command></commands>
    End Function

    Private Function Login(form As NameValueCollection, response As HttpListenerResponse) As XElement
        ' Login here succeeds only for the single user and password passed to Start, and the
        ' session id it hands out is kept in memory with no expiry, so it stays valid until the
        ' process ends; a real cloud server checks the credentials against its own user accounts.
        If form("userid") <> user OrElse form("password") <> password Then Return Result("loginguest", False, "invalid user or password")
        Dim id = Guid.NewGuid().ToString("N")
        sessions(id) = True
        response.SetCookie(New Cookie(SessionCookie, id, "/"))
        Return Result("loginguest", True, "")
    End Function

    ''' <summary>Writes the whole file part into path/filename.</summary>
    Private Function SaveUpload(form As NameValueCollection, data As Byte(), partName As String) As XElement
        If data Is Nothing Then Return Result("upload", False, "no file part")
        Dim name = If(String.IsNullOrEmpty(form("filename")), partName, form("filename"))
        Dim file = Local(form("path") & "/" & name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllBytes(file, data)
        Return Result("upload", True, "")
    End Function

    Private Function FileList(cloudPath As String) As XElement
        Dim folder As New DirectoryInfo(Local(cloudPath))
        If Not folder.Exists Then Return Result("getfilelist", False, "folder not found")
        Dim items = folder.GetDirectories().OrderBy(Function(d) d.Name).Cast(Of FileSystemInfo)().
            Concat(folder.GetFiles().Where(Function(f) f.FullName <> Path.Combine(root, FavouritesFile)).OrderBy(Function(f) f.Name))
        Return Entries(ToCloud(folder.FullName), items)
    End Function

    Private Function FavouriteLists(type As String) As XElement
        Dim lists = ReadFavourites().Where(Function(l) type Is Nothing OrElse If(l.@type, "1") = type).ToList()
        Return <favoritelists>
                   <meta><total><%= lists.Count %></total></meta>
                   <%= From l In lists Select
                       <favoritelist>
                           <name><%= l.@name %></name>
                           <type><%= If(l.@type, "1") %></type>
                           <id><%= l.@id %></id>
                           <count><%= Favourites(l).Count() %></count>
                           <parentid><%= If(l.@parentid, "0") %></parentid>
                       </favoritelist> %>
               </favoritelists>
    End Function

    Private Function FavouritesInList(id As String) As XElement
        Dim list = ReadFavourites().FirstOrDefault(Function(l) l.@id = id)
        If list Is Nothing Then Return Result("getfavoritesinlist", False, "favourite list not found")
        Return Entries("", Favourites(list))
    End Function

    Private Function ReadFavourites() As IEnumerable(Of XElement)
        Dim file = Path.Combine(root, FavouritesFile)
        If Not IO.File.Exists(file) Then Return Enumerable.Empty(Of XElement)()
        Return XDocument.Load(file).Root.<favoritelist>
    End Function

    ''' <summary>The files and folders a list names that exist under the root.</summary>
    Private Function Favourites(list As XElement) As IEnumerable(Of FileSystemInfo)
        Return From f In list.<file> Let local = Local(f.Value)
               Where IO.File.Exists(local) OrElse Directory.Exists(local)
               Select If(Directory.Exists(local), CType(New DirectoryInfo(local), FileSystemInfo), New FileInfo(local))
    End Function

    Private Function Entries(parentPath As String, items As IEnumerable(Of FileSystemInfo)) As XElement
        Dim list = items.ToList()
        Return <entries>
                   <meta><total><%= list.Count %></total><parentpath><%= parentPath %></parentpath></meta>
                   <%= From item In list Let folder = ToCloud(Path.GetDirectoryName(item.FullName)) Select
                       <entry>
                           <name><%= item.Name %></name>
                           <type><%= If(TypeOf item Is DirectoryInfo, "dir", "file") %></type>
                           <modified><%= item.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss") %></modified>
                           <dirpath><%= folder %></dirpath>
                           <fullfilename><%= folder & item.Name %></fullfilename>
                       </entry> %>
               </entries>
    End Function

    ''' <summary>Maps a cloud path such as /a/b (either slash) to a full path under the root, never outside it.</summary>
    Private Function Local(cloudPath As String) As String
        Dim full = Path.GetFullPath(Path.Combine(root, If(cloudPath, "").Replace("\"c, "/"c).TrimStart("/"c))).TrimEnd(Path.DirectorySeparatorChar)
        If full <> root AndAlso Not full.StartsWith(root & Path.DirectorySeparatorChar) Then Throw New ArgumentException("path outside the server folder: " & cloudPath)
        Return full
    End Function

    ''' <summary>The cloud path of a local folder, ending with "/" ("/" for the root).</summary>
    Private Function ToCloud(folder As String) As String
        Dim relative = Path.GetRelativePath(root, folder).Replace(Path.DirectorySeparatorChar, "/"c)
        Return If(relative = ".", "/", "/" & relative & "/")
    End Function

    ''' <summary>Reads a urlencoded or multipart/form-data body; the multipart part with a file name is the upload.</summary>
    Private Shared Function ReadForm(request As HttpListenerRequest, ByRef upload As Byte(), ByRef uploadName As String) As NameValueCollection
        Dim data As Byte()
        Using buffer As New MemoryStream
            request.InputStream.CopyTo(buffer)
            data = buffer.ToArray()
        End Using
        Dim type = If(request.ContentType, "")
        If Not type.StartsWith("multipart/form-data", StringComparison.OrdinalIgnoreCase) Then
            Return HttpUtility.ParseQueryString(Encoding.UTF8.GetString(data))
        End If
        Dim form As New NameValueCollection
        Dim boundary = type.Split(";"c).Select(Function(p) p.Trim()).First(Function(p) p.StartsWith("boundary=")).Substring(9).Trim(""""c)
        Dim delimiter = Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary)
        Dim headerEnd = Encoding.ASCII.GetBytes(vbCrLf & vbCrLf)
        data = Encoding.ASCII.GetBytes(vbCrLf).Concat(data).ToArray()
        Dim at = Find(data, delimiter, 0)
        While at >= 0
            Dim start = at + delimiter.Length
            If start + 1 >= data.Length OrElse (data(start) = AscW("-"c) AndAlso data(start + 1) = AscW("-"c)) Then Exit While
            start += 2
            Dim nextAt = Find(data, delimiter, start)
            Dim contentAt = Find(data, headerEnd, start)
            If nextAt < 0 OrElse contentAt < 0 Then Exit While
            Dim headers = Encoding.UTF8.GetString(data, start, contentAt - start)
            Dim content = data.Skip(contentAt + 4).Take(nextAt - contentAt - 4).ToArray()
            Dim name = Regex.Match(headers, "[;\s]name=""([^""]*)""").Groups(1).Value
            Dim fileName = Regex.Match(headers, "[;\s]filename=""([^""]*)""")
            If fileName.Success Then
                upload = content
                uploadName = fileName.Groups(1).Value
            Else
                form.Add(name, Encoding.UTF8.GetString(content))
            End If
            at = nextAt
        End While
        Return form
    End Function

    Private Shared Function Find(data As Byte(), pattern As Byte(), from As Integer) As Integer
        For i = from To data.Length - pattern.Length
            Dim j = 0
            While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            End While
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function

End Class
