' WCF data contract that returns a PhaseList beside its ResponseInfo status, both created empty
' for each instance.
Imports System.Runtime.Serialization

Namespace Wcf
<DataContract()>
Public Class PhaseList_Response
    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property Phases As New PhaseList
End Class
End Namespace
