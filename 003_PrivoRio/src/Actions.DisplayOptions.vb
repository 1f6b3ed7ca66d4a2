' Pins and clears chat messages, applies display-option changes to the user list, window view and
' chat view, and decides when incoming messages raise a notification or a sound. Most methods act
' on the shared chat state through `ICHAT_TABS`, the `My.Forms` singletons and global flags such
' as `DEFAULTVIEW`, so they assume those forms already exist. Outgoing control messages are built
' as `client.Message` objects with `mt`/`cmd` attributes and sent through `ExClient.Client()`. The
' file also has small helpers for image CSS classes, emoji conversion through page script, and
' recognising plugin and AI-assistant group chats by key.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Linq
Imports System.Windows.Threading
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.Win32
Imports NAudio.Wave
Imports NHunspell
Imports OM.Chat
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.DragDrop
Imports OM.DragDrop.Forms
Imports OM.File
Imports OM.Mute
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports BELREDOR.RDPro
Imports OM.Snip
Imports OM.Snip.Forms
Imports OM.User
Imports WUApiLib
Imports System.Data.Entity.DynamicProxies
Imports Microsoft.VisualBasic.CompilerServices
Imports PrivoRio.PrivoRio.Form
Imports System.Web.Script.Serialization
Imports OM.RD.TeamViewer
Imports System.Runtime.InteropServices
Imports NHunspell.SpellDic
Imports OM.RD.OM_RD.Remote
Imports OM.RewriteMessage.Forms
Imports System.Web
Imports OMP.ActiveDirectory.Module.Base
Imports PrivoRio.PrivoRio.SDK
Imports System.Security.Cryptography
Imports OM.RewriteMessage
Imports ICSharpCode.SharpZipLib.Core
Imports System.Data.Entity
Imports OM.WhiteBoard
Imports Newtonsoft.Json
Imports System.ServiceModel
Imports OM.Common.SDKWCFLib
Imports System.Data.SqlClient
Imports System.Windows.Threading.DispatcherOperation
Imports OM.OMCloud
Imports OM.Common.API
Imports System.Net.Http
Imports System.Web.Script.Serialization.JavaScriptSerializer
Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Sends a pin (or, with isClear, an unpin) for a chat: it is stored locally first, then shown
    ''' and broadcast as a ControlMessage. It does nothing when the client is unauthenticated or a
    ''' peer client. When isClear is True, msgBody stays Nothing, and that value is what gets stored
    ''' and sent.
    ''' </summary>
    Public Shared Sub SetPinMessage(xArg As ExtendsChatArgs, messageID As String, dt As String, Optional isClear As Boolean = False)
        Try
            If xArg Is Nothing OrElse Not ExClient.Client().Authenticated OrElse ExClient.Client().IsPeerClient Then Exit Sub
            Dim msgBody As String
            If Not isClear Then
                Dim curdt As DateTime = Now
                ' dt picks the log table to search, so it must be the message's own date; with no
                ' date, today's table is searched.
                If Not String.IsNullOrEmpty(dt) Then curdt = ToDateTime(dt)
                Dim dto As UserLog = OMLOGDB.GetlogMessage(OMLOGDB.cTableName(curdt), 0, messageID)
                If dto Is Nothing Then Exit Sub
                Dim pindetails As New PinMessageDetails
                pindetails.UserID = dto.UserID.Value
                pindetails.DisplayName = dto.FromName
                pindetails.MessageID = messageID
                pindetails.Message = dto.Message
                ' For files the pin text falls back to the file name, and any description is
                ' appended, e.g. name "a.pdf" with description "Q3" gives "a.pdf, Q3".
                If dto.IsFile Then
                    If String.IsNullOrEmpty(dto.Message) AndAlso Not String.IsNullOrEmpty(dto.FileName) Then
                        pindetails.Message = dto.FileName
                    End If
                    If Not String.IsNullOrEmpty(dto.FileDescription) Then
                        pindetails.Message = $"{pindetails.Message}, {dto.FileDescription}"
                    End If
                End If
                ' A reply replaces the text built above with the reply portion taken from the raw
                ' message, so file name and description are dropped for replies.
                If Not String.IsNullOrEmpty(dto.ReplyMessageID) Then pindetails.Message = HtmlHelper.GetChildReplyMessage(dto.Message, dto.ReplyMessageID)
                ' The date is stored as UTC in the shared standard format, so receivers in other
                ' time zones read the same instant.
                pindetails.MessageDate = TaskActions.StandardDateFormat(curdt.ToUniversalTime())
                msgBody = JsonConvert.SerializeObject(pindetails)
            End If
            OMDB.UpdatePinMessage(UserID(xArg.Key), msgBody)
            Dim msg As New client.Message
            msg.Type = MessageType.chat
            msg.Id = GetUniqueAlphaNumericID()
            msg.To = xArg.SendKey
            msg.From = UserServices.GetCurrentUser().JKey

            msg.SetAttribute("mt", MessagingType.Chat)
            msg.SetAttribute("cmd", ChatCommand.ControlMessage)
            msg.SetAttribute("chatroom", "0")

            ' rsid is added only for chats on a remote server (positive ID), so local chats carry
            ' no server attribute.
            If xArg.RemoteServerID > 0 Then msg.SetAttribute("rsid", xArg.RemoteServerID)

            msg.Body = msgBody
            ' Display and send happen only when this chat's form is open; otherwise the pin is
            ' saved in the database but nobody else is told.
            If ICHAT_TABS.IsChatFormExsits(xArg.Key) Then
                ICHAT_TABS.GetExtendsArg(My.Forms.ChatMaster, xArg.Key)
                Dim chatFm = ICHAT_TABS.GetChatForm(xArg.Key)
                chatFm.DisplayPinMessage(xArg, msgBody)
                ExClient.Client().Send(msg)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a pin control message from another user: the sender's bare JID is the chat key, and
    ''' the body is the pin JSON (or empty). It saves before displaying so that a form opened later
    ''' still shows the pin.
    ''' </summary>
    Private Shared Sub ProcessPinMessage(msg As client.Message)
        Try
            Dim chatKey = msg.From.Bare
            OMDB.UpdateChatRoomPinMessage(chatKey, msg.Body)
            If ICHAT_TABS.IsChatFormExsits(msg.From.Bare) Then
                Dim xArg = ICHAT_TABS.GetExtendsArg(My.Forms.ChatMaster, chatKey)
                Dim chatFm = ICHAT_TABS.GetChatForm(chatKey)
                chatFm.DisplayPinMessage(xArg, msg.Body, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts a file on the clipboard as a file-drop list, so pasting in a file manager copies the
    ''' file itself, not its path. Returns False when the file is missing or on any error, which is
    ''' swallowed.
    ''' </summary>
    Public Shared Function CopyFileToClipboard(ByVal wBrowser As WebBrowser, ByVal fPath As String) As Boolean
        Try
            Dim fileName As String = OM.Common.Func.ConvertFileUriToLocalPath(fPath)
            If System.IO.File.Exists(fileName) Then
                Dim files As New Specialized.StringCollection()
                files.Add(fileName)
                System.Windows.Forms.Clipboard.SetFileDropList(files)
                wBrowser.Document.InvokeScript("showjustnotify", New String() {ChangeLanguageForText("File Copied")})
                Return True
            End If
        Catch : End Try
        Return False
    End Function

    ''' <summary>
    ''' Applies settings already written to the global flags; each is* argument says which group
    ''' changed, so untouched areas are not redrawn. prevShowRecentUsers is the recent-users setting
    ''' before the edit.
    ''' </summary>
    Public Shared Function ApplyDisplayOptionChanges(Optional ByVal isProfilePictureChanged As Boolean = False, Optional ByVal prevShowRecentUsers As Boolean = False, Optional ByVal isFavouriteTabChanged As Boolean = False, Optional ByVal isRecentTabChanged As Boolean = False, Optional ByVal isWindowViewChanged As Boolean = False, Optional ByVal windowV As String = "", Optional ByVal isChatViewChanged As Boolean = False)
        Try
            If isProfilePictureChanged = True Then
                My.Forms.frmUsers.ShowProfilePicture()
                My.Forms.frmUsers.Refresh()
            End If

            If isFavouriteTabChanged OrElse isRecentTabChanged Then CheckShowAllUserTab()

            Dim changeTab As Boolean = False

            If isFavouriteTabChanged Then
                changeTab = True
                If SHOW_FAVOURITE_USERS Then
                    My.Forms.frmUsers.ShowFavoriteLabel()
                    My.Forms.frmUsers.ShowFavouriteUsers()
                Else
                    My.Forms.frmUsers.HideFavoriteLabel()
                End If
            End If

            If isRecentTabChanged Then
                changeTab = True
                If SHOW_RECENT_USERS Then
                    My.Forms.frmUsers.ShowRecentLabel()
                    My.Forms.frmUsers.ShowRecentUsers()
                Else
                    My.Forms.frmUsers.HideRecentLabel()
                End If
            Else
                ' When the recent tab was not flagged as changed, the label is still synced by
                ' comparing the old and new values, e.g. True then False hides it.
                If prevShowRecentUsers AndAlso SHOW_RECENT_USERS = False Then
                    My.Forms.frmUsers.HideRecentLabel()
                ElseIf prevShowRecentUsers = False AndAlso SHOW_RECENT_USERS Then
                    My.Forms.frmUsers.ShowRecentLabel()
                End If
            End If

            ' Once both favourite and recent are off, the tab strip is hidden and all users are
            ' shown. Otherwise, if the selected tab has just been turned off, selection falls back
            ' in the order all users, favourites, recent.
            If changeTab Then
                If SHOW_FAVOURITE_USERS = False AndAlso SHOW_RECENT_USERS = False Then
                    My.Forms.frmUsers.pnlFavouriteTab.Visible = False
                    My.Forms.frmUsers.ShowAllUsers()
                Else
                    My.Forms.frmUsers.pnlFavouriteTab.Visible = True
                    If (RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS = False) OrElse (ALL_USERS_TAB_SELECTED = False AndAlso SHOW_FAVOURITE_USERS = False AndAlso RECENT_TAB_SELECTED = False) Then
                        If DISPLAY_ALL_USERS_TAB = True Then
                            My.Forms.frmUsers.ShowAllUsers()
                        ElseIf SHOW_FAVOURITE_USERS = True Then
                            My.Forms.frmUsers.ShowFavouriteUsers()
                        ElseIf SHOW_RECENT_USERS = True Then
                            My.Forms.frmUsers.ShowRecentUsers()
                        End If
                    End If
                End If
                My.Forms.frmUsers.Refresh()
                My.Forms.frmUsers.RaiseTabChangedEvent()
            End If

            If isWindowViewChanged Then
                ' Reset first so that only the "Single" branch leaves it True; any value other
                ' than "Popup" or "Single" means Tabbed.
                IS_SINGLE_WINDOW_VIEW = False
                Select Case windowV
                    Case "Popup"
                        WINDOW_VIEW = WindowViewType.Popup
                        ' Popup needs the non-default layout, so the view is toggled only when
                        ' DEFAULTVIEW is set. Single and Tabbed need the default layout: they
                        ' toggle when it is off, and otherwise just redraw through the theme
                        ' event.
                        If DEFAULTVIEW Then My.Forms.frmMain.ChangeDefaultView()
                    Case "Single"
                        IS_SINGLE_WINDOW_VIEW = True
                        WINDOW_VIEW = WindowViewType.Single
                        If Not DEFAULTVIEW Then
                            My.Forms.frmMain.ChangeDefaultView()
                        Else
                            My.Forms.frmMain.ChangeDisplay = True
                            RaiseEvent_OnThemeChange()
                        End If
                    Case Else
                        WINDOW_VIEW = WindowViewType.Tabbed
                        If Not DEFAULTVIEW Then
                            My.Forms.frmMain.ChangeDefaultView()
                        Else
                            My.Forms.frmMain.ChangeDisplay = True
                            RaiseEvent_OnThemeChange()
                        End If
                End Select
                My.Forms.frmUsers.CheckedWindowview(WINDOW_VIEW.ToString())
            End If

            ' Compact view clears the template name, and full view takes it from the saved chat
            ' theme. Open chat forms are then reloaded in the current layout so they pick up the
            ' new template.
            If isChatViewChanged Then
                SetChatView()
                If COMPACT_CHAT_VIEW Then
                    TEMPLATE_FILE_NAME = String.Empty
                Else
                    Dim chatTheme As ChatThemeOptions = UserSettings.GetChatTheme()
                    If Not chatTheme Is Nothing Then TEMPLATE_FILE_NAME = chatTheme.ChatThemeFile
                End If
                SetChatToolbarColor()
                If Not ICHAT_TABS Is Nothing Then
                    If DEFAULTVIEW Then
                        ICHAT_TABS.ReloadTabbedChildForms()
                    Else
                        ICHAT_TABS.ReloadSeparateChildForms()
                    End If
                End If

                SendChatViewChangedToPlugins()
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sends the Obo plugin a message carrying only chatview=1, so it can refresh its own chat
    ''' rendering.
    ''' </summary>
    Private Shared Sub SendChatViewChangedToPlugins()
        Try
            Dim msg As New client.Message
            msg.SetAttribute("chatview", "1")
            PluginServices.SendMessageToPlugin("Obo", msg)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only received ("R") file messages that have an offline copy get their FilePath replaced, and
    ''' only by a non-empty path, so the DTO is changed in place.
    ''' </summary>
    Public Shared Sub AssignOfflineFilePath(dtoUserLog As UserLog)
        Try
            If dtoUserLog.IsFile AndAlso dtoUserLog.Type = "R" AndAlso OfflineFileActions.CheckOfflineFileExists(dtoUserLog.MessageID) Then
                Dim fpath = OfflineFileActions.GetOfflineFirstFilePath(dtoUserLog.MessageID)
                If Not String.IsNullOrEmpty(fpath) Then dtoUserLog.FilePath = fpath
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads both last-mail dates through ByRef arguments and saves them as two settings rows in a
    ''' single call.
    ''' </summary>
    Public Shared Sub UpdateLastMailDate()
        Try
            Dim sendLastMailDateStr As String = ""
            Dim receiveLastMailDateStr As String = ""
            Dim lastdtos As New List(Of OM.OMDB.DTO.Settings)

            OMLOGDB.GetLastMailDate(sendLastMailDateStr, receiveLastMailDateStr)
            lastdtos.Add(New OM.OMDB.DTO.Settings With {.Type = "MailSendLastDate", .Value = sendLastMailDateStr})
            lastdtos.Add(New OM.OMDB.DTO.Settings With {.Type = "MailReceiveLastDate", .Value = receiveLastMailDateStr})
            OMDB.SaveSettings(lastdtos)

        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides between a pop-up notification and just a sound for an incoming message. An
    ''' escape-classified message notifies only when its chat or window is not in front, and never
    ''' plays a sound. Any path that shows a notification returns before the sound. The inner Try
    ''' means a failure while deciding still lets the sound play.
    ''' </summary>
    Public Shared Sub ShowNotification(cMaster As ChatMaster, chatKey As String, displayMessage As String, escapeMessage As String, Optional isBuzz As Boolean = False)
        Try
            Dim chatForm = Modcommon.GetActiveChatWindow(chatKey)
            Dim sendNotify As Boolean
            Try
                ' In separate-window mode the chat form itself serves as the master when none is
                ' passed.
                If cMaster Is Nothing Then cMaster = chatForm
                If CheckEscapeMessage(escapeMessage) Then
                    ' A message for a chat other than the current CHAT_KEY always notifies,
                    ' whatever the window state.
                    If Not chatKey.Equals(CHAT_KEY) Then
                        ShowMessageNotification(ReplaceEmojiToCode(displayMessage), chatKey, cMaster, Nothing, False, "", "", False, escapeMessage, False)
                        Exit Sub
                    End If

                    If DEFAULTVIEW Then
                        If My.Forms.frmMain.WindowState = FormWindowState.Minimized Then
                            ShowMessageNotification(ReplaceEmojiToCode(displayMessage), chatKey, cMaster, Nothing, False, "", "", False, escapeMessage, False)
                            Exit Sub
                        End If

                        If Not WinMod.IsActiveMainWindow() Then
                            ShowMessageNotification(ReplaceEmojiToCode(displayMessage), chatKey, cMaster, Nothing, False, "", "", False, escapeMessage, False)
                            Exit Sub
                        End If
                    Else
                        If cMaster IsNot Nothing AndAlso cMaster.WindowState = FormWindowState.Minimized Then
                            ShowMessageNotification(ReplaceEmojiToCode(displayMessage), chatKey, cMaster, Nothing, False, "", "", False, escapeMessage, False)
                            Exit Sub
                        End If

                        If cMaster IsNot Nothing AndAlso WinMod.IsActiveWindow(cMaster.Handle) = False Then
                            ShowMessageNotification(ReplaceEmojiToCode(displayMessage), chatKey, cMaster, Nothing, False, "", "", False, escapeMessage, False)
                            Exit Sub
                        End If
                    End If

                    Exit Sub
                End If

                ' sendNotify is set when the chat form shows another chat, no form exists, the
                ' main window is not active, separate-window mode is on, or the default-view main
                ' window is minimized or shorter than its minimum height.
                If chatForm IsNot Nothing AndAlso chatForm._sendKey IsNot Nothing AndAlso chatForm._sendKey.Bare.Equals(chatKey) = False Then
                    sendNotify = True
                ElseIf chatForm Is Nothing Then
                    sendNotify = True
                ElseIf GetActiveWindowHandle().ToString().Equals(My.Forms.frmMain.Handle.ToString()) = False Then
                    sendNotify = True
                ElseIf Not DEFAULTVIEW AndAlso GetActiveWindowHandle().ToString().Equals(My.Forms.frmMain.Handle.ToString()) Then
                    sendNotify = True
                ElseIf DEFAULTVIEW AndAlso My.Forms.frmMain.WindowState = FormWindowState.Minimized Then
                    sendNotify = True
                ElseIf DEFAULTVIEW AndAlso My.Forms.frmMain.WindowState = FormWindowState.Normal Then
                    If My.Forms.frmMain.Height < My.Forms.frmMain.MinimumSize.Height Then sendNotify = True
                End If
                ' Even with sendNotify set, a pop-up appears only if CHAT_BOTTOM is on and the
                ' chat is not the active tab or window. For the active default-view main window
                ' with MSG_NOTIFY_BOTTOM on, only the sound plays.
                If sendNotify AndAlso CHAT_BOTTOM Then
                    If chatForm Is Nothing OrElse Not WinMod.IsActiveWindow(chatForm.Handle) OrElse Not ICHAT_TABS.IsActiveChatKey(chatKey) Then
                        If Not MSG_NOTIFY_BOTTOM OrElse Not DEFAULTVIEW OrElse Not WinMod.IsActiveWindow(My.Forms.frmMain.Handle) Then
                            ShowMessageNotification(ReplaceEmojiToCode(displayMessage), chatKey, cMaster, Nothing)
                            Exit Sub
                        End If
                    End If
                End If
            Catch ex As Exception
                LogData("ShowNotification1", ex)
            End Try
            ' Buzz messages bring their own sound, so the normal message sound is skipped.
            If Not isBuzz Then PlayMessageSound()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tells the server whether this client runs as a terminal client. No To is set, so the message
    ''' goes to the server connection itself rather than a user.
    ''' </summary>
    Public Shared Sub SendTerminalClientToServer()
        Try
            Dim msg As New client.Message
            msg.Type = MessageType.chat
            msg.From = ExClient.Client().MyJid
            msg.SetAttribute("mt", MessagingType.Chat)
            msg.SetAttribute("cmd", ChatCommand.TerminalClient)
            msg.Body = CBit(ExClient.Client().IsTerminalClient)
            ExClient.Client().Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows release notes once per version, as a local Forum notification routed through
    ''' ProcessMessage rather than the network.
    ''' </summary>
    Public Shared Sub DisplayReleaseNotes()
        Try
            Dim loadArgs = ReleaseNotesHelper.Load()
            If loadArgs Is Nothing Then Exit Sub
            Dim curVersion = My.Application.Info.Version
            Dim curAppVersion = New Version(curVersion.Major, curVersion.Minor, curVersion.Build)
            Dim newVersion As Version = Nothing
            If Version.TryParse(loadArgs.Version, newVersion) = False Then Exit Sub
            If newVersion <= curAppVersion Then Exit Sub

            Dim strVersion = OMDB.GetSettingsValue("ReleaseNotesVersion")
            If Not String.IsNullOrEmpty(strVersion) Then
                Dim prevVersion As Version = Nothing
                If Version.TryParse(strVersion, prevVersion) Then
                    If newVersion <= prevVersion Then Exit Sub
                End If
            End If

            ' The version is recorded before the role check, so users outside the target role are
            ' not checked again for the same version.
            OMDB.SaveSettingstoDB("ReleaseNotesVersion", loadArgs.Version)

            ' "ALL" falls through to display, "MANAGERS" also needs an admin or manager, and any
            ' other role shows nothing.
            Select Case loadArgs.Role.ToUpper()
                Case "ALL"
                Case "MANAGERS"
                    If Not ExClient.Client().IsAdmin AndAlso Not ExClient.Client().IsManager Then Exit Sub
                Case Else
                    Exit Sub
            End Select

            Dim forumMsg As New client.Message
            forumMsg.Type = MessageType.chat
            forumMsg.SetAttribute("dname", "PrivoRio")
            forumMsg.SetAttribute("messageid", GetUniqueAlphaNumericID())
            forumMsg.SetAttribute("mt", MessagingType.Notification)
            forumMsg.SetAttribute("cmd", NotificationCommand.Forum)
            forumMsg.SetAttribute("mail", "A")
            forumMsg.SetAttribute("pluginid", PluginServices.GetPluginID("OM.Mail"))
            forumMsg.SetAttribute("otr", "1")
            forumMsg.Body = loadArgs.ReleaseNotes
            ProcessMessage(ExClient.Client(), forumMsg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Open View Log Form
    ''' </summary>
    ''' <param name="isChangeTodayLogLoad">Change the flag after the load today logs</param>
    Public Shared Sub OpenViewLogForm(Optional xArg As ExtendsChatArgs = Nothing, Optional displayName As String = "", Optional searchText As String = "", Optional ByVal isChangeTodayLogLoad As Boolean = False, Optional isStarredMessage As Boolean = False, Optional isVisibleAdvancedSearch As Boolean = False, Optional isCustomShow As Boolean = False, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional messageID As String = "")
        Try
            If isChangeTodayLogLoad Then My.Forms.frmViewLog.ChangeIsTodayLogLoad()
            If isCustomShow Then My.Forms.frmViewLog.customshow = True
            My.Forms.frmViewLog.StartPosition = FormStartPosition.CenterScreen
            My.Forms.frmViewLog.Show()
            If My.Forms.frmViewLog.WindowState = FormWindowState.Minimized Then
                If My.Forms.frmViewLog.lblMax.Tag = "Max" Then
                    My.Forms.frmViewLog.WindowState = FormWindowState.Maximized
                Else
                    My.Forms.frmViewLog.WindowState = FormWindowState.Normal
                End If

            End If
            My.Forms.frmViewLog.BringToFront()
            If xArg IsNot Nothing OrElse startDate.Year > 1900 OrElse endDate.Year > 1900 Then
                Dim chatkey As String
                Dim isgroupchat As Boolean
                If xArg IsNot Nothing Then
                    chatkey = xArg.Key
                    isgroupchat = xArg.IsChatRoom OrElse xArg.IsGroupChat
                End If
                My.Forms.frmViewLog.ShowLogforUserChat(chatkey, searchText, isgroupchat, isStarredMessage, startDate, endDate, messageID)
            ElseIf Not String.IsNullOrEmpty(displayName) Then
                My.Forms.frmViewLog.ShowLog(displayName, searchText)
            End If
            If isVisibleAdvancedSearch Then My.Forms.frmViewLog.VisibleAdvancedSearch()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts emoji in HTML to codes through the main page's getemojicode script. The input is
    ''' returned unchanged when there is no document, the script returns nothing, or an error
    ''' occurs.
    ''' </summary>
    Public Shared Function ReplaceEmojiToCode(htm As String) As String
        Dim h = htm
        Try
            If String.IsNullOrEmpty(h) Then Return String.Empty
            If My.Forms.frmMain.WBrowser.Document IsNot Nothing Then
                htm = My.Forms.frmMain.WBrowser.Document.InvokeScript("getemojicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then htm = h
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return htm
    End Function

    ''' <summary>
    ''' Every file image gets img-message, and img-message-desc is added when a description exists
    ''' so the caption has its own styling.
    ''' </summary>
    Public Shared Function GetFileImageCss(fileDescription As String) As String
        Try
            Dim css As String = String.Empty
            css = " img-message"
            If Not String.IsNullOrEmpty(fileDescription) Then
                css &= " img-message-desc"
            End If

            Return css
        Catch ex As Exception
            LogData(ex)

        End Try
    End Function

    ''' <summary>
    ''' Large means both sides at least 100, or either side at least IMAGE_MAX_SIZE. For example,
    ''' 150x120 gets big_file, while 99x500 gets it only if 500 reaches IMAGE_MAX_SIZE.
    ''' </summary>
    Public Shared Function GetBigImageCss(w As Integer, h As Integer) As String
        Try
            Dim css As String = String.Empty
            If (w >= 100 AndAlso h >= 100) OrElse (w >= IMAGE_MAX_SIZE OrElse h >= IMAGE_MAX_SIZE) Then css = " big_file"
            Return css
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function ReplaceBigImageCss(className As String) As String
        Try
            ' Removes every big_file and trims only the ends, so "a big_file b" becomes "a  b"
            ' with a double space.
            If className IsNot Nothing Then Return className.Replace("big_file", "").Trim()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return className
    End Function

    ''' <summary>
    ''' Builds the group-chat keys or key prefixes that are currently disabled: AI chats use the
    ''' same "aichat_" prefix that IsAiChatGroupChat tests, and the Obo chat uses its plugin key.
    ''' </summary>
    Public Shared Function GetSkipGroupChats() As String()
        Try
            Dim skipCollection As New List(Of String)()
            If Not ALLOW_AI_ASSISTANTS Then skipCollection.Add("aichat_")
            If Not PluginServices.IsOboPluginEnabled Then skipCollection.Add(OM.Plugin.Func.GetPluginGroupChatKey("Obo"))
            Return skipCollection.ToArray()

        Catch ex As Exception
            LogData(ex)
        End Try
        Return New String() {}
    End Function

    ''' <summary>
    ''' Returns False on a Nothing key, because the exception is caught and the Function ends with
    ''' its default value.
    ''' </summary>
    Public Shared Function IsOboGroupChat(groupchatKey As String) As Boolean
        Try
            Return groupchatKey.Equals(OM.Plugin.Func.GetPluginGroupChatKey("Obo"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsAiChatGroupChat(groupchatKey As String) As Boolean
        Try
            Return groupchatKey.StartsWith("aichat_")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the cached provider icon path for an AI chat and sets chatName, downloading the icon
    ''' only when the file is absent. An unparsable key gives chat ID 0. With no chat record, the
    ''' path is empty and chatName is left unchanged. The path is returned even if the download did
    ''' not create the file.
    ''' </summary>
    Public Shared Function GetAiChatImagePath(groupchatKey As String, Optional ByRef chatName As String = "") As String
        Try
            Dim chatid As Long = 0
            Long.TryParse(OM.Plugin.Func.GetKeyFromPluginGroupChatKey("Obo", groupchatKey), chatid)
            Dim dtoAIChat = OMDB.GetAIChat(chatid)
            Dim imgpath As String = String.Empty
            If dtoAIChat IsNot Nothing Then
                chatName = dtoAIChat.AIChatName
                Dim pName = dtoAIChat.ProviderName
                Dim imageName = String.Format("{0}.png", pName)
                imgpath = System.IO.Path.Combine(TEMP_AI_CHAT_PATH, imageName)
                If Not System.IO.File.Exists(imgpath) Then
                    ProviderImageHelper.GetProviderImage(TEMP_AI_CHAT_PATH, dtoAIChat.ServerUrl, pName)
                End If
            End If

            Return imgpath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
