' Loads user groups with their levels from the database, writes a user's group-level assignments
' back, and loads permission groups with the permissions of each, translated for a language.
' GetGroups reads one row per group level and folds rows that share a GroupId into one UserGroup.
' SetToUser then treats every level found in Items as the set the user should hold.
' UserGroupsPermissionList.Load reads permission groups and, for each one, calls Compile and then
' LoadPermissions. Every public method reports failure through the ResponseInfo it returns rather
' than by throwing.
Imports System.Data.SqlClient
Imports CALTADEX.Engine.SettingsManager.ConnectionStrings
Imports SSTools.LogHelper
Imports CALTADEX.Engine.GlobalFunctions
Imports SSTools.DatabaseHelper

Public Class UserGroup_List

    ''' <summary>
    ''' GetGroups appends to this list and never clears it, so calling it twice on one instance adds
    ''' every group a second time.
    ''' </summary>
    Public Property Items As New List(Of UserGroup)

    Public Function GetGroups() As SSTools.LogHelper.ResponseInfo
        Dim rt As New ResponseInfo
        Try
            Using connection = New SqlClient.SqlConnection(CALTADEX2_0)
                Dim commandText = New Text.StringBuilder
                commandText.AppendLine("SELECT GroupId, Code, GroupDescription, GroupLevelId, ProfileLevel, ProfileDescription " &
                                       " FROM [dbo].[fnGroups_GetGroups] ()")
                Using command = New SqlClient.SqlCommand(commandText.ToString, connection)
                    connection.Open()
                    Using reader = command.ExecuteReader
                        ' Maps GroupId to the UserGroup already built in this call, so three rows
                        ' with GroupId 5 give one group holding three levels.
                        Dim dicGroup As New Dictionary(Of Integer, CALTADEX.Engine.UserGroup)
                        While reader.Read
                            Dim g As UserGroup
                            If dicGroup.ContainsKey(reader.Item("GroupId")) Then
                                g = dicGroup.Item(reader.Item("GroupId"))
                            Else
                                g = New UserGroup
                                Items.Add(g)
                                With g
                                    ' The "" & prefix turns a DBNull column into an empty string,
                                    ' which fails to parse and leaves the numeric field at 0
                                    ' instead of throwing.
                                    Integer.TryParse("" & reader.Item("GroupId"), .Id)
                                    .Code = "" & reader.Item("Code")
                                    .Description = "" & reader.Item("GroupDescription")
                                End With
                                dicGroup.Add(g.Id, g)
                            End If
                            Dim level As New UserGroupLevel
                            With level
                                .Description = "" & reader.Item("ProfileDescription")
                                .GroupId = g.Id
                                Integer.TryParse("" & reader.Item("GroupLevelId"), .Id)
                                Integer.TryParse("" & reader.Item("ProfileLevel"), .LevelNumber)
                                ' Every level loaded here is marked visible.
                                .Visible = True
                            End With
                            g.Levels.Add(level)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' An exception part way through the rows leaves Items holding the groups and levels
            ' read so far.
            rt.SetFromException(ex)
        End Try
        Return rt
    End Function

    ''' <summary>
    ''' Builds a single SQL batch that adds each level in Items for the user if it is missing, then
    ''' removes the user's other levels. Each level id must appear only once across Items, because
    ''' each parameter name is built from the level id and a repeated name makes the batch fail.
    ''' </summary>
    Public Function SetToUser(userId As Integer) As SSTools.LogHelper.ResponseInfo
        Dim rt As New ResponseInfo
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim idslevels As New List(Of Integer)
            Dim sbinserts As New Text.StringBuilder
            For Each g In Items
                For Each level In g.Levels
                    ' The IF NOT EXISTS guard means levels the user already holds are left
                    ' untouched rather than inserted twice.
                    sbinserts.Append(" IF NOT EXISTS(SELECT UserId FROM UsersGroupsLevels WHERE UserId = @UserId and GroupLevelId = @LevelId_" & level.Id & ") begin ")
                    sbinserts.Append("    insert into UsersGroupsLevels (UserId, GroupLevelId) values (@UserId, @LevelId_" & level.Id & ") ")
                    sbinserts.Append(" end; ")
                    cmd.Parameters.AddWithValue("@LevelId_" & level.Id, level.Id)
                    idslevels.Add(level.Id)
                Next
            Next
            ' One @UserId parameter is shared by every insert and by the final delete.
            cmd.Parameters.AddWithValue("@UserId", userId)
            ' The delete spares any level that belongs to the group coded SuperAdmin, so those
            ' rows survive even when Items omits them. With Items empty, idslevels is empty, the
            ' list becomes (0), and every non-SuperAdmin level of the user is removed.
            sbinserts.Append(" DELETE FROM UsersGroupsLevels WHERE UserId = @UserId AND GroupLevelId NOT IN (0" & String.Join(",", idslevels) & ") and GroupLevelId NOT IN (SELECT dbo.GroupsLevels.GroupLevelId FROM dbo.Groups INNER JOIN dbo.GroupsLevels ON dbo.Groups.GroupId = dbo.GroupsLevels.GroupId WHERE (dbo.Groups.Code = N'SuperAdmin'))")
            cmd.CommandText = sbinserts.ToString
            ' The command has no connection of its own; it is handed to StoreDataIntoSQLDB with
            ' the connection string, and that call's ResponseInfo becomes the result.
            Dim TEX As New TransactionExecutor
            rt = TEX.StoreDataIntoSQLDB(cmd, CALTADEX2_0)
        Catch ex As Exception
            rt.SetFromException(ex)
        End Try
        Return rt
    End Function

End Class

Public Class UserGroup

    Public Property Id As Integer

    Public Property Description As String

    Public Property Code As String

    ''' <summary>
    ''' Each group starts with its own empty level list, which GetGroups fills.
    ''' </summary>
    Public Property Levels As New List(Of UserGroupLevel)

