' These group-permission responses inherit the permission data itself and add a Status member,
' rather than wrapping the payload in a separate property.
Imports System.Runtime.Serialization

Namespace Wcf
<DataContract()>
Public Class UserGroupsPermission_Response
    Inherits UserGroupsPermission

    <DataMember()>
    Public Property Status As New SSTools.LogHelper.ResponseInfo

    ''' <summary>
    ''' Declaring this constructor removes the implicit parameterless one, so callers must always
    ''' supply the language code. The code is passed to the base class.
    ''' </summary>
    Public Sub New(ByVal languageCode As String)
        MyBase.New(languageCode)
    End Sub

End Class

<DataContract()>
Public Class UserGroupsPermissionList_Response
    Inherits UserGroupsPermissionList

    <DataMember()>
    Public Property Status As New SSTools.LogHelper.ResponseInfo

    Public Sub New(ByVal languageCode As String)
        MyBase.New(languageCode)
    End Sub

End Class
End Namespace
