''' <summary>
''' Holds one calendar day: its date, a day-of-week number and a display type. The display type
''' comes from an enum whose values step by ten. The constructor starts every instance at NA, which
''' is 0.
''' </summary>
Public Class CalendarDayRepresentation
    Public Enum DisplayTypeEnum
        NA = 0
        Permit_1 = 10
        Permit_05 = 20
        BuildingSite_1 = 30
        BuildingSite_05 = 40
        BuildingSite_Other_1 = 50
        BuildingSite_Other_05 = 60
        BuildingSite_With_Other = 70
        BuildingSite_With_Permit = 80
        BuildingSite_Other_With_Permit = 90
        NonCounted_1 = 100
        NonCounted_05 = 110
        NonCounted_With_Permit = 120
        NonCounted_With_Other_05 = 130
        NonCounted_BS_05 = 140
    End Enum

    Public Sub New()
        Me.DisplayType = DisplayTypeEnum.NA
    End Sub

    Public Property DayOfWeek As Integer
    Public Property [Date] As Date

    Public Property DisplayType As DisplayTypeEnum
End Class
