' Paging request: page number, page size, sort field and sort direction.
Namespace WCF
Public Interface IPaginationParameters
    Property PageSize As Integer
    Property Page As Integer
    Property OrderField As String
    Property OrderAsc As Boolean

End Interface
End Namespace
