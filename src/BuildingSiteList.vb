' Loads lists of building sites from SQL Server into Items, along with counts and paging values,
' so they can be serialised as a data contract. LoadAllBS reads every site without paging. Load
' builds a filtered, permission-restricted, paged query from a search-parameter object and a login
' token. LoadOperator, which Load hands over to when OperatorSearch is set, limits the list to the
' token's user, adds calendar counters, and then reorders sites by that user's most recent
' calendar activity. No method clears Items first, so a second load on the same instance adds to
' the rows already there.
Imports System.Runtime.Serialization
Imports SSTools

''' <summary>
''' Only the members marked DataMember are part of the serialised contract; the Load functions fill
''' them and return a ResponseInfo describing the outcome.
''' </summary>
<DataContract()>
Public Class BuildingSiteList
    Implements IPaginationList(Of BuildingSite)

    ''' <summary>
    ''' Created non-empty-capable at construction so the loaders can call Add without a null check.
    ''' </summary>
    <DataMember> Property Items As List(Of BuildingSite) = New List(Of BuildingSite) Implements IPaginationList(Of BuildingSite).Items
    ''' <summary>
    ''' Holds the total row count reported by the query, which under paging can be larger than
    ''' Items.Count.
    ''' </summary>
    <DataMember> Property TotalItems As Integer Implements IPaginationList(Of BuildingSite).TotalItems
    <DataMember> Public Property Page As Integer
    <DataMember> Public Property PageSize As Integer
    ''' <summary>
    ''' Reads all building sites with their chat id, with no filter, permission check or paging,
    ''' sorted by one of three fields.
    ''' </summary>
    Function LoadAllBS(orderField As String) As LogHelper.ResponseInfo
        Dim result As New LogHelper.ResponseInfo

        Dim strSQL As New Text.StringBuilder
        Try
            ' TOP 100 PERCENT with DISTINCT returns every row once; the LEFT OUTER JOIN to Chat
            ' keeps sites that have no chat, with ChatId then null.
            strSQL.AppendLine("SELECT distinct TOP 100 PERCENT dbo.BuildingSites.BuildingSiteId, dbo.BuildingSites.Description, dbo.BuildingSites.DescriptionShort, dbo.BuildingSites.StartDate, dbo.BuildingSites.EndDate, dbo.BuildingSites.InsertDate, dbo.BuildingSites.StatusId, 
                         dbo.BuildingSites.CustomerId, dbo.BuildingSites.JobCode, dbo.BuildingSites.ContractCode, dbo.BuildingSites.Amount, dbo.BuildingSites.WorkCenterId, dbo.BuildingSites.REL, 
                         dbo.BuildingSites.ODL, dbo.BuildingSites.EnterpriseId, dbo.BuildingSites.GPSCoord, dbo.BuildingSites.AvailableDays, dbo.BuildingSites.SpentDays, dbo.BuildingSites.CountedDays, dbo.BuildingSites.Notes, 
                         dbo.BuildingSites.Progress, dbo.BuildingSites.Location, dbo.BuildingSites.CloudBSPath, dbo.BuildingSites.CloudPSCPath, dbo.BuildingSites.GPSCoordString, Chat.ChatId ")

            strSQL.AppendLine(" FROM dbo.BuildingSites LEFT OUTER JOIN dbo.Chat ON dbo.BuildingSites.BuildingSiteId = dbo.Chat.GroupReferenceId ")

            'ordering defaults
            Dim orderBy As String = " ORDER BY "
            ' A null orderField becomes an empty string so ToUpper cannot fail. Matching ignores
            ' case, for example "ID" gives " ORDER BY buildingsiteid". Any unknown value,
            ' including empty, falls to Description.
            Select Case If(orderField, "").ToUpper
                Case "Description".ToUpper : orderBy &= "Description"
                Case "id".ToUpper : orderBy &= "buildingsiteid"
                Case "insertdate".ToUpper : orderBy &= "insertdate"
                Case Else : orderField = "Description" : orderBy &= "Description"
            End Select
            strSQL.AppendLine(orderBy)
            ' Connection, command and reader sit in Using blocks, so they are closed even when
            ' Compile fails and the function returns early.
            Using source_connection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                source_connection.Open()

                Using command As New SqlClient.SqlCommand(strSQL.ToString(), source_connection)
                    command.CommandText = strSQL.ToString()

                    Using reader As SqlClient.SqlDataReader = command.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                Dim bs As New BuildingSite
                                ' Maps the current reader row onto the new BuildingSite. A failed
                                ' mapping stops the loop and returns that failure, leaving the
                                ' rows read so far in Items.
                                result = bs.Compile(reader)
                                If result.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return result
                                End If

                                ' The status lookup's outcome replaces result but does not stop
                                ' the loop, so the returned value reflects the last row's lookup.
                                result = bs.LoadStatusDescription
                                Items.Add(bs)

                            End While
                            ' With no paging, the number of rows read is the total.
                            TotalItems = Items.Count
                        Else
                            TotalItems = 0
                        End If
                        ' No paging is applied here, so both paging values are reported as 0.
                        Page = 0
                        PageSize = 0
                    End Using
                End Using

            End Using


        Catch ex As Exception
            ' Any exception, from opening the connection through reading, is stored in result
            ' instead of being thrown; Items keeps whatever rows were added before it.
            result.SetFromException(ex)
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Builds a paged search over building sites. The SELECT and joins come first, then the search
    ''' filters, then a user filter that depends on permissions; AddPagination wraps the result. The
    ''' caller's token selects the user whose permissions and id shape the query.
    ''' </summary>
    Function Load(searchParams As BuildingSiteList_SearchParameters, pagination As WCF.PaginationClass, token As String) As LogHelper.ResponseInfo
        Dim result As New LogHelper.ResponseInfo

        Dim strSQL As New Text.StringBuilder
        Try

            ' An operator search is handled entirely by LoadOperator, with none of the query
            ' below.
            If IsNothing(searchParams) = False AndAlso searchParams.OperatorSearch = True Then
                Return Me.LoadOperator(searchParams, pagination, token)
            End If

            Dim outvalue As New Guid
            ' A null token becomes an empty string for TryParse; its Boolean result is ignored,
            ' and the lookups below run with whatever outvalue holds.
            Guid.TryParse(If(token, ""), outvalue)
            Dim usr As New User
            ' usrId is the value bound to @usrId later. The next two calls only load usr so that
            ' HasPermission can be asked, and their results are overwritten.
            Dim usrId As Integer = GetUserId(outvalue)
            result = usr.GetUserId(outvalue.ToString())
            result = usr.LoadPermissions()
            strSQL.AppendLine("SELECT distinct TOP 100 PERCENT dbo.BuildingSites.BuildingSiteId, dbo.BuildingSites.Description, dbo.BuildingSites.DescriptionShort, dbo.BuildingSites.StartDate, dbo.BuildingSites.EndDate, dbo.BuildingSites.InsertDate, dbo.BuildingSites.StatusId, 
                         dbo.BuildingSites.CustomerId, dbo.BuildingSites.JobCode, dbo.BuildingSites.ContractCode, dbo.BuildingSites.Amount, dbo.BuildingSites.WorkCenterId, dbo.BuildingSites.REL, 
                         dbo.BuildingSites.ODL, dbo.BuildingSites.EnterpriseId, dbo.BuildingSites.GPSCoord, dbo.BuildingSites.GPSCoordString, dbo.BuildingSites.AvailableDays, dbo.BuildingSites.SpentDays, dbo.BuildingSites.CountedDays, dbo.BuildingSites.Notes, 
                         dbo.BuildingSites.Progress, dbo.BuildingSites.Location, dbo.BuildingSites.CloudBSPath, dbo.BuildingSites.CloudPSCPath, Chat.ChatId ")
            ' A user who may manage only their own sites gets an inner join to
            ' UsersBuildingSiteRoles, which the filter appended later relies on. Without that
            ' filter, the join alone would still restrict rows to sites that have any role
            ' assignment.
            If usr.HasPermission("MANAGE_BUILDSITE_MY") And Not usr.HasPermission("MANAGE_BUILDINGSITE_ALL") Then
                strSQL.AppendLine(", dbo.UsersBuildingSiteRoles.UserId")
                strSQL.AppendLine(" FROM dbo.BuildingSites LEFT OUTER JOIN dbo.Chat ON dbo.BuildingSites.BuildingSiteId = dbo.Chat.GroupReferenceId inner JOIN UsersBuildingSiteRoles ON buildingsites.BuildingSiteId = UsersBuildingSiteRoles.BuildingSiteId ")
            Else
                strSQL.AppendLine(" FROM dbo.BuildingSites LEFT OUTER JOIN dbo.Chat ON dbo.BuildingSites.BuildingSiteId = dbo.Chat.GroupReferenceId ")
            End If
            If IsNothing(searchParams) = False Then
                If IsNothing(searchParams.Operators) = False Then
                    If searchParams.Operators.Count > 0 Then
                        ' This second join to the roles table needs its own alias, ubsr, so it can
                        ' coexist with the unaliased join above. The Operators filter later refers
                        ' to it by that alias.
                        strSQL.AppendLine(" INNER JOIN dbo.UsersBuildingSiteRoles as ubsr ON dbo.BuildingSites.BuildingSiteId = ubsr.BuildingSiteId ")
                    End If
                End If
            End If
            ' A condition that is always true, so every later filter can begin with "and" whether
            ' or not others came before it.
            strSQL.AppendLine("where 1=1 ")

            'ordering defaults
            Dim orderBy As String = " ORDER BY "
            ' Unlike LoadAllBS, a null pagination or OrderField throws here, and the Catch turns
            ' that into the returned result. An unknown field falls back to Description and is
            ' written back into pagination.OrderField.
            Select Case pagination.OrderField.ToUpper
                Case "Description".ToUpper : orderBy &= "Description"
                Case "id".ToUpper : orderBy &= "buildingsiteid"
                Case "insertdate".ToUpper : orderBy &= "insertdate"
                Case "StartDate".ToUpper : orderBy &= "StartDate"
                Case Else : pagination.OrderField = "Description" : orderBy &= "Description"
            End Select
            ' For example, OrderField "startdate" with OrderAsc False gives " ORDER BY StartDate
            ' DESC".
            If pagination.OrderAsc = False Then
                orderBy &= " DESC"
            End If
            Using source_connection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                source_connection.Open()

                ' The command starts with the partial text, but CommandText is replaced at the end
                ' with the full builder contents. Filters appended after this point are therefore
                ' still included.
                Using command As New SqlClient.SqlCommand(strSQL.ToString(), source_connection)
                    If searchParams IsNot Nothing Then
                        If IsNothing(searchParams) = False Then
                            If IsNothing(searchParams.BuildingSiteIds) = False Then
                                If searchParams.BuildingSiteIds.Count > 0 Then
                                    ' Joins the ids into a comma list inside IN, for example ids 4
                                    ' and 9 give "in (4,9)". An empty list adds no filter.
                                    strSQL.AppendLine("and BuildingSites.BuildingSiteId in (" & String.Join(",", searchParams.BuildingSiteIds) & ") ")
                                End If
                            End If
                        End If
                        If IsNothing(searchParams.Description) = False AndAlso searchParams.Description.Length > 0 Then
                            ' Concatenating '%' on both sides makes this a substring match, so
                            ' "Rome" matches "New Rome Depot".
                            strSQL.AppendLine("and BuildingSites.Description like '%' + @Description + '%' ")
                            command.Parameters.AddWithValue("@Description", searchParams.Description)
                        End If
                        ' A StatusId of 0 or less means no single-status filter. StatusIds below
                        ' can narrow further, and both conditions must hold.
                        If IsNothing(searchParams) = False AndAlso searchParams.StatusId > 0 Then
                            strSQL.AppendLine("and BuildingSites.StatusId = @StatusId ")
                            command.Parameters.AddWithValue("@StatusId", searchParams.StatusId)
                        End If
                        If IsNothing(searchParams) = False Then
                            If IsNothing(searchParams.StatusIds) = False Then
                                If searchParams.StatusIds.Count > 0 Then
                                    strSQL.AppendLine("and BuildingSites.StatusId in (" & String.Join(",", searchParams.StatusIds) & ") ")
                                End If
                            End If
                        End If
                        If IsNothing(searchParams) = False Then
                            If IsNothing(searchParams.Operators) = False Then
                                If searchParams.Operators.Count > 0 Then
                                    ' Restricts to sites where any listed user holds a role,
                                    ' through the ubsr join added above for the same condition.
                                    strSQL.AppendLine("and ubsr.UserId in (" & String.Join(",", searchParams.Operators) & ") ")
                                End If
                            End If
                        End If
                        If IsNothing(searchParams.JobCode) = False AndAlso searchParams.JobCode.Length > 0 Then
                            strSQL.AppendLine("and JobCode like '%' + @JobCode + '%' ")
                            command.Parameters.AddWithValue("@JobCode", searchParams.JobCode)
                        End If
                        If IsNothing(searchParams.ContractCode) = False AndAlso searchParams.ContractCode.Length > 0 Then
                            strSQL.AppendLine("and ContractCode like '%' + @ContractCode + '%' ")
                            command.Parameters.AddWithValue("@ContractCode", searchParams.ContractCode)
                        End If
                        If IsNothing(searchParams.REL) = False AndAlso searchParams.REL.Length > 0 Then
                            strSQL.AppendLine("and REL like '%' + @REL + '%' ")
                            command.Parameters.AddWithValue("@REL", searchParams.REL)
                        End If
                        ' When both bounds are given, sites overlapping the range are kept, not
                        ' only those inside it. For example, a site running 1–31 March with a
                        ' filter of 15 March–10 April fails the first test, since it starts before
                        ' 15 March, but passes because @startDate falls between its dates.
                        If (IsNothing(searchParams.StartDate) = False AndAlso IsNothing(searchParams.StartDate) = False) _
                            And (IsNothing(searchParams.EndDate) = False AndAlso IsNothing(searchParams.EndDate) = False) Then
                            strSQL.AppendLine(" and ((startDate >= @startDate and startDate <= @endDate) or (@startDate BETWEEN startDate AND endDate or @endDate BETWEEN startDate AND endDate)) ")
                            command.Parameters.AddWithValue("@startDate", searchParams.StartDate)
                            command.Parameters.AddWithValue("@endDate", searchParams.EndDate)
                        Else
                            ' With only one bound, the filter is one-sided: sites starting on or
                            ' after the start, or ending on or before the end.
                            If IsNothing(searchParams.StartDate) = False AndAlso IsNothing(searchParams.StartDate) = False Then
                                strSQL.AppendLine("and StartDate >= @startDate ")
                                command.Parameters.AddWithValue("@startDate", searchParams.StartDate)
                            End If
                            If IsNothing(searchParams.EndDate) = False AndAlso IsNothing(searchParams.EndDate) = False Then
                                strSQL.AppendLine("and EndDate <= @endDate ")
                                command.Parameters.AddWithValue("@endDate", searchParams.EndDate)
                            End If
                        End If
                        If IsNothing(searchParams) = False AndAlso searchParams.WorkCenterId > 0 Then
                            strSQL.AppendLine("and BuildingSites.WorkCenterId = @WorkCenterId ")
                            command.Parameters.AddWithValue("@WorkCenterId", searchParams.WorkCenterId)
                        End If
                    End If
                    ' The user lookup and permission load run again, and the own-sites filter is
                    ' added only if both succeed. It pairs with the inner join chosen at the top
                    ' under the same permission test.
                    If usr.GetUserId(outvalue.ToString()).StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                        If usr.LoadPermissions().StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
                            If Not usr.HasPermission("MANAGE_BUILDINGSITE_ALL") Then
                                If usr.HasPermission("MANAGE_BUILDSITE_MY") Then
                                    strSQL.AppendLine("and UsersBuildingSiteRoles.UserId = @usrId ")
                                    command.Parameters.AddWithValue("@usrId", usrId)
                                End If
                            End If
                        End If
                    End If
                    ' AddPagination receives the query body and the ORDER BY separately and
                    ' produces the final text that is executed.
                    command.CommandText = AddPagination(strSQL.ToString, orderBy, pagination)

                    Using reader As SqlClient.SqlDataReader = command.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                Dim bs As New BuildingSite
                                result = bs.Compile(reader)
                                If result.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return result
                                End If

                                result = bs.LoadStatusDescription
                                ' Operators are loaded per site only when the caller asks, which
                                ' adds a call for each row.
                                If IsNothing(searchParams) = False AndAlso searchParams.LoadOperators = True Then result = bs.LoadOperators()
                                Items.Add(bs)
                                ' The totalRecords column is not in the SELECT built here, so it
                                ' comes from the text AddPagination returns. Prefixing "0" turns a
                                ' DBNull into "0" and then 0, while 25 becomes "025", which
                                ' converts to 25. The value is reassigned on every row.
                                TotalItems = "0" & reader("totalRecords")
                            End While
                        Else
                            TotalItems = 0
                        End If
                        ' Echoes the requested page and size so the caller can pair Items with
                        ' them.
                        Page = pagination.Page
                        PageSize = pagination.PageSize
                    End Using
                End Using

            End Using


        Catch ex As Exception
            result.SetFromException(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Lists building sites on which the token's user holds a role, one row per role. Each row
    ''' carries a calendar counter and whether the user has an in-progress calendar entry there.
    ''' After paging, it moves the user's most recently active sites to the front of Items. Unlike
    ''' Load, any failing per-site step ends the load.
    ''' </summary>
    Function LoadOperator(searchParams As BuildingSiteList_SearchParameters, pagination As WCF.PaginationClass, token As String) As LogHelper.ResponseInfo
        Dim result As New LogHelper.ResponseInfo

        Dim strSQL As New Text.StringBuilder
        Try

            strSQL.AppendLine("SELECT DISTINCT TOP 100 PERCENT dbo.BuildingSites.BuildingSiteId, dbo.BuildingSites.Description, dbo.BuildingSites.DescriptionShort, dbo.BuildingSites.StartDate, dbo.BuildingSites.EndDate, dbo.BuildingSites.InsertDate, dbo.BuildingSites.StatusId, 
                         dbo.BuildingSites.CustomerId, dbo.BuildingSites.JobCode, dbo.BuildingSites.ContractCode, dbo.BuildingSites.Amount, dbo.BuildingSites.WorkCenterId, dbo.BuildingSites.REL, 
                         dbo.BuildingSites.ODL, dbo.BuildingSites.EnterpriseId, dbo.BuildingSites.GPSCoord, dbo.BuildingSites.GPSCoordString, dbo.BuildingSites.AvailableDays, dbo.BuildingSites.SpentDays, dbo.BuildingSites.CountedDays, dbo.BuildingSites.Notes, 
                         dbo.BuildingSites.Progress, dbo.BuildingSites.Location, dbo.BuildingSites.CloudBSPath, dbo.BuildingSites.CloudPSCPath, chat.chatId, QBuildingSitesCalendarDateCounter.CalendarDatesCounter
                        ,(select count(inprogress) as inprogress from CalendarDates where BuildingSiteId = BuildingSites.BuildingSiteId and inprogress = 1 and UserId = @usrId) as InProgressCalendarDateActivity ")

            ' RoleId is selected because each row's role is passed to LoadOperators below. Because
            ' of it, a user with two roles on one site gets two rows.
            strSQL.AppendLine(", dbo.UsersBuildingSiteRoles.UserId, dbo.UsersBuildingSiteRoles.RoleId")
            strSQL.AppendLine("FROM dbo.BuildingSites LEFT OUTER JOIN dbo.Chat ON dbo.BuildingSites.BuildingSiteId = dbo.Chat.GroupReferenceId inner JOIN UsersBuildingSiteRoles ON buildingsites.BuildingSiteId = UsersBuildingSiteRoles.BuildingSiteId ")
            ' Being an inner join, sites with no row in QBuildingSitesCalendarDateCounter are left
            ' out of the list.
            strSQL.AppendLine("inner join QBuildingSitesCalendarDateCounter on QBuildingSitesCalendarDateCounter.BuildingSiteId = dbo.BuildingSites.BuildingSiteId ")

            strSQL.AppendLine("where 1=1 ")

            'ordering defaults
            Dim orderBy As String = " ORDER BY "
            ' Same ordering rules as Load, including the Description fallback and the exception on
            ' a null OrderField.
            Select Case pagination.OrderField.ToUpper
                Case "Description".ToUpper : orderBy &= "Description"
                Case "startdate".ToUpper : orderBy &= "startdate"
                Case "id".ToUpper : orderBy &= "buildingsiteid"
                Case "insertdate".ToUpper : orderBy &= "insertdate"
                Case Else : pagination.OrderField = "Description" : orderBy &= "Description"
            End Select
            If pagination.OrderAsc = False Then
                orderBy &= " DESC"
            End If
            Using source_connection As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                source_connection.Open()

                Using command As New SqlClient.SqlCommand(strSQL.ToString(), source_connection)
                    If IsNothing(searchParams) = False Then
                        ' A single free-text value is matched as a substring against five columns
                        ' joined by OR, so one hit in any column keeps the site. Status filters
                        ' still apply, but the other fields of the search object are ignored in
                        ' this mode.
                        If searchParams.SearchWithSameFilter = True Then
                            If IsNothing(searchParams.SearchWithSameFilterText) = False AndAlso searchParams.SearchWithSameFilterText.Length > 0 Then
                                strSQL.AppendLine("and (BuildingSites.Description like '%' + @SearchWithSameFilterText + '%'
                                                    OR BuildingSites.ContractCode like '%' + @SearchWithSameFilterText + '%' 
                                                    OR BuildingSites.JobCode like '%' + @SearchWithSameFilterText + '%' 
                                                    OR BuildingSites.Location like '%' + @SearchWithSameFilterText + '%'
                                                    OR BuildingSites.REL like '%' + @SearchWithSameFilterText + '%') ")
                                command.Parameters.AddWithValue("@SearchWithSameFilterText", searchParams.SearchWithSameFilterText)
                            End If
                            If searchParams.StatusId > 0 Then
                                strSQL.AppendLine("and BuildingSites.StatusId = @StatusId ")
                                command.Parameters.AddWithValue("@StatusId", searchParams.StatusId)
                            End If
                            If IsNothing(searchParams.StatusIds) = False Then
                                If searchParams.StatusIds.Count > 0 Then
                                    strSQL.AppendLine("and BuildingSites.StatusId in (" & String.Join(",", searchParams.StatusIds) & ") ")
                                End If
                            End If
                        Else ' default
                            If IsNothing(searchParams.Description) = False AndAlso searchParams.Description.Length > 0 Then
                                strSQL.AppendLine("and BuildingSites.Description like '%' + @Description + '%' ")
                                command.Parameters.AddWithValue("@Description", searchParams.Description)
                            End If
                            If searchParams.StatusId > 0 Then
                                strSQL.AppendLine("and BuildingSites.StatusId = @StatusId ")
                                command.Parameters.AddWithValue("@StatusId", searchParams.StatusId)
                            End If
                            If IsNothing(searchParams.StatusIds) = False Then
                                If searchParams.StatusIds.Count > 0 Then
                                    strSQL.AppendLine("and BuildingSites.StatusId in (" & String.Join(",", searchParams.StatusIds) & ") ")
                                End If
                            End If
                            If IsNothing(searchParams.JobCode) = False AndAlso searchParams.JobCode.Length > 0 Then
                                strSQL.AppendLine("and JobCode like '%' + @JobCode + '%' ")
                                command.Parameters.AddWithValue("@JobCode", searchParams.JobCode)
                            End If
                            If IsNothing(searchParams.REL) = False AndAlso searchParams.REL.Length > 0 Then
                                strSQL.AppendLine("and REL like '%' + @REL + '%' ")
                                command.Parameters.AddWithValue("@REL", searchParams.REL)
                            End If
                            If IsNothing(searchParams.ContractCode) = False AndAlso searchParams.ContractCode.Length > 0 Then
                                strSQL.AppendLine("and ContractCode like '%' + @ContractCode + '%' ")
                                command.Parameters.AddWithValue("@ContractCode", searchParams.ContractCode)
                            End If
                            ' Unlike Load, start and end are tested separately here, with no
                            ' overlap logic: a site must start on or after the start and end on or
                            ' before the end.
                            If IsNothing(searchParams.StartDate) = False Then
                                strSQL.AppendLine("and StartDate >= @startDate ")
                                command.Parameters.AddWithValue("@startDate", searchParams.StartDate)
                            End If
                            If IsNothing(searchParams.EndDate) = False Then
                                strSQL.AppendLine("and EndDate <= @endDate ")
                                command.Parameters.AddWithValue("@endDate", searchParams.EndDate)
                            End If
                            If IsNothing(searchParams.UserRoles) = False Then
                                If searchParams.UserRoles.Count > 0 Then
                                    ' Limits rows to the listed roles, working on the RoleId
                                    ' carried by each row.
                                    strSQL.AppendLine("and roleid in (" & String.Join(",", searchParams.UserRoles) & ") ")
                                End If
                            End If
                            If searchParams.WorkCenterId > 0 Then
                                strSQL.AppendLine("and BuildingSites.WorkCenterId = @WorkCenterId ")
                                command.Parameters.AddWithValue("@WorkCenterId", searchParams.WorkCenterId)
                            End If
                        End If
                    End If
                    Dim outvalue As New Guid
                    Guid.TryParse(If(token, ""), outvalue)
                    Dim usrId As Integer = GetUserId(outvalue)
                    ' Always added, whatever the search parameters, so only rows tied to the
                    ' token's user are returned.
                    strSQL.AppendLine("and UserId = @usrId ")
                    command.Parameters.AddWithValue("@usrId", usrId)
                    command.CommandText = AddPagination(strSQL.ToString, orderBy, pagination)

                    Using reader As SqlClient.SqlDataReader = command.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                Dim bs As New BuildingSite
                                result = bs.Compile(reader)
                                If result.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return result
                                End If

                                result = bs.LoadStatusDescription
                                If result.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return result
                                End If
                                result = bs.LoadWorkcenter
                                If result.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return result
                                End If
                                ' Loads operators for this user and only the role on the current
                                ' row.
                                result = bs.LoadOperators(usrId, New List(Of Integer) From {CInt(reader("RoleId"))})
                                If result.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then
                                    Return result
                                End If
                                bs.CalendarDatesCounter = CInt(reader("CalendarDatesCounter"))
                                ' A count of one or more converts to True, and zero to False.
                                bs.InProgressCalendarDateActivity = CBool(reader("InProgressCalendarDateActivity"))
                                Items.Add(bs)
                                TotalItems = "0" & reader("totalRecords")
                            End While
                        Else
                            TotalItems = 0
                        End If
                        Page = pagination.Page
                        PageSize = pagination.PageSize

                    End Using

                    'Sorting on active activity and last activity 
                    If Me.Items.Count > 0 Then
                        ' Defaults to 1. OperatorRecent, when present, sets how many recent sites
                        ' are promoted, and values below 1 are raised to 1. For example, 0 gives
                        ' top (1) and 3 gives top (3).
                        Dim limitResult As Integer = 1
                        If IsNothing(searchParams) = False AndAlso IsNothing(searchParams.OperatorRecent) = False Then
                            limitResult = searchParams.OperatorRecent
                            If limitResult < 1 Then
                                limitResult = 1
                            End If
                        End If

                        strSQL.Clear()
                        ' For each site and InProgress value, finds the user's latest DateFrom and
                        ' keeps the newest N pairs. A site with both in-progress and other entries
                        ' can therefore appear twice.
                        strSQL.AppendLine("select  top (" & limitResult & ") BuildingSiteId, InProgress from ( ")
                        strSQL.AppendLine("SELECT distinct dbo.BuildingSites.BuildingSiteId, max(dbo.CalendarDates.DateFrom) as DateFrom, dbo.CalendarDates.InProgress ")
                        strSQL.AppendLine("FROM dbo.BuildingSites INNER JOIN dbo.CalendarDates ON dbo.BuildingSites.BuildingSiteId = dbo.CalendarDates.BuildingSiteId ")
                        strSQL.AppendLine("WHERE (dbo.CalendarDates.UserId = @usrId) ")
                        strSQL.AppendLine("group by BuildingSites.BuildingSiteId, CalendarDates.InProgress ")
                        strSQL.AppendLine(") k ")
                        strSQL.AppendLine("ORDER BY DateFrom desc ")
                        ' The command is reused, so the paging query's parameters are dropped and
                        ' only @usrId is bound again.
                        command.Parameters.Clear()
                        command.Parameters.AddWithValue("@usrId", usrId)
                        command.CommandText = strSQL.ToString
                        Dim lastActivity As New List(Of Tuple(Of Integer, Boolean))
                        Using reader As SqlClient.SqlDataReader = command.ExecuteReader()
                            If reader.HasRows Then
                                While reader.Read()
                                    lastActivity.Add(Tuple.Create(Of Integer, Boolean)(CInt(reader("BuildingSiteId")), CBool(reader("InProgress"))))
                                End While
                            End If
                        End Using

                        If lastActivity.Count > 0 Then
                            ' The list arrives newest first and is reversed, so the newest site is
                            ' moved last and ends at the front.
                            lastActivity.Reverse()

                            For Each activity In lastActivity

                                'MOVE FIRST LAST BS AS FIRST POSITION
                                Items = Items.OrderBy(Function(x) x.Id <> activity.Item1).ToList


                                ' Sets the in-progress flag even if the counter query reported
                                ' none, since this activity query marks it as running.
                                If activity.Item2 = True Then 'IN PROGRESS
                                    'MarkAs INCONTEXT Last BS
                                    Dim last As BuildingSite = Items.Find(Function(x As BuildingSite) x.Id = activity.Item1)
                                    ' Find returns Nothing for a site outside the current page or
                                    ' the filters, and that case is skipped.
                                    If last IsNot Nothing Then
                                        last.InProgressCalendarDateActivity = True
                                    End If
                                End If
                            Next

                        End If
                    End If

                End Using

            End Using


        Catch ex As Exception
            ' Any failure in either query is stored in result; Items keeps the rows added before
            ' it and any reordering already done.
            result.SetFromException(ex)
        End Try

        Return result

    End Function
End Class
