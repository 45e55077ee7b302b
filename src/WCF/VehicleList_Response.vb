' Pairs a vehicle list with its response status for a WCF data-contract reply.
Imports System.Runtime.Serialization
Imports SSTools

Namespace WCF
<DataContract>
Public Class VehicleList_Response
    <DataMember> Public Property ResponseInfo As LogHelper.ResponseInfo = New LogHelper.ResponseInfo
    <DataMember> Public Property Vehicles As VehicleList = New VehicleList()
End Class

End Namespace
