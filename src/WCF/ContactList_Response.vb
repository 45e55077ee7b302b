' Returns a ContactList to callers alongside the ResponseInfo record of the call's outcome.
Imports SSTools
Imports System.Runtime.Serialization

Namespace Wcf
<DataContract()>
Public Class ContactList_Response
    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo

    <DataMember()> Property Contacts As New ContactList

End Class
End Namespace
