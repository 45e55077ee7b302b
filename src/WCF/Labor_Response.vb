' Three WCF data contracts pair a ResponseInfo status with labor data. The first carries a single
' Labor, the second carries nothing for a deletion, and the third carries a LaborList. Every
' member is created by its property initializer, so none is Nothing after construction.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class Labor_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property Labor As New Labor

End Class

''' <summary>
''' The deletion response returns only the status, with no payload.
''' </summary>
<DataContract()>
Public Class DeleteLabor_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()

End Class

<DataContract()>
Public Class LaborList_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property Labors As New LaborList

End Class

End Namespace
