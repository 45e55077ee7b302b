Imports System.DirectoryServices.Protocols
Imports System.Net
Imports SSTools

''' <summary>
''' Login of a user on the domain that SettingsManager.Login.Domain names ("host" or "host:port", port 389 by
''' default): an LDAP simple bind as Username@host with Password.
''' </summary>
Public Class DomainLogin

    Public Property Username As String = ""
    Public Property Password As String = ""
    Public Property LoginStatus As LoginStatusEnum = LoginStatusEnum.ND

    Public Function Login() As LogHelper.ResponseInfo
        Dim ris As New LogHelper.ResponseInfo
        LoginStatus = LoginStatusEnum.Error
        Try
            ' A bind with an empty password is an unauthenticated bind, which a server may accept for any name.
            If String.IsNullOrEmpty(Password) Then
                ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.AccessDenied
                ris.StatusDescription = "Password required"
                Return ris
            End If
            Dim hostPort() As String = SettingsManager.Login.Domain.Split(":"c)
            Dim port As Integer = If(hostPort.Length > 1, Integer.Parse(hostPort(1)), 389)
            Dim credential As New NetworkCredential(Username & "@" & hostPort(0), Password)
            Using cn As New LdapConnection(New LdapDirectoryIdentifier(hostPort(0), port), credential, AuthType.Basic)
                cn.SessionOptions.ProtocolVersion = 3
                cn.Bind()
            End Using
            LoginStatus = LoginStatusEnum.Logged
        Catch ex As LdapException When ex.ErrorCode = 49
            ris.StatusCode = LogHelper.EnumResponseInfo_StatusCode.AccessDenied
            ris.StatusDescription = ex.Message
        Catch ex As Exception
            ris.SetFromException(ex)
        End Try
        Return ris
    End Function

End Class
