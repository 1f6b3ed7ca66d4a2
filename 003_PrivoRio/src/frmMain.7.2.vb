' Implements the plugin host interface on the main form, so plugins can read settings, user data
' and shared form collections, and can drive the main window, tray icon, search box, chat tabs and
' list screens. Most members either return a shared setting from Modcommon, Util or
' Common.Template, or forward the call to ICHAT_TABS and UserCollection. Several methods find a
' toolbar button by scanning pnlTools.Controls for a PluginImage whose Tag holds a PluginInfo with
' a matching ListingClassName. Most calls wrap their work in Try/Catch, so a failure is logged or
' ignored, and a function then returns its type's default value instead of throwing to the plugin.
Imports System.Security.Permissions
Imports OM
Imports OM.Client
Imports OM.Packet
Imports System.Threading
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Reflection
Imports System.Linq
Imports System.Text
Imports System.Data.Linq.SqlClient
Imports System.Deployment.Application
Imports System.IO.IsolatedStorage
Imports Microsoft.Win32

Partial Public Class frmMain
    Inherits PrivoRio.frmResize
    Implements OM.Plugin.IPluginHost

#Region "-- Private Members --"

#End Region

#Region "-- Implement interface 'IPluginHost' --"

    ''' <summary>
    ''' Get the user list filtered by hide users
    ''' </summary>
    Public Function GetFilterUsersList() As String Implements OM.Plugin.IPluginHost.GetFilterUsersList
        ' Puts the ID of every user for which Actions.CheckHideUser returns True into one
        ' semicolon-separated string. For passing users 5 and 9, the loop builds "5;9;" and the
        ' trailing separator is then trimmed to give "5;9".
        Try
            Dim builder As New Text.StringBuilder
            For Each userItem As User.UserInfo In UserCollection.GetUsers
                If Actions.CheckHideUser(userItem.UserId, userItem.Groupname) = True Then
                    builder.AppendFormat("{0};", userItem.UserId)
                End If
            Next

            ' With no matching users the builder stays empty, the trim is skipped, and an empty
            ' string is returned rather than Nothing.
            If builder.Length > 0 Then
                'Remove last ";"
                builder.Remove(builder.Length - 1, 1)
            End If
            ' Reached only when no exception occurs. If the enumeration or the hide check throws,
            ' the Catch swallows it and the caller receives Nothing instead of a partial list.
            Return builder.ToString
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Always reports a non-free edition to plugins.
    ''' </summary>
    Public Function CheckFreeVersion() As Boolean Implements OM.Plugin.IPluginHost.CheckFreeVersion
        Return False
    End Function

	''' <summary>
	''' Maps the current sort view to the plugin's numeric code: Name gives 0 and Groups gives 2.
	''' Any other SORT_VIEW value reaches End Function without a Return and so yields the Integer
	''' default, 0.
	''' </summary>
	Public Function GetSortType() As Integer Implements OM.Plugin.IPluginHost.GetSortType
		Select Case Modcommon.SORT_VIEW
			Case Modcommon.SortType.Name
				Return 0
			Case Modcommon.SortType.Groups
				Return 2
		End Select
	End Function

    ''' <summary>
    ''' Acts only when the default view is enabled and the form is hidden. It then makes the form
    ''' visible, activates it, brings it forward and flashes it through its window handle using
    ''' FlashWin.FLASH_COUNT.
    ''' </summary>
    Public Sub FlashWindowHandle() Implements OM.Plugin.IPluginHost.FlashWindowHandle
        If Modcommon.DEFAULTVIEW Then
            If Not Me.Visible Then
                Me.Visible = True
                Me.Activate()
                Me.BringToFront()
                FlashWin.Flash(Me.Handle, FlashWin.FLASH_COUNT)
            End If
        End If
    End Sub
    Public Sub SetActiveWindowKey(kkey As String) Implements OM.Plugin.IPluginHost.SetActiveWindowKey
        Try
            ' Drops the first character of the key before storing it as CHAT_KEY, so "Xabc"
            ' becomes "abc". An empty key gives a length of -1, which makes Strings.Right throw;
            ' the Catch ignores that and CHAT_KEY stays unchanged.
            CHAT_KEY = Strings.Right(kkey, kkey.Length - 1)
            ' Runs only after CHAT_KEY is updated, so the user list selection follows the same
            ' trimmed key.
            frmUsers.ChangeUserSelection(CHAT_KEY, False)
        Catch ex As Exception

        End Try

    End Sub
    Public Function GetActiveWindowKey() As String Implements OM.Plugin.IPluginHost.GetActiveWindowKey
        Try
            ' Passes the active chat tab's key through PluginKey. If either call throws, the
            ' exception is swallowed and Nothing is returned.
            Return PluginKey(ICHAT_TABS.GetActiveChatKey)
        Catch ex As Exception
        End Try
    End Function
    Public Sub ActivateMain() Implements OM.Plugin.IPluginHost.ActivateMain
        Try
            ' While a calendar month view or the task board is flagged, the call only clears all
            ' four flags and does not activate the form. The next call then finds the flags False
            ' and reaches Activate, so the first call after leaving those views is used up by the
            ' reset.
            If IsCalendarMonthView OrElse IsCalMonthView OrElse IsTaskBoardView Then
                IsCalMonthView = False
                IsTaskBoard_View = False
                IsCalendarMonthView = False
                IsTaskBoardView = False
            Else
                Me.Activate()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the tray icon directly; RemoveSystemTrayIcon puts a default icon back.
    ''' </summary>
    Public Sub SetSystemTrayIcon(ByVal img As Icon) Implements OM.Plugin.IPluginHost.SetSystemTrayIcon
        NotifyIcon1.Icon = img
    End Sub

    Public Sub ShowMainformstate(Optional ByVal isShow As Boolean = False) Implements OM.Plugin.IPluginHost.ShowMainformstate
        Try
            ' Does nothing while a calendar month view or the task board is open. Unlike
            ' ActivateMain, it leaves those flags as they are.
            If IsCalendarMonthView OrElse IsTaskBoardView Then Exit Sub
            ' Runs when the default view setting is on, or when the caller forces it with isShow =
            ' True.
            If DEFAULTVIEW OrElse isShow Then
                If Not Me.Visible Then
                    Me.Visible = True
                End If
                ' A minimized window is restored to the state recorded in lblMax.Tag: "Max" brings
                ' it back maximized and any other tag brings it back normal. OnWindowStateChanged
                ' is called with the target state before WindowState is assigned.
                If Me.WindowState = FormWindowState.Minimized Then

                    '2220 Issue fixed (maximized or minimized)
                    If lblMax.Tag = "Max" Then
                        ' Turning TopMost on and then off around the change raises the window
                        ' above others without leaving it permanently on top.
                        Me.TopMost = True
                        OnWindowStateChanged(FormWindowState.Maximized)
                        Me.WindowState = FormWindowState.Maximized
                        Me.TopMost = False
                    Else
                        Me.TopMost = True
                        OnWindowStateChanged(FormWindowState.Normal)
                        Me.WindowState = FormWindowState.Normal
                        Me.TopMost = False
                    End If
                Else
                    ' The window is already restored, so the same TopMost toggle only brings it to
                    ' the front.
                    Me.TopMost = True
                    Me.TopMost = False
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowPluginInformation() Implements OM.Plugin.IPluginHost.ShowPluginInformation
        Try
            For Each objControl As Control In Me.pnlTools.Controls
                ' Acts on the first tool button named "Information": it marks the button selected,
                ' calls LoadForms with 7, hides an open search box and expands the right-side
                ' plugin area by running its click handler with Nothing arguments. Exit For stops
                ' after that first match; if no button has this name, nothing happens.
                If objControl.Name = "Information" Then 'Code stable just for Information button name
                    SetSelectedIcon(objControl)
                    LoadForms(7, True, False)
                    If (txtSearch.Visible) Then
                        'SearchBar Visible or Not 'False is used for hidesearchbox state so currently making it false OR default.
                        HideSearch(False, True, False, False)
                    End If
                    'Check if right side Plugins expanded
                    If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                        ' The expand handler runs only when the right side is not already
                        ' expanded.
                        lblExpandRightPlugins_Click(Nothing, Nothing)
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowUserList() Implements OM.Plugin.IPluginHost.ShowUserList
        Try
            For Each objControl As Control In Me.pnlTools.Controls
                ' Same sequence as ShowPluginInformation, but for the button named "User" and with
                ' LoadForms given 3.
                If objControl.Name = "User" Then 'Code stable just for User button name
                    SetSelectedIcon(objControl)
                    LoadForms(3, True, False)
                    If (txtSearch.Visible) Then
                        'SearchBar Visible or Not 'False is used for hidesearchbox state so currently making it false OR default.
                        HideSearch(False, True, False, False)
                    End If
                    'Check if right side Plugins expanded
                    If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                        lblExpandRightPlugins_Click(Nothing, Nothing)
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowSettings() Implements OM.Plugin.IPluginHost.ShowSettings
        Try
            ' Passes "Display" and True to ShowSettingsForm; any exception is logged instead of
            ' reaching the plugin.
            ShowSettingsForm("Display", True)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub RemoveSystemTrayIcon(Optional img As Icon = Nothing) Implements OM.Plugin.IPluginHost.RemoveSystemTrayIcon
        ' With no icon given, the paused-notification resource is chosen when IS_PAUSE_NOTIFY is
        ' set, and the normal icon otherwise. A supplied icon is used as it is.
        If img Is Nothing Then
            If IS_PAUSE_NOTIFY Then
                NotifyIcon1.Icon = My.Resources.om_p1
            Else
                NotifyIcon1.Icon = My.Resources.om_icon1
            End If
        Else
            NotifyIcon1.Icon = img
        End If

    End Sub
    ''' <summary>
    ''' These flags are what ActivateMain and ShowMainformstate check before they touch the window.
    ''' </summary>
    Public Sub SetTaskBoardView(show As Boolean) Implements OM.Plugin.IPluginHost.SetTaskBoardView
        IsTaskBoardView = show
    End Sub
    Public Sub SetCalendarMonthView(show As Boolean) Implements OM.Plugin.IPluginHost.SetCalendarMonthView
        IsCalendarMonthView = show
    End Sub

    Public Function GetListForm() As Plugin.List Implements OM.Plugin.IPluginHost.GetListForm
        ' Returns the list form held in _pluginList, which OpenListForm also reads after it shows
        ' a list screen.
        Return _pluginList
    End Function
    Public Function GetUsersPhoto(userID As Long, Optional displayName As String = "") As Image Implements OM.Plugin.IPluginHost.GetUsersPhoto
        Try
            Dim currentUser = UserCollection.GetUser(userID)
            ' userStatus keeps its default value when the ID is not in UserCollection, so a photo
            ' is still requested for an unknown user.
            Dim userStatus As User.UserStatus
            If currentUser IsNot Nothing Then
                userStatus = currentUser.UserStatus
            End If
            ' On an exception the error is logged and Nothing is returned instead of an image.
            Return Modcommon.GetUserPhoto(userID, userStatus, True, False, True, True, 1, False, displayName, "")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Public Function IsDisallowPaste() As Boolean Implements OM.Plugin.IPluginHost.IsDisallowPaste
        Return Modcommon.DISALLOW_PASTE
    End Function
    Public Function DisallowPasteAlertMessage() As String Implements OM.Plugin.IPluginHost.DisallowPasteAlertMessage
        Return Modcommon.GetDisallowPasteAlertMessage()
    End Function
    Public Function IsFileBlock() As Boolean Implements OM.Plugin.IPluginHost.IsFileBlock
        Return Modcommon.FILE_BLOCK
    End Function
    Public Function SearchText() As String Implements OM.Plugin.IPluginHost.SearchText
        Return txtSearch.Text
    End Function
    Public Function AnnouncementCollection() As Dictionary(Of String, Plugin.Details) Implements OM.Plugin.IPluginHost.AnnouncementCollection
        ' This getter and the collection getters after it return the references held by Util, not
        ' copies. A plugin that changes these collections therefore changes host state.
        Return Util.AnnouncementForms
    End Function
    Public Function MailCollection() As Hashtable Implements OM.Plugin.IPluginHost.MailCollection
        Return Util.MailForms
    End Function
    Public Function ReminderCollection() As Hashtable Implements OM.Plugin.IPluginHost.ReminderCollection
        Return Util.ReminderForms
    End Function
    Public Function NotesCollection() As Hashtable Implements OM.Plugin.IPluginHost.NotesCollection
        Return Util.NotesForms
    End Function
    Public Function DeskCollection() As Hashtable Implements OM.Plugin.IPluginHost.DeskCollection
        Return Util.DeskForms
    End Function
    Public Function TaskCollection() As Hashtable Implements OM.Plugin.IPluginHost.TaskCollection
        Return Util.TaskForms
    End Function
    Public Function MeetingCollection() As Hashtable Implements OM.Plugin.IPluginHost.MeetingCollection
        Return Util.MeetingForms
    End Function
    Public Function AiChatCollection() As Hashtable Implements OM.Plugin.IPluginHost.AiChatCollection
        Return Util.AiChatForms
    End Function
    ''' <summary>
    ''' Reads and writes Util.OboForm directly, so the host and every plugin share one value.
    ''' </summary>
    Public Property OboForm() As Plugin.Details Implements OM.Plugin.IPluginHost.OboForm
        Get
            Return Util.OboForm
        End Get
        Set(value As Plugin.Details)
            Util.OboForm = value
        End Set
    End Property

    Public Function GetDetailForm() As Plugin.Details Implements OM.Plugin.IPluginHost.GetDetailForm
        ' Always returns Nothing.
        Return Nothing
    End Function
#End Region

    Public Sub ShowReminderNotification(keyy As String, msgg As String) Implements OM.Plugin.IPluginHost.ShowReminderNotification
        Try
            Dim FormChat As ChatMaster
            ' Looks for a one-to-one chat form under the key first, then falls back to a group
            ' chat form with the same key. When neither exists, the message is dropped without an
            ' error.
            If ICHAT_TABS.IsChatFormExsits(keyy) Then
                FormChat = ICHAT_TABS.GetChatForm(keyy)
            End If
            If FormChat Is Nothing Then
                If ICHAT_TABS.IsGroupChatFormExsits(keyy) Then
                    FormChat = ICHAT_TABS.GetGroupChatForm(keyy)
                End If
            End If
            If FormChat IsNot Nothing Then
                FormChat.ShowUserNotify(msgg)
            End If
        Catch ex As Exception
            Common.Func.LogData("CloseTab", ex)
        End Try
    End Sub

    Public Function GetMobileStatusImagePlugin() As Image Implements OM.Plugin.IPluginHost.GetMobileStatusImagePlugin
        Try
            ' Returns Nothing if building the image throws.
            Return GetMobileStatusImage()
        Catch ex As Exception
            Common.Func.LogData("CloseTab", ex)
        End Try
    End Function

    Public Sub CloseTab(key As String, Optional isDirectClose As Boolean = False) Implements OM.Plugin.IPluginHost.CloseTab
        ' Copies the key into a local that the lambda below captures.
        Dim skkey = key
        Try
            ' A direct close runs ICHAT_TABS.CloseTab synchronously with the flag. Otherwise
            ' BeginInvoke queues the close on the form's UI thread and returns at once, so the tab
            ' is still open when this method returns and closes later from the message loop.
            If isDirectClose = True Then
                ICHAT_TABS.CloseTab(skkey, isDirectClose)
            Else
                BeginInvoke(New MethodInvoker(Sub() ICHAT_TABS.CloseTab(skkey)))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
	Public Sub DirectCloseTab(key As String) Implements OM.Plugin.IPluginHost.DirectCloseTab
		Try
			' Same as CloseTab with isDirectClose = True: the tab is closed synchronously on the
			' calling thread.
			ICHAT_TABS.CloseTab(key, True)
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub
    Public Sub ChangeTabTitle(key As String, title As String, newkey As String, frm As Plugin.Details) Implements OM.Plugin.IPluginHost.ChangeTabTitle
        Try
            ICHAT_TABS.ChangePluginTabTitle(key, title, newkey, frm)
        Catch ex As Exception
            Common.Func.LogData("CloseTab", ex)
        End Try
    End Sub
	Public Function GetListForm(listformFullClassName As String) As PluginInfo Implements OM.Plugin.IPluginHost.GetListForm
		Try
			For Each objControl As Control In Me.pnlTools.Controls
				' GetType.Equals matches only controls whose exact type is PluginImage, not
				' derived types. The Tag's ListingClassName is compared with case-sensitive
				' String.Equals. The function returns Nothing when no button matches or when an
				' exception occurs.
				If objControl.GetType.Equals(GetType(PluginImage)) Then
					Dim pl As PluginInfo = ((CType(objControl, PluginImage)).Tag)
					If (pl IsNot Nothing) Then
						If pl.ListingClassName.Equals(listformFullClassName) Then
							Return pl
						End If
					End If
				End If
			Next

		Catch

		End Try
	End Function

	Public Sub OpenListForm(listformFullClassName As String) Implements OM.Plugin.IPluginHost.OpenListForm
		'Earlier OM was considering the every list open by interface as a interation with list, so it was creating timer.
		OpenListForm(listformFullClassName, True)
	End Sub
	Public Sub OpenListForm(listformFullClassName As String, focusList As Boolean) Implements OM.Plugin.IPluginHost.OpenListForm
		Try
			' Brings the main window up first if it is not active, so the list opens in a visible
			' window.
			If Not WinMod.IsActiveMainWindow Then
				ShowMainWindow()
			End If
			For Each objControl As Control In Me.pnlTools.Controls
				If objControl.GetType.Equals(GetType(PluginImage)) Then
					Dim listPluginInfo As PluginInfo = objControl.Tag
					If (listPluginInfo IsNot Nothing) Then
						If listPluginInfo.ListingClassName.Equals(listformFullClassName) Then
							' _isShortcutReport works as a one-shot flag. When it is set, the
							' current icon selection is kept and the flag is cleared, so only a
							' single call skips reselecting the icon.
							If _isShortcutReport = False Then
								SetDeselectedIcon()
								CType(objControl, PluginImage).SetSelectedImage(Nothing)
							Else
								_isShortcutReport = False
							End If

							'If right side panel isn't shown then show list screen as before.
							If stcCenter.Panel2Collapsed Then
                                If listPluginInfo.ListingClassName = "OM.Report.TempList" Then      'Temp List is for Filemanager
                                    LoadPluginAsSeparateWindow(listPluginInfo.ListingClassName)
                                Else
                                    ' The plugin names are read from _pluginList after
                                    ' ShowListScreen, so they reflect whatever list form that call
                                    ' left there.
                                    ShowListScreen(listPluginInfo, focusList)
                                    _searchPluginName = _pluginList.PluginName
                                    _activePluginName = _pluginList.PluginName
                                End If

                                ' Memory is flushed only after a centre-panel list or separate
                                ' window is shown; the right-side branch skips this.
                                Plugin.Func.FlushMemory()
                            Else
                                ' With the right panel open, the list is shown there instead,
                                ' under the plugin name that ServerPluginServices maps from the
                                ' listing class name.
                                Dim pluginName As String = ServerPluginServices.GetPluginNameFromPluginListName(listformFullClassName)
                                ShowListRightSideScreen(pluginName, listPluginInfo, True, True)
							End If
							' Only the first matching button is handled.
							Exit For
						End If
					End If
				End If
			Next
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub
    Public Function GetNotesListForm(listformFullClassName As String) As Plugin.List Implements OM.Plugin.IPluginHost.GetNotesListForm
        Try
            For Each objControl As Control In Me.pnlTools.Controls
                If objControl.GetType.Equals(GetType(PluginImage)) Then
                    Dim pl As PluginInfo = ((CType(objControl, PluginImage)).Tag)
                    If (pl IsNot Nothing) Then
                        If pl.ListingClassName.Equals(listformFullClassName) Then
                            ' Unlike GetListForm, this creates a new list form instance from the
                            ' plugin's assembly on every call. TryCast yields Nothing if the
                            ' created object is not a Plugin.List, and Nothing is also returned
                            ' when no button matches.
                            Return TryCast(PluginServices.CreateInstance(pl.AssemblyPath, pl.ListingClassName), Plugin.List)

                        End If
                    End If
                End If
            Next
        Catch
        End Try
    End Function
    Public Sub OpenChatForm(chatKey As String, filename As String, send As Boolean, Optional replyMessageID As String = "", Optional displayName As String = "", Optional messageDate As Date = #1/1/1900#) Implements OM.Plugin.IPluginHost.OpenChatForm
        Try
            If String.IsNullOrEmpty(replyMessageID) Then
                '101 for skipping reply
                replyMessageID = "101"
            End If
            ' Keys containing "conference" are treated as group chats and all other keys as
            ' one-to-one chats. In every path an empty filename starts the screen clipper and a
            ' non-empty one sends that image file.
            If chatKey.Contains("conference") Then
                Dim FormChat As ChatMaster
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    FormChat = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
                If FormChat IsNot Nothing Then
                    If String.IsNullOrEmpty(filename) Then
                        FormChat.OnNewScreenClipper(chatKey)
                    Else
                        FormChat.OnSendImageFromSnip(filename, chatKey, send, replyMessageID, displayName, messageDate)
                    End If
                Else
                    'Check group chat exists
                    Dim objChatDb = Modcommon.OMDB.GetChatRoom(chatKey)
                    ' With no stored chat room, the room is opened from the key as a Jid, and
                    ' GroupChatDisableSend is applied to the new form before the clipper or image
                    ' send starts.
                    If objChatDb Is Nothing Then
                        Dim roomJid As New Jid(chatKey)
                        'Open group chat is Asynchronous operation so repeating call is saving locally and inform via chat room only.
                        FormChat = ICHAT_TABS.OpenGroupChat(roomJid, Nothing, True, True, True, True, "", False, "", "", "", "", "", "", False, 0)
                        ICHAT_TABS.GroupChatDisableSend(FormChat, ICHAT_TABS.GetExtendsArg(FormChat, roomJid.Bare))
                        If String.IsNullOrEmpty(filename) Then
                            FormChat.OnNewScreenClipper(chatKey)
                        Else
                            FormChat.OnSendImageFromSnip(filename, chatKey, send, replyMessageID, displayName, messageDate)
                        End If
                    Else
                        ' A stored room is rebuilt from its ChatRoomID and then fetched back by
                        ' key. If no form is registered under the key afterwards, nothing is sent.
                        ChatRoom.CreateChatRoomForm(_xClient, objChatDb.ChatRoomID, "", "", "", False)
                        Dim chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                        If chatForm IsNot Nothing Then
                            If String.IsNullOrEmpty(filename) Then
                                chatForm.OnNewScreenClipper(chatKey)
                            Else
                                chatForm.OnSendImageFromSnip(filename, chatKey, send, replyMessageID, displayName, messageDate)
                            End If
                        End If
                    End If

                End If
            Else
                Dim FoChat As ChatMaster
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                    FoChat = ICHAT_TABS.GetChatForm(chatKey)
                End If
                If FoChat IsNot Nothing Then
                    If String.IsNullOrEmpty(filename) Then
                        FoChat.OnNewScreenClipper(chatKey)
                    Else
                        ' One-to-one chats ignore replyMessageID, displayName and messageDate and
                        ' always pass empty strings and the 1/1/1900 date.
                        FoChat.OnSendImageFromSnip(filename, chatKey, send, "", "", #1/1/1900#)
                    End If
                Else
                    ' A new chat window is opened only for a known user who has no open form;
                    ' otherwise the call ends without doing anything.
                    Dim CUser = UserCollection.GetUser(Modcommon.UserID(chatKey))
                    If CUser IsNot Nothing AndAlso Not ICHAT_TABS.IsChatFormExsits(CUser.Key) Then
                        FoChat = ICHAT_TABS.OpenChatWindow(CUser, Nothing, True, False, False, True, False, False, False)
                        If String.IsNullOrEmpty(filename) Then
                            FoChat.OnNewScreenClipper(chatKey)
                        Else
                            FoChat.OnSendImageFromSnip(filename, chatKey, send, "", "", #1/1/1900#)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowChatForm(toUserKey As String, message As String) Implements OM.Plugin.IPluginHost.ShowChatForm
        Try
            ' An unknown key leaves toUser as Nothing, so the next member access throws and the
            ' error is only logged.
            Dim toUser = UserCollection.GetUser(Modcommon.UserID(toUserKey))

            Dim connPrivateMessage = New Packet.protocol.client.Message()
            connPrivateMessage.Type = Packet.protocol.client.MessageType.chat
            connPrivateMessage.To = toUser.JKey
            connPrivateMessage.From = ExClient.Client.MyJid
            connPrivateMessage.Body = message
            ' Each injected message gets a fresh alphanumeric ID.
            connPrivateMessage.Id = Common.Func.GetUniqueAlphaNumericID()

            Dim FoChat As frmChat
            If Not ICHAT_TABS.IsChatFormExsits(toUser.Key) Then
                ' With no open chat, the window is opened with the prepared message packet.
                FoChat = ICHAT_TABS.OpenChatWindow(toUser, connPrivateMessage, True, False, True, False, True, False, False)

            Else
                FoChat = ICHAT_TABS.GetChatForm(toUser.Key)
                If FoChat IsNot Nothing Then
                    Modcommon.SetActiveChatWindow(toUser.Key, False)
                    ' With a chat already open, the user's unsent draft is saved, the text box is
                    ' filled with only the plugin's message and sent, and then the draft is put
                    ' back. The draft is therefore neither lost nor sent.
                    Dim previousText = FoChat.txtSend.Text
                    FoChat.txtSend.Text = String.Empty
                    FoChat.txtSend.AppendText(message)
                    FoChat.Send("", "", False)
                    FoChat.txtSend.Text = previousText
                End If
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
	Public Sub ResponseOBOChatReply(chatKey As String, message As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True) Implements OM.Plugin.IPluginHost.ResponseOBOChatReply
		Try
			Dim toUser = UserCollection.GetUser(Modcommon.UserID(chatKey))

			Dim connPrivateMessage = New Packet.protocol.client.Message()

			Dim chatForm As frmChat
			' Group keys look up the group form only if it exists; other keys use the one-to-one
			' form of the user parsed from the key. For a one-to-one key with an unknown user,
			' toUser.Key throws and the exception is logged, so no reply is delivered.
			If chatKey.Contains("conference") Then
				If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
					chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
				End If
			Else
				chatForm = ICHAT_TABS.GetChatForm(toUser.Key)
			End If
			' The reply and its isStream and isDone flags are handed to the form only when a form
			' was found.
			If chatForm IsNot Nothing Then
				chatForm.OnOboReplyCompleted(chatKey, message, isStream, isDone)
			End If

		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub
    Public Sub ResponseOBOChatError(chatKey As String, Optional errorMessage As String = "") Implements OM.Plugin.IPluginHost.ResponseOBOChatError
        Try
            Dim chatForm As frmChat
            If chatKey.Contains("conference") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
            Else
                Dim toUser = UserCollection.GetUser(Modcommon.UserID(chatKey))
                ' Unlike the reply path, an unknown user ends the call early without logging.
                If toUser Is Nothing Then Return
                chatForm = ICHAT_TABS.GetChatForm(toUser.Key)
            End If
            If chatForm IsNot Nothing Then
                chatForm.OnOboReplyFailed(chatKey, errorMessage)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Function IsGroupChatFormExsits(gKey As String) As Boolean Implements OM.Plugin.IPluginHost.IsGroupChatFormExsits
        Try
            ' Returns False if the lookup throws.
            Return ICHAT_TABS.IsGroupChatFormExsits(gKey)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetGroupChatForm(gKey As String) As Plugin.Details Implements OM.Plugin.IPluginHost.GetGroupChatForm
        Try
            ' Returns Nothing if the lookup throws.
            Return ICHAT_TABS.GetGroupChatForm(gKey)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Public Sub OpenGroupchatForm(pluginName As String, groupKey As String, groupTabName As String, groupTitle As String, inviteUsers As String, Optional remoteServerID As Long = 0) Implements OM.Plugin.IPluginHost.OpenGroupchatForm
        Try
            ' The room Jid is built from the group key and the local user's display name. The
            ' local Jid, tab name, title, plugin name, invite list and remote server ID are passed
            ' on to OpenGroupChat.
            ICHAT_TABS.OpenGroupChat(Modcommon.CreateJID(groupKey, ExClient.Client.Displayname), ExClient.Client.MyJid, True, False, True, False, groupTabName, True, groupTitle, pluginName, inviteUsers, "", "", "", False, remoteServerID)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowGroupChatForm(toUserKeys As String(), message As String) Implements OM.Plugin.IPluginHost.ShowGroupChatForm
        ' Exceptions here are swallowed without logging.
        Try
            ' Creates a fresh room key and turns each user key into a Jid. An empty array gives an
            ' empty KeyList, and the loop does not run.
            Dim rKey As Jid = Modcommon.CreateRoomKey()
            Dim KeyList(toUserKeys.Length - 1) As Jid
            ' Line feeds are sent as "<BR>" markup, so "a" & vbLf & "b" becomes "a<BR>b".
            message = message.Replace(vbLf, "<BR>")
            For i As Int16 = 0 To toUserKeys.Length - 1
                KeyList(i) = New Jid(toUserKeys(i))
            Next

            Dim textFormat = String.Empty

            If Not CHAT_FONT_UNDERLINE.Equals("none") Then
                textFormat &= "U"
            End If
            If Not CHAT_FONT_ITALIC.Equals("Normal") Then
                textFormat &= "I"
            End If
            If Not CHAT_FONT_BOLD.Equals("Normal") Then
                textFormat &= "B"
            End If
            ' The text goes to the new room as a groupchat message and is passed with the member
            ' list to OpenGroupChat.
            Dim CreateRoomMsg = New Packet.protocol.client.Message()
            CreateRoomMsg.Type = Packet.protocol.client.MessageType.groupchat
            CreateRoomMsg.To = rKey
            CreateRoomMsg.Body = message

            ICHAT_TABS.OpenGroupChat(rKey, KeyList, CreateRoomMsg, True)

        Catch ex As Exception

        End Try
    End Sub
    Public Function IsConvertToNetworkPath() As Boolean Implements OM.Plugin.IPluginHost.IsConvertToNetworkPath
        Return Modcommon.CONVERT_TO_NETWORK_PATH
    End Function
    Public Sub OpenChatWindow(username As String) Implements OM.Plugin.IPluginHost.OpenChatWindow
        Try
            ' Looks the user up by name; an unknown name returns silently.
            Dim chatUser = UserCollection.GetUserByName(username)
            If chatUser Is Nothing Then Exit Sub
            Actions.OpenChatWindow(chatUser, True, False, "", "", "")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowSearchBox(searchText As String) Implements OM.Plugin.IPluginHost.ShowSearchBox
        Try
            ' _hidesearch is cleared before ShowSearch is called with the plugin's text.
            _hidesearch = False
            ShowSearch(searchText)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub HideSearchBox() Implements OM.Plugin.IPluginHost.HideSearchBox
        ' Uses the same arguments that the Information and User buttons use when they close an
        ' open search box.
        HideSearch(False, True, False, False)
    End Sub

    Public Function GetLanguageList() As Hashtable Implements OM.Plugin.IPluginHost.GetLanguageList
        Return Util.LanguageText
    End Function

    Public Function IsHideCalendarMonthViewDisplay() As Boolean Implements OM.Plugin.IPluginHost.IsHideCalendarMonthViewDisplay
        Return Modcommon.HIDE_CALENDAR_MONTH_VIEW
    End Function
    Public Function IsDisplayMobileStatusOnline() As Boolean Implements OM.Plugin.IPluginHost.IsDisplayMobileStatusOnline
        Return Modcommon.DISPLAY_MOBILE_STATUS_ONLINE
    End Function
    Public Function GetLanguage() As String Implements OM.Plugin.IPluginHost.GetLanguage
        Return Modcommon.OM_LANGUAGE
    End Function
    Public Function IsAuthenticated() As Boolean Implements OM.Plugin.IPluginHost.IsAuthenticated
        ' This method and IsPeerClient read the live _xClient state at the moment of the call.
        Return _xClient.Authenticated
    End Function
    Public Function IsPeerClient() As Boolean Implements OM.Plugin.IPluginHost.IsPeerClient
        Return _xClient.IsPeerClient
    End Function

	''' <summary>
	''' One forwarding call serves both EditDetailScreen and HostEditDetailScreen of the interface.
	''' </summary>
	Public Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As OM.Plugin.Details) Implements OM.Plugin.IPluginHost.EditDetailScreen, OM.Plugin.IPluginHost.HostEditDetailScreen
		Try
            ICHAT_TABS.EditDetailScreen(oldKey, frm)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub SetDetailActiveWindow(key As String) Implements OM.Plugin.IPluginHost.SetDetailActiveWindow
        Try
            ' Reuses the chat window activation routine for detail keys, passing False as the chat
            ' code does elsewhere.
            Modcommon.SetActiveChatWindow(key, False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Function GetLeftPanelBgColor() As System.Drawing.Color Implements OM.Plugin.IPluginHost.GetLeftPanelBgColor
        Return Common.Template.LEFT_BG_COLOR
    End Function

    Public Function ShowDepartments() As Boolean Implements OM.Plugin.IPluginHost.ShowDepartments
        Return Modcommon.CanShowDepartments()
    End Function

    Public Function IsMaxUsers() As Boolean Implements OM.Plugin.IPluginHost.IsMaxUsers
        Try
            ' True only for more than 200 users, so exactly 200 gives False. On an exception the
            ' error is logged and False is returned.
            Return UserCollection.GetUsersCount > 200
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
End Class
