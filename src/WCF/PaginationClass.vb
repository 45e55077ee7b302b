' Carries list-paging options in serializable form through IPaginationParameters; when unset,
' OrderAsc is False, Page and PageSize are 0, and OrderField is Nothing.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class PaginationClass
    Implements IPaginationParameters
    <DataMember()>
    Property OrderAsc As Boolean Implements IPaginationParameters.OrderAsc
    <DataMember()>
    Property OrderField As String Implements IPaginationParameters.OrderField
    <DataMember()>
    Property Page As Integer Implements IPaginationParameters.Page
    <DataMember()>
    Property PageSize As Integer Implements IPaginationParameters.PageSize
End Class

End Namespace
