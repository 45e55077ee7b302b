Imports System.Runtime.Serialization

Namespace Calendar

    ''' <summary>
    ''' One day's calendar data for a user.
    ''' </summary>
    <DataContract>
    Public Class DailyCalendarDate
    End Class

End Namespace
