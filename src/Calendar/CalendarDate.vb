Option Explicit On
Imports System.Runtime.Serialization
Imports SSTools
Namespace Calendar
''' <summary>
''' Maps one row of the CalendarDates table, together with its date type, category and building
''' site, and handles loading it, checking who may edit it, saving it with a per-day limit, deleting
''' it and running the empty-days procedure.
''' </summary>
<DataContract()> Public Class CalendarDate

    ''' <summary>
    ''' Values of 0 or less mean the entry is not stored yet: Load and DeleteCalendarDate reject
    ''' them, and SetCalendarDate inserts instead of updating.
    ''' </summary>
    <DataMember()> Public Property Id As Integer 'dateId
    <DataMember()> Public Property Description As String
    <DataMember()> Public Property UserId As Integer
    ''' <summary>
    ''' Nullable, but CompileDateAndType, CheckEditDate and both SetCalendarDate overloads read
    ''' DateFrom.Value, so most paths need it set.
    ''' </summary>
    <DataMember()> Public Property DateFrom As Date?
    <DataMember()> Public Property DateTo As Date?
    <DataMember()> Public Property FullDay As Boolean
    ''' <summary>
    ''' Only filled when reading; on insert the current time is stored instead, and an update leaves
    ''' the column as it is.
    ''' </summary>
    <DataMember()> Public Property InsertDate As Date?
    ''' <summary>
    ''' A NULL column becomes 0 here, because Nothing converts to 0 for an Integer.
    ''' </summary>
    <DataMember()> Public Property InsertUserId As Integer
    <DataMember()> Public Property Type As New CalendarDateType
    ''' <summary>
    ''' Chosen by CompileDateAndType from the whole-hour length of the entry; the value is never
    ''' read back from the database.
    ''' </summary>
    Public Enum DurationEnum
        NA = 10
        HalfDay = 20
        FullDay = 30
    End Enum
    <DataMember()> Property Duration As DurationEnum = DurationEnum.NA
    ''' <summary>
    ''' Holds the whole-hour count computed by DateDiff, so it carries no fraction even after the
    ''' two-decimal rounding.
    ''' </summary>
    <DataMember()> Public Property HoursDuration As Decimal
    ''' <summary>
    ''' An Id of 0 means no site: Load then skips the site query, and SetCalendarDate stores NULL.
    ''' </summary>
    <DataMember()> Public Property BuildingSite As BuildingSite
    <DataMember()> Public Property InProgress As Boolean = False
    <DataMember()> Public Property Category As CalendarDateCategory
    ''' <summary>
    ''' Written only by the INSERT; the UPDATE statement leaves RoleId unchanged.
    ''' </summary>
    <DataMember()> Public Property RoleId As Integer = 0
    ''' <summary>
    ''' Set only by CheckEditDate; SetCalendarDate(token) decides whether to save from this flag.
    ''' </summary>
    <DataMember()> Public Property CanEdit As Boolean = False
    ''' <summary>
    ''' Creates the nested objects so that CompileDateAndType and Load can assign their Id and
    ''' Description members directly without null checks.
    ''' </summary>
    Sub New()
        Me.Type = New CalendarDateType
        Me.BuildingSite = New BuildingSite
        Me.Category = New CalendarDateCategory
    End Sub
    ''' <summary>
    ''' Copies the reader's current row into this object, and expects the DateTypeId,
    ''' DateTypeDescription, DateCategoryId and CategoryDescription aliases produced by Load's
    ''' query. Any failure, such as a NULL in a column assigned without a DBNull check, is caught
    ''' and returned in the ResponseInfo. The fields assigned before the failure keep their new
    ''' values.
    ''' </summary>
    Public Function CompileDateAndType(ByVal dr As SqlClient.SqlDataReader) As LogHelper.ResponseInfo
        Dim ri As New LogHelper.ResponseInfo
        Try
            Id = dr("dateId")
            Description = dr("Description")
            UserId = dr("UserId")
            DateFrom = dr("DateFrom")
            DateTo = dr("DateTo")
            FullDay = dr("FullDay")
            ' A NULL insert date becomes a null Date? rather than throwing on conversion.
            InsertDate = If(IsDBNull(dr("InsertDate")), Nothing, dr("InsertDate"))
            InsertUserId = If(IsDBNull(dr("InsertUserId")), Nothing, dr("InsertUserId"))
            Type.Id = dr("DateTypeId")
            Type.Description = "" & dr("DateTypeDescription")
            ' A NULL site becomes Id 0, which Load then treats as no building site.
            Me.BuildingSite.Id = If(IsDBNull(dr("BuildingSiteId")), Nothing, dr("BuildingSiteId"))
            InProgress = dr("InProgress")
            Category.Id = dr("DateCategoryId")
            Category.Description = dr("CategoryDescription")
            RoleId = If(IsDBNull(dr("RoleId")), 0, dr("RoleId"))
            Dim intDuration As Long
            ' An entry still in progress is measured from its start to the current time, because
            ' its stored end is not used here.
            If InProgress Then
                intDuration = DateDiff(DateInterval.Hour, DateFrom.Value, Now)
            Else
                intDuration = DateDiff(DateInterval.Hour, DateFrom.Value, DateTo.Value)
            End If
            HoursDuration = Math.Round(CDec(intDuration), 2)
            ' Worked examples: 08:00–08:40 gives 0 hours and NA, 08:00–12:30 gives 4 hours and
            ' HalfDay, and 08:00–13:00 gives 5 hours and FullDay.
            If intDuration < 1 Then
                Duration = DurationEnum.NA
            ElseIf intDuration >= 1 And intDuration <= 4 Then 'DA 1 a 4 ore si considera mezza giornata
                Duration = DurationEnum.HalfDay
            Else
                Duration = DurationEnum.FullDay
            End If
            'If pi 4 si considera full day
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function
    ''' <summary>
    ''' Sets Id before loading, so Id keeps the new value even when the load fails.
    ''' </summary>
    Public Function Load(ByVal dateId As Integer) As LogHelper.ResponseInfo
        Id = dateId
        Return Load()
    End Function
    ''' <summary>
    ''' Runs two queries on one connection: first the entry with its type and category, then, if the
    ''' entry names a site, that site's descriptions and day counts. The returned status is the last
    ''' one set, so a missing site row overrides a successful entry read.
    ''' </summary>
    Public Function Load() As LogHelper.ResponseInfo
        Dim ri As New LogHelper.ResponseInfo
        Try
            If Id <= 0 Then
                ri.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                ri.StatusDescription = "Id non valido"
                Return ri
            End If
            Dim sb As New Text.StringBuilder
            ' Selects all CalendarDates columns plus aliased type and category columns; with the
            ' outer joins, a missing type or category yields NULLs rather than dropping the row.
            sb.AppendLine("select dbo.CalendarDates.*
                                        , dbo.CalendarDatesType.DateTypeId AS DateTypeId, dbo.CalendarDatesType.Description AS DateTypeDescription 
                                        , dbo.CalendarDatesCategories.DateCategoryId AS DateCategoryId, dbo.CalendarDatesCategories.Description AS CategoryDescription ")
            sb.AppendLine("FROM dbo.CalendarDates 
                                    LEFT OUTER JOIN dbo.CalendarDatesType ON dbo.CalendarDates.DateTypeId = dbo.CalendarDatesType.DateTypeId 
                                    Left OUTER JOIN dbo.CalendarDatesCategories On dbo.CalendarDates.DateCategoryId = dbo.CalendarDatesCategories.DateCategoryId ")
            sb.AppendLine("where DateId = @id ")
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cm As New SqlClient.SqlCommand(sb.ToString, cn)
                    cm.Parameters.AddWithValue("@id", Id)
                    cm.CommandText = sb.ToString
                    Using dr = cm.ExecuteReader
                        ' With no matching row the object keeps its earlier values, apart from Id,
                        ' and an error status is returned.
                        If dr.HasRows Then
                            ' Each row read replaces ri, so only the result of the last row
                            ' survives.
                            While dr.Read
                                ri = CompileDateAndType(dr)
                            End While
                        Else
                            ri.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            ri.StatusDescription = "Attività non trovata"
                        End If
                    End Using
                    ' The first reader is closed by its Using block before this point, which is
                    ' needed because a connection can serve only one open reader at a time here.
                    ' The command is reused, so the earlier @id parameter stays attached alongside
                    ' the new one.
                    If BuildingSite.Id > 0 Then
                        cm.CommandText = "
Select 
    description, 
    DescriptionShort,
    [AvailableDays]
    ,[SpentDays] 
from buildingsites 
where buildingsiteid = @bsid
"
                        cm.Parameters.AddWithValue("bsid", BuildingSite.Id)
                        Using dr = cm.ExecuteReader
                            If dr.HasRows Then

                                While dr.Read
                                    BuildingSite.Description = dr("description")
                                    BuildingSite.DescriptionShort = dr("DescriptionShort")
                                    ' CDbl turns the database numeric values into Double for the
                                    ' site's day counters.
                                    BuildingSite.AvaiableDays = CDbl(dr("AvailableDays"))
                                    BuildingSite.SpentDays = CDbl(dr("SpentDays"))
                                End While
                            Else
                                ' Overwrites whatever status CompileDateAndType returned.
                                ri.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                                ri.StatusDescription = "Attività non trovata"
                            End If
                        End Using
                    End If
                End Using
            End Using
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function
    ''' <summary>
    ''' Decides CanEdit from the entry's start date and the user's permissions, and returns denial
    ''' text in svar.Text. When DateFrom is null nothing is checked, and CanEdit keeps its current
    ''' value, False by default.
    ''' </summary>
    Public Function CheckEditDate(ByVal token As String) As SSToolsVariable
        Dim svar As New SSToolsVariable
        Try
            If Not IsNothing(DateFrom) Then
                Dim g As New Guid
                ' An unparsable or null token leaves g as Guid.Empty, and the user lookup runs
                ' with that value.
                Guid.TryParse(If(token, ""), g)
                Dim user As New User
                Dim loggedUserId As Integer = GlobalFunctions.GetUserId(g)
                svar.Status = user.GetUserId(g.ToString)
                ' Replaces the status from GetUserId, so only the permission-load status reaches
                ' the caller.
                svar.Status = user.LoadPermissions

                ' Entries starting today count as past ones here.
                If DateFrom.Value.Date <= Now.Date Then 'prima di oggi
                    If user.HasPermission("EDIT_ALL_PERIOD_CALENDARDATES") Then
                        Me.CanEdit = True
                    ElseIf CInt(Now.Subtract(DateFrom.Value).TotalDays) > 7 Then
                        Me.CanEdit = False
                        svar.Text = "Non hai i permessi per modificare un'attività più vecchia di 7 giorni."
                    Else
                        Me.CanEdit = True

                    End If
                Else 'attività futura
                    If user.HasPermission("EDIT_ALL_PERIOD_CALENDARDATES") Then
                        Me.CanEdit = True
                    Else
                        Me.CanEdit = False
                        svar.Text = "Non hai i permessi per modificare un'attività futura."
                        ' Future entries of the Permit type stay editable without the permission,
                        ' so users can still file such requests ahead of time.
                        If Not IsNothing(Type) AndAlso Type.Id = CalendarDateType.DateTypeEnum.Permit AndAlso DateFrom.Value.Date > Now.Date Then 'ferie futura
                            'permetto modifica ad utenti per la richiesta delle ferie
                            Me.CanEdit = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            svar.Status.SetFromException(ex)
        End Try
        Return svar
    End Function
    ''' <summary>
    ''' Saves only when CheckEditDate returns OK and sets CanEdit. Counted-category entries must
    ''' also pass a per-day limit: a booking may not add a third distinct building site among the
    ''' user's counted entries in the covered range. Every successful path ends in the parameterless
    ''' SetCalendarDate.
    ''' </summary>
    Public Function SetCalendarDate(ByVal token As String) As LogHelper.ResponseInfo
        Dim ri As New LogHelper.ResponseInfo
        Dim svar As SSToolsVariable = CheckEditDate(token)
        If svar.Status.StatusCode = LogHelper.EnumResponseInfo_StatusCode.OK Then
            If Me.CanEdit Then
                If Category.Id = CalendarDateCategory.CategoryEnum.Counted Then 'conta nel limite di 2 attività per volta.
                    Dim clist As New CalendarDatesList
                    ' Loads the user's entries from the start date at midnight through 23:59 of
                    ' the end date, so both boundary days are covered whole.
                    clist.Load(New CalendarDatesList_SearchParameters With
                           {
                               .DateFrom = DateFrom.Value.Date,
                                .DateTo = DateTo.Value.Date.AddHours(23).AddMinutes(59),
                                .UserIds = {UserId}.ToList
                           })
                    Dim lst = clist.Items.Where(Function(x) x.Category.Id = CalendarDateCategory.CategoryEnum.Counted).ToList
                    Dim full As Integer = 0
                    ' Other sites booked that day: an entry for a site already booked keeps the count.
                    Dim otherSites = lst.Where(Function(x) x.BuildingSite.Id <> BuildingSite.Id).GroupBy(Function(x) x.BuildingSite.Id).ToList.Count
                    ' An existing entry already found in the range is saved without the limit
                    ' check, so editing it never trips the limit it already counts toward.
                    If Me.Id > 0 Then
                        For Each d In lst
                            If d.Id = Me.Id Then
                                Return SetCalendarDate()
                            End If
                        Next
                        'nuova data da inserire
                        If otherSites >= 2 Or full >= 8 Then
                            ri.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            ri.StatusDescription = "In questa giornata è stato raggiunto il limite di attività conteggiate"
                        Else
                            Return SetCalendarDate()
                        End If

                    Else 'nuova data da inserire
                        If otherSites >= 2 Or full >= 8 Then 'max 2 commesse in giornata

                            ri.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            ri.StatusDescription = "In questa giornata è stato raggiunto il limite di attività conteggiate"
                        Else
                            Return SetCalendarDate()
                        End If
                    End If
                Else
                    ' Entries outside the counted category skip the limit entirely.
                    Return SetCalendarDate()
                End If
            Else
                ' The denial text written by CheckEditDate is returned as the error description.
                ri.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                ri.StatusDescription = svar.Text
            End If
        Else
            ri = svar.Status
        End If
        Return ri
    End Function
    ''' <summary>
    ''' Inserts when Id is 0 or less and updates otherwise, then recalculates the building-site work
    ''' time for the user on the start date. The returned status comes from that recalculation, and
    ''' a failure in either step is caught into ri.
    ''' </summary>
    Public Function SetCalendarDate() As LogHelper.ResponseInfo
        Dim ri As New LogHelper.ResponseInfo
        Dim sb As New Text.StringBuilder
        Try
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cm As New SqlClient.SqlCommand("", cn)
                    If Id <= 0 Then
                        sb.AppendLine("INSERT INTO [dbo].[CalendarDates] ")
                        sb.AppendLine("([Description],[UserId],[DateFrom],[DateTo],[FullDay],[InsertDate],[InsertUserId],[DateTypeId],[BuildingSiteId],[inProgress],[DateCategoryId],[RoleId]) ")
                        sb.AppendLine("VALUES ")
                        sb.AppendLine("(@Description,@UserId,@DateFrom,@DateTo,@FullDay,@InsertDate,@InsertUserId,@DateTypeId,@BuildingSiteId,@inProgress,@DateCategoryId,@RoleId); ")
                        ' ExecuteScalar reads this value back as the new Id; it arrives as a
                        ' decimal and is narrowed to Integer by implicit conversion.
                        sb.AppendLine("SELECT @@IDENTITY; ")
                    Else
                        sb.AppendLine("UPDATE [dbo].[CalendarDates] ")
                        sb.AppendLine("SET ")
                        sb.AppendLine("[Description] = @Description ")
                        ' The update changes the dates only when they are set. An insert always
                        ' names @DateFrom and @DateTo, so it needs both dates, since their
                        ' parameters are added only when present.
                        If DateFrom.HasValue Then sb.AppendLine(",[DateFrom] = @DateFrom ")
                        If DateTo.HasValue Then sb.AppendLine(",[DateTo] = @DateTo ")
                        sb.AppendLine(",[FullDay] = @FullDay ")
                        ' The update keeps InsertUserId, or fills it from the row's own UserId
                        ' when NULL; the @InsertUserId parameter only matters for inserts.
                        sb.AppendLine(",[InsertUserId] = case when InsertUserId is null then [UserId] else InsertUserId end ")
                        sb.AppendLine(",[DateTypeId] = @DateTypeId ")
                        sb.AppendLine(",[BuildingSiteId] = @BuildingSiteId ")
                        sb.AppendLine(",[inProgress] = @inProgress ")
                        sb.AppendLine(",[DateCategoryId] = @DateCategoryId ")
                        sb.AppendLine("where DateId = @DateId ")
                        ' The @DateId parameter is needed only by the UPDATE text.
                        cm.Parameters.AddWithValue("@DateId", Id)
                    End If

                    cm.Parameters.AddWithValue("@Description", Description)
                    cm.Parameters.AddWithValue("@UserId", UserId)
                    If DateFrom.HasValue Then cm.Parameters.AddWithValue("@DateFrom", DateFrom.Value)
                    If DateTo.HasValue Then cm.Parameters.AddWithValue("@DateTo", DateTo.Value)
                    cm.Parameters.AddWithValue("@FullDay", FullDay)
                    ' On update this parameter is sent but not referenced, like @UserId,
                    ' @InsertUserId and @RoleId, so those columns do not change.
                    cm.Parameters.AddWithValue("@InsertDate", Now)
                    cm.Parameters.AddWithValue("@InsertUserId", InsertUserId)
                    cm.Parameters.AddWithValue("@DateTypeId", Type.Id)
                    ' A missing object or an Id of 0 or less stores NULL, which is the case Load
                    ' and DeleteCalendarDate read back as 0.
                    cm.Parameters.AddWithValue("@BuildingSiteId", If(Me.BuildingSite IsNot Nothing AndAlso BuildingSite.Id > 0, BuildingSite.Id, DBNull.Value))
                    If IsNothing(InProgress) Then InProgress = False
                    cm.Parameters.AddWithValue("@inProgress", InProgress)
                    cm.Parameters.AddWithValue("@DateCategoryId", Category.Id)
                    cm.Parameters.AddWithValue("@RoleId", RoleId)
                    cm.CommandText = sb.ToString
                    If Id > 0 Then
                        cm.ExecuteNonQuery()
                    Else
                        ' For an insert, the returned identity becomes this object's Id, so later
                        ' calls update the same row.
                        Id = cm.ExecuteScalar
                    End If
                    ' Uses only the date part of the start, so a multi-day entry triggers the
                    ' work-time recalculation for its first day alone.
                    Dim BuildingSiteWorkUserTime As New BuildingSiteWorkUserTime With
                                                    {
                                                        .BuildingSiteId = BuildingSite.Id,
                                                        .UserId = UserId,
                                                        .WorkDate = DateFrom.Value.Date
                                                    }
                    ri = BuildingSiteWorkUserTime.SetBuildingSiteWorkUserTime
                End Using
            End Using
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try

        Return ri
    End Function
    ''' <summary>
    ''' Reads the row's site, user and day before deleting it, so the site's work time can be
    ''' recalculated once the row is gone. If no row matches, the delete affects nothing and the
    ''' default status is returned.
    ''' </summary>
    Public Function DeleteCalendarDate() As LogHelper.ResponseInfo
        Dim ri As New LogHelper.ResponseInfo
        If Id <= 0 Then
            ri.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
            ri.StatusDescription = "Id non valido"
            Return ri
        End If
        Try
            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cm As New SqlClient.SqlCommand("", cn)
                    ' The cast drops the time of day, giving the same day value that
                    ' SetCalendarDate passes.
                    cm.CommandText = "
select
    BuildingSiteId,
    UserId,
    cast(Datefrom as date) as workDate
FROM [dbo].[CalendarDates] 
where DateId = @DateId
"
                    cm.Parameters.AddWithValue("@DateId", Id)
                    Dim BuildingSiteWorkUserTime As New BuildingSiteWorkUserTime
                    ' The reader must be closed before the delete runs on the same connection; the
                    ' reused command keeps its @DateId parameter.
                    Using dr = cm.ExecuteReader
                        If dr.HasRows Then
                            While dr.Read
                                With BuildingSiteWorkUserTime
                                    .BuildingSiteId = If(IsDBNull(dr("BuildingSiteId")), 0, dr("BuildingSiteId"))
                                    .UserId = dr("UserId")
                                    .WorkDate = dr("workDate")
                                End With
                            End While
                        End If
                    End Using
                    cm.CommandText = "
delete FROM [dbo].[CalendarDates]
where DateId = @DateId 
"
                    cm.ExecuteNonQuery()
                    ' Entries without a building site need no recalculation, so ri then stays at
                    ' its default status.
                    If BuildingSiteWorkUserTime.BuildingSiteId > 0 Then
                        ri = BuildingSiteWorkUserTime.SetBuildingSiteWorkUserTime
                    End If
                End Using
            End Using
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function
    ''' <summary>
    ''' Runs the spFillEmptyDays procedure and returns its return value as text in
    ''' StatusDescription.
    ''' </summary>
    Public Shared Function FillEmptyDaysSP() As LogHelper.ResponseInfo
        Dim ri As New LogHelper.ResponseInfo
        Try
            Dim sb As New Text.StringBuilder
            sb.AppendLine("
DECLARE	@return_value int

EXEC	@return_value = [dbo].[spFillEmptyDays]

SELECT	'ReturnValue' = @return_value;
")

            Using cn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                cn.Open()
                Using cm As New SqlClient.SqlCommand(sb.ToString, cn)
                    cm.CommandText = sb.ToString
                    ' Ten minutes gives 600 seconds, converted from Double to the Integer timeout.
                    cm.CommandTimeout = TimeSpan.FromMinutes(10).TotalSeconds
                    Using dr = cm.ExecuteReader
                        If dr.HasRows Then
                            While dr.Read

                                ' The concatenation turns the returned value into a string before
                                ' it is stored.
                                ri.StatusDescription = "" & dr("ReturnValue")
                            End While
                        Else
                            ' A batch that yields no rows is reported as an error.
                            ri.StatusCode = LogHelper.EnumResponseInfo_StatusCode.InternalServerError
                            ri.StatusDescription = "no rows executing sp"
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ri.SetFromException(ex)
        End Try
        Return ri
    End Function
End Class
End Namespace
