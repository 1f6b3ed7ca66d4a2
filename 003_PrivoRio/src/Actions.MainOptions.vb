' Loads the user's saved main and display options into shared Modcommon flags and enforces the
' dependencies between them. For example, single view forces inactive chats to close, turning off
' log saving limits the list to opened chats, and missing fonts or sound files fall back to
' defaults. It then syncs the main and users forms to those flags. LoadDefaultMainOptions is the
' entry point and calls the other setup helpers in a fixed order, ending by scheduling a
' background camera probe that stores a default video device when none is saved. The remaining
' members support chat windows: checking whether a message's user is known, sending status
' requests through the XMPP client, reusing one properties form per user, and caching escape and
' preset message lists from the local database in Modcommon fields. Most members catch exceptions
' and log them through LogData.
Imports System.IO
Imports System.Threading
Imports OM.Common
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Threading.Thread
Imports OM.User
Imports OM.Snip
Imports OM
Imports PrivoRio.Util
Imports System.Drawing
Imports System.Net.Mail
Imports BELREDOR.RDPro

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Order matters here. The window view must be chosen before EnableCloseInactiveChatsSingleView
    ''' reads IS_SINGLE_WINDOW_VIEW. CHATLOG_SAVE and the auto-download flag must be final before
    ''' SetChatLogSaveRelatedSettings. Sound paths must be set before CheckSoundFilesExists and
    ''' InitPlaySoundDevice. Display options must be read before CheckShowAllUserTab. An exception
    ''' stops the remaining steps, but settings assigned before it stay applied.
    ''' </summary>
    Public Shared Sub LoadDefaultMainOptions()
        Try
            LoadDefaultAttributes()
            Dim Options As DefaultMainOptions = UserSettings.GetDefaultMainOptions
            Modcommon.SHOW_POPUP_MESSAGE = Options.ShowPopupMessage
            Modcommon.SHOW_STATUS_POPUP = Options.StatusPopup
            Modcommon.OFFLINEUSER_SEPARATEGROUP = Options.OfflineUser
            Modcommon.HIDE_WHENMINIMIZED = Options.HideWhenMinimized
            Modcommon.SHOW_TOOLBAR = Options.ShowToolBar
            Modcommon.PIN_MSGWINDOW = Options.PinMsgWindow
            Modcommon.SHOWONLY_OPENEDCHATS = Options.ShowOnlyOpenedChats
            Modcommon.OM_LANGUAGE = Options.Language
            Modcommon.CONVERT_TO_NETWORK_PATH = Options.NetworkPath
            Modcommon.UNREAD_MAIL = Modcommon.OMLOGDB.GetUnreadMailCount
            HideGroupHelper.SetGroups(Options.HideGroups)
            Modcommon.SIGN_OUT = Options.SignOut
            Modcommon.CLOSE_INACTIVE_CHAT = Options.Chatclose
            ' TryParse writes 0 when the text is empty or not a number, so "abc" gives 0. The next
            ' check then switches the feature off instead of closing chats after zero minutes.
            Integer.TryParse(Options.ChatCloseMinute, Modcommon.CLOSE_INACTIVE_CHAT_MIN)
            If Modcommon.CLOSE_INACTIVE_CHAT_MIN = 0 AndAlso Modcommon.CLOSE_INACTIVE_CHAT Then
                Modcommon.CLOSE_INACTIVE_CHAT = False
            End If
            Modcommon.ADD_OFFLINEUSER_GROUP_CHAT = Options.AddOffline
            ' These two settings are taken from local options only before login. Once
            ' authenticated, whatever Modcommon already holds is kept.
            If Not ExClient.Client.Authenticated Then
                Modcommon.SERVER_LESS_COMMUNICATION = Options.ServerLessCommunication
                Modcommon.PREVIOUS_GROUP_CHAT_MESSAGE = Options.PreviousGroupChatMessage
            End If
            Modcommon.IS_CUSTOM_CLIENT = Not Modcommon.HaveProductName
            If Modcommon.HIDE_WHENMINIMIZED Then
                frmMain.mnuHideWhenMinimized.Checked = True
            Else
                frmMain.mnuHideWhenMinimized.Checked = False
            End If
            Modcommon.IS_GROUP_ANNOUNCEMENTS = Options.GroupAnnouncements
            Modcommon.IS_AUTO_PLAY_ANNOUNCEMENT = Options.AutoPlayAnnouncement
            ' Reset on every load so leaving Single view clears the flag; only the Single case
            ' sets it back.
            Modcommon.IS_SINGLE_WINDOW_VIEW = False
            ' Both sides are lower-cased, so the match ignores case: "POPUP" selects Popup and
            ' also switches off group announcements. Any other value, including unknown text,
            ' falls through to Tabbed.
            Select Case ChangeEnglishText(Options.WindowView).ToLower
                Case "Popup".ToLower
                    Modcommon.WINDOW_VIEW = WindowViewType.Popup
                    Modcommon.IS_GROUP_ANNOUNCEMENTS = False
                Case "Single".ToLower
                    Modcommon.WINDOW_VIEW = WindowViewType.Single
                    Modcommon.IS_SINGLE_WINDOW_VIEW = True
                Case Else
                    Modcommon.WINDOW_VIEW = WindowViewType.Tabbed
            End Select
            ' Must follow the Select above because it depends on IS_SINGLE_WINDOW_VIEW.
            EnableCloseInactiveChatsSingleView()
            ' ChangeDefaultView is called only when DEFAULTVIEW disagrees with the chosen view. In
            ' Popup view a True flag triggers it; in Tabbed or Single view a False flag does.
            If Modcommon.WINDOW_VIEW = WindowViewType.Popup Then
                If Modcommon.DEFAULTVIEW Then
                    frmMain.ChangeDefaultView()
                End If
            Else
                If Not Modcommon.DEFAULTVIEW Then
                    frmMain.ChangeDefaultView()
                End If
            End If
            frmUsers.CheckedWindowview(Modcommon.WINDOW_VIEW.ToString)
            Modcommon.CHATLOG_SAVE = Options.SaveLog
            ' The local-storage switch overrides the user's choice, so log saving stays off
            ' whenever local storage is disabled.
            If Not ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL Then
                Modcommon.CHATLOG_SAVE = False
            End If
            Modcommon.CHAT_AUTOCOPY = Options.AutoCopy
            Modcommon.CHAT_IDLE = Options.ChatIdle
            Modcommon.SPELL_CHECK = Options.SpellCheck
            Modcommon.CLICK_CHAT = Options.ClickChat
            Modcommon.CHAT_POPUP = Options.Popup
            ' Nothing is normalised to an empty string here and for CHAT_HISTORY below, so later
            ' string handling needs no null check.
            If Modcommon.CHAT_POPUP Is Nothing Then Modcommon.CHAT_POPUP = String.Empty
            Modcommon.CHAT_BOTTOM = Options.Bottom
            Modcommon.MSG_NOTIFY_BOTTOM = Options.MsgNotifyBottom
            Modcommon.CHAT_HISTORY = Options.ChatHistory
            If Modcommon.CHAT_HISTORY Is Nothing Then Modcommon.CHAT_HISTORY = String.Empty
            Modcommon.IS_AUTO_SWITCH_NEW_TAB = Options.AutoSwitchNewTab
            ExClient.Client.IsDonotFileAutoDownload = Options.DonotFileAutoDownload
            ' The server-side switch wins: when set, auto download is disabled whatever the user
            ' chose.
            If Modcommon.IS_SERVER_DONOT_FILE_AUTO_DOWNLOAD Then
                ExClient.Client.IsDonotFileAutoDownload = True
            End If
            ' Runs only after CHATLOG_SAVE and IsDonotFileAutoDownload are final, because it
            ' passes both on.
            SetChatLogSaveRelatedSettings()
            Modcommon.CHAT_FONT_COLOR = Options.FontColor
            ' Plain black, written either as "#000000" or as "black" in any case, is replaced with
            ' the template's foreground colour in HTML form.
            If Modcommon.CHAT_FONT_COLOR = "#000000" OrElse Modcommon.CHAT_FONT_COLOR.ToLower = "black" Then
                Modcommon.CHAT_FONT_COLOR = ColorTranslator.ToHtml(Template.FORE_COLOR)
            End If
            Modcommon.CHAT_FONT_UNDERLINE = Options.FontUnderline
            Modcommon.CHAT_FONT_ITALIC = Options.FontItalic
            Modcommon.CHAT_FONT_BOLD = Options.FontBold
            Modcommon.CHAT_FONT_NAME = Options.FontName
            Modcommon.CHAT_FONT_SIZE = Options.FontSize
            ' A size without a font name is dropped. A stored size "12" with an empty name
            ' therefore ends as the defaults Calibri and 14, not Calibri at 12.
            If String.IsNullOrEmpty(Modcommon.CHAT_FONT_NAME) AndAlso Not String.IsNullOrEmpty(Modcommon.CHAT_FONT_SIZE) Then
                Modcommon.CHAT_FONT_SIZE = String.Empty
            End If
            If String.IsNullOrEmpty(Modcommon.CHAT_FONT_NAME) Then
                Modcommon.CHAT_FONT_NAME = "Calibri"
            End If
            If String.IsNullOrEmpty(Modcommon.CHAT_FONT_SIZE) Then
                Modcommon.CHAT_FONT_SIZE = 14
            End If

            Modcommon.CHAT_MAX = Options.ChatMax
            Modcommon.CHAT_TOP = Options.ChatTop
            Modcommon.CHAT_LEFT = Options.ChatLeft
            Modcommon.CHAT_WIDTH = Options.ChatWidth
            Modcommon.CHAT_HEIGHT = Options.ChatHeight
            Modcommon.IS_LOGIN_SOUND = Options.IsLoginSound
            Modcommon.IS_LOGOUT_SOUND = Options.IsLogoutSound
            Modcommon.IS_RING_SOUND = Options.IsRingSound
            Modcommon.IS_MESSAGE_SOUND = Options.IsMessageSound
            Modcommon.IS_BUZZ_SOUND = Options.IsBuzzSound
            Modcommon.MESSAGE_SOUND = Options.MessageSound
            Modcommon.LOGIN_SOUND = Options.LoginSound
            Modcommon.LOGOUT_SOUND = Options.LogoutSound
            Modcommon.RING_SOUND = Options.RingSound
            Modcommon.BUZZ_SOUND = Options.BuzzSound
            Modcommon.MESSAGE_SOUND_DEVICE = Options.MessageSoundDevice
            Modcommon.CHAT_BUBBLE_STYLE = Options.ChatBubbleStyle
            Modcommon.CHAT_BUBBLE_SEND_COLOR = Options.ChatBubbleSendColor
            Modcommon.CHAT_BUBBLE_RECEIVE_COLOR = Options.ChatBubbleReceiveColor
            Modcommon.CHAT_BUBBLE_SHADOW = Options.ChatBubbleShadow
            ' Runs after the five sound paths are assigned, so missing files are replaced before
            ' the play device is set up.
            CheckSoundFilesExists()
            InitPlaySoundDevice()
            Modcommon.ALLOW_ENTER = Options.AllowEnter
            Template.TEMPLATE_FILE_NAME = Options.ChatThemeFile
            ' Clearing the cache makes GetEscapeMessages reload from the database. Presets are not
            ' cleared, so GetPresetMessages keeps a list it already loaded.
            Modcommon.CHAT_ESCAPE_MESSAGES = Nothing
            GetEscapeMessages()
            GetPresetMessages()
            GetHideUserGroups()
            CustomGroupHelper.SetFavoriteUsers()
            Dim dOptions As DisplayOptions = UserSettings.GetDisplayOptions()
            Modcommon.HIDE_PHOTO = dOptions.HidePhoto
            Modcommon.ALL_USERS_TAB_SELECTED = dOptions.AllUsersTab
            Modcommon.RECENT_TAB_SELECTED = dOptions.RecentTab
            Modcommon.SHOW_FAVOURITE_USERS = dOptions.FavouriteUsers
            Modcommon.SHOW_RECENT_USERS = dOptions.RecentUsers
            Modcommon.COMPACT_CHAT_VIEW = dOptions.CompactView
            ' The background template is dropped when backgrounds may not be changed, when compact
            ' view is on, or when no file is stored. Nothing becomes an empty string.
            If Not CAN_CHANGE_CHAT_BACKGROUND OrElse COMPACT_CHAT_VIEW OrElse Template.TEMPLATE_FILE_NAME Is Nothing Then
                Template.TEMPLATE_FILE_NAME = String.Empty
            End If
            Template.SetChatToolbarColor()
            SetChatView()
            ' Must run before the tab labels are built, because it may clear
            ' ALL_USERS_TAB_SELECTED and force SHOW_RECENT_USERS on.
            CheckShowAllUserTab()
            ' The selected tab's label gets the blue highlight. With favourites shown, All Users
            ' wins if selected; otherwise Favourites is highlighted unless Recent is selected,
            ' which the next block handles.
            If Modcommon.SHOW_FAVOURITE_USERS Then
                frmUsers.PnlFavouriteTab.Visible = True
                frmUsers.lblFavouriteUser.Visible = True
                If Modcommon.ALL_USERS_TAB_SELECTED Then
                    frmUsers.lblAllUser.ForeColor = Color.FromArgb(3, 50, 204)
                    frmUsers.lblFavouriteUser.ForeColor = Color.Gray
                    frmUsers.lblRecent.ForeColor = Color.White
                ElseIf Not Modcommon.RECENT_TAB_SELECTED Then
                    frmUsers.lblAllUser.ForeColor = Color.Gray
                    frmUsers.lblRecent.ForeColor = Color.White
                    frmUsers.lblFavouriteUser.ForeColor = Color.FromArgb(3, 50, 204)
                End If
            Else
                frmUsers.PnlFavouriteTab.Visible = False
            End If
            ' Recent and favourites share PnlFavouriteTab, so the panel is shown even when
            ' favourites are off. When recent users are off, RECENT_TAB_SELECTED is cleared so a
            ' hidden tab cannot stay selected.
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
                Modcommon.RECENT_TAB_SELECTED = False
                frmUsers.HideRecentLabel()
            End If
            frmUsers.LoadPauseNotification()
            frmUsers.ShowProfilePicture()
            frmUsers.SetDarkModeToMenu()
            frmUsers.Refresh()
            ' When the all-users tab is not displayed, its label is hidden by assigning the False
            ' flag.
            If Modcommon.DISPLAY_ALL_USERS_TAB Then
                frmUsers.ShowAllUserTab()
            Else
                frmUsers.lblAllUser.Visible = Modcommon.DISPLAY_ALL_USERS_TAB
            End If

            ' Queues ThreadRDInit under the key "RDInit"; that method moves the camera probe onto
            ' a thread-pool thread.
            ToDoIntervalTask.Add("RDInit", AddressOf ThreadRDInit, 3)

            ' The stored server version is used only before login and only when not empty. It is
            ' converted, then also written to the local database.
            If Not ExClient.Client.Authenticated AndAlso Not String.IsNullOrEmpty(Options.ServerVersion) Then
                Modcommon.SERVER_VERSION = Modcommon.ToVersion(Options.ServerVersion)
                Modcommon.OMDB.SetServerVersion(Modcommon.SERVER_VERSION)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Single window view depends on inactive chats closing. If that is off, it is switched on with
    ''' 10 minutes. A setting that is already on keeps its own minutes, so an enabled value of 30
    ''' stays 30.
    ''' </summary>
    Public Shared Sub EnableCloseInactiveChatsSingleView()
        Try
            If Not Modcommon.CLOSE_INACTIVE_CHAT AndAlso Modcommon.IS_SINGLE_WINDOW_VIEW Then
                Modcommon.CLOSE_INACTIVE_CHAT = True
                Modcommon.CLOSE_INACTIVE_CHAT_MIN = 10
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each of the five paths is checked separately. A missing file, or an empty path, falls back
    ''' to the matching wav file beside the executable; that fallback is not itself checked. rewrite
    ''' starts True and turns False on any fallback. So all five paths are saved back only when at
    ''' least one was replaced.
    ''' </summary>
    Private Shared Sub CheckSoundFilesExists()
        Try
            Dim basedir As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
            Dim rewrite As Boolean = True
            If Not System.IO.File.Exists(Modcommon.MESSAGE_SOUND) Then
                Modcommon.MESSAGE_SOUND = Path.Combine(basedir, "message.wav")
                rewrite = False
            End If
            If Not System.IO.File.Exists(Modcommon.LOGIN_SOUND) Then
                Modcommon.LOGIN_SOUND = Path.Combine(basedir, "login.wav")
                rewrite = False
            End If
            If Not System.IO.File.Exists(Modcommon.LOGOUT_SOUND) Then
                Modcommon.LOGOUT_SOUND = Path.Combine(basedir, "logout.wav")
                rewrite = False
            End If
            If Not System.IO.File.Exists(Modcommon.RING_SOUND) Then
                Modcommon.RING_SOUND = Path.Combine(basedir, "RING.wav")
                rewrite = False
            End If
            If Not System.IO.File.Exists(Modcommon.BUZZ_SOUND) Then
                Modcommon.BUZZ_SOUND = Path.Combine(basedir, "Buzz.wav")
                rewrite = False
            End If
            If Not rewrite Then
                Dim sOptions As New SoundOptions
                sOptions.LoginSound = Modcommon.LOGIN_SOUND
                sOptions.LogoutSound = Modcommon.LOGOUT_SOUND
                sOptions.MessageSound = Modcommon.MESSAGE_SOUND
                sOptions.RingSound = Modcommon.RING_SOUND
                sOptions.BuzzSound = Modcommon.BUZZ_SOUND
                UserSettings.SetSoundOptions(sOptions)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turning log saving off forces the opened-chats-only list, overriding the user's option. The
    ''' final server-save, log-save, local-storage and auto-download flags are then passed to the
    ''' file settings constructor.
    ''' </summary>
    Public Shared Sub SetChatLogSaveRelatedSettings()
        Try
            If Not Modcommon.CHATLOG_SAVE Then
                Modcommon.SHOWONLY_OPENEDCHATS = True
            End If
            Dim fs As New OM.File.Settings(Modcommon.SAVE_FILE_ON_SERVER, Modcommon.CHATLOG_SAVE, ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL, ExClient.Client.IsDonotFileAutoDownload)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps at least one user list available. If the all-users tab is hidden and favourites and
    ''' recent are both off, recent is switched on.
    ''' </summary>
    Public Shared Sub CheckShowAllUserTab()
        Try
            If Not Modcommon.DISPLAY_ALL_USERS_TAB Then
                Modcommon.ALL_USERS_TAB_SELECTED = False
            End If
            If Not Modcommon.DISPLAY_ALL_USERS_TAB AndAlso Not Modcommon.SHOW_FAVOURITE_USERS AndAlso Not Modcommon.SHOW_RECENT_USERS Then
                Modcommon.SHOW_RECENT_USERS = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' UNREAD_MAIL is the count read in LoadDefaultMainOptions. A notification, the mail alert icon
    ''' and the mail tray icon appear only when the count is above zero and the mail plugin is
    ''' enabled. With zero unread mail, or with the plugin disabled, the mail alert icon is removed.
    ''' </summary>
    Public Shared Sub CheckNewMailAvailable()
        Try
            If Modcommon.UNREAD_MAIL > 0 AndAlso PluginServices.IsMailPluginEnabled Then
                Modcommon.ShowUnreadMailnotify(ChangeLanguageForText("New Mail Message"), "", True)
                frmMain.SetAlertIcon("Mail", False, False, False, False)
                frmMain.SetSystemTrayIcon(My.Resources.om_mail)
            Else
                frmMain.RemoveAlertIcon("Mail", False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands RDInit to the thread pool so device probing does not block the caller. RDInit catches
    ''' its own exceptions, since an unhandled one on a pool thread would end the process.
    ''' </summary>
    Private Shared Sub ThreadRDInit()
        Try
            ThreadPool.QueueUserWorkItem(Sub() RDInit())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Probes devices only when no camera is saved. The device string is split on TEXT_SEPARATOR
    ''' into camera, capture format key and capture format. A string with two fields sets camera and
    ''' key and leaves the format unset. A fresh VideochatOptions replaces the loaded one, so no
    ''' other saved fields carry over before it is stored and pushed to RDHelper.
    ''' </summary>
    Private Shared Sub RDInit()
        Try
            Dim VCamera As VideochatOptions = UserSettings.GetVideoChatOptions()
            If String.IsNullOrEmpty(VCamera.camera) Then
                Dim rd As New OM.RD.RemoteDesktop()
                Dim strVideoDevices As String = rd.InitializeVideodevicesfirst()
                If Not String.IsNullOrEmpty(strVideoDevices) Then
                    Dim camera() As String = Split(strVideoDevices, Modcommon.TEXT_SEPARATOR)
                    VCamera = New VideochatOptions
                    VCamera.camera = camera(0)
                    If camera.Length > 1 Then
                        VCamera.captureformatkey = camera(1)
                        If camera.Length > 2 Then
                            VCamera.captureformat = camera(2)
                        End If
                    End If
                    UserSettings.SetvideochatOptions(VCamera)
                    RDHelper.UpdateVideoSettings(UpdateRDType.All, "")
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Chat Window"
    ''' <summary>
    ''' Group chat messages always pass. Otherwise the user is looked up by bare JID, falling back
    ''' to the full JID text when the bare part is empty.
    ''' </summary>
    Private Shared Function CheckUserExits(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If msg.Type = OM.Packet.protocol.client.MessageType.groupchat Then Return True

            Dim uname As String = msg.From.Bare
            Dim uJid As OM.Packet.Jid = msg.From
            If String.IsNullOrEmpty(uname) Then
                uname = msg.From.ToString()
            End If

            Dim uId As Long = Modcommon.UserID(uname)
            Dim U As LUser = UserCollection.GetUser(uId)

            ' When the sender is the current user, the message is one this account sent, so the
            ' recipient is looked up instead.
            If uId = ExClient.Client.UserId Then
                uJid = msg.To
                U = UserCollection.GetUser(Modcommon.UserID(msg.To))
            End If

            If U Is Nothing Then
                If uJid IsNot Nothing Then
                    ToDoTask.Add(ExClient.Client, uJid, msg, True)
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The status text holds fields separated by "^"; only the part before the first "^" is read,
    ''' as a UTC time, and stored in local time. Empty text leaves StatusTime unchanged.
    ''' </summary>
    Public Shared Sub UpdateUserStatusTime(user As LUser, statusMessage As String)
        Try
            If String.IsNullOrEmpty(statusMessage) Then Exit Sub
            Dim tstime() As String = statusMessage.Split("^")
            Dim dt As Date = Now
            dt = StringHelper.UTCFormatDate(tstime(0)).ToLocalTime
            user.StatusTime = dt
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dates in or before 1900 act as "not given". Any such start replaces both dates with the last
    ''' two days ending now, so an explicit endDate is ignored in that case. The dates and the
    ''' current UTC offset go out as fd, td and tz.
    ''' </summary>
    Public Shared Sub RequestStatusHistory(xClient As OM.Client.XMPPClient, uJid As OM.Packet.Jid, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional networkID As String = "", Optional isScrollLoad As Boolean = False)
        Try
            If startDate.Year <= 1900 Then
                startDate = DateAdd(DateInterval.Day, -2, Now)
                endDate = Now
            End If
            Dim msg As New OM.Packet.protocol.client.Message
            msg.Type = OM.Packet.protocol.client.MessageType.chats
            msg.SetAttribute("mt", OM.Packet.protocol.client.MessageSubTypeType.statushistory)
            msg.From = xClient.MyJid
            msg.To = uJid
            msg.SetAttribute("fd", StringHelper.FormatDate(startDate))
            msg.SetAttribute("td", StringHelper.FormatDate(endDate))
            msg.SetAttribute("tz", Func.GetCurrentOffset())

            ' The network ID and scroll marker are sent only when given. Errors are logged.
            If Not String.IsNullOrEmpty(networkID) Then
                msg.SetAttribute("nid", networkID)
            End If
            If isScrollLoad Then
                msg.SetAttribute("scroll", "1")
            End If
            xClient.Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a chat-mode message with the status command to uJid. A Nothing user fails on the first
    ''' check and is only logged.
    ''' </summary>
    Public Shared Sub RequestLastStatus(xClient As OM.Client.XMPPClient, user As LUser, uJid As OM.Packet.Jid)
        Try
            ' The flag is set before Send, so each user is asked once. A send that throws clears it
            ' again.
            If user.IsStatusRequested Then Exit Sub
            user.IsStatusRequested = True

            Dim msg As New OM.Packet.protocol.client.Message
            msg.Type = OM.Packet.protocol.client.MessageType.chats
            msg.SetAttribute("mt", OM.Packet.protocol.client.MessageSubTypeType.chatmode)
            msg.SetAttribute("cmd", OM.Packet.protocol.client.ChatCmd.status)
            msg.From = xClient.MyJid
            msg.To = uJid
            xClient.Send(msg)

        Catch ex As Exception
            If user IsNot Nothing Then user.IsStatusRequested = False
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to ICHAT_TABS and returns its ChatMaster; exceptions are not caught here.
    ''' </summary>
    Public Shared Function OpenChatWindow(U As LUser, Optional isOpen As Boolean = True, Optional isBlink As Boolean = False, Optional SearchMessageDate As String = "", Optional SearchMessageId As String = "", Optional SearchMessage As String = "") As ChatMaster
        Return ICHAT_TABS.OpenChatWindow(U, isOpen, isBlink, SearchMessageDate, SearchMessageId, SearchMessage)
    End Function

    ''' <summary>
    ''' PropertyForms keeps one properties form per user key. A live, visible form is restored if
    ''' minimized and brought forward instead of opening a second one. A disposed, hidden or wrongly
    ''' typed entry is removed and a new form is opened. This method does not add the new form to
    ''' PropertyForms itself.
    ''' </summary>
    Public Shared Sub OpenUserProperties(U As LUser)
        If U Is Nothing Then
            Exit Sub
        End If
        Try
            If Util.PropertyForms.ContainsKey(U.Key) Then
                Dim pfrm As UserProperties = TryCast(PropertyForms(U.Key), UserProperties)
                If pfrm IsNot Nothing AndAlso Not pfrm.IsDisposed AndAlso pfrm.Visible Then
                    If pfrm.WindowState = FormWindowState.Minimized Then
                        pfrm.WindowState = FormWindowState.Normal
                    End If
                    pfrm.Show()
                    pfrm.Activate()
                    pfrm.BringToFront()
                    Exit Sub
                Else
                    Util.PropertyForms.Remove(U.Key)
                End If
            End If
            Dim newfrm As New UserProperties(ExClient.Client, U)
            newfrm.Show()
            newfrm.Activate()
            newfrm.BringToFront()
        Catch ex As Exception
            LogData("OpenUserProperties", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lazy cache: the database is read only while CHAT_ESCAPE_MESSAGES is Nothing, and
    ''' LoadDefaultMainOptions clears it. After an exception the function returns Nothing without
    ''' logging.
    ''' </summary>
    Public Shared Function GetEscapeMessages() As List(Of OM.OMDB.DTO.EscapeMessage)
        Try
            If Modcommon.CHAT_ESCAPE_MESSAGES Is Nothing Then
                Modcommon.CHAT_ESCAPE_MESSAGES = Modcommon.OMDB.GetEscapeMessages()
            End If
            Return Modcommon.CHAT_ESCAPE_MESSAGES
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match against the cached list. It never loads the cache, so it returns
    ''' False until GetEscapeMessages has run, and also for an empty eMsg.
    ''' </summary>
    Public Shared Function CheckEscapeMessage(eMsg As String) As Boolean
        Try
            If Modcommon.CHAT_ESCAPE_MESSAGES IsNot Nothing AndAlso Modcommon.CHAT_ESCAPE_MESSAGES.Count > 0 AndAlso Not String.IsNullOrEmpty(eMsg) Then
                Return Modcommon.CHAT_ESCAPE_MESSAGES.Where(Function(em) em.Message = eMsg).Count > 0
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same lazy cache as the escape messages, but nothing here ever clears it, so the first loaded
    ''' list stays in use.
    ''' </summary>
    Public Shared Function GetPresetMessages() As List(Of OM.OMDB.DTO.PresetMessage)
        Try
            If Modcommon.CHAT_PRESET_MESSAGES Is Nothing Then
                Modcommon.CHAT_PRESET_MESSAGES = Modcommon.OMDB.GetPresetMessages()
            End If
            Return Modcommon.CHAT_PRESET_MESSAGES
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns the first preset whose ShortcutKey equals sKey exactly. It returns Nothing when none
    ''' matches or the presets are not loaded.
    ''' </summary>
    Public Shared Function GetPresetMessage(sKey As String) As OM.OMDB.DTO.PresetMessage
        Try
            If Modcommon.CHAT_PRESET_MESSAGES IsNot Nothing Then
                Return Modcommon.CHAT_PRESET_MESSAGES.Where(Function(em) em.ShortcutKey = sKey).FirstOrDefault
            End If
        Catch ex As Exception
        End Try
    End Function

#End Region

End Class
