' WCF data contract that returns one Vehicle beside a ResponseInfo status, both created empty for
' each instance.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class Vehicle_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property Vehicle As New Vehicle

End Class
End Namespace
