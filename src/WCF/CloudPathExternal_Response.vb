' Returns a CloudPathExternal to callers together with the ResponseInfo record of the call's
' outcome.
Imports System.Runtime.Serialization
Imports SSTools
Namespace WCF
<DataContract()>
Public Class CloudPathExternal_Response

    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property ExternalPath As New CloudPathExternal


End Class
End Namespace
