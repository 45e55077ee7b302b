' Plain data holder for one chat message, with no behavior or validation.
Namespace Chat

    Public Class Message
        Public Property Id As Integer

        Public Property UserId As Integer

        ''' <summary>
        ''' Nullable, so a message may have no send date.
        ''' </summary>
        Public Property SendData As Date?

        Public Property Text As String

        Public Property StatusId As Int32

        Public Property IsRead As Boolean
        ''' <summary>
        ''' Starts empty rather than Nothing, as SendedUsers does.
        ''' </summary>
        Property User As String = ""
        Public Property SendedUsers As String = ""

    End Class
End Namespace
