' Defines groups of user preferences as classes of auto-properties, each tagged with a Settings
' attribute that names the key it is stored under. Each property's initializer gives the value a
' fresh instance starts with before any stored value is applied. Numbers, colours and most choices
' are held as strings, while on/off switches are Booleans. The four list-style groups also set
' IsBigValue on their single key.
Imports PrivoRio.Common.CommonHelper

''' <summary>
''' Audio device and processing preferences; numeric settings such as soundsystem and mastervolume
''' are kept as text, so callers must parse them before using them as numbers.
''' </summary>
Friend Class VoiceChatOptions
    <Settings(type:="soundsystem")> Public Property soundsystem As String = "5"
    <Settings(type:="inputdeviceid")> Public Property inputdeviceid As String = String.Empty
    <Settings(type:="inputdevicename")> Public Property inputdevicename As String = String.Empty
    <Settings(type:="outputdevicename")> Public Property outputdevicename As String = String.Empty
    <Settings(type:="outputdeviceid")> Public Property outputdeviceid As String = String.Empty
    <Settings(type:="duplex")> Public Property duplex As Boolean = False
    <Settings(type:="echocancel")> Public Property echocancel As Boolean = True
    <Settings(type:="mastervolume")> Public Property mastervolume As String = "1000"
    <Settings(type:="voiceactivationlevel")> Public Property voiceactivationlevel As String = "1"
    <Settings(type:="noisesuppression")> Public Property noisesuppression As String = "2"
End Class

''' <summary>
''' Holds the same device fields as VoiceChatOptions but under separate keys with a "success"
''' prefix, so updating these leaves the keys in VoiceChatOptions untouched.
''' </summary>
Friend Class VoiceChatSuccessDeviceOptions
    <Settings(type:="successinputdeviceid")> Public Property successInputDeviceID As String = String.Empty
    <Settings(type:="successinputdevicename")> Public Property successInputDeviceName As String = String.Empty
    <Settings(type:="successoutputdevicename")> Public Property successOutputDeviceName As String = String.Empty
    <Settings(type:="successoutputdeviceid")> Public Property successOutputDeviceID As String = String.Empty
    <Settings(type:="successduplex")> Public Property successduplex As Boolean = False
End Class

''' <summary>
''' Camera fields start empty, while codec, quality and bitrate have text defaults; quality "20" and
''' bitrate "0" are strings, not integers.
''' </summary>
Friend Class VideochatOptions
    <Settings(type:="camera")> Public Property camera As String = String.Empty
    <Settings(type:="deviceid")> Public Property deviceid As String = String.Empty
    <Settings(type:="captureformat")> Public Property captureformat As String = String.Empty
    <Settings(type:="captureformatkey")> Public Property captureformatkey As String = String.Empty
    <Settings(type:="codec")> Public Property codec As String = "codec"
    <Settings(type:="quality")> Public Property quality As String = "20"
    <Settings(type:="bitrate")> Public Property bitrate As String = "0"
End Class

''' <summary>
''' The keys here are control-style names such as "chkGenexit" that differ from the property names,
''' so a property can be renamed without changing its key.
''' </summary>
Friend Class GeneralOptions
    <Settings(type:="chkGenexit")> Public Property ConfirmationExit As Boolean = False
    <Settings(type:="chkSpellCheck")> Public Property SpellCheck As Boolean = True
    <Settings(type:="chkClickChat")> Public Property ClickChat As Boolean = False
    <Settings(type:="chkGenpopup")> Public Property ShowPopupMessage As Boolean = False
    <Settings(type:="chkStatuspopup")> Public Property StatusPopup As Boolean = True
    <Settings(type:="chklogin")> Public Property IsLoginSound As Boolean = False
    <Settings(type:="chklogout")> Public Property IsLogoutSound As Boolean = False
    <Settings(type:="chkmessage")> Public Property IsMessageSound As Boolean = True
    <Settings(type:="chkring")> Public Property IsRingSound As Boolean = True
    <Settings(type:="chkBuzz")> Public Property IsBuzzSound As Boolean = True
    <Settings(type:="chkStartup")> Public Property LoadStartup As Boolean = True
    <Settings(type:="chkIdle")> Public Property ShowIdle As Boolean = False
    ''' <summary>
    ''' IdleMinute is a string ("10"), so it must be parsed before use in any time calculation.
    ''' </summary>
    <Settings(type:="cboIdle")> Public Property IdleMinute As String = "10"
    <Settings(type:="cboLanguage")> Public Property Language As String = "English"
    <Settings(type:="chkOfflineUser")> Public Property OfflineUser As Boolean = True
    <Settings(type:="chkSignOut")> Public Property SignOut As Boolean = False
End Class

''' <summary>
''' Each default path is built when an instance is created: the executable's folder plus a file
''' name, so an executable at C:\App\x.exe gives C:\App\login.wav.
''' </summary>
Friend Class SoundOptions
    <Settings(type:="loginsoundfile")> Public Property LoginSound As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\login.wav"
    <Settings(type:="logoutsoundfile")> Public Property LogoutSound As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\logout.wav"
    <Settings(type:="messagesoundfile")> Public Property MessageSound As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\message.wav"
    ''' <summary>
    ''' The file names differ in case ("RING.wav", "Buzz.wav"); this has no effect on
    ''' case-insensitive file systems but does on case-sensitive ones.
    ''' </summary>
    <Settings(type:="ringsoundfile")> Public Property RingSound As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\RING.wav"
    <Settings(type:="buzzsoundfile")> Public Property BuzzSound As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\Buzz.wav"
    <Settings(type:="MessageSoundDevice")> Public Property MessageSoundDevice As String = String.Empty
End Class

Friend Class ChatFontStyle
    <Settings(type:="ChatFontColor")> Public Property FontColor As String = "black"
    <Settings(type:="ChatFontUnderline")> Public Property FontUnderline As String = "none"
    <Settings(type:="ChatFontItalic")> Public Property FontItalic As String = "Normal"
    <Settings(type:="ChatFontBold")> Public Property FontBold As String = "Normal"
    <Settings(type:="ChatFontName")> Public Property FontName As String = "Calibri"
    ''' <summary>
    ''' The integer literal 14 is implicitly converted, so the property starts as the string "14".
    ''' </summary>
    <Settings(type:="ChatFontSize")> Public Property FontSize As String = 14
