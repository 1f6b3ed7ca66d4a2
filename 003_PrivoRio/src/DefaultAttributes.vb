''' <summary>
''' Declares the starting values of many client preferences as properties, each tagged with a
''' Settings attribute whose Type string is the key it is filed under. The initializer on each
''' property supplies the value a new instance starts with. Many keys differ from their property
''' names, such as IsLoginSound under chklogin, ShowPopupMessage under chkGenpopup and Chatclosee
''' under chkChatclose. Renaming a property therefore leaves its key unchanged, while editing a Type
''' string gives it a different key. The properties are a mix of Booleans and Strings. Several
''' values that read as numbers are kept as text: colormode "2", updateinterval "700",
''' ChatCloseMinute "10" and IdleMinute "10". Any code that treats them as numbers has to convert
''' them first. Other string defaults are fixed words, such as WindowView "Tabbed", ChatHistory
''' "Today", Popup "In Minimized State" and Language "English". A changed default must be spelled
''' exactly as the code reading it expects.
''' </summary>
Class DefaultAttributes
    <Settings(Type:="chkHidePhoto")> Public Property HidePhoto As Boolean = False
    <Settings(Type:="chkFavouriteUsers")> Public Property FavouriteUsers As Boolean = True
    <Settings(Type:="chkRecentUsers")> Public Property RecentUsers As Boolean = True
    <Settings(Type:="CompactView")> Public Property CompactView As Boolean = False
    <Settings(Type:="WindowView")> Public Property WindowView As String = "Tabbed"
    <Settings(Type:="chkStatuspopup")> Public Property StatusPopup As Boolean = True
    <Settings(Type:="chkOfflineUser")> Public Property OfflineUser As Boolean = True
    <Settings(Type:="chkSignOut")> Public Property SignOut As Boolean = False
    <Settings(Type:="chkChatidle")> Public Property ChatIdle As Boolean = False
    <Settings(Type:="cboChatHistory")> Public Property ChatHistory As String = "Today"
    <Settings(Type:="cboPopup")> Public Property Popup As String = "In Minimized State"
    <Settings(Type:="chkBottom")> Public Property Bottom As Boolean = True
    <Settings(Type:="MsgNotifyBottom")> Public Property MsgNotifyBottom As Boolean = True
    <Settings(Type:="colormode")> Public Property colormode As String = "2"
    <Settings(Type:="updateinterval")> Public Property updateinterval As String = "700"
    <Settings(Type:="sharecursor")> Public Property sharecursor As Boolean = True
    <Settings(Type:="controldesktop")> Public Property controldesktop As Boolean = True
    <Settings(Type:="chklogin")> Public Property IsLoginSound As Boolean = False
    <Settings(Type:="chklogout")> Public Property IsLogoutSound As Boolean = False
    <Settings(Type:="chkmessage")> Public Property IsMessageSound As Boolean = True
    <Settings(Type:="chkring")> Public Property IsRingSound As Boolean = True
    <Settings(Type:="chkBuzz")> Public Property IsBuzzSound As Boolean = True
    <Settings(Type:="ShowToolBar")> Public Property ShowToolBar As Boolean = False
    <Settings(Type:="chkGenpopup")> Public Property ShowPopupMessage As Boolean = False
    <Settings(Type:="chkAutocopy")> Public Property AutoCopy As Boolean = True
    <Settings(Type:="chkAddOffline")> Public Property AddOffline As Boolean = True
    <Settings(Type:="chkChatclose")> Public Property Chatclosee As Boolean = True
    <Settings(Type:="cboChatclose")> Public Property ChatCloseMinute As String = "10"
    <Settings(Type:="chkPath")> Public Property NetworkPath As Boolean = False
    <Settings(Type:="duplex")> Public Property Duplex As Boolean = False
    <Settings(Type:="voicerecord")> Public Property VoiceRecord As Boolean = False
    <Settings(Type:="echocancel")> Public Property EchoCancel As Boolean = False
    <Settings(Type:="chkGenexit")> Public Property ConfirmationExit As Boolean = False
    <Settings(Type:="chkSpellCheck")> Public Property SpellCheck As Boolean = True
    <Settings(Type:="chkClickChat")> Public Property ClickChat As Boolean = False
    <Settings(Type:="chkStartup")> Public Property LoadStartup As Boolean = True
    <Settings(Type:="cboIdle")> Public Property IdleMinute As String = "10"
    <Settings(Type:="chkIdle")> Public Property ShowIdle As Boolean = False
    <Settings(Type:="AutoSwitchNewTab")> Public Property AutoSwitchNewTab As Boolean = True
    <Settings(Type:="AutoFileDownload")> Public Property AutoFileDownload As Boolean = False
    <Settings(Type:="cboLanguage")> Public Property Language As String = "English"
End Class
