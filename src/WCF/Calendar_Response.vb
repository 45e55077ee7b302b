' Defines the calendar service's reply envelopes: each pairs a ResponseInfo outcome record with a
' calendar payload and implements Generic_Response, so code typed against that interface can read
' ResponseInfo from any of them. Only CalendarDate_Response and DailyCalendarDate_Response carry
' DataContract, so only in those two do the DataMember marks decide the wire shape.
Imports CALTADEX.Engine.Calendar
Imports SSTools
Imports System.Runtime.Serialization

Namespace WCF
<DataContract()>
Public Class CalendarDate_Response
    Implements CALTADEX.Engine.Wcf.Generic_Response

    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo Implements CALTADEX.Engine.Wcf.Generic_Response.ResponseInfo
    <DataMember()> Property CalendarDate As New CalendarDate
End Class

Public Class CalendarDateCategoryList_Response
    Implements CALTADEX.Engine.Wcf.Generic_Response
    Property ResponseInfo As New LogHelper.ResponseInfo Implements CALTADEX.Engine.Wcf.Generic_Response.ResponseInfo
    Property CalendarDatesCategories As New CalendarDateCategoryList

End Class

Public Class GetCalendarDates_Response
    Implements CALTADEX.Engine.Wcf.Generic_Response
    Property ResponseInfo As New LogHelper.ResponseInfo Implements CALTADEX.Engine.Wcf.Generic_Response.ResponseInfo
    Property CalendarDates As CalendarDatesList

    ''' <summary>
    ''' The As New initializer runs before this body, so the ResponseInfo assignment replaces an
    ''' instance already made; CalendarDates has no initializer and is non-Nothing only because this
    ''' constructor sets it.
    ''' </summary>
    Sub New()
        ResponseInfo = New LogHelper.ResponseInfo()
        CalendarDates = New CalendarDatesList
    End Sub
End Class

Public Class SetCalendarDates_Response
    Implements CALTADEX.Engine.Wcf.Generic_Response
    Property ResponseInfo As New LogHelper.ResponseInfo Implements CALTADEX.Engine.Wcf.Generic_Response.ResponseInfo

    Sub New()
        ResponseInfo = New LogHelper.ResponseInfo()
    End Sub
End Class

Public Class GetCalendarDatesTypes_Response
    Implements CALTADEX.Engine.Wcf.Generic_Response
    Property ResponseInfo As New LogHelper.ResponseInfo Implements CALTADEX.Engine.Wcf.Generic_Response.ResponseInfo
    Property CalendarDatesTypes As New CalendarDateTypeList

End Class

<DataContract()>
Public Class DailyCalendarDate_Response
    Implements CALTADEX.Engine.Wcf.Generic_Response
    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo Implements CALTADEX.Engine.Wcf.Generic_Response.ResponseInfo
    <DataMember()> Property DailyCalendarDate As DailyCalendarDate

    ''' <summary>
    ''' Sets both members so a freshly built reply has no Nothing members; deserialization skips
    ''' constructors, so members missing from the payload stay Nothing.
    ''' </summary>
    Sub New()
        ResponseInfo = New LogHelper.ResponseInfo()
        DailyCalendarDate = New DailyCalendarDate
    End Sub
End Class


End Namespace
