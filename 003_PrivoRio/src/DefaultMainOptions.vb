''' <summary>
''' Holds the application's user options as properties, each starting at a built-in default from its
''' initializer and tagged with a settings key string. The keys differ from the property names in
''' many cases, so the key string alone identifies each stored value. The attributes are only
''' metadata until some code reads them through reflection. The class has no access modifier, so it
''' is Friend and visible only inside its own assembly.
''' </summary>
Class DefaultMainOptions
    ''' <summary>
    ''' Changing a Type string changes the key under which the value is identified, while renaming a
    ''' property leaves its key untouched.
    ''' </summary>
    <Settings(Type:="voiceserverip")>
    Public Property voiceserverip As String = String.Empty
    ''' <summary>
    ''' HideGroups is the only property marked IsBigValue, so it is the one value flagged as
    ''' possibly large.
    ''' </summary>
    <Settings(Type:="HideGroups", IsBigValue:=True)>
    Public Property HideGroups As String = String.Empty
    ''' <summary>
    ''' The key chkGenpopup does not match the property name ShowPopupMessage, which shows that the
    ''' key comes from the attribute, not from the property.
    ''' </summary>
    <Settings(Type:="chkGenpopup")>
    Public Property ShowPopupMessage As Boolean = False
    <Settings(Type:="chkStatuspopup")>
    Public Property StatusPopup As Boolean = True
    <Settings(Type:="chklogin")>
    Public Property IsLoginSound As Boolean = False
    <Settings(Type:="chklogout")>
    Public Property IsLogoutSound As Boolean = False
    <Settings(Type:="chkmessage")>
    Public Property IsMessageSound As Boolean = True
    <Settings(Type:="chkring")>
    Public Property IsRingSound As Boolean = True
    <Settings(Type:="chkBuzz")>
    Public Property IsBuzzSound As Boolean = True
    <Settings(Type:="HideWhenMinimized")>
    Public Property HideWhenMinimized As Boolean = False
    <Settings(Type:="ShowToolBar")>
    Public Property ShowToolBar As Boolean = False
    <Settings(Type:="PinMsgWindow")>
    Public Property PinMsgWindow As Boolean = False
    <Settings(Type:="ShowOnlyOpenedChats")>
    Public Property ShowOnlyOpenedChats As Boolean = False
    <Settings(Type:="WindowView")>
    Public Property WindowView As String = "Tabbed"
    <Settings(Type:="cboLanguage")>
    Public Property Language As String = "English"
    <Settings(Type:="chkPath")>
    Public Property NetworkPath As Boolean = False
    ''' <summary>
    ''' This is the only Integer option, and it starts at zero.
    ''' </summary>
    <Settings(Type:="unreadmailcount")>
    Public Property UnreadMailcount As Integer = 0
    <Settings(Type:="chkAutocopy")>
    Public Property AutoCopy As Boolean = True
    <Settings(Type:="chkChatidle")>
    Public Property ChatIdle As Boolean = False
    <Settings(Type:="chkSpellCheck")>
    Public Property SpellCheck As Boolean = True
    <Settings(Type:="chkClickChat")>
    Public Property ClickChat As Boolean = False
    <Settings(Type:="chkBottom")>
    Public Property Bottom As Boolean = True
    <Settings(Type:="MsgNotifyBottom")>
    Public Property MsgNotifyBottom As Boolean = True
    <Settings(Type:="chkAddOffline")>
    Public Property AddOffline As Boolean = True 'Permanent Contacts
    <Settings(Type:="chkSaveLog")>
    Public Property SaveLog As Boolean = True 'ChatHistory
    <Settings(Type:="chkChatclose")>
    Public Property Chatclose As Boolean = True 'Auto Off State
    ''' <summary>
    ''' The minute count is kept as text, so "10" must be parsed before it is used as a number.
    ''' </summary>
    <Settings(Type:="cboChatclose")>
    Public Property ChatCloseMinute As String = "10" 'Auto Off State
    <Settings(Type:="ReceivedFolderPath")>
    Public Property ReceivedFolderPath As String = ""
    <Settings(Type:="cboPopup")>
    Public Property Popup As String = "In Minimized State"
    <Settings(Type:="cboChatHistory")>
    Public Property ChatHistory As String = "Today"
    <Settings(Type:="ChatFontColor")>
    Public Property FontColor As String = "black"
    <Settings(Type:="ChatFontUnderline")>
    Public Property FontUnderline As String = "none"
    <Settings(Type:="ChatFontItalic")>
    Public Property FontItalic As String = "Normal"
    <Settings(Type:="ChatFontBold")>
    Public Property FontBold As String = "Normal"
    ''' <summary>
    ''' FontName and FontSize have no initializer, so they start as Nothing rather than
    ''' String.Empty.
    ''' </summary>
    <Settings(Type:="ChatFontName")>
    Public Property FontName As String
    <Settings(Type:="ChatFontSize")>
    Public Property FontSize As String
    <Settings(Type:="ChatMax")>
    Public Property ChatMax As String = "N"
    ''' <summary>
    ''' The window position and size values are numeric text, so ChatTop "200" must be converted
    ''' before use.
    ''' </summary>
    <Settings(Type:="ChatTop")>
    Public Property ChatTop As String = "200"
    <Settings(Type:="ChatLeft")>
    Public Property ChatLeft As String = "200"
    <Settings(Type:="ChatWidth")>
    Public Property ChatWidth As String = "550"
    <Settings(Type:="ChatHeight")>
    Public Property ChatHeight As String = "500"
    ''' <summary>
    ''' Each sound path is built when an instance is created: GetDirectoryName removes the file name
    ''' from the executable path and Combine appends the sound file, so an executable in folder X
    ''' gives X\login.wav.
    ''' </summary>
    <Settings(Type:="loginsoundfile")>
    Public Property LoginSound As String = System.IO.Path.Combine((System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)), "login.wav")
    <Settings(Type:="logoutsoundfile")>
    Public Property LogoutSound As String = System.IO.Path.Combine((System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)), "logout.wav")
    <Settings(Type:="messagesoundfile")>
    Public Property MessageSound As String = System.IO.Path.Combine((System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)), "message.wav")
    ''' <summary>
    ''' Only the file name differs between these sound defaults, and the casing of "RING.wav" is
    ''' kept exactly as written.
    ''' </summary>
    <Settings(Type:="ringsoundfile")>
    Public Property RingSound As String = System.IO.Path.Combine((System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)), "RING.wav")
    <Settings(Type:="buzzsoundfile")>
    Public Property BuzzSound As String = System.IO.Path.Combine((System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)), "Buzz.wav")
    <Settings(Type:="MessageSoundDevice")>
    Public Property MessageSoundDevice As String = String.Empty
    <Settings(Type:="chkSignOut")>
    Public Property SignOut As Boolean = False
    <Settings(Type:="DisableNewChatActive")>
    Public Property DisableNewChatActive As Boolean = False
    <Settings(Type:="chkOfflineUser")>
    Public Property OfflineUser As Boolean = True
    <Settings(Type:="AutoSwitchNewTab")>
    Public Property AutoSwitchNewTab As Boolean = True
    <Settings(Type:="DonotFileAutoDownload")>
    Public Property DonotFileAutoDownload As Boolean = False
    <Settings(Type:="ServerLessCommunication")>
    Public Property ServerLessCommunication As Boolean = False
    <Settings(Type:="PreviousGroupChatMessage")>
    Public Property PreviousGroupChatMessage As Boolean = False
    ''' <summary>
    ''' ChatTheme is a Short with no initializer, so it starts at 0, and ChatThemeFile starts as
    ''' Nothing.
    ''' </summary>
    <Settings(Type:="ChatTheme")>
    Public Property ChatTheme As Short
    <Settings(Type:="ChatThemeFile")>
    Public Property ChatThemeFile As String
    <Settings(Type:="AllowEnter")>
    Public Property AllowEnter As Boolean = False
    <Settings(Type:="ServerVersion")>
    Public Property ServerVersion As String = String.Empty
    <Settings(Type:="ChatBubbleStyle")>
    Public Property ChatBubbleStyle As String = String.Empty
    ''' <summary>
    ''' The two bubble colours default to fixed class-style strings, while the bubble style and
    ''' shadow default to empty.
    ''' </summary>
    <Settings(Type:="ChatBubbleSendColor")>
    Public Property ChatBubbleSendColor As String = "bcolor-scolor6"
    <Settings(Type:="ChatBubbleReceiveColor")>
    Public Property ChatBubbleReceiveColor As String = "bcolor-rcolor19"
    <Settings(Type:="ChatBubbleShadow")>
    Public Property ChatBubbleShadow As String = String.Empty
    <Settings(Type:="GroupAnnouncements")>
    Public Property GroupAnnouncements As Boolean = False
    <Settings(Type:="AutoPlayAnnouncement")>
    Public Property AutoPlayAnnouncement As Boolean = False
End Class
