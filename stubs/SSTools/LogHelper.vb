' Stand-in for the in-house helper library SSTools, written from its callers in src/.
Imports System.Runtime.Serialization

Namespace LogHelper

    ''' <summary>
    ''' Status codes are HTTP numbers.
    ''' </summary>
    Public Enum EnumResponseInfo_StatusCode
        OK = 200
        BadRequest = 400
        AccessDenied = 403
        Conflict = 409
        InternalServerError = 500
    End Enum

    ''' <summary>
    ''' Outcome of a call: a fresh one reads 200 (success).
    ''' </summary>
    <DataContract>
    Public Class ResponseInfo
        <DataMember> Public Property StatusCode As Integer = EnumResponseInfo_StatusCode.OK
        <DataMember> Public Property StatusDescription As String = ""

        Public Sub SetFromException(ex As Exception)
            StatusCode = EnumResponseInfo_StatusCode.InternalServerError
            StatusDescription = ex.Message
        End Sub
    End Class

End Namespace

Public Enum PhoneSubscriptionsTypeEnum
    Android = 1
    Ios = 2
    Windows = 3
End Enum
