' WCF data contract that returns one UserRole with its ResponseInfo status, both created empty.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class UserRole_Response

    <DataMember()>
    Public Property ResponseInfo As New SSTools.LogHelper.ResponseInfo
    <DataMember()>
    Public Property UserRole As New UserRole

End Class
End Namespace
