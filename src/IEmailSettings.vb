''' <summary>
''' Settings a mail sender reads: server, Porta held as a string, sender credentials, an admin
''' address and a test switch with its own address.
''' </summary>
Public Interface IEmailSettings
    Property SMTP As String
    Property Porta As String
    Property eMailFrom As String
    Property eMailUsername As String
    Property eMailPassword As String
    Property eMailTest As Boolean
    Property eMailTestAddress As String
    Property eMailAdmin As String
End Interface
