' Stand-in for the push services that src/Notify.vb posts to: FCM's send address and Windows toast channel URIs.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Threading
Imports System.Xml

''' <summary>
''' Takes push posts on http://127.0.0.1:port/ and appends one JSON line per message to the record file
''' (kind, path, headers, to, title, body, page, params). FCM posts go to /fcm/send, Windows toast posts
''' to any other path (a device's channel URI).
''' </summary>
Public Class PushServer
    Implements IDisposable

    Public Const FcmPath As String = "/fcm/send"
    Private Shared ReadOnly plain As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}
    Private ReadOnly listener As New HttpListener
    Private ReadOnly recordFile As String
    Private count As Integer

    Public Shared Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: PushServer <port> <recordFile>")
            Return
        End If
        Start(Integer.Parse(args(0)), args(1))
        Console.WriteLine("listening on http://127.0.0.1:{0}/", args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Shared Function Start(port As Integer, recordFile As String) As PushServer
        Dim s As New PushServer(recordFile)
        s.listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        s.listener.Start()
        Dim t As New Thread(AddressOf s.Serve) With {.IsBackground = True}
        t.Start()
        Return s
    End Function

    Private Sub New(recordFile As String)
        Me.recordFile = recordFile
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Return ' stopped
            End Try
            Try
                Handle(ctx)
            Catch ex As Exception
                ctx.Response.StatusCode = 400
            End Try
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Dim text As String
        Using rd As New StreamReader(req.InputStream, Encoding.UTF8)
            text = rd.ReadToEnd()
        End Using
        Dim rec As New Dictionary(Of String, Object) From {{"path", req.Url.AbsolutePath}}
        If req.Url.AbsolutePath = FcmPath Then
            ' FCM: Authorization "key=<server key>", Sender "id=<sender id>", body {"to":..., "data":{...}}
            Dim auth As String = req.Headers("Authorization")
            ' Any value that starts with key= is let through, while FCM also answers 401 when the
            ' server key itself is not valid.
            If auth Is Nothing OrElse Not auth.StartsWith("key=") Then
                ctx.Response.StatusCode = 401
                Return
            End If
            Dim msg As JsonElement = JsonDocument.Parse(text).RootElement
            ' The to field and the data fields title, body, page and page_params must all be
            ' present as strings, or the request ends with 400; FCM accepts any data keys and also
            ' takes registration_ids in place of to.
            Dim data As JsonElement = msg.GetProperty("data")
            rec("kind") = "fcm"
            rec("headers") = New Dictionary(Of String, String) From {{"Authorization", auth}, {"Sender", req.Headers("Sender")}}
            rec("to") = msg.GetProperty("to").GetString()
            rec("title") = data.GetProperty("title").GetString()
            rec("body") = data.GetProperty("body").GetString()
            rec("page") = data.GetProperty("page").GetString()
            rec("params") = data.GetProperty("page_params").GetString()
            Dim id As String = Record(rec)
            ' The reply holds only success, failure and results, with the record number as
            ' message_id; FCM's reply also carries multicast_id and canonical_ids.
            Dim reply As Byte() = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(New With {.success = 1, .failure = 0, .results = {New With {.message_id = id}}}))
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(reply, 0, reply.Length)
        Else
            ' Windows toast: <wp:Notification><wp:Toast><wp:Text1/><wp:Text2/><wp:Param/></wp:Toast></wp:Notification>
            Dim doc As New XmlDocument
            doc.LoadXml(text)
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("wp", "WPNotification")
            Dim toast As XmlNode = doc.SelectSingleNode("/wp:Notification/wp:Toast", ns)
            If toast Is Nothing OrElse req.Headers("X-WindowsPhone-Target") <> "toast" Then
                ctx.Response.StatusCode = 400
                Return
            End If
            Dim param As String = If(toast.SelectSingleNode("wp:Param", ns)?.InnerText, "")
            Dim q As Integer = If(param.Contains("?"), param.IndexOf("?"c), param.Length)
            rec("kind") = "windows"
            rec("headers") = New Dictionary(Of String, String) From {{"X-WindowsPhone-Target", req.Headers("X-WindowsPhone-Target")}, {"X-NotificationClass", req.Headers("X-NotificationClass")}}
            rec("title") = toast.SelectSingleNode("wp:Text1", ns)?.InnerText
            rec("body") = toast.SelectSingleNode("wp:Text2", ns)?.InnerText
            rec("page") = param.Substring(0, q)
            rec("params") = param.Substring(Math.Min(q + 1, param.Length))
            Record(rec)
        End If
    End Sub

    ''' <summary>
    ''' Appends the message to the record file and returns its number.
    ''' </summary>
    Private Function Record(rec As Dictionary(Of String, Object)) As String
        count += 1
        File.AppendAllText(recordFile, JsonSerializer.Serialize(rec, plain) & vbLf)
        Return count.ToString()
    End Function

End Class
