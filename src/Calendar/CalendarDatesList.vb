' Loads calendar entries from the CalendarDates table, reduces each day's entries to one display
' type, and renders a strip of day cells as HTML. Load is the entry point. It builds a filtered
' SELECT and fills Items row by row. It then calls CalculateDayRepresentation, which reads Items
' and BuildingSiteId to fill DayRepresentation, and last GenerateCubeCalendarHtml, which reads
' DayRepresentation to fill HtmlCubeCalendar. Each step consumes state left on the instance by the
' one before, so the order matters. Load and both private steps report failures through a
' ResponseInfo instead of letting exceptions escape.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports SSTools
Imports SSTools.LogHelper
Imports Newtonsoft.Json
Imports System.Net
Imports CALTADEX.Engine.SettingsManager

Namespace Calendar
    ''' <summary>
    ''' Holds the loaded entries plus two derived views of them: per-day display types and the HTML
    ''' day strip.
    ''' </summary>
    Public Class CalendarDatesList
        Implements IPaginationList(Of CalendarDate)

        ''' <summary>
        ''' Required by the pagination interface; no method in this class assigns it.
        ''' </summary>
        Public Property TotalItems As Integer Implements IPaginationList(Of CalendarDate).TotalItems
        Public Property Items As New List(Of CalendarDate) Implements IPaginationList(Of CalendarDate).Items
        ''' <summary>
        ''' One entry per distinct start date found in Items, sorted by date after calculation;
        ''' empty until CalculateDayRepresentation runs.
        ''' </summary>
        Public Property DayRepresentation As New List(Of CalendarDayRepresentation)
        ''' <summary>
        ''' Site treated as "this" site when splitting activity; while it is 0, activity on any site
        ''' is merged into the this-site total.
        ''' </summary>
        Public Property BuildingSiteId As Integer = 0
        ''' <summary>
        ''' Concatenated day-cell divs; stays empty unless Load received both date bounds.
        ''' </summary>
        Public Property HtmlCubeCalendar As String = ""

        Sub New()
            DayRepresentation = New List(Of CalendarDayRepresentation)
        End Sub

        ''' <summary>
        ''' Sums each day's entries into permit, this-site, other-site and not-counted totals, caps
        ''' overlapping halves, then maps the totals to one display type per day. Entries from the
        ''' same day are appended to DayRepresentation, which is never cleared here.
        ''' </summary>
        Private Function CalculateDayRepresentation() As ResponseInfo
            Dim res As New ResponseInfo
            Try
                ' Groups by the start date only, so an entry spanning several days counts toward
                ' its first day alone. An item with no DateFrom makes .Value throw, and the catch
                ' turns that into an error response.
                Dim dateGroups As Dictionary(Of DateTime, IEnumerable(Of CalendarDate)) = Items.GroupBy(Function(x) x.DateFrom.Value.Date).ToDictionary(Function(x) x.Key, Function(y) y.Select(Function(k) k))
                For Each dateGroup In dateGroups
                    Dim dayRep As CalendarDayRepresentation = New CalendarDayRepresentation
                    dayRep.Date = dateGroup.Key
                    dayRep.DayOfWeek = dayRep.Date.DayOfWeek
                    ' Day totals in days: 1 per full-day entry, 0.5 per half-day entry, 0 for NA.
                    Dim permit, buildingSite, buildingSiteOther, buildingSiteNC, otherNC As Double
                    permit = 0
                    buildingSite = 0
                    buildingSiteOther = 0
                    buildingSiteNC = 0
                    otherNC = 0
                    For Each dateItem In dateGroup.Value
                        Dim dayCount As Double = 0
                        ' Entries whose category is neither Counted nor NotCounted add nothing to
                        ' any total.
                        If dateItem.Category.Id = CalendarDateCategory.CategoryEnum.Counted Then
                            Select Case dateItem.Duration
                                Case CalendarDate.DurationEnum.NA
                                    dayCount += 0
                                Case CalendarDate.DurationEnum.FullDay
                                    dayCount += 1
                                Case CalendarDate.DurationEnum.HalfDay
                                    dayCount += 0.5
                            End Select
                            ' And evaluates both sides, so BuildingSite.Id is read even for permit
                            ' entries; every item therefore needs a BuildingSite object.
                            If dateItem.Type.Id = CalendarDateType.DateTypeEnum.BuildingSiteActivity And dateItem.BuildingSite.Id = BuildingSiteId Then
                                buildingSite += dayCount
                            ElseIf dateItem.Type.Id = CalendarDateType.DateTypeEnum.BuildingSiteActivity And dateItem.BuildingSite.Id <> BuildingSiteId Then
                                buildingSiteOther += dayCount
                            ElseIf dateItem.Type.Id = CalendarDateType.DateTypeEnum.Permit Then
                                permit += dayCount
                            End If
                        ElseIf dateItem.Category.Id = CalendarDateCategory.CategoryEnum.NotCounted Then
                            ' Same duration weights as the counted branch.
                            Select Case dateItem.Duration
                                Case CalendarDate.DurationEnum.NA
                                    dayCount += 0
                                Case CalendarDate.DurationEnum.FullDay
                                    dayCount += 1
                                Case CalendarDate.DurationEnum.HalfDay
                                    dayCount += 0.5
                            End Select
                            ' Not-counted site activity goes to otherNC whichever site it is on.
                            ' Not-counted permits land in the same permit total as counted ones.
                            If dateItem.Type.Id = CalendarDateType.DateTypeEnum.BuildingSiteActivity And dateItem.BuildingSite.Id = BuildingSiteId Then
                                otherNC += dayCount
                            ElseIf dateItem.Type.Id = CalendarDateType.DateTypeEnum.BuildingSiteActivity And dateItem.BuildingSite.Id <> BuildingSiteId Then
                                otherNC += dayCount
                            ElseIf dateItem.Type.Id = CalendarDateType.DateTypeEnum.Permit Then
                                permit += dayCount
                            End If
                        End If
                    Next
                    ' With no site singled out, other-site activity is counted as this site, e.g.
                    ' a full day on site 7 gives buildingSite=1 instead of buildingSiteOther=1.
                    If BuildingSiteId = 0 Then
                        buildingSite += buildingSiteOther
                        buildingSiteOther = 0
                    End If
                    ' The three caps run in order, and each pair at half a day or more becomes
                    ' exactly 0.5. Example: buildingSite=1, buildingSiteOther=0.5, permit=0.5 ends
                    ' with all three at 0.5. otherNC is never capped.
                    If buildingSite >= 0.5 And buildingSiteOther >= 0.5 Then
                        buildingSite = 0.5
                        buildingSiteOther = 0.5
                    End If
                    If buildingSite >= 0.5 And permit >= 0.5 Then
                        buildingSite = 0.5
                        permit = 0.5
                    End If
                    If permit >= 0.5 And buildingSiteOther >= 0.5 Then
                        permit = 0.5
                        buildingSiteOther = 0.5
                    End If

                    ' The first matching branch wins, so the order decides overlaps. Example:
                    ' permit=0.5, otherNC=0.5, the rest 0 fails every earlier test and reaches
                    ' NonCounted_With_Permit. Totals are multiples of 0.5, which doubles hold
                    ' exactly, so the = 0.5 tests are reliable.
                    If permit >= 1 Then
                        'Solo permesso
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.Permit_1
                    ElseIf buildingSite >= 1 Then
                        'Solo cantiere
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_1
                    ElseIf buildingSiteOther >= 1 Then
                        'Solo cantiere altro
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_Other_1
                    ElseIf permit = 0.5 And buildingSite = 0.5 Then
                        'Mezzo permesso e mezzo cantiere
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_With_Permit
                    ElseIf permit = 0.5 And buildingSiteOther = 0.5 Then
                        'Mezzo permesso e mezza in cantiere diverso 
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_Other_With_Permit
                    ElseIf buildingSiteOther = 0.5 And buildingSite = 0.5 Then
                        'meta' in cantiere e meta' altrove
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_With_Other
                    ElseIf permit = 0.5 And buildingSiteOther = 0 And buildingSite = 0 And otherNC = 0 Then
                        'mezzo permesso
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.Permit_05
                    ElseIf permit = 0 And buildingSiteOther = 0.5 And buildingSite = 0 And otherNC = 0 Then
                        'mezzo in cantiere altro
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_Other_05
                    ElseIf permit = 0 And buildingSiteOther = 0 And buildingSite = 0.5 And otherNC = 0 Then
                        'mezzo in questo cantiere
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_05
                    ElseIf permit = 0 And otherNC >= 1 And buildingSiteOther = 0 And buildingSite = 0 Then
                        'non conteggiato in altro cantiere tutto
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.NonCounted_1
                    ElseIf permit = 0 And otherNC = 0.5 And buildingSiteOther = 0 And buildingSite = 0 Then
                        'non conteggiato in altro cantiere mezza
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.NonCounted_05
                    ElseIf permit > 0 And otherNC >= 0.5 And buildingSiteOther = 0 And buildingSite = 0 Then
                        'non conteggiato in altro cantiere mezza e mezzo permesso
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.NonCounted_With_Permit
                    ElseIf permit = 0 And otherNC > 0 And buildingSiteOther > 0 And buildingSite = 0 Then
                        'non conteggiato in altro cantiere mezza e meta' in cantiere altrove
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.NonCounted_With_Other_05
                    ElseIf permit > 0 And otherNC > 0 And buildingSiteOther > 0 And buildingSite = 0 Then
                        'mezzo in cantiere altro e mezzo permesso e mezzo non conteggiato
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_Other_With_Permit
                    ElseIf permit = 0 And otherNC > 0 And buildingSiteOther = 0 And buildingSite > 0 Then
                        'mezzo in cantiere e mezzo non conteggiato
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.NonCounted_BS_05
                    ElseIf permit > 0 And otherNC > 0 And buildingSiteOther = 0 And buildingSite > 0 Then
                        'mezzo in cantiere e mezzo permesso
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_With_Permit
                    ElseIf permit = 0 And otherNC > 0 And buildingSiteOther > 0 And buildingSite > 0 Then
                        'mezzo cantiere e mezzo cantiere altro
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_With_Other
                    ElseIf permit > 0 And otherNC > 0 And buildingSiteOther > 0 And buildingSite > 0 Then
                        'mezzo altro e mezzo permesso 
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_With_Other
                    Else
                        ' Reached when no rule matches, e.g. all totals are zero because the day
                        ' holds only NA-duration entries.
                        dayRep.DisplayType = CalendarDayRepresentation.DisplayTypeEnum.NA
                    End If
                    DayRepresentation.Add(dayRep)
                Next
                ' Restores date order, since grouping keeps the order in which dates first appear
                ' in Items.
                DayRepresentation = DayRepresentation.OrderBy(Function(x) x.Date).ToList
            Catch ex As Exception
                ' A failure midway leaves the days added so far in DayRepresentation.
                res.SetFromException(ex)
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Runs the query described by filters, appends matching entries to Items, and then builds
        ''' the day representation and, when both bounds are given, the HTML strip. Items is not
        ''' cleared, so repeated calls on one instance add up.
        ''' </summary>
        Public Function Load(ByVal filters As CalendarDatesList_SearchParameters) As ResponseInfo
            Dim res As New ResponseInfo
            Try
                Using conn As New SqlConnection(ConnectionStrings.CALTADEX2_0)
                    Using cmd As New SqlCommand
                        cmd.Connection = conn

                        ' Inner joins drop any entry whose type or category id has no matching
                        ' row.
                        Dim strSQL As New StringBuilder
                        strSQL.AppendLine("SELECT")
                        strSQL.AppendLine(" dbo.CalendarDates.DateId")
                        strSQL.AppendLine(", dbo.CalendarDates.Description")
                        strSQL.AppendLine(", dbo.CalendarDates.UserId")
                        strSQL.AppendLine(", dbo.CalendarDates.DateFrom")
                        strSQL.AppendLine(", dbo.CalendarDates.DateTo")
                        strSQL.AppendLine(", dbo.CalendarDates.FullDay")
                        strSQL.AppendLine(", dbo.CalendarDates.InsertDate")
                        strSQL.AppendLine(", dbo.CalendarDates.InsertUserId")
                        strSQL.AppendLine(", dbo.CalendarDates.DateTypeId")
                        strSQL.AppendLine(", dbo.CalendarDates.BuildingSiteId")
                        strSQL.AppendLine(", dbo.CalendarDates.RoleId")
                        strSQL.AppendLine(", dbo.CalendarDatesType.Description AS DateTypeDescription")
                        strSQL.AppendLine(", dbo.CalendarDates.InProgress")
                        strSQL.AppendLine(", dbo.CalendarDatesCategories.DateCategoryId")
                        strSQL.AppendLine(", dbo.CalendarDatesCategories.Description as CategoryDescription")
                        strSQL.AppendLine(" FROM dbo.CalendarDates ")
                        strSQL.AppendLine(" INNER JOIN dbo.CalendarDatesType ON dbo.CalendarDates.DateTypeId = dbo.CalendarDatesType.DateTypeId")
                        strSQL.AppendLine(" INNER JOIN dbo.CalendarDatesCategories ON dbo.CalendarDates.DateCategoryId = dbo.CalendarDatesCategories.DateCategoryId")

                        ' Every clause starts with AND so it can follow the fixed "where 1=1"
                        ' appended later.
                        Dim whereClause As New StringBuilder
                        If (filters.DateFrom.HasValue AndAlso filters.DateFrom.HasValue) And (filters.DateTo.HasValue AndAlso filters.DateTo.HasValue) Then
                            ' With both bounds, a row matches if it starts inside the range or if
                            ' the range's start or end falls within the row's own span. Example:
                            ' range 10–20 matches a row spanning 5–12 through the @DateFrom
                            ' BETWEEN test.
                            whereClause.Append(" and ((datefrom >= @DateFrom and datefrom <= @DateTo) or (@DateFrom BETWEEN DateFrom AND DateTo or @DateTo BETWEEN DateFrom AND DateTo))")
                            With cmd
                                .Parameters.AddWithValue("@DateFrom", filters.DateFrom.Value)
                                .Parameters.AddWithValue("@DateTo", filters.DateTo.Value)
                            End With
                        Else
                            ' With one bound, the tests are one-sided: rows starting on or after
                            ' DateFrom, or rows ending on or before DateTo.
                            If filters.DateFrom.HasValue AndAlso filters.DateFrom.HasValue Then
                                whereClause.Append(" AND DateFrom >= @DateFrom")
                                With cmd
                                    .Parameters.AddWithValue("@DateFrom", filters.DateFrom.Value)
                                End With
                            End If
                            If filters.DateTo.HasValue AndAlso filters.DateTo.HasValue Then
                                whereClause.Append(" AND DateTo <= @DateTo")
                                With cmd
                                    .Parameters.AddWithValue("@DateTo", filters.DateTo.Value)
                                End With
                            End If
                        End If

                        ' Ids are joined into the SQL text as a comma list, e.g. {3, 8} gives "IN
                        ' (3,8)"; a null or empty list adds no condition.
                        If filters.UserIds IsNot Nothing AndAlso filters.UserIds.Count > 0 Then
                            whereClause.Append(" AND CalendarDates.UserId IN (").Append(String.Join(",", filters.UserIds)).Append(")")
                        End If

                        ' Restricts rows to one site. This filter is separate from
                        ' BuildingSiteIdForDayRepresentation, which only affects how days are
                        ' split.
                        If Not (filters Is Nothing) AndAlso filters.BuildingSiteId > 0 Then
                            whereClause.Append(" AND CalendarDates.BuildingSiteId = @bsId")
                            cmd.Parameters.AddWithValue("bsId", filters.BuildingSiteId)
                        End If

                        ' Type and category lists become IN lists of their Id values, in the same
                        ' way as the user ids.
                        If Not (filters.DatesTypes Is Nothing) AndAlso filters.DatesTypes.Count > 0 Then
                            whereClause.Append(" AND CalendarDates.DateTypeId IN (").Append(String.Join(",", filters.DatesTypes.Select(Function(x) x.Id).ToArray)).Append(")")
                        End If
                        If Not (filters.DatesCategory Is Nothing) AndAlso filters.DatesCategory.Count > 0 Then
                            whereClause.Append(" AND CalendarDates.DateCategoryId IN (").Append(String.Join(",", filters.DatesCategory.Select(Function(x) x.Id).ToArray)).Append(")")
                        End If
                        ' Lets the where clause stay valid when no filter added anything.
                        strSQL.AppendLine(" where 1=1 ")
                        strSQL.Append(whereClause)

                        cmd.CommandText = strSQL.ToString
                        conn.Open()

                        ' Each row becomes a CalendarDate, and entries that reference a site also
                        ' load that site's fields.
                        Using dr As SqlDataReader = cmd.ExecuteReader
                            While dr.Read
                                Dim dateItem As New CalendarDate
                                ' A row that fails to compile ends Load at once, keeping the rows
                                ' already added to Items. The Using blocks still close the reader
                                ' and connection.
                                res = dateItem.CompileDateAndType(dr)
                                If res.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return res
                                ' A site id of 0 or less means no site is loaded for the entry.
                                If dateItem.BuildingSite.Id > 0 Then
                                    res = dateItem.BuildingSite.LoadBuildingSite(BuildingSite.LoadType.DataBaseFields)
                                    If res.StatusCode <> LogHelper.EnumResponseInfo_StatusCode.OK Then Return res
                                End If
                                Items.Add(dateItem)
                            End While
                        End Using
                    End Using
                End Using
                ' Only a positive value replaces BuildingSiteId; otherwise the current value (0 by
                ' default) is used.
                If Not IsNothing(filters) Then
                    If filters.BuildingSiteIdForDayRepresentation > 0 Then Me.BuildingSiteId = filters.BuildingSiteIdForDayRepresentation
                End If
                ' When both bounds exist, the HTML step's result replaces this one as the return
                ' value.
                res = CalculateDayRepresentation()
                ' The day strip needs both DateFrom and DateTo; with a single bound it is not built.
                If filters.DateFrom.HasValue AndAlso filters.DateTo.HasValue Then res = GenerateCubeCalendarHtml(filters.DateFrom.Value, filters.DateTo.Value)
            Catch ex As Exception
                res.SetFromException(ex)
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Emits one div per day from datefrom up to but not including dateto. Example: the 1st to
        ''' the 4th gives cells for the 1st, 2nd and 3rd. If datefrom is not before dateto, the
        ''' result is an empty string.
        ''' </summary>
        Private Function GenerateCubeCalendarHtml(ByVal datefrom As Date, ByVal dateto As Date) As ResponseInfo
            Dim res As New ResponseInfo()
            Try
                ' Cleared first so a failure does not leave a previous strip in place.
                HtmlCubeCalendar = ""
                Dim strHTML As New StringBuilder
                If datefrom < dateto Then
                    Dim dayCursor As Date = datefrom
                    ' The comparison includes the time of day, so a dateto later than midnight can
                    ' add one more cell.
                    Do While dayCursor < dateto
                        ' Days with no entries have no representation and fall into the plain-cell
                        ' branch.
                        Dim dayRep As CalendarDayRepresentation = DayRepresentation.Where(Function(x) x.Date.Date = dayCursor.Date).FirstOrDefault
                        ' Saturday and Sunday get the holiday class, and the current local date
                        ' gets today.
                        Dim dayOfWeekClass As String = If(dayCursor.DayOfWeek = DayOfWeek.Saturday Or dayCursor.DayOfWeek = DayOfWeek.Sunday, " holiday", "")
                        Dim dayIsToday As String = If(dayCursor.Date = Now.Date, " today ", "")
                        If IsNothing(dayRep) Then
                            ' Plain cell: class "day" plus optional holiday/today, a data-day
                            ' attribute, the weekday abbreviation and the day number.
                            strHTML.Append("<div class=""day" & dayOfWeekClass & dayIsToday & """ data-day=""" & dayCursor.ToString("dd/MM/yyyy") & """><div class=""letter"">" & GetLetterDayOfWeek(dayCursor.DayOfWeek) & "</div><div class=""number"">" & dayCursor.Day & "</div></div>")
                        Else
                            ' The space after "day" separates it from the display-type class. An
                            ' NA day gets an empty class and looks like a plain cell. In the
                            ' data-day format, "/" is replaced by the current culture's date
                            ' separator.
                            strHTML.Append("<div class=""day " & GetCssClass(dayRep.DisplayType) & dayOfWeekClass & dayIsToday & """ data-day=""" & dayCursor.ToString("dd/MM/yyyy") & """><div class=""letter"">" & GetLetterDayOfWeek(dayCursor.DayOfWeek) & "</div><div class=""number"">" & dayCursor.Day & "</div></div>")
                        End If
                        dayCursor = dayCursor.AddDays(1)
                    Loop
                End If
                HtmlCubeCalendar = strHTML.ToString
            Catch ex As Exception
                res.SetFromException(ex)
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Maps a DayOfWeek value to a three-letter Italian abbreviation; any other number gives an
        ''' empty string.
        ''' </summary>
        Private Function GetLetterDayOfWeek(n As Integer) As String
            Dim res As String = ""
            Select Case n
                Case DayOfWeek.Sunday
                    res = "Dom"
                Case DayOfWeek.Monday
                    res = "Lun"
                Case DayOfWeek.Tuesday
                    res = "Mar"
                Case DayOfWeek.Wednesday
                    res = "Mer"
                Case DayOfWeek.Thursday
                    res = "Gio"
                Case DayOfWeek.Friday
                    res = "Ven"
                Case DayOfWeek.Saturday
                    res = "Sab"
            End Select
            Return res
        End Function
        ''' <summary>
        ''' Maps a display type to the CSS class on its day cell; NA and any unlisted value give an
        ''' empty string.
        ''' </summary>
        Private Function GetCssClass(n As CalendarDayRepresentation.DisplayTypeEnum) As String
            Dim res As String = ""
            Select Case n
                Case CalendarDayRepresentation.DisplayTypeEnum.Permit_1
                    res = "permesso-1"
                Case CalendarDayRepresentation.DisplayTypeEnum.Permit_05
                    res = "permesso-05"
                Case CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_1
                    res = "cantiere-1"
                Case CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_05
                    res = "cantiere-05"
                Case CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_Other_1
                    res = "cantiere-altro-1"
                Case CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_Other_05
                    res = "cantiere-altro-05"
                Case CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_With_Other
                    res = "cantiere-con-altro"
                Case CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_With_Permit
                    res = "cantiere-permesso"
                Case CalendarDayRepresentation.DisplayTypeEnum.BuildingSite_Other_With_Permit
                    res = "cantiere-altro-permesso"
                Case CalendarDayRepresentation.DisplayTypeEnum.NonCounted_1
                    res = "non-conteggiate-1"
                Case CalendarDayRepresentation.DisplayTypeEnum.NonCounted_05
                    res = "non-conteggiate-05"
                Case CalendarDayRepresentation.DisplayTypeEnum.NonCounted_With_Permit
                    res = "permesso-non-conteggiate"
                Case CalendarDayRepresentation.DisplayTypeEnum.NonCounted_BS_05
                    res = "cantiere-non-conteggiate"
                Case CalendarDayRepresentation.DisplayTypeEnum.NonCounted_With_Other_05
                    res = "altro-cantiere-non-conteggiate"
                Case CalendarDayRepresentation.DisplayTypeEnum.NA
                    res = ""
            End Select
            Return res
        End Function
    End Class

    ''' <summary>
    ''' Serializable date type whose Id is compared against DateTypeEnum when days are summed.
    ''' </summary>
    <DataContract>
    Public Class CalendarDateType
        ''' <summary>
        ''' Permit entries feed the permit total, and site activity feeds the site totals; any other
        ''' id feeds neither.
        ''' </summary>
        Public Enum DateTypeEnum
            Permit = 1
            BuildingSiteActivity = 2
        End Enum
        <DataMember>
        Public Property Id As Integer = 0
        <DataMember>
        Public Property Description As String = String.Empty
    End Class

End Namespace
