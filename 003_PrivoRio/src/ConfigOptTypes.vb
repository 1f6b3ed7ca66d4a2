''' <summary>
''' Supplies the setting keys as string constants, and each value is spelled exactly like its
''' identifier, so code can name a key instead of repeating the literal. Because they are Const, the
''' text is fixed at compile time and placed into each use, so changing a value changes the key text
''' that every user of the constant sees. Not every key has a same-named property in ConfigOpt.
''' </summary>
Friend NotInheritable Class ConfigOptTypes
    ''' <summary>
    ''' One key covers the server, while ConfigOpt splits it into LinkserverIPs, LinkserverIP and
    ''' LinkserverPort.
    ''' </summary>
    Public Const Linkserver As String = "Linkserver"
    Public Const Username As String = "Username"
    ''' <summary>
    ''' This one is declared without As String, yet the constant still takes its type from the
    ''' string literal; ConfigOpt calls the matching property Password.
    ''' </summary>
    Public Const Passw = "Passw"
    Public Const ProfilePicture As String = "ProfilePicture"

    Public Const FavoritesTab As String = "FavoritesTab"
    Public Const RecentTab As String = "RecentTab"
    Public Const WindowView As String = "WindowView"
    Public Const ChatView As String = "ChatView"
    Public Const ConfirmExit As String = "ConfirmExit"
    Public Const ShowToolbar As String = "ShowToolbar"
    Public Const ShowUserPopupMessage As String = "ShowUserPopupMessage"
    Public Const StatusNotification As String = "StatusNotification"
    Public Const WindowsStartup As String = "WindowsStartup"
    Public Const SpellChecker As String = "SpellChecker"
    Public Const SingleClickChat As String = "SingleClickChat"
    Public Const ShowIdle As String = "ShowIdle"
    Public Const IdleInterval As String = "IdleInterval"
    Public Const OfflineUsersGroup As String = "OfflineUsersGroup"
    Public Const SignOutAll As String = "SignOutAll"
    Public Const SoundLogin As String = "SoundLogin"
    Public Const SoundLogout As String = "SoundLogout"
    Public Const SoundMessage As String = "SoundMessage"
    Public Const SoundRing As String = "SoundRing"
    Public Const SoundBuzz As String = "SoundBuzz"
    Public Const DefaultLanguage As String = "DefaultLanguage"
    Public Const MinimizeIdle As String = "MinimizeIdle"
    Public Const HistoryDefault As String = "HistoryDefault"
    Public Const NewChatPopup As String = "NewChatPopup"
    Public Const NewMessagePopup As String = "NewMessagePopup"
    Public Const AutoCopyText As String = "AutoCopyText"
    Public Const ConvertNetworkPath As String = "ConvertNetworkPath"
    Public Const LeaveGroupChat As String = "LeaveGroupChat"
    Public Const IncludeOfflineUsersGroup As String = "IncludeOfflineUsersGroup"
    Public Const AutoSwitchNewTab As String = "AutoSwitchNewTab"
    Public Const AutoFileDownload As String = "AutoFileDownload"
    Public Const MsgNotifyBottom As String = "MsgNotifyBottom"

    Public Const RDColor As String = "RDColor"
    Public Const RDInterval As String = "RDInterval"
    Public Const RDShareCursor As String = "RDShareCursor"
    Public Const RDAllowControl As String = "RDAllowControl"

    Public Const DuplexMode As String = "DuplexMode"
    Public Const EchoCancellation As String = "EchoCancellation"

    ''' <summary>
    ''' The text is Debug, while ConfigOpt names its property IsDebug.
    ''' </summary>
    Public Const Debug As String = "Debug"
    Public Const MultipleClient As String = "MultipleClient"

    Public Const VoiceRecord As String = "VoiceRecord"
    ''' <summary>
    ''' RecentRefreshInterval, TagStoreFile and TagPassw have no property of the same name in
    ''' ConfigOpt.
    ''' </summary>
    Public Const RecentRefreshInterval As String = "RecentRefreshInterval"

    Public Const TagStoreFile As String = "TagStoreFile"
    Public Const TagPassw As String = "TagPassw"

    Public Const DarkMode As String = "DarkMode"
    Public Const KeepSignedIn As String = "KeepSignedIn"
    ''' <summary>
    ''' Named FontFamily here but ArabicFontFamily in ConfigOpt.
    ''' </summary>
    Public Const FontFamily As String = "FontFamily"

End Class
