' Loads one page of roles into Items, filtered by description, cost and optionally by user, and
' writes a user's full role set back to the UsersRoles table. Load builds its SQL in a
' StringBuilder and binds the filters as parameters after the command exists. It then passes the
' text, the order clause and the pagination to AddPagination, and the result becomes the command
' text. TotalItems, Page and PageSize are set by the same Load call. SetToUser treats Items as the
' complete list of roles the user should hold: it adds the missing links and deletes all others.
Imports System.Data.SqlClient
Imports CALTADEX.Engine.WCF
Imports System.Runtime.Serialization
Imports SSTools
Imports System.Text

<DataContract>
Public Class UserRoleList
    Implements IPaginationList(Of UserRole)

#Region "constructor"
    ''' <summary>
    ''' Items starts as an empty list, so Load can append and SetToUser can iterate without a null
    ''' check.
    ''' </summary>
    Sub New()
        Items = New List(Of UserRole)
    End Sub
#End Region

#Region "property"
    <DataMember> Property Items As List(Of UserRole) Implements IPaginationList(Of UserRole).Items
    <DataMember> Property TotalItems As Integer Implements IPaginationList(Of UserRole).TotalItems

    <DataMember>
    Property Page As Integer

    <DataMember>
    Property PageSize As Integer

#End Region

#Region "public method"
    ''' <summary>
    ''' Appends matching roles to Items without clearing it first, so a second call on the same
    ''' instance adds to the rows of the first one. Returns the first failing Compile response, or
    ''' any exception captured in the response.
    ''' </summary>
    Function Load(searchParams As UserRoleList_SearchParameters, pagination As PaginationClass) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Dim mySql As New StringBuilder
        Try
            mySql.AppendLine("SELECT TOP 100 PERCENT ")
            mySql.AppendLine("Roles.* ")
            mySql.AppendLine("FROM Roles ")
            ' The join is added under the same test as the UsersRoles.UserId condition further
            ' down, and the two must stay in step, or the query names UsersRoles without joining
            ' it. Either a positive UserId or a non-blank Token triggers both.
            If Not IsNothing(searchParams.UserId) AndAlso Not IsNothing(searchParams.Token) Then
                If searchParams.UserId > 0 Or searchParams.Token.Trim <> "" Then
                    mySql.AppendLine("INNER JOIN UsersRoles ON Roles.RoleId = UsersRoles.RoleId ")
                End If
            End If
            ' "where 1=1" lets every optional filter appended later start with "and", whichever of
            ' them apply.
            mySql.AppendLine("where 1=1 ")

            Dim orderBy As String = " ORDER BY "
            If Not String.IsNullOrWhiteSpace(pagination.OrderField) Then
                Select Case pagination.OrderField.ToUpper
                    Case "Description".ToUpper
                        orderBy &= "Description"
                    Case "Cost".ToUpper
                        orderBy &= "Cost"
                    Case Else
                        ' Any unrecognised order field is rewritten to RoleId on the caller's
                        ' pagination object too, so the caller sees the column actually used.
                        pagination.OrderField = "RoleId"
                        orderBy &= "RoleId"
                End Select

                If Not pagination.OrderAsc Then
                    orderBy &= " DESC"
                End If
            Else
                ' With no order field the sort is Description, and OrderAsc is not consulted.
                orderBy &= "Description"
            End If


            Using cn As New SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                ' The command is created with the partial text, and filters are still appended
                ' afterwards. They reach the database only because CommandText is replaced with
                ' the full text before execution.
                Using cmd As New SqlCommand(mySql.ToString, cn)
                    If Not String.IsNullOrWhiteSpace(searchParams.Description) Then
                        mySql.AppendLine("and Description like '%' + @Description + '%' ")
                        cmd.Parameters.AddWithValue("@Description", searchParams.Description)
                    End If

                    ' A Cost equal to the constant -98569856 adds no cost filter, the same as a
                    ' null Cost.
                    If Not IsNothing(searchParams.Cost) AndAlso searchParams.Cost <> -98569856 Then
                        mySql.AppendLine("and Cost = @Cost ")
                        cmd.Parameters.AddWithValue("@Cost", searchParams.Cost)
                    End If

                    If Not IsNothing(searchParams.UserId) AndAlso Not IsNothing(searchParams.Token) Then
                        If searchParams.UserId > 0 Or searchParams.Token.Trim <> "" Then
                            ' With no positive UserId the token is parsed as a Guid and resolved
                            ' through GetUserId. The result is stored back into
                            ' searchParams.UserId, so the caller's object holds that id
                            ' afterwards.
                            If searchParams.UserId <= 0 Then
                                Dim ut As Guid = Nothing
                                Guid.TryParse(searchParams.Token.Trim, ut)

                                searchParams.UserId = GetUserId(ut)
                            End If

                            cmd.Parameters.AddWithValue("@usId", searchParams.UserId)
                            mySql.AppendLine("and UsersRoles.UserId = @usId ")
                        End If
                    End If


                    cmd.CommandText = AddPagination(mySql.ToString, orderBy, pagination)

                    Using dr As SqlDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                Dim m As New UserRole
                                response = m.Compile(dr)
                                ' The first failing row stops the read; rows already added stay in
                                ' Items.
                                If response.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return response
                                Items.Add(m)

                                ' totalRecords is prefixed with "0" and converted to Integer, so
                                ' 37 becomes "037" and then 37. Every row rewrites it, so the
                                ' value from the last row read is kept.
                                TotalItems = "0" & dr("totalRecords")
                            Loop
                        Else
                            TotalItems = 0
                        End If

                        Page = pagination.Page
                        PageSize = pagination.PageSize
                    End Using
                End Using
            End Using
        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Makes userId's roles exactly the ids in Items, all in one batch. For roles 3 and 5 it
    ''' inserts each missing link, each guarded by IF NOT EXISTS, then runs "RoleId NOT IN (03,5)",
    ''' which SQL reads as 3 and 5.
    ''' </summary>
    Function SetToUser(userId As Integer) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo

        Try
            Dim cmd As New SqlClient.SqlCommand
            Dim listIDS As New List(Of Integer)
            Dim sb As New Text.StringBuilder
            For Each role As UserRole In Items
                ' Each role gets its own parameter named @RoleId_ plus its id, while @UserId is
                ' shared by every statement in the batch.
                sb.Append(" IF NOT EXISTS(SELECT UserId FROM UsersRoles WHERE UserId = @UserId and RoleId = @RoleId_" & role.Id & ") begin ")
                sb.Append("    insert into UsersRoles (UserId, RoleId) values (@UserId, @RoleId_" & role.Id & ") ")
                sb.Append(" end; ")
                cmd.Parameters.AddWithValue("@RoleId_" & role.Id, role.Id)
                listIDS.Add(role.Id)
            Next
            cmd.Parameters.AddWithValue("@UserId", userId)

            ' The leading 0 keeps the list valid when Items is empty: the clause becomes "NOT IN
            ' (0)", which removes every role of the user except an id of 0.
            sb.Append(" DELETE FROM UsersRoles WHERE UserId = @UserId AND RoleId NOT IN (0" & String.Join(",", listIDS) & ")")

            cmd.CommandText = sb.ToString
            Dim th As New SSTools.DatabaseHelper.TransactionExecutor
            response = th.StoreDataIntoSQLDB(cmd, SettingsManager.ConnectionStrings.CALTADEX2_0)
        Catch ex As Exception
            response.SetFromException(ex)
        End Try

        Return response
    End Function
#End Region
End Class
