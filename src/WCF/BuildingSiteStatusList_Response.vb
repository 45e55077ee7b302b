' Carries a building-site status list back to service callers, paired with the ResponseInfo record
' of the call's outcome.
Imports CALTADEX.Engine.Chat
Imports System.Runtime.Serialization
Imports SSTools

Namespace Wcf
<DataContract()> Public Class BuildingSiteStatusList_Response
    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property BuildingSitesStatus As New BuildingSiteStatusList
End Class
End Namespace
