' Holds the chat preferences as properties. Each property carries a SettingsAttribute whose Type
' string is its storage key, and UserSettings matches stored rows by that key. The initializers
' are the defaults: they stay in place when no row matches or the stored value is empty. Boolean
' values are stored as "True" or "False". The minute counts and combo choices are kept as text.
Imports OM.OMDB
Friend Class ChatOptions
  <SettingsAttribute(Type:="chkAutocopy")>
  Public Property AutoCopy() As Boolean = True

  <SettingsAttribute(Type:="chkChatidle")>
  Public Property ChatIdle() As Boolean = False

  <SettingsAttribute(Type:="chkBottom")>
  Public Property Bottom() As Boolean = True

  <SettingsAttribute(Type:="MsgNotifyBottom")>
  Public Property MsgNotifyBottom() As Boolean = True

  <SettingsAttribute(Type:="cboPopup")>
  Public Property Popup() As String = "In Minimized State"

  <SettingsAttribute(Type:="cboChatHistory")>
  Public Property ChatHistory() As String = "Today"

  <SettingsAttribute(Type:="chkPath")>
  Public Property NetworkPath() As Boolean = False

  <SettingsAttribute(Type:="chkAddOffline")>
  Public Property AddOffline() As Boolean = True

  <SettingsAttribute(Type:="chkSaveLog")>
  Public Property SaveLog() As Boolean = True

  <SettingsAttribute(Type:="chkChatclose")>
  Public Property ChatClose() As Boolean = True

  <SettingsAttribute(Type:="cboChatclose")>
  Public Property ChatCloseMinute() As String = "10"

  <SettingsAttribute(Type:="cboChatIdle")>
  Public Property ChatIdleMinute() As String = "10"

  <SettingsAttribute(Type:="AutoSwitchNewTab")>
  Public Property AutoSwitchNewTab() As Boolean = True

  <SettingsAttribute(Type:="DonotFileAutoDownload")>
  Public Property DonotFileAutoDownload() As Boolean = False

  <SettingsAttribute(Type:="AllowEnter")>
  Public Property AllowEnter() As Boolean = False

End Class
