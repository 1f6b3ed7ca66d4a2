' Switches the chat window's visible state to a selected conversation and handles related per-tab
' UI. ActiveChatTab is the central path: the overloads taking a user or a key resolve an
' ExtendsChatArgs through ICHAT_TABS. The argument-based version then updates the current send key
' and notifies the plugin being left. After that it either shows a plugin view or restores the
' chat's menus, send box, reply panel, arrows and tool icons from the fields saved on the
' ExtendsChatArgs. Shared state includes _sendKey, CHAT_KEY and the draft-message stores, and
' SetSendKey changes which chat later calls treat as current. Drag-and-drop helpers enable or
' disable the receive panel of the window found for a key, and CloseCancel decides whether a tab
' may close when it holds unsent text.
Imports OM
Imports OM.Common
Imports OM.ChatCommands
Imports OM.Packet
Imports OM.ChatCommands.Commands
Imports OM.ChatCommands.PluginCommands
Imports System.IO
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports OM.OMDB.OMDB
Imports System.Data.SqlClient
Imports OM.Common.Localization
Imports PrivoRio.Helpers
Imports OM.Snip
Imports System.Threading.Timer
Imports NHunspellExtender
Imports OM.File
Imports System.Threading
Imports System.Net.Mail
Imports OM.OMDB
Imports OM.Plugin
Imports OM.CommandCode

Partial Public Class ChatMaster
    Inherits Details

#Region "DECLARATION "

#End Region


