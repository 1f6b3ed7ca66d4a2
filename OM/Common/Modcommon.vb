Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace Common

    ''' <summary>
    ''' The client's globals (paths, options, open-chat state) and the small conversions every part uses.
    ''' Members whose type is a class of the client program (its chat tabs, chat design, forms, token store)
    ''' are Object here, because the library cannot name the program's classes.
    ''' </summary>
    Public Module Modcommon

        Private Const STANDARD_PRODUCT_NAME As String = "PrivoRio"

#Region "Enums"

        Public Enum GalleryType
            None = 0
            All = 1
            Images = 2
            AudioVideos = 3
            WordEXCELPDF = 4
            Links = 5
            Others = 6
            Poll = 7
            Starred = 8
            AllFiles = 9
            Files = 10
            Videos = 11
            Polls = 12
            ALLNEW = 13
        End Enum

        ''' <summary>The screens LoadForms shows in the main window: 0 login, 3 users, 7 information, 8 auto sign-in, 9 office wall.</summary>
        Public Enum FrmType
            Login = 0
            User = 3
            Desk = 4
            OutputTask = 5
            OutputTime = 6
            Information = 7
            AutoSignIn = 8
            OfficeWall = 9
        End Enum

        Public Enum WindowViewType
            Tabbed = 0
            Popup = 1
            [Single] = 2
            Tiles = 3
        End Enum

        Public Enum SortType
            Groups = 0
            Name = 1
            Username = 2
            UserStatus = 3
            Recent = 4
            Availability = 5
            Actions = 6
            Gender = 7
        End Enum

        Public Enum ChatHistoryType
            Today = 0
            FromYesterday = 1
            Last3Days = 2
            Last7Days = 3
            Last1Month = 4
            Last3Months = 5
            All = 6
            Gallery = 7
        End Enum

        ''' <summary>The chat window views as the chat pages compare them (same values as WindowViewType).</summary>
        Public Enum WindowView
            TAB = 0
            POPUP = 1
            [SINGLE] = 2
        End Enum

        ''' <summary>What the signed-in user may do in a remote-desktop session.</summary>
        Public Enum Privilege
            StartRemoteScreen = 1
            StopRemoteScreen = 2
        End Enum

#End Region

