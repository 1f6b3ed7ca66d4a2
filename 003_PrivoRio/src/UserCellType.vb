''' <summary>
''' Short string codes for the kinds of list entries: online and offline users, chat room, custom
''' group and AI chat users, groups, offline groups, chat rooms, group chats, announcements, mail
''' and AI chats.
''' </summary>
Public Class UserCellType
    Public Const OnlineUser As String = "U"
    Public Const OfflineUser As String = "OU"
    Public Const ChatRoomUser As String = "CU"

    Public Const CustomGroupUser As String = "CGU"

    Public Const CustomGroup As String = "CG"
    Public Const Group As String = "G"
    Public Const OfflineGroup As String = "O"
    Public Const ChatRoom As String = "C"

    Public Const GroupChat As String = "GC"

    Public Const Announcement As String = "A"
    Public Const Mail As String = "M"

    Public Const AIChat As String = "AI"
    Public Const AIChatUser As String = "AIU"
End Class