End Class

Friend Class SortOptions
    <Settings(type:="SortType")> Public Property sorttype As String = "Groups"
End Class

''' <summary>
''' Each list-style key is placed alone in its own class and flagged IsBigValue, which distinguishes
''' it from the ordinary single-value keys.
''' </summary>
Friend Class FavouriteGroups
    <Settings(type:="FavouriteGroups", IsBigValue:=True)> Public Property FavouriteGroups As String = String.Empty
End Class

Friend Class FavouriteUsers
    <Settings(type:="FavouriteUsers", IsBigValue:=True)> Public Property FavouriteUsers As String = String.Empty
End Class

Friend Class RecentUsers
    <Settings(type:="RecentUsers", IsBigValue:=True)> Public Property RecentUsers As String = String.Empty
End Class

Friend Class FavouriteChatRooms
    <Settings(type:="FavouriteChatRooms", IsBigValue:=True)> Public Property FavouriteChatRooms As String = String.Empty
End Class

Friend Class UpdateClientOptions
    <Settings(type:="UpdateClient")> Public Property UpdateClient As String = String.Empty
End Class

Friend Class DisableNewChatActiveOptions
    <Settings(type:="DisableNewChatActive")> Public Property DisableNewChatActive As Boolean = False
End Class

''' <summary>
''' Neither property has an initializer, so ChatTheme starts at 0 and ChatThemeFile starts as
''' Nothing rather than String.Empty; code reading the file path must allow for null.
''' </summary>
Friend Class ChatThemeOptions
    <Settings(type:="ChatTheme")> Public Property ChatTheme As Short
    <Settings(type:="ChatThemeFile")> Public Property ChatThemeFile As String
End Class

''' <summary>
''' These keys ("FontName", "FontSize" and so on) are unprefixed, unlike the "ChatFont" keys in
''' ChatFontStyle; the two groups stay separate only because their key strings differ.
''' </summary>
Friend Class ScreenClipperOptions
    <Settings(type:="snipcontrol")> Public Property snipcontrol As String = "lblPointer"
    <Settings(type:="FontName")> Public Property FontName As String = "Segoe UI"
    <Settings(type:="FontSize")> Public Property FontSize As String = "10"
    <Settings(type:="FontItalic")> Public Property FontItalic As Boolean = False
    <Settings(type:="FontUnderline")> Public Property FontUnderline As Boolean = False
    <Settings(type:="FontBold")> Public Property FontBold As Boolean = False
    ''' <summary>
    ''' Colours are "#RRGGBB" hex strings, so "#FF0000" is pure red and "#000000" is black.
    ''' </summary>
    <Settings(type:="Forecolor")> Public Property Forecolor As String = "#FF0000"
    ''' <summary>
    ''' Fillcolor starts empty, unlike Forecolor and Textcolor, so code that reads it must handle a
    ''' blank value.
    ''' </summary>
    <Settings(type:="Fillcolor")> Public Property Fillcolor As String = String.Empty
    <Settings(type:="Textcolor")> Public Property Textcolor As String = "#000000"
    ''' <summary>
    ''' Linewidth is stored as the string "1" and must be parsed before it is used as a width.
    ''' </summary>
    <Settings(type:="Linewidth")> Public Property Linewidth As String = "1"
End Class
