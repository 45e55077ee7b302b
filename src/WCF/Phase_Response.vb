' WCF data contract that returns one Phase beside a ResponseInfo status, both created empty for
' each instance.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class Phase_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property Phase As New Phase

End Class

End Namespace
