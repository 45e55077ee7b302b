' Wraps contact replies: one returns a Contact with ResponseInfo, while the delete reply carries
' ResponseInfo alone.
Imports System.Runtime.Serialization
Namespace WCF
<DataContract()>
Public Class Contact_Response

    <DataMember()> Property ResponseInfo As New SSTools.LogHelper.ResponseInfo

    <DataMember()> Property Contact As New Contact

End Class

<DataContract()>
Public Class DeleteContact_Response
    <DataMember()> Property ResponseInfo As New SSTools.LogHelper.ResponseInfo
End Class

End Namespace
