Imports System.Runtime.Serialization

Namespace Chat

    ''' <summary>
    ''' One chat with its messages.
    ''' </summary>
    <DataContract>
    Public Class Chat
    End Class

    ''' <summary>
    ''' A user's chats.
    ''' </summary>
    Public Class Chat_List
        Inherits List(Of Chat)
    End Class

End Namespace
