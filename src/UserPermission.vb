' Holds one permission, whose id, code and description are filled from a data reader row by
' Compile. LanguageCode carries no DataMember attribute, so it stays out of the serialized
' contract.
Imports System.Runtime.Serialization
Imports SSTools.LogHelper
Imports CALTADEX.Engine.Enumerations

<DataContract>
Public Class UserPermission

#Region "Properties"

    <DataMember>
    Public Property Id As Integer

    <DataMember>
    Public Property Code As String

    <DataMember>
    Public Property Description As String

    Public Property LanguageCode As String
#End Region

#Region "Constructs"
    Public Sub New(ByVal languageCode As String)
        Me.LanguageCode = languageCode
    End Sub

    Public Sub New(ByVal dr As SqlClient.SqlDataReader)
        Compile(dr)
    End Sub

    Public Sub New(ByVal languageCode As String, ByVal dr As SqlClient.SqlDataReader)
        Me.New(languageCode)
        Compile(dr)
    End Sub
#End Region

    Public Function Compile(ByVal dr As SqlClient.SqlDataReader) As SSTools.LogHelper.ResponseInfo
        Dim r As New SSTools.LogHelper.ResponseInfo

        Try
            Id = dr.Item("PermissionId")
            ' Concatenating with an empty string turns a DBNull code or description into an empty
            ' string. Id has no such guard, so a null id ends up in the ResponseInfo.
            Code = "" & dr.Item("Code")
            Description = "" & dr.Item("Description")

        Catch ex As Exception
            r.SetFromException(ex)
        End Try

        Return r
    End Function
End Class
