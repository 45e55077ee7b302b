' WCF data contract that returns a UserRoleList beside a ResponseInfo status, both created empty
' for each instance.
Imports System.Runtime.Serialization

Namespace Wcf
<DataContract()>
Public Class UserRoleList_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property UserRoles As New UserRoleList

End Class
End Namespace
