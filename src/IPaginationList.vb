''' <summary>
''' A page of items and the count across all pages; the lists implement only what they all share.
''' </summary>
Public Interface IPaginationList(Of T)
    Property Items As List(Of T)
    Property TotalItems As Integer
End Interface
