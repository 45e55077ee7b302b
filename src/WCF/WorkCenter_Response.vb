' Defines the WCF data-contract replies for work centers: a single work center, a delete result
' and a list. Each reply carries a ResponseInfo status, and every member starts initialized, so
' none is Nothing before the reply is filled.
Imports System.Runtime.Serialization
Imports SSTools

Namespace Wcf

<DataContract>
Public Class WorkCenter_Response
    <DataMember> Public Property ResponseInfo As LogHelper.ResponseInfo = New LogHelper.ResponseInfo
    <DataMember> Public Property WorkCenter As WorkCenter = New WorkCenter()
End Class

<DataContract>
Public Class DeleteWorkCenter_Response
    ''' <summary>
    ''' Carries only a status, with no data member beside it.
    ''' </summary>
    <DataMember> Public Property ResponseInfo As LogHelper.ResponseInfo = New LogHelper.ResponseInfo
End Class

<DataContract>
Public Class WorkCenterList_Response
    <DataMember> Public Property ResponseInfo As LogHelper.ResponseInfo = New LogHelper.ResponseInfo
    <DataMember> Public Property WorkCenters As WorkCenterList = New WorkCenterList()
End Class

End Namespace
