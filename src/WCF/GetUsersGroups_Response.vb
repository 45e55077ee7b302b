' WCF data contract that returns a user group list together with a ResponseInfo status. Both start
' as new empty instances.
Imports System.Runtime.Serialization

Namespace Wcf
<DataContract()>
Public Class GetUsersGroups_Response

    <DataMember()>
    Public Property Groups As New UserGroup_List
    <DataMember()>
    Public Property ResponseInfo As New SSTools.LogHelper.ResponseInfo

End Class
End Namespace
