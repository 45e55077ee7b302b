' Carries the filters that UserRoleList.Load reads: a description substring, an exact cost, and a
' user id or token that limits the roles to one user.
Imports System.Runtime.Serialization
<DataContract>
Public Class UserRoleList_SearchParameters
    <DataMember>
    Public Property Description As String
    <DataMember>
    Public Property UserId As Integer = 0
    <DataMember>
    Public Property Token As String = ""
    <DataMember>
    Public Property Cost As Double?
End Class
