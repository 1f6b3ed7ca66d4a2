''' <summary>
''' Holds the application's settings as properties with default values, each tagged with a Settings
''' attribute that carries a Type string. The Type string, not the property name, is what the
''' attribute carries, and the two often differ: NetworkPath is tagged chkPath and ConfirmationExit
''' chkGenexit. Several numeric values are kept as strings, such as UpdateInterval "700" and
''' ChatCloseMinute and ChatIdleMinute "10", while IdleMinute and ServerIP default to empty strings.
''' The class has no behaviour of its own, and its defaults apply whenever an instance is created.
''' </summary>
Public Class SettingsOption
    <Settings(Type:="chkHidePhoto")>
    Public Property HidePhoto As Boolean = False
    <Settings(Type:="WindowView")>
    Public Property WindowView As String = "Tabbed"
    <Settings(Type:="chkFavouriteUsers")>
    Public Property FavouriteUsers As Boolean = False
    <Settings(Type:="chkAutocopy")>
    Public Property AutoCopy As Boolean = True
    <Settings(Type:="chkChatidle")>
    Public Property ChatIdle As Boolean = False
    <Settings(Type:="chkBottom")>
    Public Property Bottom As Boolean = True
    <Settings(Type:="MsgNotifyBottom")>
    Public Property MsgNotifyBottom As Boolean = True
    <Settings(Type:="cboPopup")>
    Public Property Popup As String = "In Minimized State"
    <Settings(Type:="cboChatHistory")>
    Public Property ChatHistory As String = "Today"
    <Settings(Type:="chkPath")>
    Public Property NetworkPath As Boolean = False
    <Settings(Type:="colormode")>
    Public Property ColorMode As String = "2"
    <Settings(Type:="sharecursor")>
    Public Property ShareCursor As Boolean = False
    <Settings(Type:="controldesktop")>
    Public Property ControlDesktop As Boolean = False
    <Settings(Type:="updateinterval")>
    Public Property UpdateInterval As String = "700"
    <Settings(Type:="duplex")>
    Public Property Duplex As Boolean = False
    <Settings(Type:="echocancel")>
    Public Property EchoCancel As Boolean = False
    <Settings(Type:="chkGenexit")>
    Public Property ConfirmationExit As Boolean = False
    <Settings(Type:="chkSpellCheck")>
    Public Property SpellCheck As Boolean = True
    <Settings(Type:="chkClickChat")>
    Public Property ClickChat As Boolean = False
    <Settings(Type:="chkGenpopup")>
    Public Property ShowPopupMessage As Boolean = False
    <Settings(Type:="chkStatuspopup")>
    Public Property StatusPopup As Boolean = True
    <Settings(Type:="chkStartup")>
    Public Property LoadStartup As Boolean = True
    <Settings(Type:="chkIdle")>
    Public Property ShowIdle As Boolean = False
    <Settings(Type:="cboIdle")>
    Public Property IdleMinute As String = String.Empty
    <Settings(Type:="cboChatclose")>
    Public Property ChatCloseMinute As String = "10"
    <Settings(Type:="cboChatIdle")>
    Public Property ChatIdleMinute As String = "10"
    <Settings(Type:="cboLanguage")>
    Public Property Language As String = "English"
    <Settings(Type:="chkOfflineUser")>
    Public Property OfflineUser As Boolean = True
    <Settings(Type:="serverip")>
    Public Property ServerIP As String = String.Empty
End Class
