''' <summary>
''' Holds the display and state flags of one recent conversation, stored in RecentCollection under
''' its key and matched on key and FromName there. Defaults make a fresh entry unread, inactive and
''' not a draft or chat room, with empty texts. MessageUpdatedDate starts at 1 January 1900, and
''' cellImg starts as the c_gc resource image. TypingInterval starts at zero.
''' </summary>
Public Class RecentInfo

    Public Property isactive As Boolean = False
    Public Property isoutgoing As Boolean = False
    Public Property istyping As Boolean = False
    Public Property isdraft As Boolean = False
    Public Property lastmsg As String = ""
    Public Property draftmsg As String = ""
    Public Property typingmsg As String = ""
    Public Property key As String
    Public Property MessageUpdatedDate As Date = New Date(1900, 1, 1)
    Public Property ChatRoomNotification As Boolean = False
    Public Property ChatRoomID As String = ""
    Public Property LeaveChatroom As Boolean = False
    Public Property AdminOnlyChat As Boolean = False
    Public Property role As String = ""
    Public Property chatroomUserscount As String = ""
    Public Property ModelName As String = ""
    Public Property FromName As String = ""
    Public Property IsUnread As Boolean = True
    Public Property IsDelivered As Boolean = False
    Public Property IsServerDelivered As Boolean = False
    Public Property IsEdit As Boolean = False
    Public Property IsAcknowledgement As Boolean = False
    Public Property NewMessage As Boolean = False
    Public Property Recentcount As Boolean = False
    Public Property ChatRoomName As String = ""
    Public Property incoming As Boolean = False
    Public Property cellImg As Image = My.Resources.c_gc
    Public Property insert As Boolean = False
    Public Property notification As Boolean = False
    Public Property isrecenttab As Boolean = False
    Public Property istop As Boolean = False

    Public Property isGroupChat As Boolean = False
    Public Property isRSSingleChat As Boolean = False
    Public Property isChatRoom As Boolean = False

    Public Property TypingInterval As Integer = 0

End Class
