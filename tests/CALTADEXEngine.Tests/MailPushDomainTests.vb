Imports System.Buffers
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports SmtpServer
Imports SmtpServer.Protocol

''' <summary>
''' Mail through a served SMTP test server, push notifications through stubs/PushServer and domain
''' login through stubs/DomainServer, all on loopback ports of this machine.
''' </summary>
Public Class MailPushDomainTests
    Implements IClassFixture(Of DatabaseFixture), IDisposable

    ''' <summary>
    ''' Only Folder is used, as the place for stub record files and the domain account list.
    ''' </summary>
    Private ReadOnly fixture As DatabaseFixture
    ''' <summary>
    ''' Captured when the test instance is built, so Dispose can restore the URL after a test points
    ''' it at the local push stub.
    ''' </summary>
    Private ReadOnly fcmUrl As String = SettingsManager.PushNotificationKeys.FcmSendUrl

    Public Sub New(fixture As DatabaseFixture)
        Me.fixture = fixture
    End Sub

    ' Puts back the process-wide settings a test pointed at its stand-ins.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit builds and disposes one instance per test, so these resets run after each test.
        ' The URL is restored to its captured value, while Domain and eMailTest are set to fixed
        ' values.
        SettingsManager.PushNotificationKeys.FcmSendUrl = fcmUrl
        SettingsManager.Login.Domain = ""
        SettingsManager.EmailSettings.eMailTest = False
    End Sub

    <Fact>
    Public Sub InviaSendsHtmlMailWithAttachmentsAndRedirectsToTheTestAddress()
        ' Host and sending account are set here. ReceiveOne supplies the port of its own server.
        SettingsManager.EmailSettings.SMTP = "127.0.0.1"
        SettingsManager.EmailSettings.eMailFrom = "cantiere@example.com"
        SettingsManager.EmailSettings.eMailUsername = "cantiere@example.com"
        Dim first = ReceiveOne(Function()
                                   Dim mail As New Email
                                   mail.Attachments.Add(New Mail.Attachment(New MemoryStream(Encoding.UTF8.GetBytes("riga1;riga2")), "ore.csv"))
                                   ' The addressee string is split on ";" with the spaces around
                                   ' names trimmed and the empty part after the final ";" dropped,
                                   ' which gives exactly two recipients, in order.
                                   Return mail.Invia("capo@example.com; dl@example.com;", "Rapportino 12", "<p>Lavori <b>finiti</b></p>")
                               End Function)
        Assert.Equal("cantiere@example.com", first.From.Mailboxes.Single.Address)
        Assert.Equal({"capo@example.com", "dl@example.com"}, first.To.Mailboxes.Select(Function(m) m.Address))
        Assert.Equal("Rapportino 12", first.Subject)
        Assert.Equal("<p>Lavori <b>finiti</b></p>", first.HtmlBody)
        ' Only MimePart entries are attachments with content. DecodeTo undoes the transfer
        ' encoding to give back the original bytes.
        Dim att = first.Attachments.OfType(Of MimeKit.MimePart).Single
        Assert.Equal("ore.csv", att.FileName)
        Using ms As New MemoryStream
            att.Content.DecodeTo(ms)
            Assert.Equal("riga1;riga2", Encoding.UTF8.GetString(ms.ToArray))
        End Using

        ' The account of the fields sends; eMailTest sends to the test address instead.
        SettingsManager.EmailSettings.eMailTest = True
        SettingsManager.EmailSettings.eMailTestAddress = "prova@example.com"
        ' The username in the fields becomes the sender instead of eMailFrom. With eMailTest on,
        ' the only recipient is eMailTestAddress, not the addressees.
        Dim fields As New EmailFields With {.EmailUsername = "mario@example.com", .EmailPassword = "pw",
            .Addressees = "cliente@example.com", .Subject = "Avviso", .BodyText = "<i>Firma</i>"}
        Dim second = ReceiveOne(Function() New Email().Invia(fields))
        Assert.Equal("mario@example.com", second.From.Mailboxes.Single.Address)
        Assert.Equal("prova@example.com", second.To.Mailboxes.Single.Address)
        Assert.Equal("Avviso", second.Subject)
        ' TrimEnd because the received HTML part can carry trailing line breaks.
        Assert.Equal("<i>Firma</i>", second.HtmlBody.TrimEnd)
        Assert.Empty(second.Attachments)
    End Sub

    <Fact>
    Public Sub InviaWithoutAnAccountGivesTheMailboxError()
        ' The fields hold no username or password, and the send is answered with 500 and the
        ' mailbox error text.
        Dim r = New Email().Invia(New EmailFields With {.Addressees = "capo@example.com", .Subject = "x"})
        Assert.Equal(500, r.StatusCode)
        Assert.Equal("Dati casella errati", r.StatusDescription)
    End Sub

    <Fact>
    Public Sub SendPushReachesTheAndroidAndTheWindowsDeviceOfTheUser()
        ' The stub listens on a free loopback port and appends one JSON line to push.jsonl for
        ' each request it receives. The Using block stops it at the end.
        Dim port = FreePort()
        Dim record = Path.Combine(fixture.Folder, "push.jsonl")
        Using PushServer.PushServer.Start(port, record)
            SettingsManager.PushNotificationKeys.FcmSendUrl = $"http://127.0.0.1:{port}/fcm/send"
            Dim u = TestData.NewUser("pushuser", "Pw1")
            ' The device type is passed as the enum's integer value written as text.
            Assert.Equal(200, Notify.UpdateSubscription(u.Id, "fcm-token-1", CInt(SSTools.PhoneSubscriptionsTypeEnum.Android).ToString).StatusCode)
            ' For a Windows device the key is the channel URL itself, so the toast is posted
            ' straight to the stub under /channel/w1.
            Assert.Equal(200, Notify.UpdateSubscription(u.Id, $"http://127.0.0.1:{port}/channel/w1", CInt(SSTools.PhoneSubscriptionsTypeEnum.Windows).ToString).StatusCode)
            Dim message = "Il rapportino del cantiere di via Roma è stato firmato dal direttore dei lavori; controllare le ore degli operai."

            Dim r = Notify.SendPush(u.Id, "Firma & invio", message, "ReportDetail", "id=12")
            Assert.Equal(200, r.StatusCode)
            ' The description opens with the number of devices found for the user, here the
            ' Android and the Windows one.
            Assert.StartsWith("Device interessati: 2", r.StatusDescription)

            Dim recs = File.ReadAllLines(record).Select(Function(l) JsonDocument.Parse(l).RootElement).ToList
            Assert.Equal(2, recs.Count)
            Dim fcm = recs.Single(Function(e) e.GetProperty("kind").GetString = "fcm")
            Assert.Equal("fcm-token-1", fcm.GetProperty("to").GetString)
            Assert.Equal("Firma & invio", fcm.GetProperty("title").GetString)
            ' The message is longer than 90 characters, so the FCM body is its first 90 characters
            ' followed by " [...]". The title's "&" arrives unchanged.
            Assert.Equal(message.Substring(0, 90) & " [...]", fcm.GetProperty("body").GetString)
            Assert.Equal("ReportDetail", fcm.GetProperty("page").GetString)
            Assert.Equal("id=12", fcm.GetProperty("params").GetString)
            ' The FCM request carries the configured server key in a "key=" Authorization header.
            Assert.Equal("key=<PUSH_SERVER_KEY>", fcm.GetProperty("headers").GetProperty("Authorization").GetString)
            ' The Windows toast carries the whole message.
            Dim win = recs.Single(Function(e) e.GetProperty("kind").GetString = "windows")
            Assert.Equal("/channel/w1", win.GetProperty("path").GetString)
            Assert.Equal("Firma & invio", win.GetProperty("title").GetString)
            Assert.Equal(message, win.GetProperty("body").GetString)

            ' A device that can't be reached is reported, and the next device still gets the push.
            Dim v = TestData.NewUser("pushdead", "Pw1")
            ' A fresh FreePort is not listened on, so the post to this channel fails. The Android
            ' device registered after it must still be sent to, and that send is the last recorded
            ' line.
            Notify.UpdateSubscription(v.Id, $"http://127.0.0.1:{FreePort()}/channel/gone", CInt(SSTools.PhoneSubscriptionsTypeEnum.Windows).ToString)
            Notify.UpdateSubscription(v.Id, "fcm-token-2", CInt(SSTools.PhoneSubscriptionsTypeEnum.Android).ToString)
            Dim partly = Notify.SendPush(v.Id, "Avviso", "Getto", "ReportDetail", "id=13")
            ' One failed device turns the whole result into 500, while the count still includes
            ' both devices.
            Assert.Equal(500, partly.StatusCode)
            Assert.StartsWith("Device interessati: 2", partly.StatusDescription)
            Assert.Equal("fcm-token-2", JsonDocument.Parse(File.ReadAllLines(record).Last).RootElement.GetProperty("to").GetString)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateSubscriptionMovesADeviceKeyToItsNewUser()
        Dim first = TestData.NewUser("phoneold", "Pw1")
        Dim second = TestData.NewUser("phonenew", "Pw1")
        ' Two users register the same device key.
        Notify.UpdateSubscription(first.Id, "shared-token", "1")
        Notify.UpdateSubscription(second.Id, "shared-token", "1")
        ' The second registration moves the existing row to the new user rather than adding one,
        ' so the first user is left with zero devices.
        Assert.Equal(second.Id, CInt(DatabaseFixture.Exec("SELECT UserId FROM PhoneSubscriptions WHERE [KEY] = 'shared-token'")))
        Assert.Equal(1, CInt(DatabaseFixture.Exec("SELECT COUNT(*) FROM PhoneSubscriptions WHERE [KEY] = 'shared-token'")))
        Assert.StartsWith("Device interessati: 0", Notify.SendPush(first.Id, "t", "m", "p", "").StatusDescription)
    End Sub

    <Fact>
    Public Sub LoginFallsBackToTheDomainForADomainUser()
        ' Builds an active DomainLogin user whose DomainUser is set and whose Username and
        ' Password are empty.
        Dim id = NewDomainUser("mrossi")
        Using StartDomain()
            Dim u As New User("IT") With {.Username = "mrossi", .Password = "Segreta1"}
            ' No local account matches this name and password, so the credentials are checked by
            ' the domain stub. The user found is the one whose DomainUser matches, and its surname
            ' is loaded and its token stored.
            Dim r = u.Login("TESTAPP")
            Assert.Equal(200, r.StatusCode)
            Assert.Equal(id, u.Id)
            Assert.Equal("Rossi", u.Surname)
            ' The token is held as a GUID string. It is parsed to compare it with the database
            ' column.
            Assert.Equal(id, CInt(DatabaseFixture.Exec("SELECT UserId FROM UsersTokens WHERE Token = @p0", Guid.Parse(u.Token))))
        End Using
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongDomainPasswordAndADomainNameNoUserHolds()
        NewDomainUser("lbianchi")
        Using StartDomain()
            Dim wrong As New User("IT") With {.Username = "lbianchi", .Password = "Sbagliata"}
            ' A password the domain refuses gives 403 and leaves Id at 0.
            Assert.Equal(403, wrong.Login("TESTAPP").StatusCode)
            Assert.Equal(0, wrong.Id)
            ' The domain accepts "ghost", but no user is saved with that domain name.
            Dim ghost As New User("IT") With {.Username = "ghost", .Password = "Segreta2"}
            Assert.Equal(403, ghost.Login("TESTAPP").StatusCode)
            ' A refused login leaves Token as Nothing.
            Assert.Null(ghost.Token)
        End Using
    End Sub

    Private Function StartDomain() As IDisposable
        Dim users = Path.Combine(fixture.Folder, "domain-users.txt")
        ' Each line pairs a domain account with its password for the stub.
        File.WriteAllLines(users, {"lbianchi@localhost Segreta1", "mrossi@localhost Segreta1", "ghost@localhost Segreta2"})
        Dim port = FreePort()
        ' Login.Domain is set to host:port so that logins go to this stub. Dispose sets it back to
        ' "".
        SettingsManager.Login.Domain = "localhost:" & port
        ' Returns the stub's handle so the caller's Using block stops it.
        Return DomainServer.DomainServer.Start(port, users)
    End Function

    Private Shared Function NewDomainUser(domainName As String) As Integer
        ' Every text field is given a value, and the status is set to Active before saving.
        Dim u As New User("IT") With {.Name = "Marco", .Surname = "Rossi", .DomainUser = domainName, .Username = "", .Password = "",
            .Mail = domainName & "@example.com", .TypeId = UserTypeId.DomainLogin, .Description = "", .Phone = "", .Note = "", .Profession = ""}
        u.Status.Id = EnumUserStatus.Active
        ' SetUser must answer 200, and the new Id is then read back from the object.
        Assert.Equal(200, u.SetUser(0).StatusCode)
        Return u.Id
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free loopback port. The listener is stopped at once so
        ' the caller can bind that port itself.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Runs send against a fresh SMTP test server that offers STARTTLS with a certificate made here,
    ''' which only this call trusts, and returns the one message it received over a secured session.
    ''' </summary>
    Private Shared Function ReceiveOne(send As Func(Of SSTools.LogHelper.ResponseInfo)) As MimeKit.MimeMessage
        ' The store the SMTP server hands each received message to.
        Dim inbox As New Inbox
        Dim port = FreePort()
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=127.0.0.1", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Using cert = X509CertificateLoader.LoadPkcs12(request.CreateSelfSigned(Now.AddDays(-1), Now.AddDays(1)).Export(X509ContentType.Pfx), Nothing)
                Dim options = New SmtpServerOptionsBuilder().ServerName("127.0.0.1").Endpoint(Sub(e) e.Port(port).Certificate(cert)).Build()
                ' The service container is how the server finds its message store.
                Dim services As New ComponentModel.ServiceProvider
                services.Add(inbox)
                Dim server As New SmtpServer.SmtpServer(options, services)
                ' StartAsync is not awaited, so the server runs in the background while send runs.
                server.StartAsync(CancellationToken.None)
                ' The callback accepts only a certificate whose hash equals this one.
                ' ServicePointManager is process-wide, so the callback is cleared in Finally.
                ServicePointManager.ServerCertificateValidationCallback = Function(s, c, chain, errors) c IsNot Nothing AndAlso c.GetCertHashString = cert.GetCertHashString
                Try
                    ' The port is stored in settings as text, and Email reads it from there.
                    SettingsManager.EmailSettings.Porta = port.ToString
                    Assert.Equal(200, send().StatusCode)
                Finally
                    ServicePointManager.ServerCertificateValidationCallback = Nothing
                    server.Shutdown()
                End Try
            End Using
        End Using
        ' Secure is true only if the session had switched to TLS when the message was saved, so a
        ' plain-text send fails here.
        Assert.True(inbox.Secure)
        Return MimeKit.MimeMessage.Load(New MemoryStream(inbox.Data))
    End Function

    Private Class Inbox
        Inherits Storage.MessageStore
        ''' <summary>
        ''' Both fields are filled by SaveAsync from the last message received.
        ''' </summary>
        Public Data As Byte()
        Public Secure As Boolean

        ''' <summary>
        ''' Copies the whole message buffer, records whether the session pipe was encrypted, and
        ''' answers OK so the client sees a successful send.
        ''' </summary>
        Public Overrides Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction, buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse)
            Data = buffer.ToArray
            Secure = context.Pipe.IsSecure
            Return Task.FromResult(SmtpResponse.Ok)
        End Function
    End Class

End Class
