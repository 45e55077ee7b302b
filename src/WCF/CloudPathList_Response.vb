' Returns a CloudPathList to callers together with the ResponseInfo record of the call's outcome.
Imports System.Runtime.Serialization
Imports SSTools
Namespace WCF
<DataContract()>
Public Class CloudPathList_Response

    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property CloudPaths As New CloudPathList

End Class
End Namespace