#Region "Globals"

        Public ACTIVECHAT_KEY As String = ""
        Public ADD_OFFLINEUSER_GROUP_CHAT As Boolean = True
        Public ALERTCOUNT As Integer
        Public ALERTUSER_STATUS As String = ""
        Public ALLOW_AI_ASSISTANTS As Boolean = True
        Public ALLOW_CONTROL As Boolean
        Public ALLOW_ENTER As Boolean
        Public ALL_USERS_TAB_COLLLAPSE As Boolean
        Public ALL_USERS_TAB_SELECTED As Boolean = True
        Public AM_NEW_USER As Boolean
        Public AM_PEER_SERVER As Boolean
        Public APPLICATION_FIRST_LOAD As Boolean
        Public ARABIC_FONT_FAMILY As String = ""
        Public BUZZ_SOUND As String = ""
        Public CALLREQUEST As Boolean
        Public CALLREQUEST_KEY As String = ""
        Public CAN_CHANGE_CHAT_BACKGROUND As Boolean = True
        Public CHANGE_EMAIL_AND_PHONE As Boolean = True
        Public CHANGE_PASSWORD As Boolean = True
        Public CHANGE_PROFILE_PICTURE As Boolean = True
        Public CHATDRAG As String = ""
        Public CHATLOG_SAVE As Boolean = True
        Public CHATROOM_PHOTO_BIG_PATH As String = ""
        Public CHATROOM_PHOTO_PATH As String = ""
        Public CHATROOM_PHOTO_SMALL_PATH As String = ""
        Public CHAT_AUTOCOPY As Boolean = True
        Public CHAT_BOTTOM As Boolean = True
        Public CHAT_BUBBLE_FONTFAMILY As String = ""
        Public CHAT_BUBBLE_FONTSIZE As String = ""
        Public CHAT_BUBBLE_RECEIVE_COLOR As String = ""
        Public CHAT_BUBBLE_SEND_COLOR As String = ""
        Public CHAT_BUBBLE_SHADOW As String = ""
        Public CHAT_BUBBLE_STYLE As String = ""
        Public CHAT_ESCAPE_MESSAGES As Object
        Public CHAT_FONT_BOLD As String = "Normal"
        Public CHAT_FONT_COLOR As String = "black"
        Public CHAT_FONT_ITALIC As String = "Normal"
        Public CHAT_FONT_NAME As String = ""
        Public CHAT_FONT_SIZE As String = ""
        Public CHAT_FONT_UNDERLINE As String = "none"
        Public CHAT_HEIGHT As String = "500"
        Public CHAT_HISTORY As String = "Today"
        Public CHAT_IDLE As Boolean
        Public CHAT_KEY As String = ""
        Public CHAT_LEFT As String = "200"
        Public CHAT_MAX As String = "N"
        Public CHAT_MESSAGE_SOUND As String = ""
        Public CHAT_POPUP As String = "In Minimized State"
        Public CHAT_PRESET_MESSAGES As List(Of OMDB.DTO.PresetMessage)
        Public CHAT_TOOL_RECENT As String = ""
        Public CHAT_TOP As String = "200"
        Public CHAT_WIDTH As String = "550"
        Public CLICKMIN As Boolean
        Public CLICK_CHAT As Boolean
        Public CLOSECHAT_KEY As String = ""
        Public CLOSETAB_CANCEL As Boolean
        Public CLOSE_CANCEL As Boolean
        Public CLOSE_INACTIVE_CHAT As Boolean = True
        Public CLOSE_INACTIVE_CHAT_MIN As Integer = 10
        Public COMPACT_CHAT_VIEW As Boolean
        Public COMPANY_NAME As String = ""
        Public CONVERT_TO_NETWORK_PATH As Boolean
        Public CURRENTMAIN_FORM As Object
        Public CURRENTRIGHT_FORM As Object
        Public CURRENT_DPI As DPIType = DPIType.DPI_96
        Public CUSTOM_DEPARTMENTS As String = ""
        Public DEFAULTVIEW As Boolean = True
        Public DEFAULT_VIEW_WIDTH As String = "750"
        Public DISABLE_SIGNOUT As Boolean
        Public DISALLOW_PASTE As Boolean
        Public DISPLAY_ALL_USERS_TAB As Boolean = True
        Public DISPLAY_MOBILE_STATUS_ONLINE As Boolean
        Public EDIT_DELETE_MINUTES As Integer = 60
        Public EMOJIIMGPATH As String = ""
        Public EMOTION_CLICK As Boolean
        Public ENABLED_ACKNOWLEDGEMENT_MESSAGE As Boolean
        Public ENABLED_CREATE_CHATROOM As Boolean = True
        Public ENABLED_CREATE_GROUPCHAT As Boolean = True
        Public ENABLED_EDIT_DELETE_MESSAGES As Boolean = True
        Public ENABLE_AUDIO_RECORD As Boolean = True
        Public ENABLE_BUZZ As Boolean = True
        Public ENABLE_CONFIDENTICAL_MESSAGE As Boolean
        Public ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL As Boolean = True
        Public ENABLE_REMOTE_DESKTOP As Boolean = True
        Public ENABLE_RESIZE As Boolean
        Public ENABLE_VIDEO_CHAT As Boolean = True
        Public ENABLE_VOICE_CHAT As Boolean = True
        Public END_CHATROOM_LOG As Boolean = True
        Public END_CHAT_LOG As Boolean = True
        Public END_SEARCH_LOG As Boolean = True
        Public FAVORITE_USERS_TAB_COLLLAPSE As Boolean
        Public FCHAT_KEY As String = ""
        Public FILECHAT_KEY As String = ""
        Public FILEDRAG_PATH As String = ""
        Public FILE_BLOCK As Boolean
        Public FILE_PATH As String = ""
        Public FOLDER_PATH As String = "FOLDERPATH"
        Public HAVE_USER_PROFILE_WRITE_PERMISSION As Boolean = True
        Public HIDE_CALENDAR_MONTH_VIEW As Boolean
        Public HIDE_MIN As Boolean
        Public HIDE_PHOTO As Boolean
        Public HIDE_USER_GROUPS As Object
        Public HIDE_WHENMINIMIZED As Boolean
        Public IACCESS_TOKEN As Object
        Public ICHAT_DESIGN As Object
        Public ICHAT_TABS As Object
        Public IDLECOUNT As Integer
        Public IDLE_MIN As String = ""
        Public IE_VERSION As Integer = 11
        Public IMAGE_MAX_SIZE As Integer = 250
        Public IPLAY_SOUND As Object
        Public IPLUGIN_SERVER As Object
        Public IS_AUTO_PLAY_ANNOUNCEMENT As Boolean
        Public IS_AUTO_SWITCH_NEW_TAB As Boolean = True
        Public IS_BUZZ_SOUND As Boolean = True
        Public IS_CUSTOM_CLIENT As Boolean
        Public IS_CUSTOM_PADDING As Boolean
        Public IS_ENABLED_IP_RANGE As Boolean
        Public IS_EXPAND_RIGHT_SIDE_PLUGIN As Boolean
        Public IS_GROUP_ANNOUNCEMENTS As Boolean
        Public IS_LOGIN_SOUND As Boolean
        Public IS_LOGOUT_SOUND As Boolean
        Public IS_MANAGER_FOR_ALL As Boolean
        Public IS_MESSAGE_SOUND As Boolean = True
        Public IS_NEW_MESSAGE As Boolean
        Public IS_OBO_CONNECTED As Boolean
        Public IS_PAUSE_NOTIFY As Boolean
        Public IS_PERSONAL_MESSAGE_DISABLED As Boolean
        Public IS_RING_SOUND As Boolean = True
        Public IS_SAME_SERVER_TIME_ZONE As Boolean = True
        Public IS_SAVE_PASSW_ONLY As Boolean
        Public IS_SERVER_DONOT_FILE_AUTO_DOWNLOAD As Boolean
        Public IS_SINGLE_WINDOW_VIEW As Boolean
        Public IS_SSL_VOIP_SERVER As Boolean
        Public IS_SSL_WEB_API As Boolean
        ''' <summary>The port of the server's Web API (from the sign-in details; 14125 by default).</summary>
        Public WEB_API_PORT As Integer = 14125
        Public IS_SYNC_LOG As Boolean
        Public IS_WINDOWS_10 As Boolean = True
        Public IS_WORKFLOW_ENABLED As Boolean = True
        Public LEAVE_GROUP_CHAT As Boolean
        Public LOADED_PREV_MESSAGE As Boolean
        Public LOCAL_IP_ADDRESS As String = ""
        Public LOGIN_SOUND As String = ""
        Public LOGOUT_SOUND As String = ""
        Public LOG_PATH As String = ""
        Public MAIN_CLOSE As Boolean
        Public MAIN_HEIGHT As String = ""
        Public MAIN_LOCATIONX As String = ""
        Public MAIN_LOCATIONY As String = ""
        Public MainView As Object
        Public MAIN_RIGHT_WIDTH As String = ""
        Public MAIN_WIDTH As String = ""
        Public MESSAGE_SOUND As String = ""
        Public MESSAGE_SOUND_DEVICE As String = ""
        Public MSG_NOTIFY_BOTTOM As Boolean = True
        Public MUTE_MIC As String = ""
        Public NON_DISTURB_MAXIMUM_TIME As Integer
        Public NON_DISTURB_MINIMUM_TIME As Integer
        Public OFFLINEUSER_SEPARATEGROUP As Boolean = True
        Public OFFLINE_FILE_LIST As New List(Of String)
        Public OMDB As Global.OM.OMDB.OMRepository
        Public OMLOGDB As Global.OM.OMDB.OMLogRepository
        Public OM_LANGUAGE As String = "English"
        Public PIN_MSGWINDOW As Boolean
        Public PLUGIN_MODULES As New List(Of Plugin.IModule)
        Public PLUGIN_PATH As String = ""
        Public PREVIOUSCHAT_KEY As String = ""
        Public PREVIOUS_GROUP_CHAT_MESSAGE As Boolean
        Public PRODUCT_EXE_NAME As String = STANDARD_PRODUCT_NAME
        Public PRODUCT_FOLDER_NAME As String = STANDARD_PRODUCT_NAME
        Public PRODUCT_NAME As String = STANDARD_PRODUCT_NAME
        Public PROFILE_BIG_PATH As String = ""
        Public PROFILE_BIG_SIZE As Integer = 150
        Public PROFILE_PATH As String = ""
        Public PROFILE_SIZE As Integer = 48
        Public PROFILE_SMALL_PATH As String = ""
        Public rdprocap As New Concurrent.ConcurrentDictionary(Of String, Boolean)
        Public RECENTEMOJIPATH As String = ""
        Public RECENT_TAB_SELECTED As Boolean
        Public RECENT_USERS_LOADED As Boolean
        Public REMOTEDESK As Boolean
        Public REMOTEDESKRECEIVE_KEY As String = ""
        Public REMOTEDESK_KEY As String = ""
        Public RING_SOUND As String = ""
        Public SAVE_FILE_ON_SERVER As Boolean
        Public SAVE_LOG_ON_SERVER As Boolean = True
        Public SERVER_LESS_COMMUNICATION As Boolean
        Public SERVER_VERSION As Version = New Version(0, 0, 0)
        Public SHOWCUSTOMSTATUS As Boolean
        Public SHOWLOGIN As Boolean
        Public SHOWONLY_OPENEDCHATS As Boolean
        Public SHOWPRESET As Boolean
        Public SHOWVIDEO As Boolean
        Public SHOW_FAVOURITE_USERS As Boolean = True
        Public SHOW_POPUP_MESSAGE As Boolean
        Public SHOW_RECENT_USERS As Boolean = True
        Public SHOW_STATUS_POPUP As Boolean = True
        Public SHOW_TOOLBAR As Boolean
        Public SIGN_OUT As Boolean
        Public SORT_VIEW As SortType = SortType.Groups
        Public SPELL_CHECK As Boolean = True
        Public TEMP_AI_CHAT_PATH As String = ""
        Public TEMP_APPDATA_PATH As String = ""
        Public TEMP_DRIVE_PATH As String = ""
        Public TEMP_LETTER_PROFILE_PATH As String = ""
        Public TEMP_PATH As String = ""
        Public TEXT_SEPARATOR As String = "|~|"
        Public THEME_PATH As String = ""
        Public UDP_255 As String = "255.255.255.255"
        Public UNREAD_MAIL As Integer
        Public USER_GRIDVIEW_DRAG_OVER As String = ""
        Public USER_LOG_SELECTED As Boolean
        Public VIDEOCALL As Boolean
        Public VOICECALL As Boolean
        Public VOICECALL_KEY As String = ""
        Public VOICE_CODEC_SETTINGS As String = ""
        Public WINDOW_VIEW As WindowViewType = WindowViewType.Tabbed

#End Region

#Region "Start-up"

        ''' <summary>Sets the paths the client needs before any form loads: the data, log, photo, voice-note (Audios), temp, theme, emoji and plug-in folders.</summary>
        Public Sub SetDefaultValues()
            Try
                Dim exeDir As String = Path.GetDirectoryName(Application.ExecutablePath)
                PRODUCT_EXE_NAME = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
                Dim appData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), PRODUCT_FOLDER_NAME)
                TEMP_APPDATA_PATH = Path.Combine(Path.GetTempPath(), PRODUCT_FOLDER_NAME)
                TEMP_PATH = Path.Combine(TEMP_APPDATA_PATH, "Temp")
                TEMP_DRIVE_PATH = Path.Combine(TEMP_APPDATA_PATH, "Drive")
                TEMP_AI_CHAT_PATH = Path.Combine(TEMP_APPDATA_PATH, "AIChat")
                TEMP_LETTER_PROFILE_PATH = Path.Combine(TEMP_APPDATA_PATH, "LetterProfile")
                PLUGIN_PATH = Path.Combine(exeDir, "Plugins")
                THEME_PATH = Path.Combine(exeDir, "Themes")
                EMOJIIMGPATH = Path.Combine(exeDir, "Emoji")
                RECENTEMOJIPATH = Path.Combine(appData, "RecentEmoji.txt")
                ' The user's data (databases, logs, photos, received files) lives under the program's folder in AppData.
                FILE_PATH = appData
                LOG_PATH = Path.Combine(appData, "Logs")
                PROFILE_PATH = Path.Combine(appData, "Profile")
                PROFILE_SMALL_PATH = Path.Combine(PROFILE_PATH, "Small")
                PROFILE_BIG_PATH = Path.Combine(PROFILE_PATH, "Big")
                CHATROOM_PHOTO_PATH = Path.Combine(appData, "ChatRoom")
                CHATROOM_PHOTO_SMALL_PATH = Path.Combine(CHATROOM_PHOTO_PATH, "Small")
                CHATROOM_PHOTO_BIG_PATH = Path.Combine(CHATROOM_PHOTO_PATH, "Big")
                For Each dir As String In {appData, TEMP_APPDATA_PATH, TEMP_PATH, TEMP_DRIVE_PATH, TEMP_AI_CHAT_PATH, TEMP_LETTER_PROFILE_PATH, LOG_PATH,
                                           PROFILE_PATH, PROFILE_SMALL_PATH, PROFILE_BIG_PATH, CHATROOM_PHOTO_PATH, CHATROOM_PHOTO_SMALL_PATH, CHATROOM_PHOTO_BIG_PATH,
                                           Path.Combine(FILE_PATH, "Audios")}
                    CreateDir(dir)
                Next
                IS_WINDOWS_10 = Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 10
                SetSecurityProtocol()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        Public Sub SetSecurityProtocol()
            Try
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>True for the standard product; a custom-branded client has another product name.</summary>
        Public Function HaveProductName() As Boolean
            Return String.Equals(PRODUCT_NAME, STANDARD_PRODUCT_NAME, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function IsCustomClient() As Boolean
            Return Not HaveProductName()
        End Function

        ''' <summary>The folder that holds a user's databases (the folder itself, created when missing).</summary>
        Public Function ToDbPath(folder As String) As String
            CreateDir(folder)
            Return folder
        End Function

#End Region

#Region "Language"

        ''' <summary>The text in the chosen language (OM_LANGUAGE); the English text when there is no translation.</summary>
        Public Function ChangeLanguageForText(text As String) As String
            Try
                If String.IsNullOrEmpty(text) OrElse OM_LANGUAGE = "English" Then Return text
                Dim translated As Object = Global.OM.File.Util.LanguageText(text)
                If translated Is Nothing OrElse String.IsNullOrEmpty(CStr(translated)) Then Return text
                Return CStr(translated)
            Catch ex As Exception
                LogData(ex)
                Return text
            End Try
        End Function

        ''' <summary>The English text behind a translated one (the reverse of ChangeLanguageForText).</summary>
        Public Function ChangeEnglishText(text As String) As String
            Try
                If String.IsNullOrEmpty(text) OrElse OM_LANGUAGE = "English" Then Return text
                For Each entry As DictionaryEntry In Global.OM.File.Util.LanguageText
                    If String.Equals(CStr(entry.Value), text) Then Return CStr(entry.Key)
                Next
                Return text
            Catch ex As Exception
                LogData(ex)
                Return text
            End Try
        End Function

#End Region

#Region "Ids and keys"

        ''' <summary>The user part of a JID or key: "42@server/pc" gives "42".</summary>
        Public Function UserID(jid As Object) As String
            If jid Is Nothing Then Return String.Empty
            Dim s As String = jid.ToString()
            Dim at As Integer = s.IndexOf("@"c)
            If at >= 0 Then Return s.Substring(0, at)
            Dim slash As Integer = s.IndexOf("/"c)
            Return If(slash >= 0, s.Substring(0, slash), s)
        End Function

        ''' <summary>The server part of a key: "42@server/pc" gives "server".</summary>
        Public Function ServerKey(key As String) As String
            If String.IsNullOrEmpty(key) Then Return String.Empty
            Dim s As String = key
            Dim at As Integer = s.IndexOf("@"c)
            If at >= 0 Then s = s.Substring(at + 1)
            Dim slash As Integer = s.IndexOf("/"c)
            Return If(slash >= 0, s.Substring(0, slash), s)
        End Function

        ''' <summary>A JID from a key; a bare user id gets the signed-in user's server.</summary>
        Public Function CreateJID(key As String, Optional resource As String = "") As Packet.Jid
            Dim full As String = key
            If Not full.Contains("@") Then full = String.Format("{0}@{1}", key, MyServer())
            If Not String.IsNullOrEmpty(resource) Then full &= "/" & resource
            Return New Packet.Jid(full)
        End Function

        ''' <summary>A JID of a user id on the given server, with the resource when there is one.</summary>
        Public Function CreateJID(key As String, server As String, resource As String) As Packet.Jid
            Dim full As String = String.Format("{0}@{1}", key, server)
            If Not String.IsNullOrEmpty(resource) Then full &= "/" & resource
            Return New Packet.Jid(full)
        End Function

        ''' <summary>A new group-chat (room) JID on the conference service of the server.</summary>
        Public Function CreateRoomKey(Optional connection As Object = Nothing) As Packet.Jid
            Return New Packet.Jid(String.Format("{0}@conference.{1}", GetUniqueAlphaNumericID(), MyServer()))
        End Function

        Private Function MyServer() As String
            Try
                Dim c As Client.XMPPClient = Client.ExClient.Client()
                If c IsNot Nothing AndAlso c.MyJid IsNot Nothing Then Return c.MyJid.Server
            Catch ex As Exception
                LogData(ex)
            End Try
            Return String.Empty
        End Function

        ''' <summary>A plug-in chat key without its server prefix ("server_OT12" gives "OT12").</summary>
        Public Function PluginKey(key As String) As String
            If String.IsNullOrEmpty(key) Then Return String.Empty
            Dim server As String = MyServer()
            If Not String.IsNullOrEmpty(server) AndAlso key.StartsWith(server & "_") Then Return key.Substring(server.Length + 1)
            Return key
        End Function

        ''' <summary>The user folder name of a user id: its digits mapped to letters (0 = a ... 9 = j).</summary>
        Public Function Number2String(number As Integer) As String
            Dim sb As New Text.StringBuilder()
            For Each c As Char In number.ToString(CultureInfo.InvariantCulture)
                If Char.IsDigit(c) Then sb.Append(ChrW(AscW("a"c) + (AscW(c) - AscW("0"c)))) Else sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The key a drive file is known by: its path below the drive folder, forward slashes, lower case.</summary>
        Public Function ConvertToDriveFileKey(filePath As String) As String
            If String.IsNullOrEmpty(filePath) Then Return String.Empty
            Return Path.GetFileName(filePath).ToLower()
        End Function

#End Region

#Region "Server version"

        Public Function ToVersion(value As String) As Version
            Dim v As Version = Nothing
            If Not String.IsNullOrEmpty(value) AndAlso Version.TryParse(value.Trim(), v) Then Return v
            Return New Version(0, 0, 0)
        End Function

        Public Function IsLatestServer(version As Version) As Boolean
            Return SERVER_VERSION IsNot Nothing AndAlso SERVER_VERSION >= version
        End Function

        Public Function Is_Above_1_4_3_Server() As Boolean
            Return IsLatestServer(New Version(1, 4, 3))
        End Function

        Public Function Is_Above_1_5_0_Server() As Boolean
            Return IsLatestServer(New Version(1, 5, 0))
        End Function

        Public Function Is_Above_1_9_17_Server() As Boolean
            Return IsLatestServer(New Version(1, 9, 17))
        End Function

        Public Function Is_Above_1_9_22_Server() As Boolean
            Return IsLatestServer(New Version(1, 9, 22))
        End Function

        Public Function Is_Above_1_9_25_Server() As Boolean
            Return IsLatestServer(New Version(1, 9, 25))
        End Function

        Public Function Is_Above_1_9_33_Server() As Boolean
            Return IsLatestServer(New Version(1, 9, 33))
        End Function

        Public Function Is_Above_1_9_40_Server() As Boolean
            Return IsLatestServer(New Version(1, 9, 40))
        End Function

        Public Function Is_Above_1_9_48_Server() As Boolean
            Return IsLatestServer(New Version(1, 9, 48))
        End Function

#End Region

#Region "Dates"

        Private ReadOnly _dateFormats As String() = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fffZ", "yyyy-MM-ddTHH:mm:ssZ", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd HH:mm:ss"}

        ''' <summary>A date from the text the logs and the protocol store (ToStandardDateString and ISO forms); Date.MinValue when empty.</summary>
        Public Function ToDateTime(value As Object) As Date
            If value Is Nothing OrElse IsDBNull(value) Then Return Date.MinValue
            If TypeOf value Is Date Then Return CDate(value)
            Return ToDateTime(CStr(value))
        End Function

        <Extension()>
        Public Function ToDateTime(value As String) As Date
            If value Is Nothing Then Return Date.MinValue
            Dim s As String = value.Trim()
            If s.Length = 0 Then Return Date.MinValue
            Dim dt As Date
            If Date.TryParseExact(s, _dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dt) Then Return dt
            If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
            If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, dt) Then Return dt
            Return Date.MinValue
        End Function

        Public Function CToDateTime(value As Object) As Date
            Return ToDateTime(value)
        End Function

        <Extension()>
        Public Function ConvertDateString(value As String) As Date
            Return ToDateTime(value)
        End Function

        Public Function ConvertDateString(culture As CultureInfo, value As String) As Date
            Dim dt As Date
            If Not String.IsNullOrEmpty(value) AndAlso Date.TryParse(value, culture, DateTimeStyles.None, dt) Then Return dt
            Return ToDateTime(value)
        End Function

        ''' <summary>The first day of the month a monthly log table is named after ("yyyyMM...").</summary>
        Public Function CTableNameToDate(tableName As String) As Date
            Dim digits As String = Regex.Replace(If(tableName, ""), "\D", "")
            If digits.Length < 6 Then Return Date.MinValue
            Return New Date(CInt(digits.Substring(0, 4)), CInt(digits.Substring(4, 2)), 1)
        End Function

        ''' <summary>Time for today, "Yesterday time", else "MMM dd, time" (with the year before it for another year).</summary>
        <Extension()>
        Public Function ToFullDateTimeFormat(dt As Date) As String
            Dim dd As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Select Case dd
                Case 0 : Return dt.ToShortTimeString
                Case 1 : Return String.Format("{0} {1}", ChangeLanguageForText("Yesterday"), dt.ToShortTimeString)
                Case Else : Return String.Format("{0} {1}", If(dt.Year <> Now.Year, dt.Year & " ", "") & dt.ToString("MMM dd,"), dt.ToShortTimeString)
            End Select
        End Function

        <Extension()>
        Public Function ToShortDateTimeFormat(dt As Date) As String
            Return dt.ToString("dd-MMM-yyyy hh:mm tt", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The full date and time as a chat's search date keeps it (read back with CDate).</summary>
        Public Function ToFullDate(dt As Date) As String
            Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The date as the protocol and the log tables store it: yyyy-MM-dd HH:mm:ss.fff, invariant.</summary>
        <Extension()>
        Public Function ToStandardDateString(dt As Date) As String
            Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A version as the client shows it: major.minor.build.</summary>
        <Extension()>
        Public Function ToVersionString(v As Version) As String
            If v Is Nothing Then Return String.Empty
            Return String.Format("{0}.{1}.{2}", v.Major, v.Minor, Math.Max(0, v.Build))
        End Function

        ''' <summary>Date and time in the user's short form (drive file lists).</summary>
        Public Function ToShortDateTimeFormat2(dt As Date) As String
            Return dt.ToString("g", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Time for today, "Yesterday time", else the full date with the time (poll answers).</summary>
        Public Function ToFullDateTimeFormat2(dt As Date) As String
            Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
                Case 0 : Return dt.ToShortTimeString
                Case 1 : Return String.Format("{0} {1}", ChangeLanguageForText("Yesterday"), dt.ToShortTimeString)
                Case Else : Return String.Format("{0} {1}", dt.ToString("MMM dd, yyyy"), dt.ToShortTimeString)
            End Select
        End Function

        ''' <summary>The date alone as the logs keep it (yyyy-MM-dd), e.g. a message's CreatedDateOnly.</summary>
        Public Function ToShortDate(dt As Date) As String
            Return dt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The month shown under the day in a chat's date header ("Mar" this year, "Mar 2023" before).</summary>
        <Extension()>
        Public Function ToDateHeaderFormat(dt As Date) As String
            If dt.Year = Now.Year Then Return dt.ToString("MMM")
            Return dt.ToString("MMM yyyy")
        End Function

        ''' <summary>The tm attribute a chat line carries (its time, standard form).</summary>
        Public Function GetTmArg(dt As Object) As String
            Return String.Format(" tm='{0}' ", ToStandardDateString(ToDateTime(dt)))
        End Function

        ''' <summary>The un attribute a chat line carries (the sender's name).</summary>
        Public Function GetUnArg(userName As String) As String
            Return String.Format(" un='{0}' ", HttpHtmlEncode(userName).Replace("'", "&#39;"))
        End Function

#End Region

#Region "Colours and images"

        ''' <summary>A colour from "#RRGGBB", "#AARRGGBB", a name or "r,g,b"; Color.Empty for an empty text.</summary>
        <Extension()>
        Public Function ToColor(value As String) As Color
            Try
                If String.IsNullOrEmpty(value) Then Return Color.Empty
                Dim s As String = value.Trim()
                If s.Contains(",") Then
                    Dim p As Integer() = s.Split(","c).Select(Function(x) CInt(x.Trim())).ToArray()
                    If p.Length = 4 Then Return Color.FromArgb(p(0), p(1), p(2), p(3))
                    Return Color.FromArgb(p(0), p(1), p(2))
                End If
                Return ColorTranslator.FromHtml(s)
            Catch ex As Exception
                LogData(value, ex)
                Return Color.Empty
            End Try
        End Function

        ''' <summary>The colour as "#RRGGBB" for HTML and the settings.</summary>
        Public Function FromColor(c As Color) As String
            Return String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
        End Function

        ''' <summary>The colour as a CSS rgba() with the given opacity.</summary>
        Public Function ToRGB(c As Object, opacity As String) As String
            Dim col As Color = If(TypeOf c Is Color, CType(c, Color), ToColor(CStr(c)))
            Return String.Format("rgba({0},{1},{2},{3})", col.R, col.G, col.B, opacity)
        End Function

        ''' <summary>A round copy of the image, size by size pixels (the photos in the user lists).</summary>
        Public Function CropToCircle(img As Image, size As Integer) As Image
            If img Is Nothing Then Return Nothing
            Dim bmp As New Bitmap(size, size)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                Using gp As New GraphicsPath()
                    gp.AddEllipse(0, 0, size - 1, size - 1)
                    g.SetClip(gp)
                    g.DrawImage(img, 0, 0, size, size)
                End Using
            End Using
            Return bmp
        End Function

        ''' <summary>An image read from a file without keeping the file locked; Nothing when it is missing or unreadable.</summary>
        ''' <summary>The picture of a file drawn at the given size (Nothing when it can't be read).</summary>
        Public Function ImageFromFile(filePath As String, size As Size) As Image
            Using img As Image = ImageFromFile(filePath)
                If img Is Nothing Then Return Nothing
                Return New Bitmap(img, size)
            End Using
        End Function

        Public Function ImageFromFile(filePath As String, Optional isBig As Boolean = False, Optional keepOriginal As Boolean = False) As Image
            Try
                If String.IsNullOrEmpty(filePath) OrElse Not IO.File.Exists(filePath) Then Return Nothing
                Using ms As New MemoryStream(IO.File.ReadAllBytes(filePath))
                    Using img As Image = Image.FromStream(ms)
                        Return New Bitmap(img)
                    End Using
                End Using
            Catch ex As Exception
                LogData(filePath, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>A copy of the image drawn with the given opacity (0 to 1).</summary>
        Public Function ChangeOpacity(img As Image, opacity As Double) As Image
            If img Is Nothing Then Return Nothing
            Dim bmp As New Bitmap(img.Width, img.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                Dim cm As New ColorMatrix() With {.Matrix33 = CSng(opacity)}
                Using ia As New ImageAttributes()
                    ia.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
                    g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
                End Using
            End Using
            Return bmp
        End Function

        Private _resourceManager As Resources.ResourceManager

        ''' <summary>An image of the program's resources (My.Resources of the client), the dark one in the dark theme.</summary>
        Public Function GetResourceImage(imgName As String, darkImgName As String) As Image
            If Template.IS_DARK_THEME Then imgName = darkImgName
            Return GetResourceImage(imgName)
        End Function

        Public Function GetResourceImage(imgName As String) As Image
            Try
                If _resourceManager Is Nothing Then
                    Dim asm As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
                    If asm Is Nothing Then Return Nothing
                    Dim res As String = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith(".Resources.resources"))
                    If res Is Nothing Then Return Nothing
                    _resourceManager = New Resources.ResourceManager(res.Substring(0, res.Length - ".resources".Length), asm)
                End If
                Return TryCast(_resourceManager.GetObject(imgName), Image)
            Catch ex As Exception
                LogData(imgName, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>val1 for the light theme, val2 for the dark theme.</summary>
        Public Function GetTemplateValue(val1 As String, val2 As String) As String
            Return If(Template.IS_DARK_THEME, val2, val1)
        End Function

        ''' <summary>The size the text takes in the given font (the chat font when none is given).</summary>
        Public Function GetTextSize(text As String, Optional font As Font = Nothing) As SizeF
            Using bmp As New Bitmap(1, 1)
                Using g As Graphics = Graphics.FromImage(bmp)
                    If font IsNot Nothing Then Return g.MeasureString(text, font)
                    Using f As New Font(If(String.IsNullOrEmpty(CHAT_FONT_NAME), "Segoe UI", CHAT_FONT_NAME), 9.0F)
                        Return g.MeasureString(text, f)
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>The working area of the screen the form is on.</summary>
        Public Function SystemScreenWorkingAreaSize(frm As Control) As Size
            Return Screen.FromControl(frm).WorkingArea.Size
        End Function

        Public Function GetProfileBigPath(photoKey As String) As String
            Return Path.Combine(PROFILE_BIG_PATH, photoKey)
        End Function

#End Region

#Region "Chat windows"

        ' The chat tabs, designs and forms are the client program's classes; they are reached late-bound
        ' through ICHAT_TABS, ICHAT_DESIGN and the forms the callers pass.

        Public Function GetActiveChatWindow(Optional chatKey As String = "") As Object
            Try
                If ICHAT_TABS Is Nothing Then Return Nothing
                Return ICHAT_TABS.GetActiveChatWindow(chatKey)
            Catch ex As Exception
                LogData(ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>The chat window of a one-to-one or group chat key; Nothing when none is open.</summary>
        Public Function GetChatForm(chatKey As String) As Object
            Try
                If ICHAT_TABS Is Nothing Then Return Nothing
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then Return ICHAT_TABS.GetChatForm(chatKey)
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then Return ICHAT_TABS.GetGroupChatForm(chatKey)
            Catch ex As Exception
                LogData(ex)
            End Try
            Return Nothing
        End Function

        ''' <summary>Makes the tab of the key the active one in its chat window.</summary>
        Public Sub SetActiveChatWindow(chatKey As String, Optional arrowClick As Boolean = False)
            Try
                If ICHAT_TABS IsNot Nothing Then ICHAT_TABS.ChangeActiveTab(chatKey, True, arrowClick)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>Brings the chat window to the front (restored if minimised) and selects the chat's tab.</summary>
        Public Sub ActivateChatWindow(chatForm As Form, xArg As Object)
            Try
                If chatForm Is Nothing Then Exit Sub
                If chatForm.WindowState = FormWindowState.Minimized Then chatForm.WindowState = FormWindowState.Normal
                If Not chatForm.Visible Then chatForm.Show()
                chatForm.Activate()
                If xArg IsNot Nothing Then SetActiveChatWindow(CStr(xArg.Key), False)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>Sets the chat design the pages are built with: compact (DefaultChatView) or bubbles (BubbleChatView).</summary>
        Public Sub SetChatView()
            Try
                Dim asm As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
                If asm Is Nothing Then Exit Sub
                Dim design As String = If(COMPACT_CHAT_VIEW, "DefaultChatView", "BubbleChatView")
                Dim t As Type = asm.GetTypes().FirstOrDefault(Function(x) x.Name = design)
                If t IsNot Nothing Then ICHAT_DESIGN = Activator.CreateInstance(t)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>Flashes the window's task-bar button until the window comes to the front.</summary>
        Public Sub FlashBeginChatAlways(handle As IntPtr)
            FlashWin.FlashWindowEx(handle)
        End Sub

        ''' <summary>True when the announcement form is one being written (its key is not yet a sent announcement's).</summary>
        Public Function IsNewAnnouncement(frm As Plugin.Details) As Boolean
            Return frm IsNot Nothing AndAlso (String.IsNullOrEmpty(frm.Key) OrElse frm.Key.StartsWith("new", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>True when the signed-in user is an admin, or a manager with rights over all users (IS_MANAGER_FOR_ALL).</summary>
        Public Function HaveManagerRightsForAll(xArg As Object) As Boolean
            Try
                Dim c As Client.XMPPClient = Client.ExClient.Client()
                If c Is Nothing Then Return False
                Return c.IsAdmin OrElse (c.IsManager AndAlso IS_MANAGER_FOR_ALL)
            Catch ex As Exception
                LogData(ex)
                Return False
            End Try
        End Function

        Public Function HavePrivilege(p As Privilege) As Boolean
            Select Case p
                Case Privilege.StartRemoteScreen : Return ENABLE_REMOTE_DESKTOP
                Case Else : Return True
            End Select
        End Function

        ''' <summary>The display name of a user name (the roster name); the name itself when the user is unknown.</summary>
        Public Function GetDisplaynameFromUname(name As String) As String
            Dim u As User.UserInfo = User.UserCollection.GetUserByName(name)
            If u IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.Name) Then Return u.Name
            Return name
        End Function

        Public Function GetDisallowPasteAlertMessage() As String
            Return ChangeLanguageForText("Paste is disabled by your administrator.")
        End Function

        Public Function CanShowDepartments() As Boolean
            Return Not String.IsNullOrEmpty(CUSTOM_DEPARTMENTS)
        End Function

        ''' <summary>
        ''' The status text a user list shows: of the given status (a UserStatus), or of the user's own status (True/False).
        ''' The list draws the personal message beside it itself (and the status alone when there is none).
        ''' </summary>
        Public Function GetUserListStatus(u As User.UserInfo, statusOrDetail As Object) As String
            Dim status As User.UserStatus = User.UserStatus.Offline
            If TypeOf statusOrDetail Is User.UserStatus Then
                status = CType(statusOrDetail, User.UserStatus)
            ElseIf u IsNot Nothing Then
                status = u.UserStatus
            End If
            Select Case status
                Case User.UserStatus.Offline : Return ChangeLanguageForText("Offline")
                Case User.UserStatus.Online, User.UserStatus.Available : Return ChangeLanguageForText("Online")
                Case Else : Return ChangeLanguageForText(Regex.Replace(status.ToString(), "(?<=[a-z])(?=[A-Z])", " ").Replace("_", " "))
            End Select
        End Function

        ''' <summary>The icon drawn beside users signed in from a phone.</summary>
        Public Function GetMobileStatusImage() As Image
            Return GetResourceImage("mobile", "mobile2")
        End Function

        ''' <summary>True when a dropped HTML fragment holds images (img tags with a src).</summary>
        Public Function GetHtmlImages(html As String) As Boolean
            If String.IsNullOrEmpty(html) Then Return False
            Return Regex.IsMatch(html, "<img\s[^>]*src\s*=", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>
        ''' The file of the first image in a dropped HTML fragment: a local src as it is, a web one
        ''' downloaded to TEMP_PATH; "" when there is none.
        ''' </summary>
        Public Function DD_GetHtmlImages(html As String) As String
            Try
                Dim m = Regex.Match(html, "<img\s[^>]*src\s*=\s*[""']([^""']+)[""']", RegexOptions.IgnoreCase)
                If Not m.Success Then Return ""
                Dim src As String = Net.WebUtility.HtmlDecode(m.Groups(1).Value)
                Dim uri As Uri = Nothing
                If Not Uri.TryCreate(src, UriKind.Absolute, uri) Then Return ""
                If uri.IsFile Then Return If(IO.File.Exists(uri.LocalPath), uri.LocalPath, "")
                If uri.Scheme <> Uri.UriSchemeHttp AndAlso uri.Scheme <> Uri.UriSchemeHttps Then Return ""
                Dim fileName As String = Path.GetFileName(uri.LocalPath)
                If String.IsNullOrEmpty(fileName) Then fileName = "image.png"
                Dim target As String = Path.Combine(TEMP_PATH, fileName)
                Using wc As New Net.WebClient()
                    wc.DownloadFile(uri, target)
                End Using
                Return target
            Catch ex As Exception
                LogData("DD_GetHtmlImages", ex)
            End Try
            Return ""
        End Function

        ''' <summary>Keeps a profile photo within PROFILE_BIG_SIZE: a larger one is scaled down in place.</summary>
        Public Sub CheckProfileImageAndResize(filePath As String)
            Try
                If Not IO.File.Exists(filePath) Then Exit Sub
                Dim w, h As Integer
                Using img As Image = ImageFromFile(filePath)
                    If img Is Nothing Then Exit Sub
                    w = img.Width : h = img.Height
                End Using
                If w > PROFILE_BIG_SIZE OrElse h > PROFILE_BIG_SIZE Then ImageHelper.Resize(filePath, PROFILE_BIG_SIZE, PROFILE_BIG_SIZE, filePath, False)
            Catch ex As Exception
                LogData(filePath, ex)
            End Try
        End Sub

#End Region

#Region "Notifications"

        ' The pop-ups are kept in File.Util.ChatBottomForms under their key, a newer one for a key replacing the older.

        ''' <summary>Shows the pop-up of a new message (or call request); not while notifications are paused or pop-ups are off (call requests always show).</summary>
        Public Sub ShowMessageNotification(message As String, chatKey As String, chatForm As Object, msg As Packet.protocol.client.Message,
                                           Optional isCallRequest As Boolean = False, Optional callerName As String = "", Optional channel As String = "",
                                           Optional isVideo As Boolean = False, Optional orgMessage As String = "", Optional isRemoteDesktop As Boolean = False)
            If Not isCallRequest AndAlso (IS_PAUSE_NOTIFY OrElse Not SHOW_POPUP_MESSAGE) Then Exit Sub
            ShowNotification(isCallRequest, message, chatKey, chatForm, msg, isCallRequest, False, False, False, callerName, channel, isVideo, orgMessage, "", isRemoteDesktop, False)
        End Sub

        ''' <summary>The mail pop-up: the unread count when unread mail is waiting (isUnread), else the title and the mail's date.</summary>
        Public Sub ShowUnreadMailnotify(title As String, mailDate As String, isUnread As Boolean)
            Dim text As String = If(String.IsNullOrEmpty(mailDate), title, String.Format("{0}  {1}", title, mailDate))
            ShowNotification(False, text, "mail", Nothing, Nothing, False, True, False, isUnread, "", "", False, "", "Mail", False, False)
        End Sub

        ''' <summary>A pop-up about a chat room (e.g. "You are removed from ...").</summary>
        Public Sub ShowChatRoomNotification(message As String)
            ShowNotification(False, message, GetUniqueAlphaNumericID(), Nothing, Nothing, False, False, False, False, "", "", False, "", "", False, False)
        End Sub

        Private Sub ShowNotification(keepOpen As Boolean, text As String, key As String, chatForm As Object, msg As Packet.protocol.client.Message,
                                     isCallRequest As Boolean, isMail As Boolean, isNotes As Boolean, isUnread As Boolean, callerName As String,
                                     channel As String, isVideo As Boolean, orgMessage As String, pluginName As String, isRemoteDesktop As Boolean, isSilent As Boolean)
            Try
                Dim forms As Dictionary(Of String, Object) = Global.OM.File.Util.ChatBottomForms
                If forms.ContainsKey(key) Then
                    Dim old As Form = TryCast(forms(key), Form)
                    forms.Remove(key)
                    If old IsNot Nothing AndAlso Not old.IsDisposed Then old.Close()
                End If
                Dim n As New MessageNotification(text, key, forms.Count, chatForm, msg, isCallRequest, isMail, isNotes, isUnread,
                                                 callerName, channel, isVideo, orgMessage, pluginName, isRemoteDesktop, isSilent)
                forms(n.Key) = n
                n.Notify(keepOpen)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>The pop-up video window of a one-to-one video call; onMute hears the popup's mute button.</summary>
        Public Function ShellVideoChat(chatKey As String, target As Object, peerName As String, frozen As Image, onMute As Action(Of String, Boolean)) As RD.RemoteDesktop
            Dim shell As New RD.RemoteDesktop With {.Videochat = True, .Jchannel = chatKey}
            If onMute IsNot Nothing Then AddHandler shell.OnMuteMic, Sub(isMute As Boolean) onMute(chatKey, isMute)
            shell.ActivatePopup("", True, False, False, peerName)
            Return shell
        End Function

#End Region

#Region "Users and idle"

        ''' <summary>
        ''' The user's photo: the saved profile photo (big or small), the photo at photoUrlPath, else a picture of the
        ''' name's initials; greyed when isGray and the user is offline, corners rounded by radius when isRound.
        ''' </summary>
        Public Function GetUserPhoto(userID As Integer, status As User.UserStatus, Optional loadPhoto As Boolean = True, Optional isBigPhoto As Boolean = False,
                                     Optional withStatus As Boolean = True, Optional isRound As Boolean = True, Optional radius As Integer = 5,
                                     Optional isGray As Boolean = False, Optional displayName As String = "", Optional photoUrlPath As String = "") As Image
            Try
                Dim u As User.UserInfo = User.UserCollection.GetUser(userID)
                If u IsNot Nothing AndAlso String.IsNullOrEmpty(displayName) Then displayName = u.Name
                Dim img As Image = Nothing
                If loadPhoto Then
                    If Not String.IsNullOrEmpty(photoUrlPath) Then img = ImageFromFile(ConvertFileUriToLocalPath(photoUrlPath))
                    Dim lu As User.LUser = TryCast(u, User.LUser)
                    If img Is Nothing AndAlso lu IsNot Nothing AndAlso Not String.IsNullOrEmpty(lu.PhotoKey) Then
                        img = ImageFromFile(Path.Combine(If(isBigPhoto, PROFILE_BIG_PATH, PROFILE_PATH), lu.PhotoKey))
                    End If
                End If
                If img Is Nothing Then img = HtmlHelper.GetLetterImage(displayName)
                If isGray AndAlso status = User.UserStatus.Offline Then img = ToGray(img)
                If isRound AndAlso radius > 0 Then img = RoundCorners(img, radius)
                Return img
            Catch ex As Exception
                LogData(ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>The photo saved under the key (PROFILE_PATH), else the initials of the user.</summary>
        Public Function GetUserPhotofromkey(photoKey As String, userID As Long) As Image
            Dim img As Image = Nothing
            If Not String.IsNullOrEmpty(photoKey) Then img = ImageFromFile(Path.Combine(PROFILE_PATH, photoKey))
            If img Is Nothing Then
                Dim u As User.UserInfo = User.UserCollection.GetUser(userID)
                img = HtmlHelper.GetLetterImage(If(u Is Nothing, "", u.Name))
            End If
            Return img
        End Function

        Private Function ToGray(img As Image) As Image
            Dim bmp As New Bitmap(img.Width, img.Height)
            Using g As Graphics = Graphics.FromImage(bmp), ia As New ImageAttributes()
                ia.SetColorMatrix(New ColorMatrix(New Single()() {
                    New Single() {0.3F, 0.3F, 0.3F, 0, 0}, New Single() {0.59F, 0.59F, 0.59F, 0, 0}, New Single() {0.11F, 0.11F, 0.11F, 0, 0},
                    New Single() {0, 0, 0, 1, 0}, New Single() {0, 0, 0, 0, 1}}))
                g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
            End Using
            Return bmp
        End Function

        Private Function RoundCorners(img As Image, radius As Integer) As Image
            Dim bmp As New Bitmap(img.Width, img.Height)
            Using g As Graphics = Graphics.FromImage(bmp), gp As New GraphicsPath()
                Dim d As Integer = Math.Min(radius * 2, Math.Min(img.Width, img.Height))
                gp.AddArc(0, 0, d, d, 180, 90)
                gp.AddArc(img.Width - d - 1, 0, d, d, 270, 90)
                gp.AddArc(img.Width - d - 1, img.Height - d - 1, d, d, 0, 90)
                gp.AddArc(0, img.Height - d - 1, d, d, 90, 90)
                gp.CloseFigure()
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.SetClip(gp)
                g.DrawImage(img, 0, 0, img.Width, img.Height)
            End Using
            Return bmp
        End Function

        ''' <summary>True when the user has been idle (IDLECOUNT, in seconds) for the idle time set (IDLE_MIN minutes).</summary>
        Public Function IsUserIdle() As Boolean
            Dim minutes As Integer
            Return Integer.TryParse(IDLE_MIN, minutes) AndAlso minutes > 0 AndAlso IDLECOUNT >= minutes * 60
        End Function

        ''' <summary>The show value of a presence from its text ("away", "dnd", ...); an unknown text throws.</summary>
        Public Function ToShowType(value As String) As Packet.protocol.client.ShowType
            Return CType([Enum].Parse(GetType(Packet.protocol.client.ShowType), value.Trim(), True), Packet.protocol.client.ShowType)
        End Function

        Public Function Is_Above_1_8_1_Server() As Boolean
            Return IsLatestServer(New Version(1, 8, 1))
        End Function

        Public Function Is_Above_2_0_17_Server() As Boolean
            Return IsLatestServer(New Version(2, 0, 17))
        End Function

        Public Function Is_Above_3_0_2_Server() As Boolean
            Return IsLatestServer(New Version(3, 0, 2))
        End Function

#End Region

#Region "Screen and system"

        Public Function SystemVirtualScreenWidth() As Integer
            Return SystemInformation.VirtualScreen.Width
        End Function

        Public Function SystemVirtualScreenHeight() As Integer
            Return SystemInformation.VirtualScreen.Height
        End Function

        ''' <summary>Opens the address in the system's browser.</summary>
        Public Sub OpenURL(url As String)
            Try
                If String.IsNullOrEmpty(url) Then Exit Sub
                Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
            Catch ex As Exception
                LogData(url, ex)
            End Try
        End Sub

        ''' <summary>Zip entry names in the system's code page, so received archives keep their non-English file names.</summary>
        Public Sub SetICSharpCodeDefaultCodePage()
            Try
                ICSharpCode.SharpZipLib.Zip.ZipStrings.CodePage = Text.Encoding.Default.CodePage
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

#End Region

#Region "Json"

        Public Function ToClassObject(Of T)(s As String) As T
            Return JsonConvert.DeserializeObject(Of T)(s)
        End Function

        Public Function JsonToObject(Of T)(s As String) As T
            Try
                Return JsonConvert.DeserializeObject(Of T)(s)
            Catch ex As Exception
                LogData(ex)
                Return Nothing
            End Try
        End Function

        Public Function ObjectToJson(Of T)(obj As T) As String
            Return JsonConvert.SerializeObject(obj)
        End Function

        Public Function ToObjectToString(obj As Object) As String
            Return JsonConvert.SerializeObject(obj)
        End Function

#End Region

#Region "Text"

        ''' <summary>
        ''' The emoji characters of a message as emoji pictures (EMOJIIMGPATH\(code points in hex, "-" joined).png, the
        ''' emojione naming); text and tags are left as they are.
        ''' </summary>
        Public Function ReplaceEmojiSymbolToImage(text As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Dim folder As String = String.Empty
            Try
                If Not String.IsNullOrEmpty(EMOJIIMGPATH) Then folder = New Uri(EMOJIIMGPATH).AbsoluteUri.TrimEnd("/"c)
            Catch ex As Exception
                LogData(ex)
            End Try
            Return _emoji.Replace(text,
                Function(m)
                    Dim codes As New List(Of String)
                    Dim i As Integer = 0
                    While i < m.Value.Length
                        Dim cp As Integer = Char.ConvertToUtf32(m.Value, i)
                        If cp <> &HFE0F Then codes.Add(cp.ToString("x"))
                        i += If(Char.IsSurrogatePair(m.Value, i), 2, 1)
                    End While
                    Return String.Format("<img class=""emojione"" alt=""{0}"" src=""{1}/{2}.png"" />", m.Value, folder, String.Join("-", codes))
                End Function)
        End Function

        ''' <summary>The emoji characters of a text as their code points (hex, "-" joined, as the emoji pictures are named).</summary>
        Public Function ReplaceEmojiSymbolToUnicode(text As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Return _emoji.Replace(text,
                Function(m)
                    Dim codes As New List(Of String)
                    Dim i As Integer = 0
                    While i < m.Value.Length
                        Dim cp As Integer = Char.ConvertToUtf32(m.Value, i)
                        If cp <> &HFE0F Then codes.Add(cp.ToString("x"))
                        i += If(Char.IsSurrogatePair(m.Value, i), 2, 1)
                    End While
                    Return String.Join("-", codes)
                End Function)
        End Function

        Private ReadOnly _emoji As New Regex("(?:[\uD83C-\uD83E][\uDC00-\uDFFF]|[\u2600-\u27BF])(?:\uFE0F)?(?:\u200D(?:[\uD83C-\uD83E][\uDC00-\uDFFF]|[\u2600-\u27BF])(?:\uFE0F)?)*")

        ''' <summary>True when the text is a task message (it starts with the task mark the task plug-in sends).</summary>
        Public Function IsTaskMsg(msg As String) As Boolean
            Return Not String.IsNullOrEmpty(msg) AndAlso msg.TrimStart().StartsWith("#task", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>True when text holds value (compared as comparison says), e.g. a message naming the user.</summary>
        Public Function Contains(text As String, value As String, comparison As StringComparison) As Boolean
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(value) Then Return False
            Return text.IndexOf(value, comparison) >= 0
        End Function

        ''' <summary>Collapses runs of spaces and tabs into one space and trims each line.</summary>
        Public Function TrimSpaces(text As String) As String
            If text Is Nothing Then Return String.Empty
            Dim lines As String() = text.Replace(vbCrLf, vbLf).Split(ChrW(10))
            Return String.Join(vbCrLf, lines.Select(Function(l) Regex.Replace(l, "[ \t]+", " ").Trim()))
        End Function

        ''' <summary>The direction a text box takes for its text: right-to-left when the text is (all of it when isFullRTL, else its first letter).</summary>
        Public Function CheckRTL(text As String, isFullRTL As Boolean) As RightToLeft
            If String.IsNullOrEmpty(text) Then Return RightToLeft.No
            Dim letters As String = Regex.Replace(text, "[\W\d_]", "")
            If letters.Length = 0 Then Return RightToLeft.No
            If isFullRTL Then Return If(Regex.IsMatch(letters, "^[\u0590-\u08FF\uFB1D-\uFDFF\uFE70-\uFEFF]+$"), RightToLeft.Yes, RightToLeft.No)
            Return If(OMCommon.Func.IsRTL(letters.Substring(0, 1)), RightToLeft.Yes, RightToLeft.No)
        End Function

        ''' <summary>
        ''' True when a message's text format ("family|size|colour|flags", flags B, I, U, R) is the default one: Segoe UI,
        ''' size 10, the theme's text colour (empty) and no flags. Such a format is not sent.
        ''' </summary>
        Public Function IsDefaultFontStyle(style As String) As Boolean
            If String.IsNullOrEmpty(style) Then Return True
            Dim parts As String() = style.Split("|"c)
            Dim part As Func(Of Integer, String) = Function(i) If(i < parts.Length, parts(i).Trim(), "")
            Return (part(0) = "" OrElse part(0).Equals("Segoe UI", StringComparison.OrdinalIgnoreCase)) AndAlso
                   (part(1) = "" OrElse part(1) = "10") AndAlso
                   Template.ConvertTemplateForeColor(part(2)) = "" AndAlso part(3) = ""
        End Function

        ''' <summary>The filter_type a gallery history request carries.</summary>
        Public Function GalleryFilterToken(galleryFilter As GalleryType) As String
            Select Case galleryFilter
                Case GalleryType.Images : Return "images"
                Case GalleryType.AudioVideos, GalleryType.Videos : Return "audiovideos"
                Case GalleryType.WordEXCELPDF : Return "documents"
                Case GalleryType.Links : Return "links"
                Case GalleryType.Others : Return "others"
                Case GalleryType.Poll, GalleryType.Polls : Return "polls"
                Case GalleryType.Starred : Return "starred"
                Case GalleryType.AllFiles, GalleryType.Files : Return "files"
                Case GalleryType.None : Return String.Empty
                Case Else : Return "all"
            End Select
        End Function

#End Region


        ''' <summary>The server's Web API address, "http(s)://server:WEB_API_PORT"; ip (a server text, its chat port left out) replaces the signed-in server.</summary>
        Public Function GetWebApiUrl(Optional ip As String = "") As String
            Dim host As String = If(String.IsNullOrEmpty(ip), Client.ExClient.Client()?.ServerIP, ip)
            host = Client.XMPPConnection.SplitHostPort(If(host, "")).Key
            If host.Contains(":"c) Then host = "[" & host & "]"
            Return String.Format("{0}://{1}:{2}", If(IS_SSL_WEB_API, "https", "http"), host, WEB_API_PORT)
        End Function

    End Module

End Namespace
