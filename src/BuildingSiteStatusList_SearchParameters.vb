' Search filter for the status list; Description matches partially.
Imports System.Runtime.Serialization

<DataContract> Public Class BuildingSiteStatusList_SearchParameters

    <DataMember> Public Property Description As String

End Class