End Class

''' <summary>
''' GroupId points back to the Id of the owning UserGroup.
''' </summary>
Public Class UserGroupLevel
    Public Property Id As Integer

    Public Property Description As String

    Public Property LevelNumber As Integer

    Public Property GroupId As Integer

    Public Property Visible As Boolean

End Class

''' <summary>
''' A permission group serialized through its data-contract members; LanguageCode has no DataMember
''' attribute, so it stays out of the serialized form.
''' </summary>
<Runtime.Serialization.DataContract()> _
Public Class UserGroupsPermission

#Region "Public Properties"

    <Runtime.Serialization.DataMember()> Public Property Id As Integer
    <Runtime.Serialization.DataMember()> Public Property Description As String
    <Runtime.Serialization.DataMember()> Public Property Order As Integer
    <Runtime.Serialization.DataMember()> Public Property Permissions As List(Of UserPermission)
    Public Property LanguageCode As String

#End Region

#Region "Constructors"

    Sub New(languageCode As String)
        Me.LanguageCode = languageCode
        Me.Permissions = New List(Of UserPermission)
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Reads the row the caller's reader is positioned on. Id and Order are assigned straight from
    ''' the columns, so a null or non-numeric value throws and is returned as an error. A null
    ''' description becomes an empty string.
    ''' </summary>
    Public Function Compile(dr As SqlDataReader) As SSTools.LogHelper.ResponseInfo

        Dim rt As New SSTools.LogHelper.ResponseInfo

        Try

            Me.Id = dr("Permissions_Group_Id")
            Me.Description = "" & dr("description")
            Me.Order = dr("order")

        Catch ex As Exception

            rt.SetFromException(ex)

        End Try

        Return rt

    End Function

    ''' <summary>
    ''' Requires Compile to have set a positive Id first. The permissions of this group are appended
    ''' to Permissions, and reading stops at the first one whose Compile fails, leaving the earlier
    ''' ones in the list.
    ''' </summary>
    Public Function LoadPermissions() As SSTools.LogHelper.ResponseInfo

        Dim rt As New SSTools.LogHelper.ResponseInfo

        If Me.Id <= 0 Then
            rt.StatusCode = SSTools.LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            rt.StatusDescription = "Id not valid"
            Return rt
        End If

        Dim cmdText As New Text.StringBuilder
        Try
            ' Uses the translated text when description_id is set, and falls back to the stored
            ' description otherwise.
            cmdText.AppendLine("SELECT p.permission_id AS PermissionId, code, case when description_id is not null then [dbo].fnGetText(description_id, @lang) else description end as description ")
            cmdText.AppendLine("FROM PERMISSIONS as p ")
            cmdText.AppendLine("inner join JOIN_PERMISSIONS_PERMISSIONS_GROUPS as pjoin on pjoin.Permission_Id = p.Permission_Id ")
            cmdText.AppendLine("where pjoin.Permissions_Group_Id = @pgid ")

            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(cmdText.ToString, conn)
                    cmd.Parameters.AddWithValue("@lang", Me.LanguageCode)
                    cmd.Parameters.AddWithValue("@pgid", Me.Id)
                    cmd.CommandText = cmdText.ToString
                    Using dr = cmd.ExecuteReader
                        ' A group with no joined permissions keeps an empty Permissions list.
                        If dr.HasRows Then
                            While dr.Read
                                Dim x As New UserPermission(Me.LanguageCode)
                                rt = x.Compile(dr)
                                If rt.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return rt
                                End If
                                Me.Permissions.Add(x)
                            End While
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            rt.SetFromException(ex)
        End Try

        Return rt

    End Function

#End Region

End Class

<Runtime.Serialization.DataContract()> _
Public Class UserGroupsPermissionList

#Region "Public Properties"

    <Runtime.Serialization.DataMember()> Public Property Groups As List(Of UserGroupsPermission)
    Public Property LanguageCode As String

#End Region

#Region "Constructors"

    Sub New(languageCode As String)
        Me.LanguageCode = languageCode
        Me.Groups = New List(Of UserGroupsPermission)
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Permission groups come back sorted by their order column, and each is added only after both
    ''' its own row and all its permissions load. The first failure returns at once, leaving Groups
    ''' holding the earlier groups.
    ''' </summary>
    Public Function Load() As SSTools.LogHelper.ResponseInfo

        Dim rt As New SSTools.LogHelper.ResponseInfo

        Dim cmdText As New Text.StringBuilder
        Try
            cmdText.AppendLine("SELECT Permissions_Group_Id, case when description_id is not null then [dbo].fnGetText(description_id, @lang) else description end as description, [order] ")
            cmdText.AppendLine("FROM PERMISSIONS_GROUPS ")
            cmdText.AppendLine("order by [order] asc ")

            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(cmdText.ToString, conn)
                    cmd.Parameters.AddWithValue("@lang", Me.LanguageCode)
                    cmd.CommandText = cmdText.ToString
                    Using dr = cmd.ExecuteReader
                        If dr.HasRows Then
                            While dr.Read
                                Dim x As New UserGroupsPermission(Me.LanguageCode)
                                rt = x.Compile(dr)
                                If rt.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return rt
                                End If
                                ' This runs while the outer reader is still open, so each group
                                ' costs a separate connection and query inside LoadPermissions.
                                rt = x.LoadPermissions()
                                If rt.StatusCode <> SSTools.LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return rt
                                End If
                                Me.Groups.Add(x)
                            End While
                        End If
                    End Using
                End Using
            End Using

        Catch ex As Exception
            rt.SetFromException(ex)
        End Try

        Return rt

    End Function

#End Region

End Class
