' Collects fixed values shared across the program: two port numbers, display and protocol strings,
' and small classes whose constants list the choices for window view, chat view, history range,
' popup state and colour depth. None of them hold logic. The classes are NotInheritable and serve
' only as named containers, so each choice is represented by its exact text.
Imports System.Linq

Friend NotInheritable Class Constants
    ''' <summary>
    ''' Both ports are compile-time constants, so changing either one changes the port seen by every
    ''' place that uses it.
    ''' </summary>
    Public Const WEB_API_PORT As Integer = 14125
    Public Const UDP_SERVER_PORT As Integer = 14129
    Public Const NOT_DELIVERED_YET As String = "Not delivered yet!"
    Public Const PERSONAL_MESSAGE As String = "Enter Personal Message"
    Public Const DEFAULT_FONT As String = "Calibri"
    Public Const CONFERENCE As String = "conference."
    Public Const GROUP_FILE As String = "@groupfile."
    Public Const PRIVORIO As String = "PrivoRio"
    Public Const MESSENGER As String = "MESSENGER"
    Public Const CHAT_ROOM As String = "chatroom"
    Public Const CHAT_ROOM_NAME As String = "chatroomname"
    ''' <summary>
    ''' A single comma-separated string holds six reactions, and splitting it on commas yields them
    ''' in this order.
    ''' </summary>
    Public Const DEFAULT_REACT_EMOJIS = "👍,❤,😂,😳,😢,🙏"
End Class

Friend NotInheritable Class ApiConstants
    Public Const NOTIFY As String = "notify"
    Public Const COLOR As String = "color"
    Public Const OTR As String = "otr"
    ''' <summary>
    ''' Unlike the three Const members above, these are Shared fields, so they can be reassigned at
    ''' run time and cannot appear where a constant expression is required.
    ''' </summary>
    Public Shared ALERT As String = "alert"
    Public Shared APITITLE As String = "apititle"
    Public Shared DELETED As String = "deleted"
End Class

Friend NotInheritable Class WindowView
    Public Const TABBED As String = "Tabbed"
    Public Const POPUP As String = "Popup"
    ''' <summary>
    ''' Brackets are needed because Single is a Visual Basic keyword.
    ''' </summary>
    Public Const [SINGLE] As String = "Single"
End Class

Friend NotInheritable Class ChatView
    Public Const COMPACT As String = "Compact"
    Public Const BUBBLE As String = "Bubble"
End Class

Friend NotInheritable Class ChatHistorys
    Public Const NONE As String = "None"
    Public Const TODAY As String = "Today"
    ''' <summary>
    ''' Values are display text with spaces and capitals, so a match against them must use exactly
    ''' this text.
    ''' </summary>
    Public Const FROM_YESTERDAY As String = "From Yesterday"
    Public Const LAST_3_DAYS As String = "Last 3 Days"
    Public Const LAST_7_DAYS As String = "Last 7 Days"
End Class

Friend NotInheritable Class ChatPopupState
    Public Const ALWAYS_ON_TOP As String = "Always on Top"
    Public Const IN_MINIMIZED_STATE As String = "In Minimized State"
    Public Const NON_DISTURB_DISPLAY As String = "Non-Disturb Display"
End Class

Friend NotInheritable Class RDColorMode
    Public Const Color_16 As String = "16-bit colors"
    Public Const Color_24 As String = "24-bit colors"
    Public Const Color_32 As String = "32-bit colors"
End Class

Friend NotInheritable Class PacketAttributes
    Public Const STAR As String = "star"
    Public Const ACTIVE_DEVICE As String = "device"
    Public Const AUTO_DOWNLOAD As String = "autodownload"
    Public Const AT_NOTIFICATION As String = "atnotification"
    ''' <summary>
    ''' This has the same identifier as Constants.CHAT_ROOM_NAME but different text, so a reference
    ''' must say which class it means.
    ''' </summary>
    Public Const CHAT_ROOM_NAME As String = "croomname"
    Public Const MINIFY As String = "minify"
    Public Const NETWORK_ID As String = "nid"
    Public Const NETWORK_SESSION_ID As String = "nsid"
    Public Const UPDATED_DATE As String = "udate"
    Public Const REFRESH As String = "refresh"
    Public Const IS_HTML As String = "ishtml"
    Public Const REMOTE_SERVER As String = "remoteserver"
    Public Const SYNC_PERSONAL_MESSAGE As String = "syncpersonalmessage"
    Public Const CODEC_SETTINGS As String = "codecsettings"
    Public Const TERMINAL_CLIENT As String = "tclient"
    Public Const SAVED_TO_DB As String = "saveddb"
End Class
