Imports SSTools

''' <summary>
''' Holds the Italian national holidays of one year, computed when constructed from any date in that
''' year.
''' </summary>
Public Class holidays
    Public Property nationalItalianHoliday As List(Of DateTime)

    Public Sub New(ByVal data As Date)
        nationalItalianHoliday = New List(Of DateTime)
        getItalianHolidays(data)
    End Sub

    ''' <summary>
    ''' Only the year of data is used. Twelve dates are added at midnight, Easter from
    ''' Easter.GetEasterDate, so comparisons need a time-free date; when Easter Monday falls on 25
    ''' April, as in 2011, that date appears twice. The response is never changed and the
    ''' constructor discards it.
    ''' </summary>
    Private Function getItalianHolidays(ByVal data As Object) As LogHelper.ResponseInfo
        Dim response As New LogHelper.ResponseInfo
        Dim _date As Date = CType(data, Date)

        Dim easterSunday As Date = Easter.GetEasterDate(_date.Year)
        Dim easterMonday As Date = easterSunday.AddDays(1)

        nationalItalianHoliday.Add(New Date(_date.Year, 1, 1))
        nationalItalianHoliday.Add(New Date(_date.Year, 1, 6))

        nationalItalianHoliday.Add(easterSunday)
        nationalItalianHoliday.Add(easterMonday)

        nationalItalianHoliday.Add(New Date(_date.Year, 4, 25))

        nationalItalianHoliday.Add(New Date(_date.Year, 5, 1))
        nationalItalianHoliday.Add(New Date(_date.Year, 6, 2))
        nationalItalianHoliday.Add(New Date(_date.Year, 8, 15))
        nationalItalianHoliday.Add(New Date(_date.Year, 11, 1))
        nationalItalianHoliday.Add(New Date(_date.Year, 12, 8))
        nationalItalianHoliday.Add(New Date(_date.Year, 12, 25))
        nationalItalianHoliday.Add(New Date(_date.Year, 12, 26))

        Return response
    End Function


End Class
