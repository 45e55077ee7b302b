' Stand-in for the Windows domain controller that DomainLogin binds to: a plain LDAP server that answers simple binds.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Answers LDAPv3 simple binds on 127.0.0.1:port for the users of the users file: one "user@domain password"
''' per line (the bind name, matched without regard to case, then the password after the first space; blank
''' lines are skipped). A bind gets resultCode 0 (success) or 49 (invalidCredentials), an UnbindRequest
''' closes the connection, any other request gets 53 (unwillingToPerform).
''' </summary>
Public Class DomainServer
    Implements IDisposable

    Private ReadOnly listener As TcpListener
    Private ReadOnly users As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: DomainServer <port> <usersFile>")
            Return
        End If
        Start(Integer.Parse(args(0)), args(1))
        Console.WriteLine("listening on ldap://127.0.0.1:{0}/", args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Shared Function Start(port As Integer, usersFile As String) As DomainServer
        Dim s As New DomainServer(port, usersFile)
        s.listener.Start()
        Dim t As New Thread(AddressOf s.Serve) With {.IsBackground = True}
        t.Start()
        Return s
    End Function

    Private Sub New(port As Integer, usersFile As String)
        listener = New TcpListener(IPAddress.Loopback, port)
        For Each line As String In File.ReadAllLines(usersFile)
            Dim sp As Integer = line.IndexOf(" "c)
            If sp > 0 Then users(line.Substring(0, sp)) = line.Substring(sp + 1)
        Next
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub Serve()
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Return ' stopped
            End Try
            Dim t As New Thread(Sub() Talk(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Reads LDAPMessage ::= SEQUENCE { messageID INTEGER, protocolOp, controls [0] OPTIONAL } until unbind or close.
    ''' </summary>
    Private Sub Talk(client As TcpClient)
        Using client
            Dim st As NetworkStream = client.GetStream()
            Try
                Do
                    If ReadTag(st) <> &H30 Then Return
                    Dim msg As New MemoryStream(ReadBytes(st, ReadLength(st)))
                    ReadTag(msg)
                    Dim id As Byte() = ReadBytes(msg, ReadLength(msg))
                    Dim op As Integer = ReadTag(msg)
                    Dim body As New MemoryStream(ReadBytes(msg, ReadLength(msg)))
                    Select Case op
                        Case &H60 ' BindRequest ::= [APPLICATION 0] SEQUENCE { version, name, authentication }
                            ReadTag(body)
                            Dim version As Byte() = ReadBytes(body, ReadLength(body))
                            ReadTag(body)
                            Dim name As String = Encoding.UTF8.GetString(ReadBytes(body, ReadLength(body)))
                            Dim auth As Integer = ReadTag(body)
                            Dim pwd As String = Encoding.UTF8.GetString(ReadBytes(body, ReadLength(body)))
                            If version.Length <> 1 OrElse version(0) <> 3 Then
                                Reply(st, id, &H61, 2, "only LDAPv3")
                            ElseIf auth <> &H80 Then
                                Reply(st, id, &H61, 7, "only simple bind")
                            ElseIf pwd <> "" AndAlso users.ContainsKey(name) AndAlso users(name) = pwd Then
                                Reply(st, id, &H61, 0, "")
                            Else
                                Reply(st, id, &H61, 49, "invalid credentials")
                            End If
                        Case &H42 ' UnbindRequest
                            Return
                        Case Else ' the other requests are answered by the next application tag
                            Reply(st, id, op + 1, 53, "only bind is supported")
                    End Select
                Loop
            Catch ex As Exception
                ' the client closed the connection or sent what is no LDAP
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Sends LDAPMessage { id, op SEQUENCE { resultCode ENUMERATED, matchedDN "", diagnosticMessage } }.
    ''' </summary>
    Private Shared Sub Reply(st As Stream, id As Byte(), op As Integer, resultCode As Integer, message As String)
        Dim result As Byte() = Tlv(&HA, {CByte(resultCode)}).Concat(Tlv(4, {})).Concat(Tlv(4, Encoding.UTF8.GetBytes(message))).ToArray()
        Dim whole As Byte() = Tlv(&H30, Tlv(2, id).Concat(Tlv(op, result)).ToArray())
        st.Write(whole, 0, whole.Length)
    End Sub

    Private Shared Function Tlv(tag As Integer, value As Byte()) As Byte()
        Dim head As New List(Of Byte) From {CByte(tag)}
        If value.Length < &H80 Then
            head.Add(CByte(value.Length))
        Else
            Dim len As Byte() = BitConverter.GetBytes(value.Length).Reverse().SkipWhile(Function(b) b = 0).ToArray()
            head.Add(CByte(&H80 Or len.Length))
            head.AddRange(len)
        End If
        Return head.Concat(value).ToArray()
    End Function

    Private Shared Function ReadTag(st As Stream) As Integer
        Dim b As Integer = st.ReadByte()
        If b < 0 Then Throw New IOException("end of stream")
        Return b
    End Function

    Private Shared Function ReadLength(st As Stream) As Integer
        Dim first As Integer = ReadTag(st)
        If first < &H80 Then Return first
        Dim len As Integer = 0
        For i As Integer = 1 To first And &H7F
            len = (len << 8) Or ReadTag(st)
        Next
        Return len
    End Function

    Private Shared Function ReadBytes(st As Stream, count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        st.ReadExactly(buf, 0, count)
        Return buf
    End Function

End Class
