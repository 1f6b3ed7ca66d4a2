' Handles the group-chat and chat-room actions of a tab whose view is an HTML page in
' cForm.webChat. Each action updates the ExtendsChatArgs, a local collection, the server or the
' log database, then shows the change by calling named page scripts through InvokeScript, keyed by
' xArg.Key. The member list lives in the page: GetGroupChatUsers reads it back as text, and
' SendGroupChatUsers, AddCallRequsers and RemoveVoiceChatIcon are built on it. Methods that touch
' the page catch and log every exception, so a failure stops midway without reaching the caller.
' GetSplitPanelJS supplies the script text for a draggable panel splitter.
Imports OM.Common
Imports OM.OMDB.DTO

Partial Public Class BrowserChatTabs
	Implements IChatTabs

	'Browser & Tab Related Methods
	Public Sub AddChatRoomUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal U As LUser, Optional ByVal role As String = "", Optional ByVal rowIndex As Integer = -1) Implements IChatTabs.AddChatRoomUser
		' The role and rowIndex arguments are not used; the user is always added under U.Name with
		' the owner flag False.
		Try
			AddUserInGroup(cForm, xArg, U, U.Name, False)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub SetTotalMembers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.SetTotalMembers
		Try
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub ChangeUserNameList(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ChangeUserNameList
		Try
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub ChangeNotificationImage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ChangeNotificationImage
		Try
			' Both the on and off sources are built every time, because the hover handler below
			' needs both to swap between them. GetResourceImage and GetTemplateValue each choose
			' one of their two names.
			Dim onsrc = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("Notifyon2", "Notifyon3"), GetTemplateValue("Notifyon2.png", "Notifyon3.png"))
			Dim offsrc = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("Notifyoff2", "Notifyoff3"), GetTemplateValue("Notifyoff2.png", "Notifyoff3.png"))

			Dim src As String
			If xArg.IsNotification Then
				src = onsrc
			Else
				src = offsrc
			End If

			' The second argument is the negation of IsNotification, converted by CBit, so the
			' page gets the opposite of the notification flag for this tab.
			cForm.webChat.Document.InvokeScript("snoozehide", New String() {xArg.Key, OM.Common.Func.CBit(Not xArg.IsNotification)})

			' The hover handler is a javascript: string with both image sources embedded in double
			' quotes. The page uses them to swap images under the mouse.
			Dim onmouseover = String.Format("javascript:mouseovernotificationimage(this,""{0}"",""{1}"");", onsrc, offsrc)
			cForm.webChat.Document.InvokeScript("setnottificationimage", New String() {xArg.Key, src, onmouseover})

		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub ChangeSnoozeImage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ChangeSnoozeImage
		Try

			Dim onsrc = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("snooze_16", "snooze_16_2"), GetTemplateValue("snooze_16_11.png", "snooze_16_12.png"))
			Dim offsrc = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("snooze_16_c", "snooze_16_c2"), GetTemplateValue("snooze_16_c_11.png", "snooze_16_c_12.png"))

			Dim src As String
			If xArg.IsSnooze Then
				src = onsrc
			Else
				src = offsrc
			End If

			Dim onmouseover = String.Format("javascript:mouseoversnoozeimage(this,""{0}"",""{1}"");", onsrc, offsrc)
			cForm.webChat.Document.InvokeScript("setsnoozeimage", New String() {xArg.Key, src, onmouseover})
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub


	''' <summary>
	''' The image and alert text below are read from xArg.IsNotification after the ExtendsGroupChat
	''' call. They show whatever state that call leaves, not val directly.
	''' </summary>
	Public Sub ChangeGroupChatNotification(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True) Implements IChatTabs.ChangeGroupChatNotification
		Try
			ExtendsGroupChat.ChangeGroupChatNotification(cForm, xArg, val, sendToServer)
			ChangeNotificationImage(cForm, xArg)
			Dim sstring As String
			If xArg.IsNotification Then
				sstring = ChangeLanguageForText("Notification On")
			Else
				sstring = ChangeLanguageForText("Notification Off")
			End If
			cForm.webChat.Document.InvokeScript("shownotificationalert", New String() {xArg.Key, sstring})
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub ChangeGroupChatSnooze(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True) Implements IChatTabs.ChangeGroupChatSnooze
		Try
			' Unlike notification, snooze is set locally on xArg, and sendToServer is not
			' consulted anywhere in this method.
			xArg.IsSnooze = val

			' The snooze collection, keyed by chat key, is kept in step with the flag so other
			' code can look up snoozed chats by key.
			If xArg.IsSnooze Then
				CollectionHelper.AddSnooze(xArg.Key)
			Else
				CollectionHelper.DeleteSnooze(xArg.Key)
			End If
			' This runs after the flag is set, because ChangeSnoozeImage picks its image from
			' xArg.IsSnooze.
			ChangeSnoozeImage(cForm, xArg)

			Dim sstring As String
			If xArg.IsSnooze Then
				sstring = ChangeLanguageForText("Snooze On")
			Else
				sstring = ChangeLanguageForText("Snooze Off")
			End If
			cForm.webChat.Document.InvokeScript("shownotificationalert", New String() {xArg.Key, sstring})
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub GroupChatExit(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.GroupChatExit
		Try
			' The order is: record the exit in the log database, leave the group, then close the
			' tab. Closing last keeps cForm and xArg usable for the first two calls.
			OMLOGDB.UpdateGroupChatExit(xArg.Key, True)
			ExtendsGroupChat.ExitGroupChat(cForm, xArg)
			cForm.CloseWebChat(xArg.Key, False, "", "", False)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' this function is not used currently. written to remind me, that this ability of leaving chatroom will never exist in om web, because there is no chatroom loggedoutuser available for web
	''' </summary>
	Public Sub RemoveUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal rindex As Integer = -1) Implements IChatTabs.RemoveUser
	End Sub

	'Use for Group chat or ChatRoom
	Public Function CheckChatIsEmpty(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Boolean Implements IChatTabs.CheckChatIsEmpty
		' Reports the chat as empty when the element overlay_{key} has no HTML or no text. If the
		' element is missing or an exception is caught, the function falls through and returns the
		' default, False.
		Try
			Dim elem = cForm.webChat.Document.GetElementById(String.Format("overlay_{0}", xArg.Key))
			If elem IsNot Nothing Then
				Return (String.IsNullOrEmpty(elem.InnerHtml) OrElse (String.IsNullOrEmpty(elem.InnerText)))
			End If
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Function

	Public Sub ChangeBGColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal clr As Color) Implements IChatTabs.ChangeBGColor
	End Sub

	Public Function GetGroupUserCount(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Integer Implements IChatTabs.GetGroupUserCount
		Return GetUserCountInGroup(cForm, xArg)
	End Function

	Public Sub UserJoinedVideoChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) Implements IChatTabs.UserJoinedVideoChat
		Try
			' The page gets the escaped member name, two image sources and a status code. Video
			' join sends "O", voice join sends "V", and leaving sends "D".
			Dim s1 = HtmlHelper.EmbedImageToSourcePath(My.Resources.video_chat_small5, "video_chat_small5.png")
			Dim s2 = HtmlHelper.EmbedImageToSourcePath(My.Resources.video_10_small, "video_chat_small10.png")

			cForm.webChat.Document.InvokeScript("changeuserstatusingroup", New String() {xArg.Key, StringHelper.EscapeSingleQuotesOnly(name), s1, s2, "O"})
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub UserJoinedVoiceChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) Implements IChatTabs.UserJoinedVoiceChat
		Try
			Dim s1 = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_chat_small5, "voice_chat_small5.png")
			Dim s2 = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_chat_small10, "voice_chat_small100.png")

			cForm.webChat.Document.InvokeScript("changeuserstatusingroup", New String() {xArg.Key, StringHelper.EscapeSingleQuotesOnly(name), s1, s2, "V"})
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub UserLeftVoicechat(ByVal cForm As ChatMaster, xArg As ExtendsChatArgs, ByVal name As String) Implements IChatTabs.UserLeftVoicechat
		Dim s1, s2 As String
		Try
			' Only group chats and chat rooms have a member list in the page, so one-to-one chats
			' return at once.
			If (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then
				Return
			End If
			Dim u = UserCollection.GetUserByName(name)
			' GetGroupUserStatusImagePath fills s1 and s2 with the user's usual status images,
			' which put the member's row back from its voice state.
			GetGroupUserStatusImagePath(u, s1, s2)
			cForm.webChat.Document.InvokeScript("changeuserstatusingroup", New String() {xArg.Key, StringHelper.EscapeSingleQuotesOnly(name), s1, s2, "D"})
			' An empty voice tag means no voice session is left, so the call icons of every member
			' are reset.
			If xArg.VoiceChatTag.Equals("") Then
				RemoveVoiceChatIcon(cForm, xArg)
			End If

			' With a voice tag of "R" or "G", the voice channel is checked; otherwise a video tag
			' of "R" or "G" checks the video channel. When CheckUsersInChannel(False) returns
			' False, the form's whole voice/video session ends.
			If xArg.VoiceChatTag.Equals("R") OrElse xArg.VoiceChatTag.Equals("G") Then
				If (Not xArg.RDVC.CheckUsersInChannel(False)) Then
					cForm.VoiceVideoTerminate()
				End If
			ElseIf xArg.VideoChatTag.Equals("R") OrElse xArg.VideoChatTag.Equals("G") Then
				If (Not xArg.RDV.CheckUsersInChannel(False)) Then
					cForm.VoiceVideoTerminate()
				End If
			End If
		Catch ex As Exception
			OM.Common.Func.LogData("UserLeftVoicechat", ex)
		End Try
	End Sub

	Public Sub UserLeftVideochat(ByVal cForm As ChatMaster, xArg As ExtendsChatArgs, ByVal name As String) Implements IChatTabs.UserLeftVideochat
		Dim s1, s2 As String
		Try
			If (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then
				Return
			End If
			Dim u = UserCollection.GetUserByName(name)
			GetGroupUserStatusImagePath(u, s1, s2)
			cForm.webChat.Document.InvokeScript("changeuserstatusingroup", New String() {xArg.Key, StringHelper.EscapeSingleQuotesOnly(name), s1, s2, "D"})
			' This mirrors UserLeftVoicechat with video checked first, and it also resets every
			' member's icon after the session ends.
			If xArg.VideoChatTag.Equals("") Then
				RemoveVoiceChatIcon(cForm, xArg)
			End If

			If xArg.VideoChatTag.Equals("R") OrElse xArg.VideoChatTag.Equals("G") Then
				If (Not xArg.RDV.CheckUsersInChannel(False)) Then
					cForm.VoiceVideoTerminate()
					RemoveVoiceChatIcon(cForm, xArg)
				End If
			ElseIf xArg.VoiceChatTag.Equals("R") OrElse xArg.VoiceChatTag.Equals("G") Then
				If (Not xArg.RDVC.CheckUsersInChannel(False)) Then
					cForm.VoiceVideoTerminate()
					RemoveVoiceChatIcon(cForm, xArg)
				End If
			End If
		Catch ex As Exception
			OM.Common.Func.LogData("UserLeftVideochat", ex)
		End Try
	End Sub

	Public Sub AddCallRequsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.AddCallRequsers
		Try
			' The list is rebuilt from scratch from the names in the page. If the page returns no
			' list, UBound throws, the catch logs it, and the list stays cleared.
			xArg.CallRequsers.Clear()
			Dim uarray = GetGroupChatUsers(cForm, xArg)
			For i = 0 To UBound(uarray)
				' The trimmed name is both key and value. The signed-in user's own display name is
				' removed afterwards, so only the other members stay as call recipients.
				xArg.CallRequsers.Add(uarray(i).ToString.Trim(), uarray(i).ToString.Trim())
			Next
			xArg.CallRequsers.Remove(ExClient.Client.Displayname)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub RemoveVoiceChatIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.RemoveVoiceChatIcon
		Try
			If (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then
				Return
			End If
			Dim uarray = GetGroupChatUsers(cForm, xArg)
			' GetGroupChatUsers returns Nothing when the page reports no members.
			If uarray Is Nothing Then Return
			For i = 0 To UBound(uarray)
				' The same status image fills both image slots, and status "D" returns each row to
				' its plain state.
				Dim s1 = cForm.GetStatusImagePath(UserCollection.GetUserByName(uarray(i).ToString.Trim()))
				cForm.webChat.Document.InvokeScript("changeuserstatusingroup", New String() {xArg.Key, StringHelper.EscapeSingleQuotesOnly(uarray(i).ToString.Trim()), s1, s1, "D"})
			Next
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Function SendGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal groupChatUsers As System.Collections.Generic.List(Of OM.OMDB.DTO.GroupChatUser) = Nothing) As Boolean Implements IChatTabs.SendGroupChatUsers
		Dim uname As String
		Dim ownerID As Long
		Try
			Dim jkeys As New Text.StringBuilder
			Dim u As LUser
			' ownerID is filled ByRef from the owner name that follows "||" in the page's list.
			Dim uarray = GetGroupChatUsers(cForm, xArg, ownerID)
			Dim nonUserKeys As New Text.StringBuilder

			If uarray Is Nothing Then Return False

			' Stored members are loaded when a recent tab shows at most one name, or when the
			' caller passes a list. For example, a reopened recent tab holding only one name pulls
			' its members from the log database and adds them to the page.
			If (xArg.IsRecentTab AndAlso uarray.Count() <= 1) OrElse groupChatUsers IsNot Nothing Then
				If groupChatUsers Is Nothing Then
					groupChatUsers = OMLOGDB.GetGroupChatUsers(xArg.Key)
				End If
				If groupChatUsers IsNot Nothing Then
					For Each user In groupChatUsers
						' The signed-in user is skipped; everyone else is either added to the page
						' or recorded as unknown.
						If Not user.DisplayName = ExClient.Client.Displayname Then
							u = UserCollection.GetUserByName(user.DisplayName)
							' Names with no entry in UserCollection cannot get a JKey, so they go
							' to nonUserKeys instead of the page.
							If u Is Nothing Then
								nonUserKeys.AppendFormat("{0};", user.DisplayName)
							Else
								' A null IsOwner becomes False so that IsOwner.Value below does
								' not throw.
								If Not user.IsOwner.HasValue Then
									user.IsOwner = False
								End If
								If user.IsOwner.GetValueOrDefault() Then
									ownerID = u.UserId
								End If
								AddUserInGroup(cForm, xArg, u, u.Name, user.IsOwner.Value)
							End If
						End If
					Next
					SetTotalMembers(cForm, xArg)
				End If

				' The page list is read again so the loop below includes the users just added.
				uarray = GetGroupChatUsers(cForm, xArg)
			End If

			' Each known name becomes "name||bareJid," in jkeys and each unknown one becomes
			' "name;" in nonUserKeys. For example, with "a" known and "b" unknown, after trimming
			' jkeys is "a||<a's bare JKey>" and nonUserKeys is "b".
			For i = 0 To uarray.Length - 1
				uname = uarray(i).Trim()
				u = UserCollection.GetUserByName(uname)
				If u Is Nothing Then
					nonUserKeys.AppendFormat("{0};", uname)
				Else
					jkeys.AppendFormat("{0}||{1},", uname, u.JKey.Bare)
				End If
			Next

			' This removes the trailing separator left by the last AppendFormat.
			If nonUserKeys.Length > 0 Then
				nonUserKeys.Remove(nonUserKeys.Length - 1, 1)
			End If

			If jkeys.Length > 0 Then
				jkeys.Remove(jkeys.Length - 1, 1)
			End If

			' The list is sent even when both strings are empty; the return value below tells
			' whether any name was found.
			Actions.SendGroupChatUsersToServer(xArg.SendKey, jkeys.ToString(), ownerID, nonUserKeys.ToString(),
																				 False, "", xArg.IsRSSingleChat, xArg.RemoteServerID)

			' The result is True when at least one name was collected. If an exception is caught,
			' the function returns the default, False.
			If nonUserKeys.Length = 0 AndAlso jkeys.Length = 0 Then
				Return False
			Else
				Return True
			End If

		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Function

	Public Sub AddUserToGrid(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal displayName As String) Implements IChatTabs.AddUserToGrid
	End Sub

	Public Sub CloseChatRoomForm(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.CloseChatRoomForm
		Try
			IBROWSER_WINDOW_VIEW.CloseChat(cForm, xArg, False, False)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub ChangeCurrentUserStatusInGroupChat() Implements IChatTabs.ChangeCurrentUserStatusInGroupChat
		IBROWSER_WINDOW_VIEW.ChangeCurrentUserStatusInGroupChat()
	End Sub

	Public Function GetGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByRef ownerID As Long = 0) As String() Implements IChatTabs.GetGroupChatUsers
		Dim array As String()
		Try
			' The page returns the text "name1,name2,...||ownerName" with single quotes escaped.
			' For example, "a,b,c||a" gives {"a","b","c"}, and ownerID is set to a's UserId if a
			' is in UserCollection. Names are not trimmed here; callers trim them.
			Dim groupChatUsers As String = CStr(cForm.webChat.Document.InvokeScript("getgroupchatusers", New String() {xArg.Key}))
			If groupChatUsers IsNot Nothing AndAlso groupChatUsers.Length > 0 Then
				Dim groupChatOwnerArr = Split(StringHelper.DecodeEscapeSingleQuotes(groupChatUsers), "||")
				array = groupChatOwnerArr(0).Split(","c)
				If groupChatOwnerArr.Length > 1 Then
					Dim skey As LUser
					skey = UserCollection.GetUserByName(groupChatOwnerArr(1))
					If skey IsNot Nothing Then
						ownerID = skey.UserId
					End If
				End If
			End If

			' array stays Nothing when the script returns nothing or an empty string; callers
			' check for this.
			Return array
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Function

	Public Sub ChangeChatTabStatus(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo) Implements IChatTabs.ChangeChatTabStatus
		Try
			ChatRoomUserStatusChange(cForm, xArg, u)
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub ChangeActiveTab(ByVal key As String, Optional ByVal arrange As Boolean = True, Optional ByVal arrowclick As Boolean = False) Implements IChatTabs.ChangeActiveTab
		Try
			Dim cForm = GetChatForm(key)

			' There is nothing to do if no form holds this key, or if the key is already active
			' either directly or as PluginKey of the active key.
			If cForm Is Nothing Then Return

			Dim currentactiveKey = GetActiveChatKey()
			If key = currentactiveKey OrElse key = PluginKey(currentactiveKey) Then Return
			cForm.webChat.Document.InvokeScript("activetab", New String() {key})

			' After the tab switch, the form checks whether the newly shown chat has new messages
			' waiting.
			cForm.CheckNewMessageExists()
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, Optional ByVal isFile As Boolean = False) Implements IChatTabs.AlertNewMessage
		IBROWSER_WINDOW_VIEW.AlertNewMessage(cForm, xArg, msg, key, isFile)
	End Sub

	Public Function GetScrollJs() As String Implements IChatTabs.GetScrollJs
		Return OM.Common.ChatGuiHelper.GetScrollJs()
	End Function

	Public Function GetBodyScrollTop(cForm As ChatMaster, xArg As ExtendsChatArgs) As Long Implements IChatTabs.GetBodyScrollTop
		Return GetBodyScrollRectangle(cForm, xArg).Top
	End Function

	Public Function GetBodyScrollBottom(cForm As ChatMaster, xArg As ExtendsChatArgs) As Long Implements IChatTabs.GetBodyScrollBottom
		Return GetBodyScrollRectangle(cForm, xArg).Bottom
	End Function

	Public Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As System.Collections.Generic.List(Of String)) Implements IChatTabs.UpdateUnreadMessageToAllChats
		IBROWSER_WINDOW_VIEW.UpdateUnreadMessageToAllChats(messageIDs)
	End Sub

	Public Sub ScrollToElement(cForm As ChatMaster, xArg As ExtendsChatArgs, elem As System.Windows.Forms.HtmlElement, Optional ByVal increaseHeight As Short = 0) Implements IChatTabs.ScrollToElement
		Try
			' The script is only called once the document has a body with elements, so a page
			' still loading does not throw.
			If cForm.webChat.Document IsNot Nothing AndAlso cForm.webChat.Document.Body IsNot Nothing AndAlso cForm.webChat.Document.Body.All.Count > 0 Then
				cForm.webChat.Document.InvokeScript("smoothscrolltoelement", New String() {elem.Id, xArg.Key})
			End If
		Catch ex As Exception
			OM.Common.Func.LogData(ex)
		End Try
	End Sub

	Public Function GetSplitPanelJS() As String Implements IChatTabs.GetSplitPanelJS
		' The script keeps one global splitter element. splitterinit stores the panels, minimum
		' sizes and a 5px splitter width on it. Mousedown adds window-level move and up listeners,
		' and mouseup removes them. Vertical example: totwidth 500 and minWidth 100 clamp xoffs to
		' [100, 395]; clientX 450 at offsetLeft 0 gives 447.5, clamped to 395, so panel1's
		' marginRight and panel2's width become 105px.
		Dim strjs = <string><![CDATA[
       var splitter;// = document.getElementById('ginfo-splitter');
function splitterinit(spt, p1, p2, ap1, ap2, ap3, orientation, position) {
  splitter=spt;
  //spt.addEventListener('mousedown', veetsplitterMouseDown, false);
  spt.options = {};
  spt.options.panel1 = p1;
  spt.options.panel2 = p2;
	// spt.options.panel2addpanel1 = ap1;
	// spt.options.panel2addpanel2 = ap2;
	// spt.options.panel2addpanel3 = ap3;
  spt.options.panel2addheight = 68;
  spt.options.splitterSize = 5;
  spt.options.orientation = orientation;
  spt.options.position = position;
  if (spt.options.orientation == 'horizontal') {
    spt.options.panel1.style.minHeight = '80px';
    spt.options.panel2.style.minHeight = '80px';
    spt.options.totheight = spt.options.panel1.offsetHeight + spt.options.panel2.offsetHeight + spt.options.panel2addheight;
  } else {
    spt.options.panel1.style.minWidth = '100px';
    spt.options.panel2.style.minWidth = '100px';
  }
}
function veetsplitterMouseDown(e) {
  e.preventDefault();
  splitter = e.target;
  window.addEventListener('mouseup', veetsplitterMouseUp, false);
  window.addEventListener('mousemove', veetsplitterMouseMove, true);
}
function veetsplitterMouseUp(e) {
  window.removeEventListener('mousemove', veetsplitterMouseMove, true);
  window.removeEventListener('mouseup', veetsplitterMouseUp, false);
}
function veetsplitterMouseMove(e) {
  e.preventDefault();
  var spz = splitter.options.splitterSize;
    if (splitter.options.orientation == 'horizontal') {
    var additionalheight = splitter.options.panel2addheight + splitter.options.panel2addpanel1.offsetHeight;
    if(splitter.options.panel2addpanel2){
      additionalheight += splitter.options.panel2addpanel2.offsetHeight;
    }
    splitter.options.totheight = gettotalheight();
    splitter.options.panel2.style.maxHeight = 'none';
    var minpos1 = parseFloat(splitter.options.panel1.style.minHeight);
    var minpos2 = (splitter.options.totheight - parseFloat(splitter.options.panel2.style.minHeight) - spz - additionalheight);
    var yoffs = (e.clientY - splitter.options.panel1.offsetTop- (spz / 2) - 27);
    yoffs = Math.min(Math.max(yoffs, minpos1), minpos2);
    splitter.style.top = yoffs + 'px';
    splitter.options.panel1.style.height = yoffs+ 'px';
    splitter.options.panel2.style.height = (splitter.options.totheight - yoffs - (spz / 2) - additionalheight) + 'px';
    if ((parseFloat(splitter.options.panel2.style.height.replace('px','')) -(spz / 2)) == parseFloat(splitter.options.panel2.style.minHeight.replace('px',''))) {
         splitter.options.panel2.style.height = splitter.options.panel2.style.minHeight;
      splitter.options.panel2.style.height = 'auto';
      splitter.options.panel2.style.maxHeight = splitter.options.panel2.style.minHeight;
    }
  }else{
       if (splitter.options.position == 'fixed') {
      //default = vertical
       splitter.options.totwidth = gettotalwidth();
      var minpos1 = parseFloat(splitter.options.panel1.style.minWidth);
      var minpos2 = (splitter.options.totwidth - parseFloat(splitter.options.panel2.style.minWidth) - spz);
      var xoffs = (e.clientX - splitter.options.panel1.offsetLeft - (spz / 2));

      xoffs = Math.min(Math.max(xoffs, minpos1), minpos2);
      var w = (splitter.options.totwidth - xoffs) + 'px';
      splitter.options.panel1.style.marginRight = w;
      splitter.options.panel2.style.width = w;
    
    //  w =w.replace('px','');
      //setdefaultvisitorwidth(w);
    }
  }
}
function adjustsplitterheight() {
  var replycontainer = getElementsByClassName(document, 'reply-container')[0];
  document.getElementById("ticket-chats").style.height = (replycontainer.offsetTop - document.getElementById("ticket-chats").offsetTop) + 'px';
}
function gettotalheight() {
  var body = document.body,html = document.documentElement;
  return Math.max(body.scrollHeight, body.offsetHeight, html.clientHeight, html.scrollHeight, html.offsetHeight) - splitter.options.panel1.offsetTop;
}
function gettotalwidth() {
  var body = document.body, html = document.documentElement;
  return Math.max(body.offsetWidth, html.clientWidth, html.offsetWidth) - splitter.options.panel1.offsetLeft;
}


                              ]]></string>
		' Value of the XML literal returns the CDATA text without the string element tags.
		Return strjs.Value
	End Function

End Class
