''' <summary>
''' Carries one message's recipients, subject, body and mailbox credentials for Email.Invia; every
''' field starts as an empty string, not Nothing.
''' </summary>
Public Class EmailFields

    Public Property Addressees As String
    Public Property Subject As String
    Public Property BodyText As String

    Public Property EmailUsername As String
    Public Property EmailPassword As String

    Public Sub New()
        Addressees = String.Empty
        Subject = String.Empty
        BodyText = String.Empty
        EmailUsername = String.Empty
        EmailPassword = String.Empty
    End Sub
End Class
