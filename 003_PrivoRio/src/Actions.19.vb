' Shared helpers on the Actions class that apply display-option changes to the user list, window
' view and chat view, decide whether an incoming message raises a popup and a sound, build
' protocol request messages, open the log viewer, produce CSS classes for image messages, resolve
' AI and Obo group chats, and persist the gallery filter. Many of them read and write shared
' globals such as DEFAULTVIEW, WINDOW_VIEW, SHOW_RECENT_USERS and CHAT_KEY, and drive the
' frmUsers, frmMain and frmViewLog forms directly. Every method wraps its body in Try/Catch and
' logs through AppendFile or LogData instead of rethrowing, so a function that fails before its
' Return yields its type's default value.
Imports OM.OMDB.DTO
Imports OpenLink
Imports system.Text.RegularExpressions
Imports System.Windows.Forms
Imports OM.User
Imports OM.Common

Partial Friend NotInheritable Class Actions
#Region " Local Function "

    ''' <summary>
    ''' The flags say which settings changed, and the SHOW_*, DEFAULTVIEW and COMPACT_CHAT_VIEW
    ''' globals must already hold the new values before the call. prevShowRecentUsers carries the
    ''' old recent-users setting so a change can be detected when isRecentTabChanged is not passed.
    ''' </summary>
    Public Shared Function ApplyDisplayOptionChanges(Optional isProfilePictureChanged As Boolean = False, Optional prevShowRecentUsers As Boolean = False, Optional isFavouriteTabChanged As Boolean = False, Optional isRecentTabChanged As Boolean = False, Optional isWindowViewChanged As Boolean = False, Optional windowV As String = "", Optional isChatViewChanged As Boolean = False)
        Try
            If isProfilePictureChanged Then
                frmUsers.ShowProfilePicture()
                frmUsers.Refresh()
            End If

            ' CheckShowAllUserTab runs before any label or list update whenever either tab setting
            ' changed.
            If isFavouriteTabChanged OrElse isRecentTabChanged Then
                CheckShowAllUserTab()
            End If
            Dim isNeedToChangeUserTab As Boolean = False
            If isFavouriteTabChanged Then
                isNeedToChangeUserTab = True

                If SHOW_FAVOURITE_USERS Then
                    frmUsers.ShowFavoriteLabel()
                    frmUsers.ShowFavouriteUsers(False)
                Else
                    frmUsers.HideFavoriteLabel()
                End If
            End If
            If isRecentTabChanged Then
                isNeedToChangeUserTab = True

                If SHOW_RECENT_USERS Then
                    frmUsers.ShowRecentLabel()
                    frmUsers.ShowRecentUsers("")
                Else
                    frmUsers.HideRecentLabel()
                End If
            Else
                ' The recent flag was not reported, so the label is toggled only when
                ' SHOW_RECENT_USERS actually flipped from its previous value, and the recent list
                ' is not reloaded.
                If prevShowRecentUsers AndAlso Not SHOW_RECENT_USERS Then
                    frmUsers.HideRecentLabel()
                ElseIf Not prevShowRecentUsers AndAlso SHOW_RECENT_USERS Then
                    frmUsers.ShowRecentLabel()
                End If
            End If
            If isNeedToChangeUserTab Then
                ' With both favourites and recent turned off, the whole tab strip is hidden and
                ' the full user list is shown.
                If Not SHOW_FAVOURITE_USERS AndAlso Not SHOW_RECENT_USERS Then
                    frmUsers.PnlFavouriteTab.Visible = False
                    frmUsers.ShowAllUsers()
                Else
                    frmUsers.PnlFavouriteTab.Visible = True
                    ' This detects that the selected tab has just been turned off: either the
                    ' recent tab is selected while recent is now hidden, or the favourites tab is
                    ' selected (neither all users nor recent) while favourites is now hidden. The
                    ' fallback order is all users, then favourites, then recent. For example, with
                    ' favourites selected and just hidden, DISPLAY_ALL_USERS_TAB false and
                    ' SHOW_RECENT_USERS true, the recent list is shown.
                    If (RECENT_TAB_SELECTED AndAlso Not SHOW_RECENT_USERS) OrElse (Not ALL_USERS_TAB_SELECTED AndAlso Not SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED) Then
                        If DISPLAY_ALL_USERS_TAB Then
                            frmUsers.ShowAllUsers()
                        ElseIf SHOW_FAVOURITE_USERS Then
                            frmUsers.ShowFavouriteUsers(False)
                        ElseIf SHOW_RECENT_USERS Then
                            frmUsers.ShowRecentUsers("")
                        End If
                    End If
                End If
                ' The form is refreshed before the tab-changed event is raised, so handlers see
                ' the updated tabs.
                frmUsers.Refresh()
                frmUsers.RaiseTabChangedEvent()
            End If
            If isWindowViewChanged Then
                ' The single-view flag is cleared first so that only the "Single" case sets it
                ' again.
                IS_SINGLE_WINDOW_VIEW = False
                ' "Popup" selects Popup, "Single" selects Single, and any other value, including
                ' the empty default, selects Tabbed. Popup calls ChangeDefaultView only when
                ' DEFAULTVIEW is set, while Single and Tabbed call it only when it is not set;
                ' otherwise they flag ChangeDisplay and raise a theme change so the current layout
                ' redraws.
                Select Case windowV
                    Case "Popup"
                        WINDOW_VIEW = Modcommon.WindowViewType.Popup
                        If DEFAULTVIEW Then
                            frmMain.ChangeDefaultView()
                        End If
                    Case Else
                        If windowV = "Single" Then
                            IS_SINGLE_WINDOW_VIEW = True
                            WINDOW_VIEW = Modcommon.WindowViewType.Single
                        Else
                            WINDOW_VIEW = Modcommon.WindowViewType.Tabbed
                        End If
                        If Not DEFAULTVIEW Then
                            frmMain.ChangeDefaultView()
                        Else
                            frmMain.ChangeDisplay = True
                            Template.RaiseEvent_OnThemeChange()
                        End If
                End Select
                ' The window-view menu in frmUsers is synced using the enum name, such as
                ' "Tabbed".
                frmUsers.CheckedWindowview(WINDOW_VIEW.ToString())
            End If

            If isChatViewChanged Then
                ' SetChatView runs first, so COMPACT_CHAT_VIEW reflects the new choice when the
                ' template is picked. Compact view clears the template file name. Otherwise the
                ' user's theme file is used, and the current name is kept if no theme is stored.
                SetChatView()
                If COMPACT_CHAT_VIEW Then
                    Template.TEMPLATE_FILE_NAME = String.Empty
                Else
                    Dim chatThemeOptionsResp As ChatThemeOptions = UserSettings.GetChatTheme()
                    If chatThemeOptionsResp IsNot Nothing Then
                        Template.TEMPLATE_FILE_NAME = chatThemeOptionsResp.ChatThemeFile
                    End If
                End If
                Template.SetChatToolbarColor()
                ' ICHAT_TABS can be Nothing, and then there are no open chat forms to reload.
                ' Tabbed or separate child forms are reloaded to match DEFAULTVIEW.
                If ICHAT_TABS IsNot Nothing Then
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
    ''' Tells the "Obo" plugin that the chat view changed by sending a message with chatview set to
    ''' "1". It has its own Try, so a plugin failure does not abort ApplyDisplayOptionChanges.
    ''' </summary>
    Private Shared Sub SendChatViewChangedToPlugins()
        Try
            Dim message As New protocol.client.Message
            message.SetAttribute("chatview", "1")
            PluginServices.SendMessageToPlugin("Obo", message)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only received ("R") file entries whose offline file exists are touched. FilePath is replaced
    ''' only when a non-empty path comes back, so otherwise the existing value is kept.
    ''' </summary>
    Public Shared Sub AssignOfflineFilePath(dtoUserLog As UserLog)
        Try
            If dtoUserLog.IsFile AndAlso dtoUserLog.Type = "R" AndAlso File.OfflineFileActions.CheckOfflineFileExists(dtoUserLog.MessageID) Then
                Dim path As String = File.OfflineFileActions.GetOfflineFirstFilePath(dtoUserLog.MessageID)
                If Not String.IsNullOrEmpty(path) Then
                    dtoUserLog.FilePath = path
                End If
            End If
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The log database fills both dates through ByRef arguments, and both are then written as
    ''' settings in a single SaveSettings call.
    ''' </summary>
    Public Shared Sub UpdateLastMailDate()
        Try
            Dim mList As New List(Of OMDB.DTO.Settings)
            Dim _mlastSendDate As String
            Dim _mLastReceivedDate As String
            OMLOGDB.GetLastMailDate(_mlastSendDate, _mLastReceivedDate)
            mList.Add(New OMDB.DTO.Settings() With {.Type = "MailSendLastDate", .Value = _mlastSendDate})
            mList.Add(New OMDB.DTO.Settings() With {.Type = "MailReceiveLastDate", .Value = _mLastReceivedDate})
            OMDB.SaveSettings(mList)
        Catch ex As Exception
            AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a new message shows a popup and whether the message sound plays. A popup
    ''' shown from either path ends in Return, so the sound plays only when no popup was raised, and
    ''' never for a buzz.
    ''' </summary>
    Public Shared Sub ShowNotification(cMaster As ChatMaster, chatKey As String, displayMessage As String, escapeMessage As String, Optional isBuzz As Boolean = False)
        Try
            ' The active chat window for the key is looked up once and also serves as the fallback
            ' when cMaster is Nothing.
            Dim actCm As ChatMaster = GetActiveChatWindow(chatKey)
            Dim isShowNotification As Boolean
            Try
                If cMaster Is Nothing Then
                    cMaster = actCm
                End If
                If CheckEscapeMessage(escapeMessage) Then
                    ' When the escape message applies, a popup is shown if the message belongs to
                    ' a different chat than CHAT_KEY, or if the relevant window is minimized or
                    ' not active. In default view that window is the main form; otherwise it is
                    ' cMaster.
                    If Not chatKey.Equals(CHAT_KEY) OrElse (DEFAULTVIEW AndAlso frmMain.WindowState = FormWindowState.Minimized) OrElse (DEFAULTVIEW AndAlso Not WinMod.IsActiveMainWindow()) OrElse
                    (Not DEFAULTVIEW AndAlso cMaster IsNot Nothing AndAlso cMaster.WindowState = FormWindowState.Minimized) OrElse (Not DEFAULTVIEW AndAlso cMaster IsNot Nothing AndAlso Not WinMod.IsActiveWindow(cMaster.Handle)) Then
                        ShowMessageNotification(ReplaceEmojiToCode(displayMessage), chatKey, cMaster, Nothing, False, "", "", False, escapeMessage, False)
                    End If
                    ' This path always returns, so an escape message never plays the sound.
                    Return
                Else
                    ' A notification is warranted when the active chat window belongs to a
                    ' different bare JID, when no chat window is active, or when the main form is
                    ' not the foreground window.
                    If actCm IsNot Nothing AndAlso actCm._sendKey IsNot Nothing AndAlso Not actCm._sendKey.Bare.Equals(chatKey) Then
                        isShowNotification = True
                    ElseIf actCm Is Nothing Then
                        isShowNotification = True
                    ElseIf Not WinMod.GetActiveWindowHandle().ToString().Equals(frmMain.Handle.ToString()) Then
                        isShowNotification = True
                    Else
                        ' Reaching this Else means the main form is the foreground window, so in
                        ' separate-window view this check always holds and jumps straight to
                        ' showMessage.
                        If Not DEFAULTVIEW Then
                            If WinMod.GetActiveWindowHandle().ToString().Equals(frmMain.Handle.ToString()) Then
                                isShowNotification = True
                                GoTo showMessage
                            End If
                        End If
                        ' In default view, a minimized main form triggers a notification. So does
                        ' a Normal main form shorter than its MinimumSize. A maximized form never
                        ' does.
                        If DEFAULTVIEW AndAlso frmMain.WindowState = FormWindowState.Minimized Then
                            isShowNotification = True
                        ElseIf DEFAULTVIEW AndAlso frmMain.WindowState = FormWindowState.Normal Then
                            If frmMain.Height < frmMain.MinimumSize.Height Then
                                isShowNotification = True
                            End If
                        End If
                    End If
showMessage:
                    ' The popup appears only with CHAT_BOTTOM set and only when the chat is not
                    ' visibly active: there is no active chat window, its window is inactive, or
                    ' the tabs do not show this key. It is further limited to cases where bottom
                    ' notifications are off, the view is not default, or the main form is
                    ' inactive.
                    If isShowNotification AndAlso CHAT_BOTTOM Then
                        If actCm Is Nothing OrElse Not WinMod.IsActiveWindow(actCm.Handle) OrElse Not ICHAT_TABS.IsActiveChatKey(chatKey) Then
                            If Not MSG_NOTIFY_BOTTOM OrElse Not DEFAULTVIEW OrElse Not WinMod.IsActiveWindow(frmMain.Handle) Then
                                ShowMessageNotification(ReplaceEmojiToCode(displayMessage), chatKey, cMaster, Nothing, False, "", "", False, "", False)
                                Return
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Errors in the decision logic are logged with a tag, and control still reaches
                ' the sound step below.
                LogData("ShowNotification1", ex)
            End Try
            If Not isBuzz Then
                PlayMessageSound()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the client's terminal-client flag to the server as a request with mt 5 and cmd 146,
    ''' using CBit of IsTerminalClient as the body.
    ''' </summary>
    Public Shared Sub SendTerminalClientToServer()
        Try
            Dim msg As New protocol.client.Message
            msg.Type = protocol.client.MessageType.Request
            msg.From = ExClient.Client.MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 146)
            msg.Body = CBit(ExClient.Client.IsTerminalClient)
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows release notes at most once per notes version, and only when the notes version is newer
    ''' than the running application.
    ''' </summary>
    Public Shared Sub DisplayReleaseNotes()
        Try
            Dim noteArgs As ReleaseNotesConfigArgs = ReleaseNotesHelper.Load()
            If noteArgs Is Nothing Then
                Return
            End If
            Dim appVersion As Version = My.Application.Info.Version
            Dim appAssemblyVersion As Version = New Version(appVersion.Major, appVersion.Minor, appVersion.Build)

            Dim xmlVersion As Version = Nothing
            Dim isParsed As Boolean = Version.TryParse(noteArgs.Version, xmlVersion)
            If Not isParsed Then
                Return
            End If

            If xmlVersion <= appAssemblyVersion Then
                Return
            End If
            ' An empty or unparsable saved version is ignored. Otherwise notes at or below the
            ' last recorded version are skipped.
            Dim savedNoteVersion As String = OMDB.GetSettingsValue("ReleaseNotesVersion", "", False)
            If Not String.IsNullOrEmpty(savedNoteVersion) Then
                Dim savedVersion As Version = Nothing
                Dim isSavedVersionParsed As Boolean = Version.TryParse(savedNoteVersion, savedVersion)
                If isSavedVersionParsed Then
                    If xmlVersion <= savedVersion Then
                        Return
                    End If
                End If
            End If
            ' The version is recorded before the role check, so users filtered out by role are
            ' also not checked again for this version.
            OMDB.SaveSettingstoDB("ReleaseNotesVersion", noteArgs.Version)

            ' Role matching ignores case. "ALL" always passes, "MANAGERS" requires admin or
            ' manager rights, and any other role returns without showing anything.
            Select Case noteArgs.Role.ToUpper()
                Case "ALL"
                Case "MANAGERS"
                    If Not ExClient.Client.IsAdmin AndAlso Not ExClient.Client.IsManager Then
                        Return
                    End If
                Case Else
                    Return
            End Select

            ' The notes are wrapped as a mail-plugin request (mt 13, cmd 8, mail "A") with a fresh
            ' message ID. It is passed to ProcessMessage instead of Client.Send, so the client
            ' handles it as if it had been received.
            Dim message As New protocol.client.Message()
            message.Type = protocol.client.MessageType.Request
            message.SetAttribute("dname", "PrivoRio")
            message.SetAttribute("messageid", Func.GetUniqueAlphaNumericID())
            message.SetAttribute("mt", 13)
            message.SetAttribute("cmd", 8)
            message.SetAttribute("mail", "A")
            message.SetAttribute("pluginid", PluginServices.GetPluginID("OM.Mail"))
            message.SetAttribute("otr", "1")
            message.Body = noteArgs.ReleaseNotes
            ProcessMessage(ExClient.Client, message)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens or restores the log viewer and then picks what to load. The 1/1/1900 default marks a
    ''' date as not supplied, so any year above 1900 counts as a real date.
    ''' </summary>
    Public Shared Sub OpenViewLogForm(Optional ByVal xArg As ExtendsChatArgs = Nothing, Optional displayName As String = "", Optional searchText As String = "",
            Optional isChangeTodayLogLoad As Boolean = False, Optional isStarredMessage As Boolean = False, Optional isVisibleAdvancedSearch As Boolean = False,
            Optional ByVal isCustomShow As Boolean = False, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional messageID As String = "")
        Try
            If isChangeTodayLogLoad Then
                frmViewLog.ChangeIsTodayLogLoad(False)
            End If
            If isCustomShow Then
                frmViewLog.customshow = True
            End If
            frmViewLog.StartPosition = FormStartPosition.CenterScreen
            frmViewLog.Show()
            ' A minimized viewer is restored to Maximized when lblMax.Tag is "Max" and to Normal
            ' otherwise.
            If frmViewLog.WindowState = FormWindowState.Minimized Then
                If frmViewLog.lblMax.Tag = "Max" Then
                    frmViewLog.WindowState = FormWindowState.Maximized
                Else
                    frmViewLog.WindowState = FormWindowState.Normal
                End If
            End If
            frmViewLog.BringToFront()
            ' A chat argument or any real date loads the per-chat log. With dates only, idStr
            ' stays Nothing and isChatRoom stays False. Otherwise a non-empty displayName loads
            ' the log by name.
            If xArg IsNot Nothing OrElse startDate.Year > 1900 OrElse endDate.Year > 1900 Then
                Dim idStr As String
                Dim isChatRoom As Boolean
                If xArg IsNot Nothing Then
                    idStr = xArg.Key
                    isChatRoom = xArg.IsChatRoom OrElse xArg.IsGroupChat
                End If
                frmViewLog.ShowLogforUserChat(idStr, searchText, isChatRoom, isStarredMessage, startDate, endDate, messageID)
            ElseIf Not String.IsNullOrEmpty(displayName) Then
                frmViewLog.ShowLog(displayName, searchText)
            End If
            If isVisibleAdvancedSearch Then
                frmViewLog.VisibleAdvancedSearch()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts emoji in the HTML by calling the page script getemojicode in the main browser. Null
    ''' or empty input gives String.Empty. The input comes back unchanged when there is no document,
    ''' when the script returns nothing, or when the call throws.
    ''' </summary>
    Public Shared Function ReplaceEmojiToCode(htm As String) As String
        Dim actHtml As String = htm
        Try
            If String.IsNullOrEmpty(actHtml) Then
                Return String.Empty
            End If
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("getemojicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = actHtml
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return htm
    End Function

    ''' <summary>
    ''' The result always starts with " img-message" and adds " img-message-desc" when a description
    ''' exists. The leading spaces let callers append it directly to an existing class list.
    ''' </summary>
    Public Shared Function GetFileImageCss(fileDescription As String) As String
        Try
            Dim _class As String = String.Empty
            _class = " img-message"
            If Not String.IsNullOrEmpty(fileDescription) Then
                _class &= " img-message-desc"
            End If
            Return _class
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns " big_file" only when both sides are at least 100. For example, 120×80 gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetBigImageCss(w As Integer, h As Integer) As String
        Try
            Dim _class As String = String.Empty
            If w >= 100 AndAlso h >= 100 Then
                _class = " big_file"
            End If
            Return _class
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Strips the big_file class and trims the spaces that leaves behind. A Nothing className is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function ReplaceBigImageCss(className As String) As String
        Try
            If className IsNot Nothing Then
                Return className.Replace("big_file", "").Trim()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return className
    End Function

    ''' <summary>
    ''' Builds the group-chat keys or prefixes to leave out: "aichat_" when AI assistants are
    ''' disallowed, and the Obo plugin key when that plugin is disabled. With both allowed, the
    ''' array is empty.
    ''' </summary>
    Public Shared Function GetSkipGroupChats() As String()
        Try
            Dim skipGroupChatLst As New List(Of String)
            If Not ALLOW_AI_ASSISTANTS Then
                skipGroupChatLst.Add("aichat_")
            End If
            If Not PluginServices.IsOboPluginEnabled() Then
                skipGroupChatLst.Add(GetPluginGroupChatKey("Obo", ""))
            End If
            Return skipGroupChatLst.ToArray()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return New String() {}
    End Function

    ''' <summary>
    ''' The check is an exact match against the Obo plugin group-chat key. A Nothing key throws,
    ''' which is logged, and the function returns False.
    ''' </summary>
    Public Shared Function IsOboGroupChat(groupchatKey As String) As Boolean
        Try
            Return groupchatKey.Equals(GetPluginGroupChatKey("Obo", ""))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The check is a prefix match on "aichat_". A Nothing key is logged and yields False.
    ''' </summary>
    Public Shared Function IsAiChatGroupChat(groupchatKey As String) As Boolean
        Try
            Return groupchatKey.StartsWith("aichat_")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The numeric chat ID is taken from the group-chat key. If it is not numeric, 0 is looked up.
    ''' The image path is TEMP_AI_CHAT_PATH\&lt;provider&gt;.png, and a missing file is requested
    ''' from the provider's server URL. The path is returned even if that download has not produced
    ''' the file. There is an empty result and no chatName change when no chat record exists.
    ''' </summary>
    Public Shared Function GetAiChatImagePath(groupchatKey As String, Optional ByRef chatName As String = "") As String
        Try
            Dim key As Long
            Long.TryParse(GetKeyFromPluginGroupChatKey("Obo", groupchatKey), key)
            Dim aichatDto As AIChat = OMDB.GetAIChat(key)
            Dim imgPath As String = String.Empty
            If aichatDto IsNot Nothing Then
                chatName = aichatDto.AIChatName
                Dim provider As String = aichatDto.ProviderName
                Dim providerPng As String = $"{provider}.png"
                imgPath = IO.Path.Combine(TEMP_AI_CHAT_PATH, providerPng)
                If Not IO.File.Exists(imgPath) Then
                    ProviderImageHelper.GetProviderImage(TEMP_AI_CHAT_PATH, aichatDto.ServerUrl, provider)
                End If
            End If
            Return imgPath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Requests the chatroom list (mt 5, cmd 44) for the current session. nofiledownload is set to
    ''' "1" when automatic file download is turned off.
    ''' </summary>
    Public Shared Sub RequestChatrooms()
        Try
            Dim msg As New protocol.client.Message()
            msg.Id = Func.GetUniqueAlphaNumericID()
            msg.Type = protocol.client.MessageType.Request
            msg.From = ExClient.Client().MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 44)
            msg.SetAttribute("sessionid", ExClient.Client().SessionID)
            If ExClient.Client().IsDonotFileAutoDownload Then
                msg.SetAttribute("nofiledownload", "1")
            End If
            ExClient.Client().Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when both AI assistants and the Obo plugin are off. When Obo is enabled, a
    ''' synthetic Obo entry with AIChatID -1 is appended after any stored AI chats.
    ''' </summary>
    Public Shared Function GetActiveAIChatsWithObo() As List(Of AIChat)
        Dim aiChats As List(Of AIChat) = Nothing
        Try
            If ALLOW_AI_ASSISTANTS Then
                aiChats = OMDB.GetActiveAIChats()
            End If
            If PluginServices.IsOboPluginEnabled() Then
                If aiChats Is Nothing Then
                    aiChats = New List(Of AIChat)
                End If
                aiChats.Add(New AIChat With {.AIChatID = -1, .AIChatName = "Obo", .ProviderName = "Obo".ToLower(), .ModelName = ChangeLanguageForText("I am PrivoRio bot to serve you")})
            End If
        Catch ex As Exception
            LogData("GetActiveAIChatsWithObo", ex)
        End Try
        Return aiChats
    End Function


    Public Shared Function GetSavedGalleryFilter() As Modcommon.GalleryType
        Try
            Dim index As Integer
            ' The stored value must parse as an integer, be a defined GalleryType and be non-zero.
            ' Anything else, such as "abc" or "0", falls back to Images.
            If Integer.TryParse(OMDB.GetSettingsValue("GalleryFilter", "", False), index) AndAlso [Enum].IsDefined(GetType(Modcommon.GalleryType), index) AndAlso index <> 0 Then
                Return CType(index, Modcommon.GalleryType)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Modcommon.GalleryType.Images ' Otherwise default value.
    End Function

    ''' <summary>
    ''' None is never written, so a previously saved filter stays in place. Other values are stored
    ''' as their integer text, which GetSavedGalleryFilter parses back.
    ''' </summary>
    Public Shared Sub SaveGalleryFilter(gtype As Modcommon.GalleryType)
        Try
            If gtype = Modcommon.GalleryType.None Then
                Return
            End If
            OMDB.SaveSettingstoDB("GalleryFilter", CInt(gtype).ToString())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
