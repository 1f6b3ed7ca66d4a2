Imports OM.Packet.protocol

Namespace Plugin
    ''' <summary>
    ''' What the client's main window offers to plug-ins and detail forms. Members that hand over
    ''' the client's own screens or records use Form or Object, since the library can't name them.
    ''' </summary>
    Public Interface IPluginHost
        Function AiChatCollection() As Hashtable
        Function AnnouncementCollection() As Dictionary(Of String, Details)
        Function AssignAndDoSearch(searchText As String) As Object
        Function CheckFreeVersion() As Boolean
        Function CheckTopWindowExists(Optional cckey As String = "") As Boolean
        Function CheckWindowActive(Optional cckey As String = "") As Boolean
        Function ConvertEmojiSymbolToImage(htm As String) As String
        Function ConvertEnglishTextLanguage(text As String) As String
        Function ConvertTextLanguage(text As String) As String
        Function DeskCollection() As Hashtable
        Function DisallowPasteAlertMessage() As String
        Function GetActiveWindowKey() As String
        Function GetAddChatroomScreen() As Form
        Function GetAutoPlayAnnouncement() As Boolean
        Function GetCompactChatView() As Boolean
        Function GetControlFromPluginTools(name As String) As Control
        Function GetCurrentUserRole() As String
        Function GetCustomAuthMessage() As String
        Function GetDefaultView() As Boolean
        Function GetDetailForm() As Details
        Function GetEmbedImageToSourcePath(sourceName As String, displayName As String) As String
        Function GetEmbedImageToSourcePath(sourceName As String, sourceDarkName As String, displayName As String, displayDarkName As String) As String
        Function GetEmojiPath() As String
        Function GetExtensionImgUrl(fileUrl As String) As String
        Function GetFilePort() As Integer
        Function GetFilterUsersList() As String
        Function GetGroupAnnouncement() As Boolean
        Function GetGroupChatForm(gKey As String) As Details
        Function GetLanguage() As String
        Function GetLanguageList() As Hashtable
        Function GetLeftPanelBgColor() As Color
        Function GetListForm() As List
        Function GetListForm(listformFullClassName As String) As Object
        Function GetMainForm() As Form
        Function GetMainWindowLocation() As Point
        Function GetMainWindowSize() As Size
        Function GetMainWindowWidth() As Integer
        Function GetMobileStatusImagePlugin() As Image
        Function GetNewRecentUserKeys() As String()
        Function GetNotesListForm(listformFullClassName As String) As List
        Function GetServerDisconnect() As Boolean
        Function GetServerIpOnly() As String
        Function GetServerIpPort() As String
        Function GetSessionID() As String
        Function GetSettingsScreen() As Form
        Function GetSingleWindowView() As Boolean
        Function GetSortType() As Integer
        Function GetSpellCheck() As Boolean
        Function GetUsersPhoto(userID As Long, Optional displayName As String = "") As Image
        Function GetValueFromRegistry(regSection As String, name As String, defaultValue As Object) As Object
        Function IncreaseServerPluginTopNotifyCount(pluginName As String, count As Short) As Short
        Function IncreaseWallPostNotifyCount(count As Short) As Short
        Function IsAIAssistantsAllowed() As Boolean
        Function IsAbove1_9_17Server() As Boolean
        Function IsAbove1_9_33Server() As Boolean
        Function IsActiveDirectPluginWindow(hwnd As IntPtr) As Boolean
        Function IsActivePluginInDetail(key As String) As Boolean
        Function IsActivePluginWindow(hwnd As IntPtr) As Boolean
        Function IsAmAdmin() As Boolean
        Function IsAmManager() As Boolean
        Function IsAmManagerForAll() As Boolean
        Function IsAmNewUser() As Boolean
        Function IsAuthenticated() As Boolean
        Function IsCloseInactiveChat() As Boolean
        Function IsCloseInactiveChatMin() As Integer
        Function IsConvertToNetworkPath() As Boolean
        Function IsCreateGroupchatEnabled() As Boolean
        Function IsDisallowPaste() As Boolean
        Function IsDisplayMobileStatusOnline() As Boolean
        Function IsFileBlock() As Boolean
        Function IsGroupChatFormExsits(gKey As String) As Boolean
        Function IsHideCalendarMonthViewDisplay() As Boolean
        Function IsIE9Above() As Boolean
        Function IsLatestServer(major As Integer, minor As Integer, build As Integer) As Boolean
        Function IsMailEnabled() As Boolean
        Function IsMaxUsers() As Boolean
        Function IsMaxUsersExtended() As Boolean
        Function IsOboEnabled() As Boolean
        Function IsPeerClient() As Boolean
        Function IsRightSidePluginEnabled() As Boolean
        Function IsSaveFileOnServer() As Boolean
        Function IsTaskEnabled() As Boolean
        Function IsValidAtCommand() As Boolean
        Function IsWorkflowEnabled() As Boolean
        Function LanguageCount() As Integer
        Function MailCollection() As Hashtable
        Function MeetingCollection() As Hashtable
        Function NotesCollection() As Hashtable
        Function ReminderCollection() As Hashtable
        Function SearchText() As String
        Function SetCloseTab(st As Boolean) As Object
        Function ShowDepartments() As Boolean
        Function TaskCollection() As Hashtable
        ReadOnly Property ActivePluginName As String
        Property OboForm As Details
        Sub ActivateMain()
        Sub AddAnnouncementToRecentGrid(msgid As String, isUnread As Boolean)
        Sub AddUsersFileHandler(fTransfer As File.FileTransfer)
        Sub AddPluginReplaceMessage(key As String, regex As String, delegatePluginMessage As OpenPluginMessage)
        Sub AddServerPluginIcon(pluginName As String, plugin As Object)
        Sub AddServerPluginTopNotify(pluginName As String, count As Short)
        Sub AddSeverPluginBottomNotify(pluginName As String, count As Short)
        Sub AddUsersToGroupChat(groupKey As String, inviteUsers As String)
        Sub AddWallPostNotify(count As Short)
        Sub AdjustFormPosition(frm As Details)
        Sub AlertNewPluginMessage(key As String, message As String)
        Sub AutoPlayAnnouncement(val As Boolean)
        Sub BringToFrontControlInPluginTools(name As String)
        Sub ChangeAIChatRecentGrid(chatKey As String, lastMessage As String, Optional isOutgoing As Boolean = False, Optional replyMessageID As String = "")
        Sub ChangeDeskListTab()
        Sub ChangeDriveListTab()
        Sub ChangeMailListTab()
        Sub ChangeNotesListTab()
        Sub ChangeReminderListTab()
        Sub ChangeReportListTab()
        Sub ChangeTabImage(key As String, imgPath As String)
        Sub ChangeTabTitle(key As String, title As String, newkey As String, frm As Details)
        Sub ChangeTaskListTab()
        Sub ChangeUnreadMailCount()
        Sub ChangeWallListTab()
        Sub CloseTab(key As String, Optional isDirectClose As Boolean = False)
        Sub ClosedMeOnly(key As String)
        Sub DeletePluginItem(pluginName As String, key As String)
        Sub DirectCloseTab(key As String)
        Sub DisableActiveTabBrowserControls(isEnable As Boolean)
        Sub EditDetailScreen(oldKey As String, frm As Details)
        Sub ExpandChatPanel()
        Sub FlashWindow(hwnd As IntPtr)
        Sub FlashWindowHandle()
        Sub GroupAnnouncement(val As Boolean)
        Sub HideSearchBox()
        Sub MoveCursorToEnd()
        Sub MoveToNextTab()
        Sub MoveToNextTab(key As String)
        Sub OpenChatForm(chatKey As String, filename As String, send As Boolean, Optional replyMessageID As String = "", Optional displayName As String = "", Optional messageDate As Date = #1/1/1900#)
        Sub OpenChatWindow(username As String)
        Sub OpenGroupchatForm(pluginName As String, groupKey As String, groupTabName As String, groupTitle As String, inviteUsers As String, Optional remoteServerID As Long = 0)
        Sub OpenListForm(listformFullClassName As String)
        Sub OpenListForm(listformFullClassName As String, focusList As Boolean)
        Sub OpenViewLog(Optional startDate As Date = #12/30/1899#, Optional endDate As Date = #12/30/1899#, Optional messageID As String = "")
        Sub PluginBeignInvoke(invokeKey As String)
        Sub RemoveAlertIcon(pluginName As String, Optional saveNotificationCount As Boolean = True)
        Sub RemovePluginReplaceMessage(key As String)
        Sub RemoveServerPluginControls(pluginName As String)
        Sub RemoveSystemTrayIcon(Optional img As Icon = Nothing)
        Sub RemoveUserFromGroupChat(key As String, name As String)
        Sub RequestDeniedUser(userID As Long, pluginDelegate As PluginArgDelegate, Optional messageID As String = "")
        Sub RequestFilterUsers(pluginID As String, users As String)
        Sub ResetMoveTabNotification()
        Sub ResponseOBOChatError(chatKey As String, Optional errorMessage As String = "")
        Sub ResponseOBOChatReply(chatKey As String, message As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True)
        Sub SendMessage(elements As Queue(Of Packet.protocol.client.Message))
        Sub SendMessage(m As Packet.protocol.client.Message)
        Sub SendMessageToMyPlugin(pluginName As String, m As Packet.protocol.client.Message)
        Sub SetActiveWindowKey(kkey As String)
        Sub SetAlertIcon(controlName As String, img As Image)
        Sub SetAlertIcon(pluginName As String, Optional saveNotificationCount As Boolean = True, Optional isWithoutAttention As Boolean = False, Optional isRedNotification As Boolean = False, Optional isGreenNotification As Boolean = False)
        Sub SetCalendarMonthView(show As Boolean)
        Sub SetDetailActiveWindow(key As String)
        Sub SetOboStatus(isConnected As Boolean)
        Sub SetSystemTrayIcon(img As Icon)
        Sub SetTaskBoardView(show As Boolean)
        Sub SetValueToRegistry(regSection As String, name As String, value As Object)
        Sub ShowChatForm(toUserKey As String, message As String)
        Sub ShowDetailForm(frm As Details, Optional isTryToChat As Boolean = False, Optional isBlink As Boolean = False)
        Sub ShowDetailScreen(frm As Details, Optional userKey As String = "", Optional tag As String = "", Optional isTryToChat As Boolean = False, Optional isBlink As Boolean = False)
        Sub ShowGroupChatForm(toUserKeys As String(), message As String)
        Sub ShowMainForm(Optional isShow As Boolean = False, Optional maketop As Boolean = False)
        Sub ShowMainformstate(Optional isShow As Boolean = False)
        Sub ShowNewMailAlert(maildate As String)
        Sub ShowNewNotesAlert(noteID As String, noteTitle As String, userID As Long)
        Sub ShowPlugin(name As String, Optional rightside As Boolean = False)
        Sub ShowPluginInformation()
        Sub ShowReminderNotification(keyy As String, msgg As String)
        Sub ShowReplyMessage(userID As Long, replyMessageID As String, message As String, messageDate As String)
        Sub ShowSearchBox(searchText As String)
        Sub ShowSettings()
        Sub ShowTasksAlert(taskcount As String)
        Sub ShowUserList()
        Sub StopFlashWindow(hwnd As IntPtr)
        Sub ToggleServerPluginIcon(pluginName As String)
        Sub ToggleServerPluginIcon(pluginName As String, serverPlugin As Object)
        Sub UpdateInPluginGroupChat(key As String, type As String, value As String, Optional arg1 As String = "")
        Sub UpdatePlugin(pluginName As String, key As String)
        Sub UpdatePluginItem(pluginName As String, key As String)
    End Interface
End Namespace
