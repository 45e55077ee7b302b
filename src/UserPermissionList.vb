' Reads every permission in table order into Permissions, with descriptions localized for
' LanguageCode. Each row is turned into a UserPermission through its Compile method.
Imports System.Runtime.Serialization
Imports System.Text
Imports SSTools.LogHelper
Imports CALTADEX.Engine.Enumerations

<DataContract>
Public Class UserPermissionList

#Region "Properties"

    <DataMember>
    Public Property Permissions As List(Of UserPermission)

    Public Property LanguageCode As String
#End Region

#Region "Constructs"
    Public Sub New(ByVal languageCode As String)
        Me.LanguageCode = languageCode
        Permissions = New List(Of UserPermission)
    End Sub
#End Region

    ''' <summary>
    ''' Rows are appended to the existing list. If the query returns no rows, the list is left as it
    ''' was and the initial ResponseInfo is returned.
    ''' </summary>
    Public Function Load() As SSTools.LogHelper.ResponseInfo
        Dim r As New SSTools.LogHelper.ResponseInfo
        Dim sql As New StringBuilder

        Try
            ' When description_id is set, the text comes from fnGetText in the @lang language.
            ' Otherwise the plain description column is used, so each row yields one description.
            sql.AppendLine("SELECT permission_id AS PermissionId, code, case when description_id is not null then [dbo].fnGetText(description_id, @lang) else description end as description ")
            sql.AppendLine("FROM permissions ")
            sql.AppendLine("ORDER BY [ORDER] ")

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cmd As New SqlClient.SqlCommand(sql.ToString, cn)
                    cmd.Parameters.AddWithValue("@lang", Me.LanguageCode)
                    cmd.CommandText = sql.ToString
                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        If dr.HasRows Then
                            While dr.Read
                                Dim u As New UserPermission(Me.LanguageCode)
                                ' r is replaced on every row, so after the loop it holds the last
                                ' row's status. The first row that fails to compile stops the load
                                ' and returns its status, leaving Permissions with only the rows
                                ' before it.
                                r = u.Compile(dr)
                                If r.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return r
                                End If
                                Permissions.Add(u)
                            End While
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            r.SetFromException(ex)
        End Try

        Return r
    End Function
End Class
