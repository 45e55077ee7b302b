' WCF data contracts that return either a single Report or a ReportAttachment, each beside a
' ResponseInfo status. Every member is created by its property initializer, so nothing is Nothing
' after construction.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class Report_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property Report As New Report

End Class

<DataContract()>
Public Class ReportAttachment_Response

    <DataMember()>
    Public Property ResponseInfo As SSTools.LogHelper.ResponseInfo = New SSTools.LogHelper.ResponseInfo()
    <DataMember()>
    Public Property ReportAttachment As New ReportAttachment

End Class

End Namespace
