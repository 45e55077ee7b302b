' Holds process-wide configuration in shared, settable properties, grouped by concern: login
' limits, the database connection string, file paths, the cloud host, e-mail, push and logging.
' Most strings start empty and must be assigned before the code that reads them runs. For example,
' Setting.LoadSetting opens its connection with ConnectionStrings.CALTADEX2_0.
Namespace SettingsManager
    Public Class Login

        Public Shared Property Domain As String = ""
        Public Shared Property MaxUserLoginAttempts As Integer = 8
        ''' <summary>
        ''' Both token limits default to 1440 minutes, which is 24 hours.
        ''' </summary>
        Public Shared Property MaxMinutesTokenValidity As Integer = 1440
        Public Shared Property MinutestTokenValidity As Integer = 1440

    End Class

    Public Class ConnectionStrings

        Public Shared Property CALTADEX2_0 As String = String.Empty

    End Class

    Public Class CustomPaths

        Public Shared Property Attachment As String = String.Empty
        Public Shared Property ExtraFiles As String = String.Empty

    End Class

    Public Class FileCloud

        Public Shared Property HostUrl As String = String.Empty
        ''' <summary>
        ''' Stays Nothing until assigned, so readers must check for Nothing before enumerating.
        ''' </summary>
        Public Shared Property Cookies As IList(Of RestSharp.RestResponseCookie) = Nothing

    End Class

    Public Class EmailSettings

        Public Shared Property eMailFrom As String = String.Empty
        Public Shared Property eMailPassword As String = String.Empty
        Public Shared Property eMailTest As Boolean
        Public Shared Property eMailTestAddress As String = String.Empty
        Public Shared Property eMailUsername As String = String.Empty
        Public Shared Property Porta As String = String.Empty
        Public Shared Property SMTP As String = String.Empty
        Public Shared Property eMailAdmin As String = String.Empty


    End Class

    Public Class PushNotificationKeys

        ''' <summary>
        ''' These two properties are read-only with initializers, so they cannot be reassigned at
        ''' run time, unlike FcmSendUrl.
        ''' </summary>
        Public Shared ReadOnly Property PushSenderId As String = "<PUSH_SENDER_ID>"
        Public Shared ReadOnly Property PushApplicationId As String = "<PUSH_SERVER_KEY>"
        Public Shared Property FcmSendUrl As String = "https://fcm.googleapis.com/fcm/send"

    End Class

    Public Class LogSettings
        Public Shared Property LogFilePath As String = String.Empty
        Public Shared Property PrefixLogFile As String = String.Empty
    End Class

End Namespace
