' Implements the plugin-host side of the main form. Plugins call these members to read client
' settings and session state, to open, edit or focus chat and group-chat tabs, to send messages,
' and to change the announcement options. Calls that touch the UI are marshalled onto the form's
' thread, with BeginInvoke (fire and forget) or with Invoke (blocking, in IsActivePluginWindow).
' Simple getters read module-level flags or the connected client directly. Most members wrap their
' work in Try/Catch and log through Func.LogData, so a function that catches an exception falls
' through and returns its type's default (False, Nothing or 0) rather than throwing to the plugin.
Imports Newtonsoft.Json
Imports NHunspellExtender
Imports OM
Imports OM.Common.ImageData
Imports OM.LocalDB.Common
Imports OM.OMDB.commands
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet.protocol.server
Imports OM.Plugin
Imports PrivoRio.Controls
Imports PrivoRio.OutlookBar
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports OM.OMDB
Imports OM.OMDB.plugin
Imports PrivoRio.OMThemeResources
Imports PrivoRio.Codes
Imports Newtonsoft.Json.Linq
Imports OM.Common
Imports OM.Common.Resources.Styles
Imports PrivoRio.Output.SearchMessages

Partial Public Class frmMain
  Inherits frmResize
  Implements IPluginHost

#Region "Fields and Methods"

#End Region

