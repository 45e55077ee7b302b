' These user-permission responses inherit the permission data directly and add a Status member.
' They need a language code because their base classes take one.
Imports System.Runtime.Serialization

Namespace Wcf
<DataContract()>
Public Class UserPermission_Response
    Inherits UserPermission

    <DataMember()>
    Public Property Status As New SSTools.LogHelper.ResponseInfo

    ''' <summary>
    ''' Declaring this constructor removes the implicit parameterless one. The language code is
    ''' handed to the base class unchanged.
    ''' </summary>
    Public Sub New(ByVal languageCode As String)
        MyBase.New(languageCode)
    End Sub

End Class

<DataContract()>
Public Class UserPermissionList_Response
    Inherits UserPermissionList

    <DataMember()>
    Public Property Status As New SSTools.LogHelper.ResponseInfo

    Public Sub New(ByVal languageCode As String)
        MyBase.New(languageCode)
    End Sub

End Class
End Namespace
