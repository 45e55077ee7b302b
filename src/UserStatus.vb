Imports System.Runtime.Serialization

''' <summary>
''' Status of a user: Id holds an EnumUserStatus value, Description its text.
''' </summary>
<DataContract>
Public Class UserStatus
    <DataMember> Public Property Id As Integer
    <DataMember> Public Property Description As String
End Class

''' <summary>
''' The user statuses.
''' </summary>
Public Class UserStatus_List
    Inherits List(Of UserStatus)
End Class
