' WCF data contract that returns a UserLastWorkedDay beside a ResponseInfo status, both created
' empty for each instance.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class UserLastWorkedDay_Response
    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property LastWorkedDay As New UserLastWorkedDay
End Class
End Namespace
