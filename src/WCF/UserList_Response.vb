' WCF data contract that returns a UserList built for one language, together with a ResponseInfo
' status.
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class UserList_Response

    <DataMember()>
    Public Property ResponseInfo As New SSTools.LogHelper.ResponseInfo
    <DataMember()>
    Public Property Users As UserList

    ''' <summary>
    ''' Users has no initializer, so it is Nothing until this runs. The code goes to the UserList
    ''' constructor and is also assigned to its LanguageCode property.
    ''' </summary>
    Public Sub New(ByVal languageCode As String)
        Me.Users = New UserList(languageCode)
        Me.Users.LanguageCode = languageCode
    End Sub

End Class
End Namespace
