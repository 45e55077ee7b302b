' Stand-in for the in-house helper library SSTools, written from its callers in src/.
Imports System.Runtime.Serialization

Namespace LogHelper

    ''' <summary>
    ''' Status codes are HTTP numbers; every spelling the callers use is a member.
    ''' </summary>
    Public Enum EnumResponseInfo_StatusCode
        OK = 200
        Success = 200
        NET_200_OK = 200
        Status200Ok = 200
        BadRequest = 400
        AccessDenied = 403
        Conflict = 409
        InternalServerError = 500
        ServerInternalError = 500
        NET_500_InternalServerError = 500
        Status500InternalServerError = 500
    End Enum

    Public Class Enums
        Public Enum eStatusCode
            OK = 200
        End Enum
    End Class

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

Namespace CustomLogHelper
    Public Enum EnumResponseCodes
        Success_OK = 200
    End Enum
End Namespace

Public Enum PhoneSubscriptionsTypeEnum
    Android = 1
    Ios = 2
    Windows = 3
End Enum