#Region "Show Arrows"

    ''' <summary>
    ''' Clears the draft for the shown chat, but only when the recent tab is selected. In the
    ''' default view any key is redirected to CHAT_KEY; outside it, a key other than CHAT_KEY is
    ''' ignored. Example: with DEFAULTVIEW true, CHAT_KEY "b" and cKey "a", the draft of "b" is
    ''' cleared.
    ''' </summary>
    Private Sub ChangeDraftMsgToLastRecentMsg(cKey As String)
        Try
            If Not RECENT_TAB_SELECTED Then Exit Sub
            If String.IsNullOrEmpty(cKey) Then Exit Sub
            If Not DEFAULTVIEW AndAlso CHAT_KEY <> cKey Then Exit Sub

            If DEFAULTVIEW AndAlso CHAT_KEY <> cKey Then
                cKey = CHAT_KEY
            End If

            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cKey)
            ChangeDraftMsgToLastRecentMessage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a stored draft for the chat, blanks draftmsg on its recent entry, then refreshes
    ''' that user's cell so the list stops showing the draft. Nothing happens while the filtered
    ''' user grid is visible or the recent tab is not selected.
    ''' </summary>
    Private Sub ChangeDraftMsgToLastRecentMessage(xArg As ExtendsChatArgs)
        Try
            If Not RECENT_TAB_SELECTED OrElse frmUsers.dgvFilterUsers.Visible OrElse xArg Is Nothing Then Exit Sub

            Dim recent As RecentInfo = RecentCollection.GetRecent(xArg.Key)
            ' Either source of a draft is enough to trigger clearing: a draft kept in
            ' CollectionHelper, or a non-empty draftmsg on the recent entry.
            If (xArg IsNot Nothing AndAlso CollectionHelper.CheckDraftMsgExists(xArg.Key)) OrElse (recent IsNot Nothing AndAlso Not String.IsNullOrEmpty(recent.draftmsg)) Then
                CollectionHelper.DeleteDraftMsg(xArg.Key)
                If recent IsNot Nothing Then
                    recent.draftmsg = ""
                    frmUsers.UpdateCellValue(xArg.Key)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears all history options first, so at most one pair stays checked. Each ChatHistoryType
    ''' has two menu items that are kept in step, and a type not listed leaves every item unchecked.
    ''' </summary>
    Public Sub SelectChatHistoryContextMenu(xArg As ExtendsChatArgs)
        Try
            UnCheckHistoryMenu()
            Select Case xArg.ChatHistoryType
                Case ChatHistoryType.Today
                    mnuToday.Checked = True
                    mnuToday1.Checked = True
                Case ChatHistoryType.FromYesterday
                    mnuYesterday.Checked = True
                    mnuYesterday1.Checked = True
                Case ChatHistoryType.Last3Days
                    mnuLast3Days.Checked = True
                    mnuLast3Days1.Checked = True
                Case ChatHistoryType.Last7Days
                    mnuLast7Days.Checked = True
                    mnuLast7Days1.Checked = True
                Case ChatHistoryType.Last1Month
                    mnuLast1Month.Checked = True
                    mnuLast1Month1.Checked = True
                Case ChatHistoryType.Last3Months
                    mnuLast3Months.Checked = True
                    mnuLast3Months1.Checked = True
                Case ChatHistoryType.All
                    mnuAllLog.Checked = True
                    mnuAllHistory.Checked = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores per-chat UI state stored on xArg when a non-plugin tab is activated: history menu,
    ''' seal and acknowledgement, send box visibility, scroll position, status and arrow indicators.
    ''' </summary>
    Public Sub AssignChatValues(xArg As ExtendsChatArgs)
        Try
            SelectChatHistoryContextMenu(xArg)

            AssignChatToolValues(xArg)

            CloseSearchPanel()

            ' When the chat tool container is hidden, the send box is shown unless the tab is a
            ' file filter tab or ValidateAdminOnlyChat returns True. When the container is
            ' visible, only a file filter tab hides the send box.
            If pnlChatToolContainer.Visible = False Then
                If xArg.IsFilterFileTab = False Then 'OM-336
                    If ChatRoom.ValidateAdminOnlyChat(xArg) = False Then
                        ToggleSendBox(True)
                    End If
                End If
            Else
                If xArg.IsFilterFileTab Then
                    ToggleSendBox(False)
                End If
            End If

            ' Scrolls to the bottom for a fresh view (ScrollTop 0 with no searched message) or
            ' when new messages exist; otherwise a saved positive ScrollTop is re-applied.
            ' Example: ScrollTop 350 with no new message restores offset 350, while ScrollTop 0
            ' with SearchMessageId set does neither.
            If (xArg.ScrollTop = 0 AndAlso String.IsNullOrEmpty(xArg.SearchMessageId)) OrElse xArg.NewMessageExists Then
                ScrollToBottom(xArg, False, False)
            ElseIf xArg.ScrollTop > 0 Then
                BrowserHelper.SetTabScrollTop(Me, xArg.Key, xArg.ScrollTop)
            End If

            If xArg.IsOboProcessing Then
                SetChatStatus("Processing")
            End If

            ' File filter tabs hide all arrows through HideArrows, which also hides the send box.
            ' For other tabs, each arrow's visibility mirrors its flag on xArg.
            If xArg.IsFilterFileTab Then
                HideArrows()
            Else
                If xArg.IsBlinkingArrow Then
                    StartBlinkingArrow(xArg)
                Else
                    StopBlinkingArrow(xArg, False, False)
                End If

                If xArg.IsReplyMsgArrow Then
                    picReplyMsgArrow.Visible = True
                Else
                    picReplyMsgArrow.Visible = False
                End If

                If xArg.IsScrollBottomArrow Then
                    ' The scroll position is applied before the bottom arrow becomes visible.
                    SetScrollPosition(xArg)
                    picScrollBottomArrow.Visible = True
                Else
                    picScrollBottomArrow.Visible = False
                End If
            End If

            If xArg.IsChatTabIcon Then
                picChatTab.Visible = True
            Else
                picChatTab.Visible = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets indicators to the file-filter layout: reply and scroll arrows hidden, blink timer
    ''' stopped, blink picture hidden, chat tab icon shown and send box hidden.
    ''' </summary>
    Public Sub HideArrows()
        Try
            picReplyMsgArrow.Visible = False
            picScrollBottomArrow.Visible = False
            picChatTab.Visible = True
            TmrArrowBlink.Enabled = False
            picArrowBlink.Visible = False
            ToggleSendBox(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AssignChatToolValues(xArg As ExtendsChatArgs)
        Try
            ChangeSealImage(xArg)
            SetAcknowledgementMessage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeSealImage(xArg As ExtendsChatArgs)
        Try
            ' Only the chat currently bound to _sendKey updates the shared seal picture, so a
            ' background tab cannot change the icon of the visible chat. IsSeal False shows
            ' locksettings1 and True shows lockgreen.
            If Not xArg.Key = _sendKey.Bare Then Exit Sub

            If xArg.IsSeal = False Then
                picSeal.Image = My.Resources.locksettings1
            Else
                picSeal.Image = My.Resources.lockgreen
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps _sendKey and CHAT_KEY in step; CHAT_KEY holds the bare form of the same key, which
    ''' ChangeDraftMsgToLastRecentMsg compares against.
    ''' </summary>
    Public Sub SetSendKey(jKey As Jid)
        Try
            _sendKey = jKey
            CHAT_KEY = jKey.Bare
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adjusts call popups when tabs change during a voice call. If the shown chat is the call's
    ''' chat, its popup is deactivated; otherwise the popup of the call or of the remote desktop
    ''' session is activated.
    ''' </summary>
    Private Sub ChangeVoicePopup(xArg As ExtendsChatArgs)
        Try
            If VOICECALL Then
                If VOICECALL_KEY.Equals(xArg.Key) Then
                    ' Deactivation applies only to a "G"-tagged voice chat that has an RDVC object
                    ' with Voicechat set.
                    If xArg IsNot Nothing AndAlso xArg.RDVC IsNot Nothing AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                        xArg.RDVC.DeActivatePopup()
                    End If
                Else
                    Dim chatArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If chatArg IsNot Nothing AndAlso chatArg.RDVC IsNot Nothing AndAlso chatArg.RDVC.Voicechat AndAlso chatArg.VoiceChatTag.Equals("G") Then
                        ' Three cases pick the popup. If the call and remote desktop share a key
                        ' and chatArg.RD.Senderr is set, the RDVC popup gets the REMOTEDESK flag.
                        ' If remote desktop runs on another key, that session's RD popup is shown
                        ' instead. Otherwise the RDVC popup is shown with the flag False.
                        If REMOTEDESK AndAlso VOICECALL_KEY.Equals(REMOTEDESK_KEY) AndAlso chatArg.RD.Senderr Then
                            chatArg.RDVC.ActivatePopup(chatArg.MuteChatTag, False, True, REMOTEDESK, "")
                        ElseIf REMOTEDESK AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                            Dim rdArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                            If rdArg IsNot Nothing Then
                                rdArg.RD.ActivatePopup(rdArg.MuteChatTag, False, True, REMOTEDESK, "")
                            End If
                        Else
                            chatArg.RDVC.ActivatePopup(chatArg.MuteChatTag, False, True, False, "")
                        End If
                    End If
                End If
            End If

            ' In the default view, leaving the remote desktop chat shows that session's popup when
            ' its RD reports RemoteDesktop and Senderr with tag "G"; the current VOICECALL flag is
            ' passed along.
            If _defaultView AndAlso REMOTEDESK AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                Dim rdArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                If rdArg IsNot Nothing Then
                    If rdArg.RD IsNot Nothing AndAlso rdArg.RD.RemoteDesktop AndAlso rdArg.RD.Senderr AndAlso rdArg.remotedesktopTag.Equals("G") Then
                        rdArg.RD.ActivatePopup(rdArg.MuteChatTag, False, VOICECALL, True, "")
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The previous chat's key is read from _sendKey before SetSendKey replaces it. That old key is
    ''' then used to refresh its list cell, deactivate its plugin, back up its values and start its
    ''' auto-close timer.
    ''' </summary>
    Public Sub ActiveChatTab(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            ActiveChatHelper.ClearActiveCurrentKey(xArg.Key)

            Dim key As String = String.Empty
            key = _sendKey.Bare

            ' A key starting with "AA" and ending in "@" is mapped to its announce form by
            ' dropping the first character and every "@", then appending "/Announce". Example:
            ' "AAteam@" becomes "Ateam/Announce".
            If key.Trim.StartsWith("AA") AndAlso key.Trim.EndsWith("@") Then
                key = key.Substring(1).Replace("@", "").Trim + "/Announce"
            End If

            frmUsers.UpdateCellValue(key)

            HideSearchForAdminOnlyChat(key, False, True)
            SetSendKey(xArg.SendKey)
            StartRefreshWebbrowserTimer(xArg.Key)

            ' The plugin of the chat being left is told it is deactivated, unless it is the chat
            ' now being activated.
            Dim pKey As String = PluginKey(key)
            If Not String.IsNullOrEmpty(pKey) AndAlso Not xArg.Key.Equals(pKey) Then
                RaisePluginDeactivateEvent(pKey)
            End If

            ' Plugin tabs show the plugin view and sync the user list selection. For plugins other
            ' than Obo this happens only when the recent tab is selected, using the key without
            ' its first character, plus "/Announce" for Announcement.
            If xArg.IsPlugin Then
                ShowPlugin(xArg, False)

                Select Case xArg.PluginName
                    Case "Obo"
                        frmUsers.ChangeUserSelection(xArg.Key, False)
                    Case Else
                        If RECENT_TAB_SELECTED Then
                            Dim pluginKey As String = xArg.Key.Substring(1)
                            If xArg.PluginName = "Announcement" Then pluginKey = pluginKey & "/Announce"
                            frmUsers.ChangeUserSelection(pluginKey, False)
                        End If
                End Select

                BackupPrevChatValues(key)

                ' The send box is restored from xArg. A stored draft, if any, is then pushed into
                ' the plugin's own editor and saved back to xArg.SendBox.
                txtSend.Text = xArg.SendBox
                Dim preDraftText As String = CollectionHelper.GetDraftMsg(xArg.Key)
                If String.IsNullOrEmpty(preDraftText) = False Then
                    Dim chatPluginObj As Details = BrowserHelper.GetPluginDetail(xArg)
                    If chatPluginObj IsNot Nothing Then
                        chatPluginObj.SetDraftText(preDraftText)
                        xArg.SendBox = preDraftText
                    End If
                End If

                ChangeDraftMsgToLastRecentMessage(xArg)

                ' With CLOSE_INACTIVE_CHAT on, the activated chat's countdown is reset and it is
                ' removed from the auto-close list, while the chat being left starts its timer.
                ' Here only non-plugin or OutputDesk chats that are not already tracked get a
                ' timer.
                If CLOSE_INACTIVE_CHAT Then
                    xArg.ChatCloseInterval = 0
                    AutoCloseChatHelper.RemoveChat(xArg.Key)

                    If Not String.IsNullOrEmpty(key) AndAlso Not xArg.Key.Equals(key) Then
                        Dim pxArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)
                        If pxArg Is Nothing Then
                            ' When the key has no tab entry, the browser chat collection is tried
                            ' with the plugin form of the key.
                            pxArg = BrowserChatCollection.GetExtendsChatArg(PluginKey(key))
                        End If

                        If pxArg IsNot Nothing AndAlso (pxArg.IsPlugin = False OrElse pxArg.PluginName = "OutputDesk") AndAlso AutoCloseChatHelper.CheckChatExists(pxArg.Key) = False Then
                            StartAutoCloseTimer(pxArg)
                        End If
                    End If
                Else
                    StopAutoCloseTimer(xArg)
                End If

                SingleViewDisplayNewMessageNotification()
            Else
                ' Normal chat tabs: hides plugin UI, restores stored values, applies group send
                ' rules and icons, then syncs list selection and call popups.
                ShowPluginContainer(False)
                HideChatStatus(False)
                AssignChatValues(xArg)
                ICHAT_TABS.GroupChatDisableSend(Me, xArg)

                ChangeRDIcons(xArg, key, False)
                frmUsers.ChangeUserSelection(xArg.Key, False)
                ChangeVoicePopup(xArg)

                If IsActiveMainWindow() Then
                    ' Focus is set through BeginInvoke so it runs after the current activation
                    ' work on the UI thread, and only while the main window is active.
                    BeginInvoke(New MethodInvoker(Sub()
                                                      SetSendFocus(True)
                                                  End Sub))
                End If

                ' Unlike the plugin branch, the previous chat's timer is started without checking
                ' its type or whether it is already tracked.
                If CLOSE_INACTIVE_CHAT Then
                    xArg.ChatCloseInterval = 0
                    AutoCloseChatHelper.RemoveChat(xArg.Key)

                    If Not String.IsNullOrEmpty(key) AndAlso Not xArg.Key.Equals(key) Then
                        Dim pxArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)
                        If pxArg Is Nothing Then
                            pxArg = BrowserChatCollection.GetExtendsChatArg(PluginKey(key))
                        End If
                        StartAutoCloseTimer(pxArg)
                    End If
                Else
                    StopAutoCloseTimer(xArg)
                End If

                ClearShortCutCommandUsers(xArg)

                BrowserHelper.RemoveTitleInTaskBar(xArg.Key)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the tab for the plugin form of preKey and raises the deactivate event on its plugin
    ''' details. Tabs that are missing or not plugins, or that lack plugin details, are ignored.
    ''' </summary>
    Private Sub RaisePluginDeactivateEvent(preKey As String)
        Try
            If String.IsNullOrEmpty(preKey) Then Exit Sub
            Dim pKey As String = PluginKey(preKey)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(pKey)
            If xArg Is Nothing OrElse xArg.IsPlugin = False Then Exit Sub
            Dim pluginObj As Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
            If pluginObj Is Nothing Then Exit Sub
            pluginObj.RaiseDeactivePluginForm(pKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to the key overload, which returns silently when no tab exists for the key.
    ''' </summary>
    Public Sub ActiveChatTab(U As LUser)
        Try
            ActiveChatTab(U.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveUserChat(chatKey As String, name As String)
        Try
            Actions.RemoveUserChat(chatKey, name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables the receive panel of the window found for the current send key while a drag is over
    ''' the navigation tabs. The DragLeave handlers re-enable the panel and restore the caret.
    ''' </summary>
    Public Sub DragEnterNavTab()
        Try
            Dim CW As ChatMaster = Modcommon.GetActiveChatWindow(_sendKey.Bare)
            If CW IsNot Nothing Then
                CW.pnlReceive.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DragLeaveNavTab()
        Try
            ' Unlike DragLeaveNavChatTab, the window here is found through ACTIVECHAT_KEY rather
            ' than _sendKey.
            Dim CW As ChatMaster = Modcommon.GetActiveChatWindow(ACTIVECHAT_KEY)
            If CW IsNot Nothing Then
                CW.pnlReceive.Enabled = True
                CW.CreateAndShowCaret()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DragLeaveNavChatTab()
        Try
            Dim CW As ChatMaster = Modcommon.GetActiveChatWindow(_sendKey.Bare)
            If CW IsNot Nothing Then
                CW.pnlReceive.Enabled = True
                CW.CreateAndShowCaret()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records chatKey in FILECHAT_KEY and disables that window's receive panel when the pointer
    ''' leaves the chat tab.
    ''' </summary>
    Public Sub MouseLeaveChatTab(chatKey As String)
        Try
            Dim CW As ChatMaster = Modcommon.GetActiveChatWindow(chatKey)
            If CW IsNot Nothing Then
                FILECHAT_KEY = chatKey

                CW.pnlReceive.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites the user whose name matches data into the group chat for chatKey; nothing happens if
    ''' no window or no such user is found.
    ''' </summary>
    Public Sub DropGroupChatUser(chatKey As String, data As String)
        Try
            Dim CW As ChatMaster = Modcommon.GetActiveChatWindow(chatKey)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            Dim u As LUser = UserCollection.GetUserByName(data)

            If CW IsNot Nothing AndAlso u IsNot Nothing Then
                ExtendsGroupChat.InviteUser(CW, xArg, u.JKey, False)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DragLeaveChatTab(chatKey As String)
        Try
            Dim CW As ChatMaster = Modcommon.GetActiveChatWindow(chatKey)
            If CW IsNot Nothing Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
                CW.pnlReceive.Enabled = True
                CW.CreateAndShowCaret()

                FILECHAT_KEY = chatKey
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dropping on the current tab does nothing. For another tab, that tab is first selected
    ''' through the page's selectchattab script. Then either the window's pending dropFiles are
    ''' sent, skipping paths that no longer exist, or the single FILEDRAG_PATH is sent.
    ''' </summary>
    Public Sub DropChatTab(chatKey As String)
        Try
            If chatKey.Equals(_sendKey.Bare) Then Exit Sub
            If Not chatKey.Equals(_sendKey.Bare) Then
                webChat.Document.InvokeScript("selectchattab", New [String]() {chatKey})
            End If
            Dim CW As ChatMaster = Modcommon.GetActiveChatWindow(chatKey)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If CW IsNot Nothing AndAlso CW.dropFiles IsNot Nothing Then
                For Each filePath As [String] In CW.dropFiles
                    If System.IO.File.Exists(filePath) Then
                        CW.SendDropFile(filePath, "", Nothing)
                    End If
                Next
                ' The pending list is cleared after sending so a later drop cannot resend the same
                ' files.
                CW.dropFiles = Nothing
                CW.DisableDragControls(xArg, True)
            ElseIf CW IsNot Nothing AndAlso Not FILEDRAG_PATH.Equals("") Then
                CW.SendDropFile(FILEDRAG_PATH, "", Nothing)
                CW.DisableDragControls(xArg, True)
            End If
            CreateAndShowCaret()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub MouseEnterChatTab(chatKey As String)
        Try
            Dim CW As ChatMaster = Modcommon.GetActiveChatWindow(chatKey)
            If CW IsNot Nothing Then
                CW.pnlReceive.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub ActiveChatTab(chatKey As String)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArg Is Nothing Then Exit Sub

            ActiveChatTab(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' True switches the send area to the edit colour and shows the cancel-edit panel; False
    ''' restores the template colours and hides that panel. The splitter is refreshed in both cases
    ''' so the new colour is painted.
    ''' </summary>
    Public Sub ChangeSendBoxBGForEdit(val As Boolean)
        Try
            If val Then
                Dim colorValue As Color = Template.EDIT_BG_COLOR
                With txtSend
                    .BackColor = colorValue
                End With
                CancelEdit.BackColor = colorValue
                pnlSendContainer.BackColor = colorValue
                SplitterEX1.MainColor = colorValue
                PnlCancelEdit.Visible = True
                PnlCancelEdit.BringToFront()
            Else
                With txtSend
                    .BackColor = Template.BACKGROUND_COLOR
                    .BackColor = Template.CHAT_BG_COLOR
                End With
                pnlSendContainer.BackColor = Template.CHAT_SENDBOX_COLOR
                SplitterEX1.MainColor = Template.BACKGROUND_COLOR
                SplitterEX1.MainColor = Template.CHAT_BG_COLOR
                PnlCancelEdit.Visible = False
            End If
            SplitterEX1.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores send-area state for a tab. It backs up the previous chat's values, sets edit
    ''' colouring when EditMsgID is present, shows or hides the reply panel, and refreshes the call,
    ''' gallery and tool icons from xArg.
    ''' </summary>
    Public Sub ChangeRDIcons(xArg As ExtendsChatArgs, Optional prevsendkey As String = "", Optional newchat As Boolean = False)
        Try
            If xArg Is Nothing Then Exit Sub
            BackupPrevChatValues(prevsendkey)
            ChangeSendBoxBGForEdit(Not String.IsNullOrEmpty(xArg.EditMsgID))
            If xArg.isreply Then

                ShowReplyMessage(xArg.replymessageID, xArg.replydisplayName, xArg.replycontent, xArg.replymessageDate, xArg.replyisFile, False, "", "", False, xArg.IsReplyLeave, xArg.IsQuoteSelection, "")

                ' For a file drop in reply mode the caret moves to the start, and if the box holds
                ' the watermark text its Tag is set to "W".
                If xArg.isFiledrop = True Then
                    txtSend.SelectionStart = 0
                    If txtSend.Text = _waterMarkText Then
                        txtSend.Tag = "W"
                    End If
                End If
            Else
                HideReplyMessage(True)
            End If

            ' For a new chat the send box text is left unchanged. Otherwise the stored text is
            ' restored and the caret placed at its end.
            If Not newchat Then
                txtSend.Text = xArg.SendBox

                txtSend.SelectionStart = txtSend.TextLength
            End If

            ' The request panel is hidden when CALLREQUEST is set but this chat's reqPanel flag is
            ' False.
            If CALLREQUEST AndAlso xArg.reqPanel = False Then
                reqPanel.Visible = False
            End If

            ChangeGalleryMenu(xArg)

            ChangeVoicechatImage(xArg, xArg.VoiceChatTag, False, False)
            ChangeVideochatImage(xArg, xArg.VideoChatTag, False, False)
            ChangeRemoteDesktopImage(xArg, xArg.remotedesktopTag, False, False)
            DisplayChatToolIcons(xArg, False)
            DisplayChatToolMoreIcons(xArg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeGalleryMenu(xArg As ExtendsChatArgs)
        Try
            UnCheckGalleryMenu(xArg, True)
        Catch ex As Exception
            LogData("ChangeGalleryView", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True to cancel closing a tab. For a group chat that is not a chat room, with unsent
    ''' text other than "/q", the user is asked whether to discard it: No cancels the close, and Yes
    ''' clears the draft and allows it. Otherwise the text is saved as a draft for non-group,
    ''' non-Announcement chats when IsValidChatCommand returns False. Paths without a Return, and
    ''' exceptions, give the default False.
    ''' </summary>
    Public Function CloseCancel(xArg As ExtendsChatArgs) As Boolean
        Try
            Dim _sendMessage As String = ""
            ' The active chat's text is read from the live send box, and a background tab's text
            ' from its saved SendBox.
            If IsActiveChatKey(xArg) Then
                _sendMessage = txtSend.Text
            Else
                _sendMessage = xArg.SendBox
            End If

            If _sendMessage IsNot Nothing Then
                _sendMessage = _sendMessage.Trim
            End If

            If String.IsNullOrEmpty(_sendMessage) = False AndAlso _sendMessage.Equals("/q") = False AndAlso xArg.IsChatRoom = False AndAlso xArg.IsGroupChat Then
                If String.IsNullOrEmpty(_sendMessage) = False AndAlso _sendMessage.Equals("/q") = False Then
                    If MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                        Return True
                    Else
                        ChangeDraftMsgToLastRecentMessage(xArg)
                        Return False
                    End If
                End If
            Else
                If xArg.IsGroupChat = False AndAlso xArg.PluginName <> "Announcement" AndAlso IsValidChatCommand() = False Then
                    OMDB.UpdateDraftMessage(UserID(xArg.Key), _sendMessage, xArg.Key, xArg.IsChatRoom)
                    ChangeDraftmsginRecentTab(xArg, xArg.Key, _sendMessage, True)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

End Class
