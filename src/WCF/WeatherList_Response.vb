' Pairs a weather list with its response status for a WCF data-contract reply.
Imports System.Runtime.Serialization
Imports SSTools

Namespace Wcf

<DataContract>
Public Class WeatherList_Response
    <DataMember> Public Property ResponseInfo As LogHelper.ResponseInfo = New LogHelper.ResponseInfo
    <DataMember> Public Property Weathers As WeatherList = New WeatherList()
End Class


End Namespace