#Region "IPluginHost Interface"
  ''' <summary>
  ''' Builds a new group chat with a freshly created room key, one participant per user key, and an
  ''' opening groupchat message addressed to that room. Any exception is logged.
  ''' </summary>
  Public Sub ShowGroupChatForm(toUserKeys As String(), message As String) Implements IPluginHost.ShowGroupChatForm
    Try
      ' The room key is created before the participant list is built, and the same Jid is used
      ' both as the group key and as the message recipient, so the opening message lands in the
      ' new room.
      Dim groupKey As Packet.Jid = CreateRoomKey()
      ' The array gets exactly one slot per key, filled in order below. An empty key array gives
      ' an empty participant array rather than an error.
      Dim participants(toUserKeys.Length - 1) As Packet.Jid

      ' Bare line feeds become HTML breaks so multi-line text renders in the chat view. In a CRLF
      ' pair only the LF is replaced, so "a\r\nb" becomes "a\r<BR>b".
      message = message.Replace(vbLf, "<BR>")

      For i As Int16 = 0 To toUserKeys.Length - 1
        participants(i) = New Packet.Jid(toUserKeys(i))
      Next

      ' The style letters are appended in the fixed order U, I, B. With underline set, italic
      ' "Normal" and bold set, the result is "UB".
      Dim fontStyle As String = String.Empty

      ' The settings compare against the literal "none" for underline and "Normal" for italic and
      ' bold. Any other value, in any other case, counts as on.
      If CHAT_FONT_UNDERLINE.Equals("none") = False Then
        fontStyle &= "U"
      End If
      If CHAT_FONT_ITALIC.Equals("Normal") = False Then
        fontStyle &= "I"
      End If
      If CHAT_FONT_BOLD.Equals("Normal") = False Then
        fontStyle &= "B"
      End If

      Dim m As New Packet.protocol.client.Message

      m.Type = Packet.protocol.client.MessageType.groupchat
      m.To = groupKey
      m.Body = message

      ' Nothing is sent or opened if building the key or the participants throws, because the
      ' catch skips this call.
      ICHAT_TABS.OpenGroupChat(groupKey, participants, m, True)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function IsConvertToNetworkPath() As Boolean Implements IPluginHost.IsConvertToNetworkPath
    Return CONVERT_TO_NETWORK_PATH
  End Function

  Public Sub OpenChatWindow(username As String) Implements IPluginHost.OpenChatWindow
    Try
      Dim user As LUser

      user = UserCollection.GetUserByName(username)

      ' An unknown username returns quietly, without opening anything or logging.
      If user Is Nothing Then Return

      Actions.OpenChatWindow(user, True, False, "", "", "")
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub ShowSearchBox(searchText As String) Implements IPluginHost.ShowSearchBox
    Try
      ' The flag is cleared before ShowSearch runs, so the search box is shown with hiding turned
      ' off.
      _hidesearch = False
      ShowSearch(searchText)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub HideSearchBox() Implements IPluginHost.HideSearchBox
    HideSearch(False, True, False, False)
  End Sub

  Public Function GetLanguageList() As Hashtable Implements IPluginHost.GetLanguageList
    GetLanguageList = OM.File.Util.LanguageText
  End Function

  Public Function IsHideCalendarMonthViewDisplay() As Boolean Implements IPluginHost.IsHideCalendarMonthViewDisplay
    Return HIDE_CALENDAR_MONTH_VIEW
  End Function

  Public Function IsDisplayMobileStatusOnline() As Boolean Implements IPluginHost.IsDisplayMobileStatusOnline
    Return DISPLAY_MOBILE_STATUS_ONLINE
  End Function

  Public Function GetLanguage() As String Implements IPluginHost.GetLanguage
    Return OM_LANGUAGE
  End Function

  Public Function IsAuthenticated() As Boolean Implements IPluginHost.IsAuthenticated
    ' Reads the live state of the connected client on each call rather than a cached value.
    Return _xClient.Authenticated
  End Function

  Public Function IsPeerClient() As Boolean Implements IPluginHost.IsPeerClient
    Return _xClient.IsPeerClient
  End Function

  Public Sub EditDetailScreen(oldKey As String, frm As Details) Implements IPluginHost.EditDetailScreen
    Try
      ICHAT_TABS.EditDetailScreen(oldKey, frm)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub SetDetailActiveWindow(key As String) Implements IPluginHost.SetDetailActiveWindow
    Try
      SetActiveChatWindow(key, False)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function GetLeftPanelBgColor() As Color Implements IPluginHost.GetLeftPanelBgColor
    Return Template.LEFT_BG_COLOR
  End Function

  Public Function ShowDepartments() As Boolean Implements IPluginHost.ShowDepartments
    Return ModCommon.CanShowDepartments
  End Function

  Public Function IsMaxUsers() As Boolean Implements IPluginHost.IsMaxUsers
    Try
      ' The test is strictly greater than 200, so exactly 200 users gives False and 201 gives
      ' True. If counting throws, the function returns False.
      Return UserCollection.GetUsersCount > 200
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function IsMaxUsersExtended() As Boolean Implements IPluginHost.IsMaxUsersExtended
    Try
      ' Unlike IsMaxUsers, this test is inclusive: exactly 500 users already gives True.
      Return UserCollection.GetUsersCount >= 500
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Sub FlashWindow(hwnd As System.IntPtr) Implements IPluginHost.FlashWindow
    Try
      ' BeginInvoke queues the flash on the UI thread and returns at once, so plugins on worker
      ' threads can call this. An exception raised inside the flash surfaces on the UI thread, not
      ' in this catch.
      Me.BeginInvoke(New MethodInvoker(Sub() FlashWin.Flash(hwnd)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub StopFlashWindow(hwnd As System.IntPtr) Implements IPluginHost.StopFlashWindow
    Try
      FlashWin.StopWin(hwnd)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function GetExtensionImgUrl(fileUrl As String) As String Implements IPluginHost.GetExtensionImgUrl
    Try
      Return ImageHandler.GetExtensionImgString(fileUrl)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function IsCloseInactiveChat() As Boolean Implements IPluginHost.IsCloseInactiveChat
    Try
      ' A getter like this only returns a module setting. If the Try ever catches, the function
      ' returns the default value (False here, 0 in the Integer getters).
      Return CLOSE_INACTIVE_CHAT
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function IsCloseInactiveChatMin() As Integer Implements IPluginHost.IsCloseInactiveChatMin
    Try
      Return CLOSE_INACTIVE_CHAT_MIN
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function IsActivePluginInDetail(key As String) As Boolean Implements IPluginHost.IsActivePluginInDetail
    Try
      ' The active chat key is mapped through PluginKey before the comparison, so a caller passes
      ' the plugin key, not the raw chat key. Any exception yields False.
      Return PluginKey(ICHAT_TABS.GetActiveChatKey).Equals(key)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Sub AlertNewPluginMessage(key As String, message As String) Implements IPluginHost.AlertNewPluginMessage
    Try
      ' The message text is accepted but not forwarded. Only the key reaches AlertNewMessage,
      ' which runs later on the UI thread.
      Me.BeginInvoke(New MethodInvoker(Sub() PluginServices.AlertNewMessage(key)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub PluginBeignInvoke(invokeKey As String) Implements IPluginHost.PluginBeignInvoke
    Try
      Me.BeginInvoke(New MethodInvoker(Sub() PluginServices.PluginBeignInvoke(invokeKey)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function IsActivePluginWindow(hwnd As System.IntPtr) As Boolean Implements IPluginHost.IsActivePluginWindow
    Try
      ' Invoke blocks until the UI thread has evaluated the check and returns its result boxed as
      ' Object, which CBool converts back.
      Return CBool(Me.Invoke(New System.Func(Of Boolean)(Function() PluginServices.IsActivePluginWindow(hwnd))))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function
  ''' <summary>
  ''' Directly get is active window. Since the return result in Invoke method is wrong.
  ''' </summary>
  Public Function IsActiveDirectPluginWindow(hwnd As System.IntPtr) As Boolean Implements IPluginHost.IsActiveDirectPluginWindow
    Try
      ' Runs on the caller's thread with no marshalling to the form.
      Return WinMod.IsActiveWindow(hwnd)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Sub SetValueToRegistry(regSection As String, name As String, value As Object) Implements IPluginHost.SetValueToRegistry
    Try
      RegistryHelper.SetValue(regSection, name, value)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function GetValueFromRegistry(regSection As String, name As String, defaultValue As Object) As Object Implements IPluginHost.GetValueFromRegistry
    Try
      ' When RegistryHelper throws, the catch falls through and Nothing is returned, not
      ' defaultValue, so callers should allow for Nothing as well.
      Return RegistryHelper.GetValue(regSection, name, defaultValue)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function GetMainWindowWidth() As Integer Implements IPluginHost.GetMainWindowWidth
    Return Me.Width
  End Function

  Public Function GetMainWindowSize() As Size Implements IPluginHost.GetMainWindowSize
    ' Built from Width and Height on each call, so it always reflects the current size.
    Return New Size(Me.Width, Me.Height)
  End Function

  Public Function GetMainWindowLocation() As Point Implements IPluginHost.GetMainWindowLocation
    Return Me.Location
  End Function

  Public Function GetDefaultView() As Boolean Implements IPluginHost.GetDefaultView
    Return DEFAULTVIEW
  End Function

  Public Function GetCompactChatView() As Boolean Implements IPluginHost.GetCompactChatView
    Return COMPACT_CHAT_VIEW
  End Function

  Public Function IsAbove1_9_17Server() As Boolean Implements IPluginHost.IsAbove1_9_17Server
    Return Is_Above_1_9_17_Server()
  End Function

  Public Function IsAbove1_9_33Server() As Boolean Implements IPluginHost.IsAbove1_9_33Server
    Return Is_Above_1_9_33_Server()
  End Function

  Public Function ConvertTextLanguage(text As String) As String Implements IPluginHost.ConvertTextLanguage
    Try
      Return ChangeLanguageForText(text)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function ConvertEnglishTextLanguage(text As String) As String Implements IPluginHost.ConvertEnglishTextLanguage
    Try
      Return ChangeEnglishText(text)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function LanguageCount() As Integer Implements IPluginHost.LanguageCount
    Return OM.File.Util.LanguageText.Count
  End Function

  Public Function IsRightSidePluginEnabled() As Boolean Implements IPluginHost.IsRightSidePluginEnabled
    Try
      ' The right-side plugin area counts as enabled whenever the second panel of the center
      ' splitter is expanded.
      Return Not stcCenter.Panel2Collapsed
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Sub AddPluginReplaceMessage(key As String, regex As String, delegatePluginMessage As OpenPluginMessage) Implements IPluginHost.AddPluginReplaceMessage
    Try
      ' Registration is keyed, so RemovePluginReplaceMessage with the same key undoes it. How a
      ' repeated key is handled is up to AddRegex.
      PluginReplaceMessage.AddRegex(key, regex, delegatePluginMessage)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub RemovePluginReplaceMessage(key As String) Implements IPluginHost.RemovePluginReplaceMessage
    Try
      PluginReplaceMessage.RemoveRegex(key)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub SendMessage(m As OM.Packet.protocol.client.Message) Implements IPluginHost.SendMessage
    Try
      ' The message object is captured by the lambda and sent after this method has returned, so
      ' the caller gets no send result or error.
      Me.BeginInvoke(New MethodInvoker(Sub() Actions.SendMessage(m)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The whole queue is handed to Actions.SendMessage on the UI thread. This also runs
  ''' asynchronously and is not awaited.
  ''' </summary>
  Public Sub SendMessage(elements As System.Collections.Generic.Queue(Of OM.Packet.protocol.client.Message)) Implements IPluginHost.SendMessage
    Try
      Me.BeginInvoke(New MethodInvoker(Sub() Actions.SendMessage(elements)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub SendMessageToMyPlugin(pluginName As String, m As OM.Packet.protocol.client.Message) Implements IPluginHost.SendMessageToMyPlugin
    Try
      ' Unlike SendMessage, this runs on the caller's thread without BeginInvoke.
      PluginServices.SendMessageToPlugin(pluginName, m)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub ShowReplyMessage(userID As Long, replyMessageID As String, message As String, messageDate As String) Implements IPluginHost.ShowReplyMessage
    Try
      Me.BeginInvoke(New MethodInvoker(Sub() ICHAT_TABS.ShowReplyMessage(userID, replyMessageID, message, messageDate)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub RemoveUserFromGroupChat(key As String, name As String) Implements IPluginHost.RemoveUserFromGroupChat
    Try
      Me.BeginInvoke(New MethodInvoker(Sub() BrowserHelper.RemoveUserFromGroupChat(key, name)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub AddUsersToGroupChat(groupKey As String, inviteUsers As String) Implements IPluginHost.AddUsersToGroupChat
    Try
      ' A null or empty invite string returns before anything is queued to the UI thread.
      If String.IsNullOrEmpty(inviteUsers) Then Return
      Me.BeginInvoke(New MethodInvoker(Sub() ICHAT_TABS.AddUsersToGroupChat(groupKey, inviteUsers)))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub RequestDeniedUser(userID As Long, pluginDelegate As PluginArgDelegate, Optional messageID As String = "") Implements IPluginHost.RequestDeniedUser
    Try
      If String.IsNullOrEmpty(messageID) Then
        ' When no ID is supplied, one is built as "<unique id>_<userID>", for example "<id>_42"
        ' for user 42. This makes it the correlation key for the delegate.
        messageID = String.Format("{0}_{1}", Func.GetUniqueAlphaNumericID, userID)
      End If

      ' The delegate is registered under messageID before the request goes out, so a reply
      ' arriving immediately can still find it.
      ToDoDelegateArgTask.AddPluginDelegate(messageID, pluginDelegate)

      ' The target JID is the numeric user ID at the server part taken from the client's own
      ' UserKey. For user 42 it becomes "42@" followed by that server part.
      Actions.RequestFilterVCard(String.Format("{0}@{1}", userID, ServerKey(ExClient.Client.UserKey)), False, False, False, False, False, True, False, False, False, False, messageID, "", False, False, "")
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function GetNewRecentUserKeys() As String() Implements IPluginHost.GetNewRecentUserKeys
    Return NewRecentUsersHelper.GetRecentUserKeys
  End Function

  Public Sub UpdateInPluginGroupChat(key As String, type As String, value As String, Optional ByVal arg1 As String = "") Implements IPluginHost.UpdateInPluginGroupChat
    Try
      ' Null is normalized so type.ToUpper below cannot throw. An empty type then matches no case
      ' and nothing happens.
      If type Is Nothing Then type = String.Empty

      ' Only chats that carry extended arguments are updated. Plain chats return here, before the
      ' chat form is looked up.
      If ICHAT_TABS.GetExtendsArg(key) Is Nothing Then
        Return
      End If

      Dim form As ChatMaster = ICHAT_TABS.GetChatForm(key)

      If form Is Nothing Then Return

      ' Matching is case-insensitive through ToUpper. Types other than ASSIGNEE and STATUS are
      ' silently ignored.
      Select Case type.ToUpper
        Case "ASSIGNEE"
          Dim userId As Long
          Dim imgString As String = String.Empty

          ' A value that does not parse leaves userId at 0. For value "abc", imgString stays empty
          ' and changetaskassignee is still invoked with (key, "").
          Long.TryParse(value, userId)

          If userId > 0 Then
            Dim user As LUser

            user = UserCollection.GetUser(userId)

            If user IsNot Nothing Then
              Dim imgPath As String = HtmlHelper.GetUserImagePathOnly(user, "", False, False)

              ' The argument order is path then name. Only the user's name is HTML-encoded; the
              ' image path is inserted as returned.
              imgString = String.Format("<img src=""{1}"" /> {0}", HttpUtility.HtmlEncode(user.Name), imgPath)
            End If
          End If

          form.webChat.Document.InvokeScript("changetaskassignee", {key, imgString})
        Case "STATUS"
          ' The status value and arg1 are passed to the script unchanged, with arg1 defaulting to
          ' an empty string.
          form.webChat.Document.InvokeScript("changetaskstatus", {key, value, arg1})
      End Select
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Function IsAmAdmin() As Boolean Implements IPluginHost.IsAmAdmin
    Return ExClient.Client.IsAdmin
  End Function

  Function IsAmManager() As Boolean Implements IPluginHost.IsAmManager
    Return ExClient.Client.IsManager
  End Function

  Function IsAmManagerForAll() As Boolean Implements IPluginHost.IsAmManagerForAll
    ' An admin always qualifies. A manager qualifies only when the manager-for-all setting is on.
    Return ExClient.Client.IsAdmin OrElse (ExClient.Client.IsManager AndAlso ModCommon.IS_MANAGER_FOR_ALL)
  End Function

  Function IsAmNewUser() As Boolean Implements IPluginHost.IsAmNewUser
    Return ModCommon.AM_NEW_USER
  End Function

  Public Function IsCreateGroupchatEnabled() As Boolean Implements IPluginHost.IsCreateGroupchatEnabled
    Try
      Return ENABLED_CREATE_GROUPCHAT
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function IsTaskEnabled() As Boolean Implements IPluginHost.IsTaskEnabled
    Try
      Return PluginServices.IsTaskPluginEnabled()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function IsMailEnabled() As Boolean Implements IPluginHost.IsMailEnabled
    Try
      Return PluginServices.IsMailPluginEnabled()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Sub GroupAnnouncement(val As Boolean) Implements IPluginHost.GroupAnnouncement
    Try
      ' The setting is persisted first, then the in-memory flag is set, and only then are the
      ' announcement tabs rebuilt under the new value.
      ModCommon.OMDB.SaveSettings(New OM.OMDB.DTO.Settings With {.Type = "GroupAnnouncements", .Value = val})

      IS_GROUP_ANNOUNCEMENTS = val

      ' Takes the chat form of the first announcement entry. If there are no entries, Keys(0)
      ' throws and the catch logs it after the setting has already been saved and applied.
      Dim form As ChatMaster = ModCommon.GetChatForm(OM.File.Util.AnnouncementForms.Keys(0))

      ' Plugin controls hosted in the form are cleared before the tabs are closed and reopened.
      If form.pnlPluginContainer IsNot Nothing Then
        form.pnlPluginContainer.Controls.Clear()
      End If

      ' First pass: every announcement that is not new loses its browser collection entry and its
      ' tab header. The script receives the key and the single-window flag as a bit.
      For Each key In OM.File.Util.AnnouncementForms.Keys
        Dim frm = OM.File.Util.AnnouncementForms(key)

        If Not IsNewAnnouncement(frm) Then
          ICHAT_TABS.RemoveBrowserChatCollection(frm.Key)

          form.webChat.Document.InvokeScript("closechattabheader", New String() {frm.Key, Func.CBit(IS_SINGLE_WINDOW_VIEW)})
        End If
      Next

      ' Second pass: the same announcements are reopened. All are closed before any is reopened,
      ' so each detail screen is rebuilt with the updated IS_GROUP_ANNOUNCEMENTS.
      For Each key In OM.File.Util.AnnouncementForms.Keys
        Dim frm = OM.File.Util.AnnouncementForms(key)

        If Not IsNewAnnouncement(frm) Then
          ShowDetailScreen(frm, String.Empty, frm.Key, False, False)
        End If
      Next
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function GetGroupAnnouncement() As Boolean Implements IPluginHost.GetGroupAnnouncement
    Return IS_GROUP_ANNOUNCEMENTS
  End Function

  Public Sub AutoPlayAnnouncement(val As Boolean) Implements IPluginHost.AutoPlayAnnouncement
    Try
      ' Persists and sets the flag like GroupAnnouncement but leaves the open tabs untouched.
      ModCommon.OMDB.SaveSettings(New OM.OMDB.DTO.Settings With {.Type = "AutoPlayAnnouncement", .Value = val})

      IS_AUTO_PLAY_ANNOUNCEMENT = val
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function GetAutoPlayAnnouncement() As Boolean Implements IPluginHost.GetAutoPlayAnnouncement
    Return IS_AUTO_PLAY_ANNOUNCEMENT
  End Function

  Public Sub ClosedMeOnly(key As String) Implements IPluginHost.ClosedMeOnly
    Try
      Dim args As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)

      If args IsNot Nothing Then
        ' Only sets the flag on the chat's extended arguments. A key with no arguments is ignored.
        args.IsCloseMeOnly = True
      End If
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function IsSaveFileOnServer() As Boolean Implements IPluginHost.IsSaveFileOnServer
    Return SAVE_FILE_ON_SERVER
  End Function

  Public Function IsIE9Above() As Boolean Implements IPluginHost.IsIE9Above
    Try
      ' The comparison is strictly greater than 9, so IE_VERSION 9 itself returns False, and 10
      ' returns True.
      Return IE_VERSION > 9
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function ConvertEmojiSymbolToImage(htm As String) As String Implements IPluginHost.ConvertEmojiSymbolToImage
    Try
      Return ReplaceEmojiSymbolToImage(htm)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Sub RequestFilterUsers(pluginID As String, users As String) Implements IPluginHost.RequestFilterUsers
    Try
      ' The filter request targets the current user's own key and carries the plugin ID and the
      ' caller's user list. The message ID is left empty.
      Actions.RequestFilterVCard(ExClient.Client.UserKey, False, True, False, True, True, True, False, True, True, True, String.Empty, users, False, True, pluginID)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function GetEmojiPath() As String Implements IPluginHost.GetEmojiPath
    Try
      Return EMOJIIMGPATH
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function
  Public Function GetSessionID() As String Implements IPluginHost.GetSessionID
    Return ExClient.Client.SessionID
  End Function
  Public Function GetSingleWindowView() As Boolean Implements IPluginHost.GetSingleWindowView
    Try
      Return IS_SINGLE_WINDOW_VIEW
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function GetEmbedImageToSourcePath(sourceName As String, sourceDarkName As String, displayName As String, displayDarkName As String) As String Implements IPluginHost.GetEmbedImageToSourcePath
    Try
      ' Each name pair is resolved to a single value, the image through GetResourceImage and the
      ' display text through GetTemplateValue, before embedding.
      Return HtmlHelper.EmbedImageToSourcePath(GetResourceImage(sourceName, sourceDarkName), GetTemplateValue(displayName, displayDarkName))
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Function GetEmbedImageToSourcePath(sourceName As String, displayName As String) As String Implements IPluginHost.GetEmbedImageToSourcePath
    Try
      ' This overload has no dark variants, so the display name is used as given.
      Return HtmlHelper.EmbedImageToSourcePath(GetResourceImage(sourceName), displayName)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Public Sub MoveToNextTab() Implements IPluginHost.MoveToNextTab
    Try
      ' Acts only in the default view and only when a chat is active. The form is then fetched
      ' through BrowserHelper rather than by key.
      If DEFAULTVIEW = False OrElse String.IsNullOrEmpty(ICHAT_TABS.GetActiveChatKey) Then Return

      Dim form As ChatMaster = BrowserHelper.GetChatForm()

      If form Is Nothing Then Return

      form.MoveToNextTab()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub ResetMoveTabNotification() Implements IPluginHost.ResetMoveTabNotification
    Try
      ' Same shape as MoveToNextTab, but the guard is the single-window view instead of the
      ' default view.
      If IS_SINGLE_WINDOW_VIEW = False OrElse String.IsNullOrEmpty(ICHAT_TABS.GetActiveChatKey) Then Return

      Dim form As ChatMaster = BrowserHelper.GetChatForm()

      If form Is Nothing Then Return

      form.SingleViewDisplayNewMessageNotification()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Sub ChangeTabImage(key As String, imgPath As String) Implements IPluginHost.ChangeTabImage
    Try
      ' Passes an empty title with the new image path, so only the tab image is meant to change.
      ICHAT_TABS.ChangeTabTitleAndImage(key, String.Empty, imgPath)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Public Function IsWorkflowEnabled() As Boolean Implements IPluginHost.IsWorkflowEnabled
    Try
      Return IS_WORKFLOW_ENABLED
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

#End Region
End Class
