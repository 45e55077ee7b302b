' Holds the chat service's reply envelopes, each pairing a ResponseInfo outcome record with chat
' data such as a chat list, a single Chat or a count of new messages.
Imports CALTADEX.Engine.Chat
Imports System.Runtime.Serialization
Imports SSTools

Namespace WCF
<DataContract()>
Public Class GetUserChatList_Response
    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property ChatList As New Chat_List
End Class
<DataContract()>
Public Class GetChatMessageList_Response
    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property Chat As New CALTADEX.Engine.Chat.Chat
    ''' <summary>
    ''' Defaults to 0 when the handler does not set it.
    ''' </summary>
    <DataMember()> Property CurrentUserId As Integer = 0
End Class
<DataContract()>
Public Class SetChatMessage_Response
    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property Chat As New CALTADEX.Engine.Chat.Chat
    <DataMember()> Property CurrentUserId As Integer = 0
End Class
Public Class GetNewUserMessages_Response
    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property ChatList As New Chat_List
    ''' <summary>
    ''' UnreadMessages defaults to 0 and ThereAreUnreadMessagesForMe to False until the handler
    ''' fills them.
    ''' </summary>
    Property UnreadMessages As Integer = 0
    Property ThereAreUnreadMessagesForMe As Boolean = False
End Class
Public Class GetNewUserMessagesNumber_Response
    <DataMember()> Property ResponseInfo As New LogHelper.ResponseInfo
    <DataMember()> Property MessageNumber As Integer
End Class
End Namespace
