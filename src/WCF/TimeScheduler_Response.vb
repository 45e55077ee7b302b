' WCF data contract that returns one TimeScheduler beside a ResponseInfo status, both created
' empty for each instance.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class TimeScheduler_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property TimeScheduler As New TimeScheduler

End Class
End Namespace
