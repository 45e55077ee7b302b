Imports System.Data.SqlClient
Imports SSTools


''' <summary>
''' Sends HTML mail over SMTP with SSL. The constructor copies the mailbox settings from
''' SettingsManager.EmailSettings; each Invia overload then builds a message, resolves recipients
''' and sends it, reporting errors in a ResponseInfo.
''' </summary>
Public Class Email
    Implements IEmailSettings

    Public Property eMailFrom As String Implements IEmailSettings.eMailFrom
    Public Property eMailPassword As String Implements IEmailSettings.eMailPassword
    Public Property eMailTest As Boolean Implements IEmailSettings.eMailTest
    Public Property eMailTestAddress As String Implements IEmailSettings.eMailTestAddress
    Public Property eMailUsername As String Implements IEmailSettings.eMailUsername
    Public Property eMailAdmin As String Implements IEmailSettings.eMailAdmin
    Public Property Porta As String Implements IEmailSettings.Porta
    Public Property SMTP As String Implements IEmailSettings.SMTP

    ''' <summary>
    ''' Settings are read once here; later changes to SettingsManager do not reach an existing
    ''' instance.
    ''' </summary>
    Public Sub New()
        eMailFrom = SettingsManager.EmailSettings.eMailFrom
        eMailPassword = SettingsManager.EmailSettings.eMailPassword
        eMailTest = SettingsManager.EmailSettings.eMailTest
        eMailTestAddress = SettingsManager.EmailSettings.eMailTestAddress
        eMailUsername = SettingsManager.EmailSettings.eMailUsername
        eMailAdmin = SettingsManager.EmailSettings.eMailAdmin
        Porta = SettingsManager.EmailSettings.Porta
        SMTP = SettingsManager.EmailSettings.SMTP

        Attachments = New List(Of Net.Mail.Attachment)

    End Sub

    ''' <summary>
    ''' Every attachment in this list is added to each message this instance sends; the list is not
    ''' cleared after a send, so later sends include them again.
    ''' </summary>
    Public Property Attachments As List(Of Net.Mail.Attachment)

    Public Function Invia(mailData As EmailFields) As LogHelper.ResponseInfo
        ' Routes to the five-argument overload, so the credentials in mailData replace the
        ' configured username, password and sender address.
        Return Invia(mailData.EmailUsername, mailData.EmailPassword, mailData.Addressees, mailData.Subject, mailData.BodyText)
    End Function

    Public Function Invia(ByVal destinatari As String, ByVal oggetto As String, ByVal testo As String) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo


        Try

            ' Both the sender address and the SMTP host must be non-empty; otherwise nothing is
            ' sent and the response carries an error status.
            If eMailFrom <> "" And SMTP <> "" Then
                'apro la casella di invio
                Dim messaggio As New System.Net.Mail.MailMessage
                Dim smtpClient As New System.Net.Mail.SmtpClient(SMTP)
                Dim msgCredential As New Net.NetworkCredential(eMailUsername, eMailPassword)

                smtpClient.EnableSsl = True
                ' Porta is held as text; a non-numeric value makes CInt throw, which the Catch
                ' turns into an error response.
                If Porta <> "" Then smtpClient.Port = CInt(Porta)

                messaggio.From = New System.Net.Mail.MailAddress(eMailFrom, eMailFrom)

                Dim destinatario() As String
                ' In test mode every message goes to eMailTestAddress and the given recipients are
                ' ignored. Lists are semicolon-separated, empty entries are skipped and each entry
                ' is trimmed, so two addresses with a trailing semicolon still yield two
                ' recipients.
                If (eMailTest = True) Then
                    destinatario = (eMailTestAddress.Split(";"))
                Else
                    destinatario = (destinatari.Split(";"))
                End If

                For Each row As String In destinatario
                    If Not String.IsNullOrEmpty(row) Then
                        messaggio.To.Add(Trim(row))
                    End If
                Next

                messaggio.IsBodyHtml = True

                messaggio.Subject = oggetto
                messaggio.IsBodyHtml = True
                messaggio.Body = testo

                'Aggiunge gli eventuali allegati
                For Each allegato As System.Net.Mail.Attachment In Attachments
                    messaggio.Attachments.Add(allegato)
                Next

                smtpClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
                ' Default credentials are turned off so the explicit network credentials are the
                ' ones sent to the server.
                smtpClient.UseDefaultCredentials = False
                smtpClient.Credentials = msgCredential
                smtpClient.Send(messaggio)
                smtpClient.Dispose()

                smtpClient = Nothing
                messaggio = Nothing

            Else
                response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                response.StatusDescription = "Dati casella errati"
            End If

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Sends with mailbox credentials supplied by the caller: username serves as login, sender
    ''' address and display name, while host, port, SSL and test-mode redirection still come from
    ''' the instance.
    ''' </summary>
    Public Function Invia(ByVal username As String,
                          ByVal password As String,
                          ByVal destinatari As String,
                          ByVal oggetto As String,
                          ByVal testo As String) As LogHelper.ResponseInfo


        Dim response As New LogHelper.ResponseInfo


        Try

            ' The guard checks username instead of eMailFrom, since username is the address this
            ' overload sends from.
            If username <> "" And SMTP <> "" Then
                'apro la casella di invio
                Dim messaggio As New System.Net.Mail.MailMessage
                Dim smtpClient As New System.Net.Mail.SmtpClient(SMTP)
                Dim msgCredential As New Net.NetworkCredential(username, password)

                smtpClient.EnableSsl = True
                If Porta <> "" Then smtpClient.Port = CInt(Porta)

                ' username must therefore be a valid mail address; otherwise MailAddress throws
                ' and the Catch reports it.
                messaggio.From = New System.Net.Mail.MailAddress(username, username)

                Dim destinatario() As String
                If (eMailTest = True) Then
                    destinatario = (eMailTestAddress.Split(";"))
                Else
                    destinatario = (destinatari.Split(";"))
                End If

                For Each row As String In destinatario
                    If Not String.IsNullOrEmpty(row) Then
                        messaggio.To.Add(Trim(row))
                    End If
                Next

                messaggio.IsBodyHtml = True

                messaggio.Subject = oggetto
                messaggio.IsBodyHtml = True
                messaggio.Body = testo

                'Aggiunge gli eventuali allegati
                For Each allegato As System.Net.Mail.Attachment In Attachments
                    messaggio.Attachments.Add(allegato)
                Next

                smtpClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
                smtpClient.UseDefaultCredentials = False
                smtpClient.Credentials = msgCredential
                smtpClient.Send(messaggio)
                smtpClient.Dispose()

                smtpClient = Nothing
                messaggio = Nothing

            Else
                response.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                response.StatusDescription = "Dati casella errati"
            End If

        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function


End Class
