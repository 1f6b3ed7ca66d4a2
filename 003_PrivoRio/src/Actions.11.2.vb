' Loads the saved main and display options into shared Modcommon state, fixes conflicting or
' missing values, and applies the result to the main and user-list forms. LoadDefaultMainOptions
' does this in a set order, since later steps read flags set by earlier ones, and at the end it
' schedules camera probing to run later on a pool thread. The helpers around it substitute default
' sound files and write them back, force tab and log rules, show the unread-mail alert, and build
' status and status-history request messages. Others check whether a message sender is known,
' reuse open user property windows, and keep escape and preset messages as lazily loaded shared
' lists.
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.ChatCommands
Imports OM.Common
Imports OM.Client
Imports OM.DragDrop
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.RD
Imports OM.Snip
Imports OM.User

Partial Friend NotInheritable Class Actions

#Region "User Defined Functions/Sub"

    'Load Default Main Options
    Public Shared Sub LoadDefaultMainOptions()
        ' Every step sits inside one Try, so an exception in any step is logged and the rest of
        ' the loading is skipped, and options after that point keep their earlier values.
        Try
            LoadDefaultAttributes()

            Dim oMainOptions As DefaultMainOptions = UserSettings.GetDefaultMainOptions

            Modcommon.SHOW_POPUP_MESSAGE = oMainOptions.ShowPopupMessage
            Modcommon.SHOW_STATUS_POPUP = oMainOptions.StatusPopup
            Modcommon.OFFLINEUSER_SEPARATEGROUP = oMainOptions.OfflineUser
            Modcommon.HIDE_WHENMINIMIZED = oMainOptions.HideWhenMinimized
            Modcommon.SHOW_TOOLBAR = oMainOptions.ShowToolBar
            Modcommon.PIN_MSGWINDOW = oMainOptions.PinMsgWindow
            Modcommon.SHOWONLY_OPENEDCHATS = oMainOptions.ShowOnlyOpenedChats
            Modcommon.OM_LANGUAGE = oMainOptions.Language
            Modcommon.CONVERT_TO_NETWORK_PATH = oMainOptions.NetworkPath

            ' The unread count is read here so that CheckNewMailAvailable can decide later whether
            ' to show the mail alert.
            Modcommon.UNREAD_MAIL = Modcommon.OMLOGDB.GetUnreadMailCount

            HideGroupHelper.SetGroups(oMainOptions.HideGroups)
            Modcommon.SIGN_OUT = oMainOptions.SignOut
            Modcommon.CLOSE_INACTIVE_CHAT = oMainOptions.Chatclose
            ' TryParse leaves the minutes at 0 when the text is not a number. For example, "abc"
            ' gives 0, and the check below then turns auto-close off rather than keeping it on
            ' with a zero-minute limit.
            Integer.TryParse(oMainOptions.ChatCloseMinute, CLOSE_INACTIVE_CHAT_MIN)
            If CLOSE_INACTIVE_CHAT_MIN = 0 AndAlso CLOSE_INACTIVE_CHAT Then
                CLOSE_INACTIVE_CHAT = False
            End If
            Modcommon.ADD_OFFLINEUSER_GROUP_CHAT = oMainOptions.AddOffline

            ' These two settings are only taken from the saved options while the client is not
            ' authenticated, so values already in force during a live session are not overwritten.
            If Not ExClient.Client().Authenticated Then
                Modcommon.SERVER_LESS_COMMUNICATION = oMainOptions.ServerLessCommunication
                Modcommon.PREVIOUS_GROUP_CHAT_MESSAGE = oMainOptions.PreviousGroupChatMessage
            End If
            ' Marked as a custom client whenever HaveProductName returns False.
            Modcommon.IS_CUSTOM_CLIENT = Not Modcommon.HaveProductName()

            If Modcommon.HIDE_WHENMINIMIZED Then
                frmMain.mnuHideWhenMinimized.Checked = True
            Else
                frmMain.mnuHideWhenMinimized.Checked = False
            End If
            Modcommon.IS_GROUP_ANNOUNCEMENTS = oMainOptions.GroupAnnouncements
            Modcommon.IS_AUTO_PLAY_ANNOUNCEMENT = oMainOptions.AutoPlayAnnouncement

            Dim sWindowView As String

            ' The single-view flag is cleared first, so only the Single branch can set it again.
            Modcommon.IS_SINGLE_WINDOW_VIEW = False
            ' The stored text is mapped by ChangeEnglishText and then compared in lower case.
            ' "Single" becomes "single" and selects single view. Any unmatched value, including an
            ' empty one, falls through to Tabbed.
            sWindowView = Modcommon.ChangeEnglishText(oMainOptions.WindowView).ToLower
            If sWindowView = "Popup".ToLower Then
                Modcommon.WINDOW_VIEW = WindowViewType.Popup
                ' Popup view overrides the group announcement setting read a few lines above, so
                ' that read has to come before this branch.
                Modcommon.IS_GROUP_ANNOUNCEMENTS = False
            ElseIf sWindowView = "Single".ToLower Then
                Modcommon.WINDOW_VIEW = WindowViewType.Single
                Modcommon.IS_SINGLE_WINDOW_VIEW = True
            Else
                Modcommon.WINDOW_VIEW = WindowViewType.Tabbed
            End If
            ' This must run after IS_SINGLE_WINDOW_VIEW is set. In single view it can turn
            ' auto-close back on with 10 minutes, even after the zero-minute check above switched
            ' it off.
            Actions.EnableCloseInactiveChatsSingleView()

            ' ChangeDefaultView is called only on a mismatch: in popup view when DEFAULTVIEW is
            ' True, and in single or tabbed view when it is False.
            If Modcommon.WINDOW_VIEW = WindowViewType.Popup Then
                If Modcommon.DEFAULTVIEW Then
                    frmMain.ChangeDefaultView()
                End If
            ElseIf Not Modcommon.DEFAULTVIEW Then
                frmMain.ChangeDefaultView()
            End If

            frmUsers.CheckedWindowview(Modcommon.WINDOW_VIEW.ToString)
            Modcommon.CHATLOG_SAVE = oMainOptions.SaveLog

            ' When local log and file storage is disabled, log saving is forced off whatever was
            ' saved. This has to happen before SetChatLogSaveRelatedSettings reads CHATLOG_SAVE.
            If Not Modcommon.ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL Then
                Modcommon.CHATLOG_SAVE = False
            End If

            Modcommon.CHAT_AUTOCOPY = oMainOptions.AutoCopy
            Modcommon.CHAT_IDLE = oMainOptions.ChatIdle
            Modcommon.SPELL_CHECK = oMainOptions.SpellCheck
            Modcommon.CLICK_CHAT = oMainOptions.ClickChat
            Modcommon.CHAT_POPUP = oMainOptions.Popup
            ' A missing popup setting is stored as an empty string, so later code reading it gets
            ' a string and not Nothing.
            If Modcommon.CHAT_POPUP Is Nothing Then
                Modcommon.CHAT_POPUP = String.Empty
            End If
            Modcommon.CHAT_BOTTOM = oMainOptions.Bottom
            Modcommon.MSG_NOTIFY_BOTTOM = oMainOptions.MsgNotifyBottom
            Modcommon.CHAT_HISTORY = oMainOptions.ChatHistory
            If Modcommon.CHAT_HISTORY Is Nothing Then
                Modcommon.CHAT_HISTORY = String.Empty
            End If
            Modcommon.IS_AUTO_SWITCH_NEW_TAB = oMainOptions.AutoSwitchNewTab
            ExClient.Client.IsDonotFileAutoDownload = oMainOptions.DonotFileAutoDownload
            ' The server flag can only switch auto-download off; it never turns it back on.
            If Modcommon.IS_SERVER_DONOT_FILE_AUTO_DOWNLOAD Then
                ExClient.Client().IsDonotFileAutoDownload = True
            End If
            ' This is called only after CHATLOG_SAVE and IsDonotFileAutoDownload have their final
            ' values, because it passes both on.
            SetChatLogSaveRelatedSettings()

            Modcommon.CHAT_FONT_COLOR = oMainOptions.FontColor
            ' A stored colour of exactly "#000000", or "black" in any case, is replaced by the
            ' template's foreground colour. Other colours are kept as they are.
            If Modcommon.CHAT_FONT_COLOR = "#000000" OrElse Modcommon.CHAT_FONT_COLOR.ToLower = "black" Then
                Modcommon.CHAT_FONT_COLOR = ColorTranslator.ToHtml(Template.FORE_COLOR)
            End If
            Modcommon.CHAT_FONT_UNDERLINE = oMainOptions.FontUnderline
            Modcommon.CHAT_FONT_ITALIC = oMainOptions.FontItalic
            Modcommon.CHAT_FONT_BOLD = oMainOptions.FontBold
            Modcommon.CHAT_FONT_NAME = oMainOptions.FontName
            Modcommon.CHAT_FONT_SIZE = oMainOptions.FontSize

            ' A size without a font name is dropped, and both then fall back to the defaults. For
            ' example, name "" and size "20" becomes size "", then name "Calibri" and size 14.
            If String.IsNullOrEmpty(Modcommon.CHAT_FONT_NAME) AndAlso Not String.IsNullOrEmpty(Modcommon.CHAT_FONT_SIZE) Then
                Modcommon.CHAT_FONT_SIZE = String.Empty
            End If
            If String.IsNullOrEmpty(Modcommon.CHAT_FONT_NAME) Then
                Modcommon.CHAT_FONT_NAME = "Calibri"
            End If
            If String.IsNullOrEmpty(Modcommon.CHAT_FONT_SIZE) Then
                Modcommon.CHAT_FONT_SIZE = 14
            End If

            Modcommon.CHAT_MAX = oMainOptions.ChatMax
            Modcommon.CHAT_TOP = oMainOptions.ChatTop
            Modcommon.CHAT_LEFT = oMainOptions.ChatLeft
            Modcommon.CHAT_WIDTH = oMainOptions.ChatWidth
            Modcommon.CHAT_HEIGHT = oMainOptions.ChatHeight

            Modcommon.IS_LOGIN_SOUND = oMainOptions.IsLoginSound
            Modcommon.IS_LOGOUT_SOUND = oMainOptions.IsLogoutSound
            Modcommon.IS_RING_SOUND = oMainOptions.IsRingSound
            Modcommon.IS_MESSAGE_SOUND = oMainOptions.IsMessageSound
            Modcommon.IS_BUZZ_SOUND = oMainOptions.IsBuzzSound
            Modcommon.MESSAGE_SOUND = oMainOptions.MessageSound
            Modcommon.LOGIN_SOUND = oMainOptions.LoginSound
            Modcommon.LOGOUT_SOUND = oMainOptions.LogoutSound
            Modcommon.RING_SOUND = oMainOptions.RingSound
            Modcommon.BUZZ_SOUND = oMainOptions.BuzzSound
            Modcommon.MESSAGE_SOUND_DEVICE = oMainOptions.MessageSoundDevice

            Modcommon.CHAT_BUBBLE_STYLE = oMainOptions.ChatBubbleStyle
            Modcommon.CHAT_BUBBLE_SEND_COLOR = oMainOptions.ChatBubbleSendColor
            Modcommon.CHAT_BUBBLE_RECEIVE_COLOR = oMainOptions.ChatBubbleReceiveColor
            Modcommon.CHAT_BUBBLE_SHADOW = oMainOptions.ChatBubbleShadow

            ' Sound paths are checked and replaced by the bundled files before the play device is
            ' set up with them.
            CheckSoundFilesExists()
            InitPlaySoundDevice()

            Modcommon.ALLOW_ENTER = oMainOptions.AllowEnter

            Template.TEMPLATE_FILE_NAME = oMainOptions.ChatThemeFile

            'set pop-up messages and group loading
            Modcommon.CHAT_ESCAPE_MESSAGES = Nothing
            ' CHAT_ESCAPE_MESSAGES is set to Nothing just above, so this call reloads the list
            ' from the database. Preset messages are not cleared, so GetPresetMessages keeps any
            ' list that was already loaded.
            GetEscapeMessages()
            GetPresetMessages()

            GetHideUserGroups()
            CustomGroupHelper.SetFavoriteUsers()

            Dim oDisplayOptions As DisplayOptions = UserSettings.GetDisplayOptions
            Modcommon.HIDE_PHOTO = oDisplayOptions.HidePhoto
            Modcommon.ALL_USERS_TAB_SELECTED = oDisplayOptions.AllUsersTab
            Modcommon.RECENT_TAB_SELECTED = oDisplayOptions.RecentTab
            Modcommon.SHOW_FAVOURITE_USERS = oDisplayOptions.FavouriteUsers
            Modcommon.SHOW_RECENT_USERS = oDisplayOptions.RecentUsers
            Modcommon.COMPACT_CHAT_VIEW = oDisplayOptions.CompactView
            ' The theme file is dropped when background changes are not allowed, when compact view
            ' is on, or when no theme was saved. This happens after the display options are read,
            ' because compact view comes from them.
            If Not Modcommon.CAN_CHANGE_CHAT_BACKGROUND OrElse Modcommon.COMPACT_CHAT_VIEW OrElse Template.TEMPLATE_FILE_NAME Is Nothing Then
                Template.TEMPLATE_FILE_NAME = String.Empty
            End If
            Template.SetChatToolbarColor()
            Modcommon.SetChatView()
            ' This must run before the tab colouring below, because it can clear
            ' ALL_USERS_TAB_SELECTED and switch SHOW_RECENT_USERS on.
            CheckShowAllUserTab()
            ' With favourites shown, the blue highlight goes to the all-users label if that tab is
            ' selected, otherwise to favourites unless the recent tab is selected. The recent
            ' block below can then recolour the labels.
            If Modcommon.SHOW_FAVOURITE_USERS Then
                frmUsers.PnlFavouriteTab.Visible = True
                frmUsers.lblFavouriteUser.Visible = True
                If Modcommon.ALL_USERS_TAB_SELECTED Then
                    frmUsers.lblAllUser.ForeColor = Color.FromArgb(3, 50, 204)
                    frmUsers.lblFavouriteUser.ForeColor = Color.Gray
                    frmUsers.lblRecent.ForeColor = Color.White
                ElseIf Modcommon.RECENT_TAB_SELECTED = False Then
                    frmUsers.lblAllUser.ForeColor = Color.Gray
                    frmUsers.lblRecent.ForeColor = Color.White
                    frmUsers.lblFavouriteUser.ForeColor = Color.FromArgb(3, 50, 204)
                End If
            Else
                frmUsers.PnlFavouriteTab.Visible = False
            End If
            ' Showing recent users makes the shared tab panel visible even when favourites are
            ' hidden; the favourite label is then hidden on its own.
            If Modcommon.SHOW_RECENT_USERS Then
                frmUsers.PnlFavouriteTab.Visible = True
                frmUsers.lblRecent.Visible = True
                If Not Modcommon.SHOW_FAVOURITE_USERS Then
                    frmUsers.HideFavoriteLabel()
                Else
                    frmUsers.ShowFavoriteLabel()
                End If
                If Modcommon.RECENT_TAB_SELECTED Then
                    frmUsers.lblRecent.ForeColor = Color.FromArgb(3, 50, 204)
                    frmUsers.lblFavouriteUser.ForeColor = Color.Black
                    frmUsers.lblAllUser.ForeColor = Color.Black
                End If
            Else
                ' When recent users are hidden, the recent tab cannot stay selected, so its
                ' selection is cleared along with the label.
                Modcommon.RECENT_TAB_SELECTED = False
                frmUsers.HideRecentLabel()
            End If
            frmUsers.LoadPauseNotification()
            frmUsers.ShowProfilePicture()
            frmUsers.SetDarkModeToMenu()
            frmUsers.Refresh()
            If Modcommon.DISPLAY_ALL_USERS_TAB Then
                frmUsers.ShowAllUserTab()
            Else
                frmUsers.lblAllUser.Visible = Modcommon.DISPLAY_ALL_USERS_TAB
            End If

            ' ThreadRDInit only queues RDInit on the thread pool, so camera probing does not run
            ' on the thread that fires this task.
            ToDoIntervalTask.Add("RDInit", AddressOf ThreadRDInit, 3) '' Import : Execute after everything is initialized

            ' A cached server version is applied only before authentication and only when one was
            ' saved. It is stored in both Modcommon and the OMDB instance.
            If Not ExClient.Client().Authenticated AndAlso Not String.IsNullOrEmpty(oMainOptions.ServerVersion) Then
                Modcommon.SERVER_VERSION = ToVersion(oMainOptions.ServerVersion)
                Modcommon.OMDB.SetServerVersion(Modcommon.SERVER_VERSION)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub EnableCloseInactiveChatsSingleView()
        Try
            ' close inactive chat for single view by default
            If Not Modcommon.CLOSE_INACTIVE_CHAT AndAlso Modcommon.IS_SINGLE_WINDOW_VIEW Then
                Modcommon.CLOSE_INACTIVE_CHAT = True
                Modcommon.CLOSE_INACTIVE_CHAT_MIN = 10
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub CheckSoundFilesExists()
        Try
            ' The fallback sounds are looked up in the folder of the running executable.
            Dim sAppDataPath As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)

            Dim allfilesavailable As Boolean = True

            ' File.Exists returns False for an empty or null path, so a sound that was never set
            ' also gets the default file.
            If Not System.IO.File.Exists(Modcommon.MESSAGE_SOUND) Then
                Modcommon.MESSAGE_SOUND = System.IO.Path.Combine(sAppDataPath, "message.wav")
                allfilesavailable = False
            End If
            If Not System.IO.File.Exists(Modcommon.LOGIN_SOUND) Then
                Modcommon.LOGIN_SOUND = System.IO.Path.Combine(sAppDataPath, "login.wav")
                allfilesavailable = False
            End If
            If Not System.IO.File.Exists(Modcommon.LOGOUT_SOUND) Then
                Modcommon.LOGOUT_SOUND = System.IO.Path.Combine(sAppDataPath, "logout.wav")
                allfilesavailable = False
            End If
            If Not System.IO.File.Exists(Modcommon.RING_SOUND) Then
                Modcommon.RING_SOUND = System.IO.Path.Combine(sAppDataPath, "RING.wav")
                allfilesavailable = False
            End If
            If Not System.IO.File.Exists(Modcommon.BUZZ_SOUND) Then
                Modcommon.BUZZ_SOUND = System.IO.Path.Combine(sAppDataPath, "Buzz.wav")
                allfilesavailable = False
            End If

            ' If any of the five paths was replaced, all five current paths are saved together, so
            ' the next load finds existing files.
            If Not allfilesavailable Then
                Dim oSoundOptions As New SoundOptions
                oSoundOptions.LoginSound = Modcommon.LOGIN_SOUND
                oSoundOptions.LogoutSound = Modcommon.LOGOUT_SOUND
                oSoundOptions.MessageSound = Modcommon.MESSAGE_SOUND
                oSoundOptions.RingSound = Modcommon.RING_SOUND
                oSoundOptions.BuzzSound = Modcommon.BUZZ_SOUND

                UserSettings.SetSoundOptions(oSoundOptions)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary> Check or Set log options </summary>
    Public Shared Sub SetChatLogSaveRelatedSettings()
        Try
            If Not Modcommon.CHATLOG_SAVE Then
                ' always show opened chat when savelog off.
                Modcommon.SHOWONLY_OPENEDCHATS = True
            End If

            ' The flags are passed in this order: server file storage, log saving, local storage,
            ' and no automatic download.
            Dim oFileSettings As New OM.File.Settings(Modcommon.SAVE_FILE_ON_SERVER, Modcommon.CHATLOG_SAVE, Modcommon.ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL, ExClient.Client.IsDonotFileAutoDownload)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary> Check or show user tab at first time when user login </summary>
    Public Shared Sub CheckShowAllUserTab()
        Try
            ' Without the all-users tab, it cannot stay selected. If none of the three tabs would
            ' be shown, recent users is switched on, so after this method at least one tab is
            ' enabled.
            If Not Modcommon.DISPLAY_ALL_USERS_TAB Then
                Modcommon.ALL_USERS_TAB_SELECTED = False
            End If

            If Not Modcommon.DISPLAY_ALL_USERS_TAB AndAlso Not Modcommon.SHOW_FAVOURITE_USERS AndAlso Not Modcommon.SHOW_RECENT_USERS Then
                Modcommon.SHOW_RECENT_USERS = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary> Check available unread mail and show in notificaiton window. </summary>
    Public Shared Sub CheckNewMailAvailable()
        Try
            ' The alert needs both a positive unread count and the mail plugin to be enabled. In
            ' every other case, including a zero count, the mail alert icon is removed.
            If Modcommon.UNREAD_MAIL > 0 AndAlso PluginServices.IsMailPluginEnabled() Then
                Modcommon.ShowUnreadMailnotify(Modcommon.ChangeLanguageForText("New Mail Message"), "", True)
                frmMain.SetAlertIcon("Mail", False, False, False, False)
                frmMain.SetSystemTrayIcon(My.Resources.om_mail)
            Else
                frmMain.RemoveAlertIcon("Mail", False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub ThreadRDInit()
        Try
            ' This returns at once. RDInit runs on a pool thread and logs its own exceptions.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf RDInit)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub RDInit()
        Try
            ' Video Settings
            Dim oVideoSettings As VideochatOptions = UserSettings.GetVideoChatOptions()
            ' Devices are probed only when no camera has been saved, so an existing choice is
            ' never replaced.
            If String.IsNullOrEmpty(oVideoSettings.camera) Then
                Dim VideoDeviceString As String = New RemoteDesktop().InitializeVideodevicesfirst()
                If Not String.IsNullOrEmpty(VideoDeviceString) Then
                    ' The device text is split on TEXT_SEPARATOR into camera, capture format key
                    ' and capture format. For example, "CamA" + separator + "k1" sets the camera
                    ' and the key and leaves the format unset.
                    Dim CameraSetting() As String = Split(VideoDeviceString, Modcommon.TEXT_SEPARATOR)
                    ' A fresh options object replaces the loaded one, so its other fields take the
                    ' VideochatOptions defaults before it is saved.
                    oVideoSettings = New VideochatOptions
                    oVideoSettings.camera = CameraSetting(0)
                    If CameraSetting.Length > 1 Then
                        oVideoSettings.captureformatkey = CameraSetting(1)
                        If CameraSetting.Length > 2 Then
                            oVideoSettings.captureformat = CameraSetting(2)
                        End If
                    End If
                    UserSettings.SetvideochatOptions(oVideoSettings)
                    ' After saving, the remote desktop video settings are refreshed with
                    ' UpdateRDType.All.
                    RDHelper.UpdateVideoSettings(OM.Common.UpdateRDType.All, "")
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Function CheckUserExits(msg As OM.Packet.protocol.client.Message)
        Try
            If msg.Type = OM.Packet.protocol.client.MessageType.Offline Then
                Return True
            End If

            ' The bare sender id is used for the lookup, and the full id only when the bare one is
            ' empty.
            Dim UserName As String = msg.From.Bare
            Dim uJid As Jid = msg.From
            If String.IsNullOrEmpty(UserName) Then
                UserName = msg.From.ToString
            End If

            Dim UserID As Long = Modcommon.UserID(UserName)
            Dim u = UserCollection.GetUser(UserID)

            ' When the sender is this client's own user, the recipient is looked up instead, so
            ' the other party is always the one checked.
            If UserID = ExClient.Client().UserId Then
                uJid = msg.To
                UserID = Modcommon.UserID(msg.To)
                u = UserCollection.GetUser(UserID)
            End If

            If u Is Nothing Then
                ' Without a Jid there is nothing to queue, but the method still returns False.
                If uJid IsNot Nothing Then
                    ToDoTask.Add(ExClient.Client(), uJid, msg, True)
                End If

                Return False
            End If

            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary> This function will use to update user status time. When get last seen time for user. </summary>
    Public Shared Sub UpdateUserStatusTime(user As LUser, statusMessage As String)
        Try
            If String.IsNullOrEmpty(statusMessage) Then
                Exit Sub
            End If

            ' Only the text before the first "^" is used. It is parsed as a UTC date and converted
            ' to local time.
            Dim sSplit As String() = statusMessage.Split("^")
            Dim sDateTime As Date = Now
            sDateTime = StringHelper.UTCFormatDate(sSplit(0)).ToLocalTime
            user.StatusTime = sDateTime
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary> Send request to get status history of particular user. </summary>
    Public Shared Sub RequestStatusHistory(ByVal xClient As XMPPClient, ByVal uJid As Packet.Jid, Optional ByVal startDate As DateTime = #1/1/1900#, Optional ByVal endDate As DateTime = #1/1/1900#, Optional ByVal networkID As String = "", Optional ByVal isScrollLoad As Boolean = False)
        Try
            ' A start year of 1900 or earlier, which is the default value, means no range was
            ' given. The request then covers the two days up to Now, and any endDate passed on its
            ' own is ignored.
            If startDate.Year <= 1900 Then
                startDate = DateAdd(DateInterval.Day, -2, Now)
                endDate = Now
            End If

            Dim historyMsg As New Message
            historyMsg.Type = OM.Packet.protocol.client.MessageType.Normal
            ' The message carries the type in "mt", the range in "fd" and "td", and the local
            ' offset in "tz". "nid" is added only for a non-empty network id, and "scroll" is set
            ' to "1" only for scroll loads.
            historyMsg.SetAttribute("mt", Modcommon.MessageType.Status_History)
            historyMsg.From = xClient.MyJid
            historyMsg.To = uJid
            historyMsg.SetAttribute("fd", StringHelper.FormatDate(startDate))
            historyMsg.SetAttribute("td", StringHelper.FormatDate(endDate))
            historyMsg.SetAttribute("tz", Func.GetCurrentOffset)
            If Not String.IsNullOrEmpty(networkID) Then
                historyMsg.SetAttribute("nid", networkID)
            End If
            If isScrollLoad Then
                historyMsg.SetAttribute("scroll", "1")
            End If
            xClient.Send(historyMsg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary> Send request to get last status of particular user. </summary>
    Public Shared Sub RequestLastStatus(ByVal xClient As XMPPClient, ByVal user As LUser, ByVal uJid As Packet.Jid)
        Try
            ' The flag limits each user to one pending request. It is set before sending and reset
            ' in the Catch, so a failed send can be tried again.
            If user.IsStatusRequested Then
                Exit Sub
            End If
            user.IsStatusRequested = True
            Dim historyMsg As New Message
            historyMsg.Type = OM.Packet.protocol.client.MessageType.Normal
            historyMsg.SetAttribute("mt", Modcommon.MessageType.Status_Changed)
            historyMsg.SetAttribute("cmd", Modcommon.CommandConstants.Client_Current_Status)
            historyMsg.From = xClient.MyJid
            historyMsg.To = uJid
            xClient.Send(historyMsg)
        Catch ex As Exception
            If user IsNot Nothing Then
                user.IsStatusRequested = False
            End If
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function OpenChatWindow(ByVal U As LUser, Optional ByVal isOpen As Boolean = True, Optional ByVal isBlink As Boolean = False, Optional ByVal SearchMessageDate As String = "", Optional ByVal SearchMessageId As String = "", Optional ByVal SearchMessage As String = "") As ChatMaster
        ' The shared tab manager decides how the window opens; the search arguments are passed
        ' through unchanged.
        Return Modcommon.ICHAT_TABS.OpenChatWindow(U, isOpen, isBlink, SearchMessageDate, SearchMessageId, SearchMessage)
    End Function

    Public Shared Sub OpenUserProperties(ByVal U As LUser)
        If U Is Nothing Then
            Exit Sub
        End If
        Try
            Dim oUserProperties As UserProperties
            ' A window is reused only while it is still a UserProperties form, not disposed and
            ' visible. It is restored from minimized and brought forward. A stale entry is removed
            ' and a new window is opened.
            If Util.PropertyForms.ContainsKey(U.Key) Then
                oUserProperties = TryCast(Util.PropertyForms(U.Key), UserProperties)
                If oUserProperties Is Nothing OrElse oUserProperties.IsDisposed OrElse Not oUserProperties.Visible Then
                    Util.PropertyForms.Remove(U.Key)
                Else
                    If oUserProperties.WindowState = FormWindowState.Minimized Then
                        oUserProperties.WindowState = FormWindowState.Normal
                    End If
                    oUserProperties.Show()
                    oUserProperties.Activate()
                    oUserProperties.BringToFront()
                    Exit Sub
                End If
            End If

            oUserProperties = New UserProperties(ExClient.Client(), U)
            oUserProperties.Show()
            oUserProperties.Activate()
            oUserProperties.BringToFront()
        Catch ex As Exception
            Func.LogData("OpenUserProperties", ex)
        End Try
    End Sub

    ''' <summary> If very first load escape messages load from database else return previously saved messages </summary>
    ''' <returns> List of escape messages </returns> 
    Public Shared Function GetEscapeMessages() As List(Of EscapeMessage)
        ' The list is loaded from the database only while the shared list is Nothing; later calls
        ' return the same list. Any exception is swallowed, and the result is then Nothing.
        GetEscapeMessages = Nothing
        Try
            If Modcommon.CHAT_ESCAPE_MESSAGES Is Nothing Then
                Modcommon.CHAT_ESCAPE_MESSAGES = Modcommon.OMDB.GetEscapeMessages
            End If
            GetEscapeMessages = Modcommon.CHAT_ESCAPE_MESSAGES
        Catch
        End Try
    End Function

    Public Shared Function CheckEscapeMessage(ByVal eMsg As String) As Boolean
        Try
            ' This reads only the cached list and never loads it, so it returns False until
            ' GetEscapeMessages has run. The key must match exactly, including case. An empty
            ' input also returns False.
            If CHAT_ESCAPE_MESSAGES IsNot Nothing AndAlso CHAT_ESCAPE_MESSAGES.Count > 0 AndAlso Not String.IsNullOrEmpty(eMsg) Then
                CheckEscapeMessage = CHAT_ESCAPE_MESSAGES.Where(Function(x) x.EscapeMessageKey = eMsg).Count > 0
            Else
                CheckEscapeMessage = False
            End If
        Catch ex As Exception
            CheckEscapeMessage = False
        End Try
    End Function

    ''' <summary>
    ''' This follows the same lazy pattern as GetEscapeMessages, but LoadDefaultMainOptions never
    ''' clears this list, so it is loaded from the database at most once unless other code clears
    ''' it.
    ''' </summary>
    Public Shared Function GetPresetMessages() As List(Of PresetMessage)
        GetPresetMessages = Nothing
        Try
            If Modcommon.CHAT_PRESET_MESSAGES Is Nothing Then
                Modcommon.CHAT_PRESET_MESSAGES = Modcommon.OMDB.GetPresetMessages
            End If
            GetPresetMessages = Modcommon.CHAT_PRESET_MESSAGES
        Catch
        End Try
    End Function

    Public Shared Function GetPresetMessage(ByVal sKey As String) As PresetMessage
        GetPresetMessage = Nothing
        Try
            If Modcommon.CHAT_PRESET_MESSAGES IsNot Nothing Then
                ' Returns the first preset whose key matches exactly, or Nothing when none matches
                ' or the list has not been loaded.
                GetPresetMessage = Modcommon.CHAT_PRESET_MESSAGES.Where(Function(x) x.PresetMessageKey = sKey).FirstOrDefault
            End If
        Catch
        End Try
    End Function

#End Region

End Class
