' Response classes for login, user states, saving a user and user cars. Each exposes its
' ResponseInfo through Generic_Response, so code written against that interface can read or set
' the outcome of any of them. GetLogin_Response needs a language code to build its User and also
' returns two Setting values. SetUser_Response and GetUsersCars_Response mark their members with
' DataMember but carry no DataContract attribute on the class.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class GetLogin_Response
    Implements Wcf.Generic_Response

    <DataMember()>
    Public Property User As User
    <DataMember()>
    Public Property AppVersion As Setting
    <DataMember()>
    Public Property cloudCuttingPixel As Setting
    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo Implements Wcf.Generic_Response.ResponseInfo

    ''' <summary>
    ''' Every member is created here rather than by an initializer, so none is Nothing after
    ''' construction. The language code reaches only the User.
    ''' </summary>
    Public Sub New(ByVal languageCode As String)
        Me.User = New User(languageCode)
        Me.ResponseInfo = New SSTools.LogHelper.ResponseInfo
        Me.AppVersion = New Setting
        Me.cloudCuttingPixel = New Setting
    End Sub

End Class
<DataContract()>
Public Class GetUsersStates_Response
    Implements Wcf.Generic_Response

    <DataMember()>
    Public Property State As New UserStatus_List
    <DataMember()>
    Public Property ResponseInfo As New SSTools.LogHelper.ResponseInfo Implements Wcf.Generic_Response.ResponseInfo

End Class

''' <summary>
''' UserId is an Integer, so it reads 0 until assigned.
''' </summary>
Public Class SetUser_Response
    Implements Wcf.Generic_Response

    <DataMember()>
    Public Property UserId As Integer

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo() Implements Wcf.Generic_Response.ResponseInfo
End Class

Public Class GetUsersCars_Response
    Implements Wcf.Generic_Response

    <DataMember()>
    Public Property Car As New UserCars_List

    <DataMember()>
    Public Property ResponseInfo As New SSTools.LogHelper.ResponseInfo Implements Wcf.Generic_Response.ResponseInfo
End Class
End Namespace
