''' <summary>
''' One role held on a building site, with the users holding it (user id, "Name Surname"); an id
''' not among them reads as Nothing.
''' </summary>
Public Class bsRoleUser
    Public Property roleId As Integer
    Public Property roleDescription As String
    Public Property userR As New Hashtable
End Class
