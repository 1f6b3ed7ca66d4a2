''' <summary>
''' Holds one set of user and connection settings as plain settable properties with no logic of its
''' own. Every setting is text that starts as String.Empty, except LinkserverPort, which is an
''' Integer that starts at 0. A freshly built object therefore reads as "nothing set", and callers
''' must parse the text options themselves.
''' </summary>
Friend NotInheritable Class ConfigOpt
    ''' <summary>
    ''' The constructor does nothing, because every default comes from a property initializer.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' A plural and a singular server-address property sit side by side, and nothing here links
    ''' them, so setting one leaves the other unchanged.
    ''' </summary>
    Public Property LinkserverIPs() As String = String.Empty
    Public Property LinkserverIP() As String = String.Empty
    ''' <summary>
    ''' With no initializer this stays 0 until it is assigned, so 0 is the only sign that no port
    ''' was set.
    ''' </summary>
    Public Property LinkserverPort() As Integer
    Public Property UserName() As String = String.Empty
    Public Property Password() As String = String.Empty
    Public Property ProfilePicture() As String = String.Empty
    Public Property FavoritesTab() As String = String.Empty
    Public Property RecentTab() As String = String.Empty
    Public Property WindowView() As String = String.Empty
    Public Property ChatView() As String = String.Empty
    Public Property ConfirmExit() As String = String.Empty
    Public Property WindowsStartup() As String = String.Empty
    Public Property SpellChecker() As String = String.Empty
    Public Property SingleClickChat() As String = String.Empty
    Public Property ShowIdle() As String = String.Empty
    ''' <summary>
    ''' The interval is kept as text like the switches, so code that turns it into a number must
    ''' handle the String.Empty default, which Integer.Parse rejects.
    ''' </summary>
    Public Property IdleInterval() As String = String.Empty
    Public Property StatusNotification() As String = String.Empty
    Public Property OfflineUsersGroup() As String = String.Empty
    Public Property SignOutAll() As String = String.Empty
    Public Property SoundLogin() As String = String.Empty
    Public Property SoundLogout() As String = String.Empty
    Public Property SoundMessage() As String = String.Empty
    Public Property SoundRing() As String = String.Empty
    Public Property SoundBuzz() As String = String.Empty
    Public Property MinimizeIdle() As String = String.Empty
    Public Property HistoryDefault() As String = String.Empty
    Public Property NewChatPopup() As String = String.Empty
    Public Property NewMessagePopup() As String = String.Empty
    Public Property AutoCopyText() As String = String.Empty
    Public Property ConvertNetworkPath() As String = String.Empty
    Public Property LeaveGroupChat() As String = String.Empty
    Public Property IncludeOfflineUsersGroup() As String = String.Empty
    Public Property AutoSwitchNewTab() As String = String.Empty
    Public Property AutoFileDownload() As String = String.Empty
    Public Property MsgNotifyBottom() As String = String.Empty

    Public Property RDColor() As String = String.Empty
    Public Property RDInterval() As String = String.Empty
    Public Property RDShareCursor() As String = String.Empty
    Public Property RDAllowControl() As String = String.Empty

    Public Property DuplexMode() As String = String.Empty
    Public Property EchoCancellation() As String = String.Empty

    Public Property ShowToolbar() As String = String.Empty
    Public Property ShowUserPopupMessage() As String = String.Empty

    ''' <summary>
    ''' These switches are text like the rest, so any test of their value is a string comparison,
    ''' and case and spelling must match whatever was stored.
    ''' </summary>
    Public Property IsDebug() As String = String.Empty
    Public Property MultipleClient() As String = String.Empty

    Public Property DefaultLanguage() As String = String.Empty

    Public Property VoiceRecord() As String = String.Empty

    Public Property DarkMode() As String = String.Empty
    Public Property KeepSignedIn() As String = String.Empty
    Public Property ArabicFontFamily() As String = String.Empty
End Class
