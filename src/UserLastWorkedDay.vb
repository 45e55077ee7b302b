' Finds a user's most recent counted calendar day up to today, sums the time worked on it and
' classifies it as no day, half day or full day. Load(token) resolves the user id from a token and
' delegates to Load(), which needs UserId above zero. The SQL first picks the start date of the
' latest counted entry at a building site. It then totals the hours and minutes of counted entries
' from that date, measuring in-progress entries up to the current time.
Imports System.Data.SqlClient
Imports SSTools.LogHelper
Imports System.Runtime.Serialization
Imports CALTADEX.Engine.SettingsManager

<System.Runtime.Serialization.DataContract()> _
Public Class UserLastWorkedDay

    <System.Runtime.Serialization.DataMember()> Public Property UserId As Integer = 0
    <System.Runtime.Serialization.DataMember()> Public Property LastWorkedDay As Date? = Nothing
    ''' <summary>
    ''' Holds rounded 0, 4 or 8 hour buckets summed over the result rows. Load adds to it without
    ''' resetting it first.
    ''' </summary>
    Private Property TotalWorkedHours As Integer = 0
    <System.Runtime.Serialization.DataMember()> Public Property DailyWorkedMinutes As Integer = 0
    <DataMember()> Property WorkedTime As String = "-"
    <DataMember()> Public Property Duration As Calendar.CalendarDate.DurationEnum = Calendar.CalendarDate.DurationEnum.NA

    ''' <summary>
    ''' A missing or malformed token is not rejected here: GetUserId decides the id, and Load() then
    ''' refuses any id that is not above zero.
    ''' </summary>
    Public Function Load(token As String) As SSTools.LogHelper.ResponseInfo
        Dim rt As New ResponseInfo
        Try
            Dim tokenGuid As New System.Guid
            Guid.TryParse(If(token, ""), tokenGuid)
            Me.UserId = GlobalFunctions.GetUserId(tokenGuid)
            Return Load()
        Catch ex As Exception
            rt.SetFromException(ex)
            Return rt
        End Try
    End Function


    Public Function Load() As SSTools.LogHelper.ResponseInfo
        Dim rt As New ResponseInfo
        ' Fails with InternalServerError and no description when no user id has been set.
        If Me.UserId <= 0 Then
            rt.StatusCode = EnumResponseInfo_StatusCode.InternalServerError
            Return rt
        End If
        Dim cmdText As New Text.StringBuilder
        Try
            ' If the user has no qualifying entry, @tdate is null, the next query returns no rows,
            ' and Duration ends as NA.
            cmdText.AppendLine("
declare @tdate as Date;

set @tdate = (select top(1) cast(DateFrom as Date) 
from [dbo].[CalendarDates] 
where datefrom <= @dt 
    and BuildingSiteId is not null 
    and userId = @id 
    and DateCategoryId = @counted
order by datefrom desc); 
")
            ' Rows are grouped by calendar date over a window that reaches exactly midnight of the
            ' next day, so an entry starting then forms a second row. DATEDIFF counts unit
            ' boundaries crossed, so 08:50 to 09:10 counts as 1 hour.
            cmdText.AppendLine("
select 
    cast(DateFrom as Date) as LastWorkedDay
    , sum(DATEDIFF(HOUR, datefrom, case when [InProgress] = 1 then getdate() else dateto end)) as WorkedHours
    , sum(DATEDIFF(MINUTE, datefrom, case when [InProgress] = 1 then getdate() else dateto end)) as WorkedMinutes 
From CalendarDates 
where 
    DateFrom between @tdate and DATEADD(DAY, 1, @tdate) 
    And userId = @id 
    and DateCategoryId = @counted
group by cast(DateFrom as Date)
order by LastWorkedDay desc 
")

            Using conn As New SqlClient.SqlConnection(SettingsManager.ConnectionStrings.CALTADEX2_0)
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(cmdText.ToString, conn)
                    Dim dtn As Date = Now
                    cmd.Parameters.AddWithValue("@counted", Calendar.CalendarDateCategory.CategoryEnum.Counted)
                    cmd.Parameters.AddWithValue("@id", Me.UserId)
                    cmd.Parameters.AddWithValue("@df", New Date(dtn.Year, dtn.Month, dtn.Day, 0, 0, 0))
                    ' The end of the current local day on the application server, so entries
                    ' starting later today still qualify for @tdate.
                    cmd.Parameters.AddWithValue("@dt", New Date(dtn.Year, dtn.Month, dtn.Day, 23, 59, 59))
                    cmd.CommandText = cmdText.ToString
                    Using dr = cmd.ExecuteReader
                        While dr.Read
                            ' Each row overwrites these fields; with rows in descending date
                            ' order, the @tdate row is read last and its values remain.
                            Me.DailyWorkedMinutes = dr("WorkedMinutes")
                            Me.LastWorkedDay = dr("LastWorkedDay")
                            Dim TotalHours As Integer = Integer.Parse(dr("WorkedHours"))
                            ' Example: 3 hours add 4 and 5 hours add 8, so two rows of 3 and 5
                            ' hours give a total of 12.
                            If TotalHours < 1 Then

                                Me.TotalWorkedHours = Me.TotalWorkedHours + 0

                            ElseIf (TotalHours >= 1 AndAlso TotalHours <= 4) Then

                                Me.TotalWorkedHours = Me.TotalWorkedHours + 4

                            ElseIf TotalHours > 4 Then

                                Me.TotalWorkedHours = Me.TotalWorkedHours + 8

                            End If
                        End While
                    End Using
                End Using
            End Using

            ' Because the totals are multiples of 4, 0 gives NA, 4 gives HalfDay, and 8 or more
            ' (such as 12) gives FullDay.
            If Me.TotalWorkedHours < 1 Then

                Me.Duration = Calendar.CalendarDate.DurationEnum.NA

            ElseIf Me.TotalWorkedHours >= 1 And Me.TotalWorkedHours <= 4 Then

                Me.Duration = Calendar.CalendarDate.DurationEnum.HalfDay

            Else

                Me.Duration = Calendar.CalendarDate.DurationEnum.FullDay

            End If

        Catch ex As Exception
            ' An exception after some rows were read leaves the fields set from those rows.
            rt.SetFromException(ex)
        End Try
        Return rt
    End Function

End Class
