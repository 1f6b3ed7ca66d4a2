' Switches the chat window between tabs and restores each tab's saved state. Each chat keeps its
' state in an ExtendsChatArgs: send box text, reply and edit state, history menu choice, arrows,
' seal icon, call popups and auto-close timing. ActiveChatTab is the central path. It reads the
' previous key from _sendKey before SetSendKey replaces it, then either takes a short plugin
' branch or runs the full chat branch through AssignChatValues and ChangeRDIcons. The same file
' also keeps typing and draft notices in the recent tab, handles drag and drop onto tabs, and
' decides in CloseCancel whether a closing chat keeps, discards or stores unsent text.
Imports System.IO
Imports System.Drawing.Imaging
Imports OM
Imports System.Web
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.Packet.protocol.server
Imports OM.Packet.protocol.client
Imports OM.Common.commands
Imports OM.Common.Func
Imports OM.Common.Img
Imports OM.Common.DbHelper
Imports OM.User
Imports OM.Client
Imports Newtonsoft.Json.Linq
Imports OM.File
Imports System.Management
Imports System.Deployment
Imports OM.HTML
Imports OM.Packet
Imports OM.Packet.Component
Imports OM.Packet.protocol
Imports OM.Attachment
Imports OM.MyTime
Imports System.Web.UI
Imports OM.Enumeratery
Imports OM.Server
Imports OM.ChatMsgStatus
Imports OM.IPC
Imports OM.RD
Imports OM.Plugin
Imports OM.Common.properties
Imports OM.GroupApproveResponse
Imports OM.RestApi.Response
Imports OM.Common.Api
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports OM.RestApi.JsonUtil
Imports System.Web.Script.Serialization
Imports Equin.ApplicationFramework
Imports OM.Common.Template
Imports OM.Common.Users
Imports OM.Common.MasterCache
Imports OM.Common.MasterCache.CacheDB
Imports OM.Var

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details
#Region "Send Typing Message for OMG,Recent,User"

    ''' <summary>
    ''' Builds the recent-tab text while someone is typing. Group chats and chat rooms collect a
    ''' comma-separated list of typers; every other chat shows only "Typing...". Worked example:
    ''' recent.lastmsg "Alice Typing..." with istyping set and displayName "Bob" is stripped to
    ''' "Alice", Bob is not found, and the result is "Alice, Bob Typing...".
    ''' </summary>
    Private Sub ShowTypingmsginRecentTab(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, ByVal mType As OM.Packet.protocol.client.MessageType, Optional isTypingFromMobile As Boolean = False, Optional isTimer As Boolean = True)
        Try

            Dim lastmsg As String = ""
            ' Records the key as typing in CollectionHelper before the grid is updated.
            CollectionHelper.AddTypingMsg(xArg.Key)
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Dim newmsg As String
                Dim recent = RecentCollection.GetRecent(xArg.Key)
                ' An earlier message counts only while the recent entry is still flagged as
                ' typing. Otherwise the list starts again from an empty string, which gives just
                ' "Bob Typing...".
                If recent IsNot Nothing AndAlso recent.istyping Then
                    lastmsg = recent.lastmsg
                End If
                ' Removes every occurrence of the localized " Typing..." suffix so that only the
                ' names remain to be searched and extended.
                newmsg = lastmsg.Replace(" " + ChangeLanguageForText("Typing..."), "")
                ' Both the list and the name are wrapped as ", name," so that a name matches
                ' whole, including the first one in the list. If the name is already present,
                ' lastmsg keeps the earlier text unchanged.
                If Not String.Format(", {0},", newmsg).Contains(String.Format(", {0},", displayName)) AndAlso Not String.Format(", {0},", newmsg).Contains(String.Format(", {0},", displayName)) Then
                    If Not String.IsNullOrEmpty(newmsg) AndAlso newmsg.Split(","c).Count > 0 Then
                        newmsg = $"{newmsg}, {displayName} {ChangeLanguageForText("Typing...")}"
                    Else
                        newmsg = $"{displayName} {ChangeLanguageForText("Typing...")}"
                    End If
                    lastmsg = newmsg
                End If

            Else
                lastmsg = ChangeLanguageForText("Typing...")
            End If
            ' Pushes the composed text into the recent-tab row for this key, then asks frmUsers to
            ' update that key's cell.
            frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, lastmsg, xArg.IsGroupChat, xArg.IsChatRoom, False, False, "", False, "", False, "", False, isHtml, Nothing, xArg.Name, xArg.IsRSSingleChat, True, False, False, False, True, False)
            frmUsers.UpdateCellValue(xArg.Key)
            ' Callers pass isTimer False to update the text without starting the typing-message
            ' timer.
            If isTimer Then
                frmUsers.StartTypingMessageTimer()
            End If
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
#End Region
#Region "Show hide RecentInfo draft msg to last recent msg "
    ''' <summary>
    ''' Clears the draft marker only while the recent tab is selected. In single view (DEFAULTVIEW
    ''' off) a key other than the current chat is ignored. In default view any key is replaced by
    ''' CHAT_KEY, so the current chat is always the one affected.
    ''' </summary>
    Private Sub ChangeDraftMsgToLastRecentMsg(ByVal cKey As String)
        Try
            If Not RECENT_TAB_SELECTED Then
                Return
            End If
            If String.IsNullOrEmpty(cKey) Then
                Return
            End If
            If (Not DEFAULTVIEW) AndAlso CHAT_KEY <> cKey Then
                Return
            End If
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
    ''' Removes a draft from both CollectionHelper and the RecentInfo entry. Nothing happens while
    ''' the filter grid is visible or the recent tab is not selected. The cell is refreshed only
    ''' when a recent entry exists.
    ''' </summary>
    Private Sub ChangeDraftMsgToLastRecentMessage(ByVal xArg As ExtendsChatArgs)
        Try
            If Not RECENT_TAB_SELECTED OrElse frmUsers.dgvFilterUsers.Visible OrElse xArg Is Nothing Then
                Return
            End If
            Dim recent As RecentInfo = RecentCollection.GetRecent(xArg.Key)
            ' Because AndAlso binds tighter than OrElse, either a stored draft or a non-empty
            ' recent.draftmsg is enough to trigger the delete.
            If xArg IsNot Nothing AndAlso CollectionHelper.CheckDraftMsgExists(xArg.Key) OrElse (recent IsNot Nothing AndAlso Not String.IsNullOrEmpty(recent.draftmsg)) Then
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
#End Region
#Region "SELECT CHAT HISTORY IN CONTEXTMENU BASED ON VALUE AND ADD IT TO CHAT ARGUMENTS"

    ''' <summary>
    ''' Clears all history menu checks, then checks the two menu items that match the chat's history
    ''' type. A type not listed here leaves every item unchecked.
    ''' </summary>
    Sub SelectChatHistoryContextMenu(ByVal xArg As ExtendsChatArgs)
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
#End Region
#Region "ASSIGN CHAT ARGUMENTS TO RESPECTIVE CONTROLS AND EVENTS"
    ''' <summary>
    ''' Restores the view for the tab being activated. This includes history menu, tool icons, send
    ''' box visibility, scroll position, status and arrow indicators.
    ''' </summary>
    Public Sub AssignChatValues(ByVal xArg As ExtendsChatArgs)

        Try

            SelectChatHistoryContextMenu(xArg)
            AssignChatToolValues(xArg)
            CloseSearchPanel()
            ' The send box is shown only when the tool container is hidden and the tab is neither
            ' a file filter tab nor an admin-only chat. It is hidden when the tool container is
            ' visible on a file filter tab. In the other cases it is left as it was.
            If Not pnlChatToolContainer.Visible Then
                If (Not xArg.IsFilterFileTab AndAlso Not ChatRoom.ValidateAdminOnlyChat(xArg)) Then
                    ToggleSendBox(True)
                End If
            Else
                If (xArg.IsFilterFileTab) Then
                    ToggleSendBox(False)
                End If
            End If
            ' A saved ScrollTop of 0 means scroll to the bottom unless a search target is pending;
            ' new messages always force the bottom. Example: ScrollTop 0 with SearchMessageId set
            ' and no new message matches neither branch, so the position is left unchanged.
            If (xArg.ScrollTop = 0 AndAlso String.IsNullOrEmpty(xArg.SearchMessageId)) OrElse xArg.NewMessageExists Then
                ScrollToBottom(xArg)
            ElseIf xArg.ScrollTop > 0 Then
                BrowserHelper.SetTabScrollTop(Me, xArg.Key, xArg.ScrollTop)
            End If

            If xArg.IsOboProcessing Then
                SetChatStatus("Processing")
            End If
            ' File filter tabs get no arrows. HideArrows also hides the send box.
            If xArg.IsFilterFileTab Then
                HideArrows()
            Else
                If xArg.IsBlinkingArrow Then
                    StartBlinkingArrow(xArg)
                Else
                    StopBlinkingArrow(xArg)
                End If
                If xArg.IsReplyMsgArrow Then
                    picReplyMsgArrow.Visible = True
                Else
                    picReplyMsgArrow.Visible = False
                End If
                If xArg.IsScrollBottomArrow Then
                    ' The scroll position is applied before the scroll-to-bottom arrow is shown.
                    SetScrollPosition(xArg)
                    picScrollBottomArrow.Visible = True
                Else
                    picScrollBottomArrow.Visible = False
                End If

            End If

            ' Runs after HideArrows, so IsChatTabIcon decides the final visibility of picChatTab
            ' even on file filter tabs.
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
    ''' Hides the reply and scroll arrows, stops the blink timer and hides the send box. It shows
    ''' the chat tab icon, which AssignChatValues may then hide again.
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

#Region "Assign Chat Toolarguments"

    Private Sub AssignChatToolValues(ByVal xArg As ExtendsChatArgs)

        Try

            ChangeSealImage(xArg)
            SetAcknowledgementMessage(xArg)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Acts only when xArg is the chat behind the current send key. ActiveChatTab therefore calls
    ''' SetSendKey before AssignChatValues, and without that order the seal would not change.
    ''' </summary>
    Public Sub ChangeSealImage(ByVal xArg As ExtendsChatArgs)

        Try
            If Not xArg.Key = _sendKey.Bare Then Return

            If Not xArg.IsSeal Then
                picSeal.Image = My.Resources.locksettings1
            Else
                picSeal.Image = My.Resources.lockgreen
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps _sendKey and CHAT_KEY in step. Other methods compare against one or the other.
    ''' </summary>
    Public Sub SetSendKey(ByVal jKey As Jid)
        Try
            _sendKey = jKey
            CHAT_KEY = jKey.Bare

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
#Region "Change PopUP Voicechat"
    ''' <summary>
    ''' Moves the call popups when the active tab changes. If the voice call belongs to the tab
    ''' being opened and its tag is "G", that popup is deactivated. Otherwise the popup of the
    ''' call's tab is activated, or the remote desktop popup of another tab when a remote desktop
    ''' session runs on a different key.
    ''' </summary>
    Private Sub ChangeVoicePopup(ByVal xArg As ExtendsChatArgs)
        Try
            If VOICECALL Then
                If VOICECALL_KEY.Equals(xArg.Key) Then
                    If xArg IsNot Nothing Then
                        If xArg.RDVC IsNot Nothing Then
                            If xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                                xArg.RDVC.DeActivatePopup()
                            End If
                        End If
                    End If
                Else
                    Dim voicexArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If voicexArg IsNot Nothing Then
                        If voicexArg.RDVC IsNot Nothing Then
                            If voicexArg.RDVC.Voicechat AndAlso voicexArg.VoiceChatTag.Equals("G") Then
                                ' When the voice call and remote desktop share a key and this side
                                ' is the sender, the voice popup is opened with the remote desktop
                                ' flag.
                                If REMOTEDESK AndAlso VOICECALL_KEY.Equals(REMOTEDESK_KEY) AndAlso voicexArg.RD.Senderr Then
                                    voicexArg.RDVC.ActivatePopup(voicexArg.MuteChatTag, False, True, REMOTEDESK)
                                Else
                                    If REMOTEDESK AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                                        Dim xArgrd As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                                        If xArgrd IsNot Nothing Then

                                            xArgrd.RD.ActivatePopup(xArgrd.MuteChatTag, False, True, REMOTEDESK)

                                        End If
                                    Else


                                        voicexArg.RDVC.ActivatePopup(voicexArg.MuteChatTag, False, True, False)

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Independently of the voice call, in default view the remote desktop popup of another
            ' tab is activated when that tab is sending, running and tagged "G".
            If REMOTEDESK = True AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                If _defaultView Then
                    Dim xArgrd As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                    If xArgrd IsNot Nothing Then
                        If xArgrd.RD IsNot Nothing Then

                            If xArgrd.RD.RemoteDesktop AndAlso xArgrd.RD.Senderr = True AndAlso xArgrd.remotedesktopTag.Equals("G") Then

                                xArgrd.RD.ActivatePopup(xArgrd.MuteChatTag, False, VOICECALL, True)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
#Region "SHOW SELECTED CONTACT CHAT WINDOW, BRING TO FRONT AND FOCUS THE SEND TEXT BOX"
    ''' <summary>
    ''' Activates a tab. presKey is read from _sendKey before SetSendKey overwrites it; every step
    ''' that acts on the previous chat depends on that order.
    ''' </summary>
    Public Sub ActiveChatTab(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            ActiveChatHelper.ClearActiveCurrentKey(xArg.Key)
            Dim presKey As String = String.Empty
            presKey = _sendKey.Bare
            ' A key starting with "AA" and ending with "@" is mapped to its announcement key.
            ' Worked example: "AAbc@" becomes "Abc/Announce".
            If presKey.Trim.StartsWith("AA") AndAlso presKey.Trim.EndsWith("@") Then
                presKey = presKey.Substring(1).Replace("@", "").Trim + "/Announce"
            End If
            frmUsers.UpdateCellValue(presKey)
            HideSearchForAdminOnlyChat(presKey, False, True)
            SetSendKey(xArg.SendKey)
            StartRefreshWebbrowserTimer(xArg.Key)
            ' The previous plugin is told it is deactivated only when it is a different tab from
            ' the one being opened.
            Dim ppKey As String = PluginKey(presKey)

            If Not String.IsNullOrEmpty(ppKey) AndAlso Not xArg.Key.Equals(ppKey) Then
                RaisePluginDeactivateEvent(ppKey)
            End If
            ' Plugin tabs take a shorter path that skips AssignChatValues and ChangeRDIcons and
            ' returns early.
            If xArg.IsPlugin Then
                ShowPlugin(xArg, False)
                Dim selectuserKey As String = xArg.PluginName
                Select Case selectuserKey
                    Case "Obo"
                        frmUsers.ChangeUserSelection(xArg.Key)
                    Case Else
                        If RECENT_TAB_SELECTED Then
                            ' Outside the "Obo" plugin, the user selection uses the key without
                            ' its first character. The Announcement plugin adds "/Announce".
                            ' Example: "PAbc" becomes "Abc/Announce".
                            Dim resultKey As String = xArg.Key.Substring(1)
                            If xArg.PluginName = "Announcement" Then resultKey += "/Announce"

                            frmUsers.ChangeUserSelection(resultKey)
                        End If
                End Select

                ' Runs before txtSend.Text is replaced with this tab's text, so the previous key
                ' is backed up while the send box still holds its text.
                BackupPrevChatValues(presKey)
                txtSend.Text = xArg.SendBox
                _sendBoxKey = xArg.Key
                ' A stored draft is moved into the plugin's own text box and the tab's SendBox.
                ' The recent-tab draft marker is then cleared by the call below.
                Dim draftMsg As String = CollectionHelper.GetDraftMsg(xArg.Key)
                If Not String.IsNullOrEmpty(draftMsg) Then
                    Dim plugin As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
                    If plugin IsNot Nothing Then
                        plugin.SetDraftText(draftMsg)
                        xArg.SendBox = draftMsg
                    End If

                End If

                ChangeDraftMsgToLastRecentMessage(xArg)
                ' When inactive chats auto-close, the opened tab is taken out of the auto-close
                ' list. The previous tab starts its timer if it is a chat or the OutputDesk plugin
                ' and is not already tracked.
                If CLOSE_INACTIVE_CHAT Then
                    xArg.ChatCloseInterval = 0
                    AutoCloseChatHelper.RemoveChat(xArg.Key)
                    If Not String.IsNullOrEmpty(presKey) AndAlso Not xArg.Key.Equals(presKey) Then
                        Dim preKeyxArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(presKey)
                        ' Falls back to BrowserChatCollection when the previous key has no tab
                        ' arguments under its own key.
                        If preKeyxArg Is Nothing Then preKeyxArg = BrowserChatCollection.GetExtendsChatArg(PluginKey(presKey))
                        If preKeyxArg IsNot Nothing AndAlso (Not preKeyxArg.IsPlugin OrElse preKeyxArg.PluginName = "OutputDesk") Then
                            If Not AutoCloseChatHelper.CheckChatExists(preKeyxArg.Key) Then
                                StartAutoCloseTimer(preKeyxArg)
                            End If
                        End If
                    End If
                Else
                    StopAutoCloseTimer(xArg)
                End If
                SingleViewDisplayNewMessageNotification()
                Return
            End If
            ' From here on is the chat (non-plugin) path. ChangeRDIcons receives presKey so it can
            ' back up the previous chat before loading this one.
            ShowPluginContainer()
            HideChatStatus()
            AssignChatValues(xArg)

            ICHAT_TABS.GroupChatDisableSend(Me, xArg)

            ChangeRDIcons(xArg, presKey)
            frmUsers.ChangeUserSelection(xArg.Key)


            ChangeVoicePopup(xArg)

            ' Focus is requested only when the main window is active. BeginInvoke posts the call
            ' to the UI message queue, so it runs after the current processing ends.
            If IsActiveMainWindow() Then
                BeginInvoke(New MethodInvoker(Sub()
                                                  SetSendFocus(True)
                                              End Sub))
            End If
            ' Same auto-close handling as the plugin path, but without the plugin-type and
            ' already-tracked checks.
            If CLOSE_INACTIVE_CHAT Then
                xArg.ChatCloseInterval = 0
                AutoCloseChatHelper.RemoveChat(xArg.Key)
                If Not String.IsNullOrEmpty(presKey) AndAlso Not xArg.Key.Equals(presKey) Then
                    Dim preKeyxArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(presKey)
                    If preKeyxArg Is Nothing Then preKeyxArg = BrowserChatCollection.GetExtendsChatArg(PluginKey(presKey))
                    StartAutoCloseTimer(preKeyxArg)
                End If
            Else
                StopAutoCloseTimer(xArg)
            End If
            ClearShortCutCommandUsers(xArg)
            BrowserHelper.RemoveTitleInTaskBar(xArg.Key)

        Catch ex As Exception
            LogData(ex)

        End Try

    End Sub
    ''' <summary>
    ''' PluginKey is applied to the incoming key here too. The plugin is notified only when that key
    ''' belongs to a plugin tab with a plugin detail.
    ''' </summary>
    Private Sub RaisePluginDeactivateEvent(ByVal preKey As String)
        Try
            If String.IsNullOrEmpty(preKey) Then Return
            Dim PKey As String = PluginKey(preKey)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(PKey)
            If xArg Is Nothing OrElse Not xArg.IsPlugin Then Return

            Dim plugin As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
            If plugin Is Nothing Then Return
            plugin.RaiseDeactivePluginForm(PKey)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to the string-key overload, which ignores keys without tab arguments.
    ''' </summary>
    Public Sub ActiveChatTab(ByVal U As LUser)
        Try
            ActiveChatTab(U.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    Public Sub RemoveUserChat(ByVal chatKey As String, ByVal name As String)
        Try
            Actions.RemoveUserChat(chatKey, name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region "SET DRAG/CLICK/DROP EVENTS TO SWITCH BETWEEN TABS"
    ''' <summary>
    ''' Disables the receive panel of the window for the current send key while something is dragged
    ''' over the navigation tab.
    ''' </summary>
    Public Sub DragEnterNavTab()
        Try
            Dim rchat As ChatMaster = GetActiveChatWindow(_sendKey.Bare)
            If rchat IsNot Nothing Then
                rchat.pnlReceive.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the window by ACTIVECHAT_KEY rather than _sendKey. It re-enables the receive panel
    ''' and restores the caret.
    ''' </summary>
    Public Sub DragLeaveNavTab()
        Try
            Dim rchat As ChatMaster = GetActiveChatWindow(ACTIVECHAT_KEY)
            If rchat IsNot Nothing Then
                rchat.pnlReceive.Enabled = True
                rchat.CreateAndShowCaret()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DragLeaveNavChatTab()
        Try
            Dim rchat As ChatMaster = GetActiveChatWindow(_sendKey.Bare)
            If rchat IsNot Nothing Then
                rchat.pnlReceive.Enabled = True
                rchat.CreateAndShowCaret()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the key in FILECHAT_KEY and disables that window's receive panel.
    ''' </summary>
    Public Sub MouseLeaveChatTab(ByVal chatKey As String)
        Try
            Dim rchat As ChatMaster = GetActiveChatWindow(chatKey)
            If rchat IsNot Nothing Then
                FILECHAT_KEY = chatKey
                rchat.pnlReceive.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' data is a user name. The user is invited into the chat only when both the window and the
    ''' user are found.
    ''' </summary>
    Public Sub DropGroupChatUser(ByVal chatKey As String, ByVal data As String)
        Try
            Dim rchat As ChatMaster = GetActiveChatWindow(chatKey)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            Dim U As LUser = UserCollection.GetUserByName(data)
            If rchat IsNot Nothing AndAlso U IsNot Nothing Then
                ExtendsGroupChat.InviteUser(rchat, xArg, U.JKey)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-enables the receive panel, restores the caret and records the key in FILECHAT_KEY.
    ''' </summary>
    Public Sub DragLeaveChatTab(ByVal chatKey As String)
        Try
            Dim rchat As ChatMaster = GetActiveChatWindow(chatKey)
            If rchat IsNot Nothing Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
                rchat.pnlReceive.Enabled = True
                rchat.CreateAndShowCaret()
                FILECHAT_KEY = chatKey
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Drops onto the tab that is already current are ignored. Otherwise the page script
    ''' "selectchattab" switches tabs before any file is sent.
    ''' </summary>
    Public Sub DropChatTab(ByVal chatKey As String)
        Try
            If chatKey.Equals(_sendKey.Bare) Then Return

            If Not chatKey.Equals(_sendKey.Bare) Then webChat.Document.InvokeScript("selectchattab", {chatKey})
            Dim rchat As ChatMaster = GetActiveChatWindow(chatKey)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            ' Files queued in dropFiles are sent one by one, and paths that no longer exist are
            ' skipped. The list is then cleared. Without a list, a non-empty FILEDRAG_PATH is sent
            ' instead.
            If rchat IsNot Nothing AndAlso rchat.dropFiles IsNot Nothing Then
                For Each f As String In rchat.dropFiles
                    If File.Exists(f) Then
                        rchat.SendDropFile(f)
                    End If
                Next
                rchat.dropFiles = Nothing
                rchat.DisableDragControls(xArg, True)
            Else
                If rchat IsNot Nothing AndAlso Not FILEDRAG_PATH.Equals("") Then
                    rchat.SendDropFile(FILEDRAG_PATH)
                    rchat.DisableDragControls(xArg, True)
                End If
            End If
            ' The caret is restored on this window, not on the target window.
            CreateAndShowCaret()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub MouseEnterChatTab(ByVal chatKey As String)
        Try
            Dim rchat As ChatMaster = GetActiveChatWindow(chatKey)
            If rchat IsNot Nothing Then
                rchat.pnlReceive.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#Region "Active userwindow"
    Public Sub ActiveChatTab(ByVal chatKey As String)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArg Is Nothing Then Return
            ActiveChatTab(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
#End Region
#Region "CHANGE SENDBOX BG COLOUR AND SHOW CANCEL EDIT PANEL"

    ''' <summary>
    ''' True paints the send box, cancel button, container and splitter with the edit colour and
    ''' shows the cancel panel in front. False restores the colours and hides the panel.
    ''' </summary>
    Public Sub ChangeSendBoxBGForEdit(val As Boolean)
        Try
            If val Then
                Dim color As Color = OM.Common.Template.EDIT_BG_COLOR
                txtSend.BackColor = color
                CancelEdit.BackColor = color
                pnlSendContainer.BackColor = color
                SplitterEX1.MainColor = color
                PnlCancelEdit.Visible = True
                PnlCancelEdit.BringToFront()
            Else
                ' Each property is set twice in a row. Only the second value stays, so the send
                ' box and splitter end up with CHAT_BG_COLOR.
                txtSend.BackColor = OM.Common.Template.BACKGROUND_COLOR
                txtSend.BackColor = OM.Common.Template.CHAT_BG_COLOR
                pnlSendContainer.BackColor = OM.Common.Template.CHAT_SENDBOX_COLOR
                SplitterEX1.MainColor = OM.Common.Template.BACKGROUND_COLOR
                SplitterEX1.MainColor = OM.Common.Template.CHAT_BG_COLOR
                PnlCancelEdit.Visible = False
            End If
            ' The splitter is refreshed in both cases so that its new MainColor is drawn.
            SplitterEX1.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
#Region "CHANGE REMOTEDESKTOP,GALLERY ICONS AND DISPLAY FILESTREAM AND IMAGE GALLERY"
    ''' <summary>
    ''' Loads a chat's own state into the shared controls: edit colouring, reply panel, send box
    ''' text and call and tool icons. It first backs up prevsendkey, which defaults to an empty
    ''' string.
    ''' </summary>
    Public Sub ChangeRDIcons(ByVal xArg As ExtendsChatArgs, Optional ByVal prevsendkey As String = "", Optional newchat As Boolean = False)
        Try
            If xArg Is Nothing Then Return
            BackupPrevChatValues(prevsendkey)
            ChangeSendBoxBGForEdit(Not String.IsNullOrEmpty(xArg.EditMsgID))
            If xArg.isreply Then
                ShowReplyMessage(xArg.replymessageID, xArg.replydisplayName, xArg.replycontent, xArg.replymessageDate, xArg.replyisFile, False, "", "", False, xArg.IsReplyLeave, xArg.IsQuoteSelection, "")
                ' For a file drop with a reply, the caret goes to the start. If the box shows the
                ' watermark text, Tag is set to "W".
                If xArg.isFiledrop Then
                    txtSend.SelectionStart = 0
                    If txtSend.Text = _waterMarkText Then
                        txtSend.Tag = "W"
                    End If
                End If
            Else
                HideReplyMessage(True)

            End If
            ' A new chat keeps the current send box text. Otherwise the saved text is restored and
            ' the caret is placed at its end.
            If Not newchat Then
                txtSend.Text = xArg.SendBox
                txtSend.SelectionStart = txtSend.TextLength
            End If

            ' Records which chat the send box text now belongs to.
            _sendBoxKey = xArg.Key
            ' When a call request is pending, the request panel is hidden for tabs that have no
            ' request of their own.
            If CALLREQUEST AndAlso Not xArg.reqPanel Then reqPanel.Visible = False
            ChangeGalleryMenu(xArg)
            ChangeVoicechatImage(xArg, xArg.VoiceChatTag)
            ChangeVideochatImage(xArg, xArg.VideoChatTag)
            ChangeRemoteDesktopImage(xArg, xArg.remotedesktopTag)
            ChangeRDProImage(xArg, xArg.RDProTag)
            DisplayChatToolIcons(xArg)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeGalleryMenu(ByVal xArg As ExtendsChatArgs)
        Try
            UnCheckGalleryMenu(xArg, True)
        Catch ex As Exception
            LogData("ChangeGalleryView", ex)
        End Try
    End Sub
#End Region
#Region "CLOSE CANCEL"
    ''' <summary>
    ''' Returns True to cancel closing the chat. The text comes from txtSend for the active tab and
    ''' from the saved SendBox otherwise, and it is trimmed.
    ''' </summary>
    Public Function CloseCancel(ByVal xArg As ExtendsChatArgs) As Boolean
        Try
            Dim sendboxtext As String
            If IsActiveChatKey(xArg) Then
                sendboxtext = txtSend.Text
            Else
                sendboxtext = xArg.SendBox
            End If
            If sendboxtext IsNot Nothing Then sendboxtext = sendboxtext.Trim
            ' Only group chats that are not chat rooms prompt, and only for non-empty text other
            ' than "/q". Example: "  hi  " prompts; answering No cancels the close, while Yes
            ' clears the draft and lets the close go ahead.
            If Not String.IsNullOrEmpty(sendboxtext) AndAlso Not sendboxtext.Equals("/q") AndAlso Not xArg.IsChatRoom AndAlso xArg.IsGroupChat Then
                If String.IsNullOrEmpty(sendboxtext) OrElse sendboxtext.Equals("/q") Then
                    Return False
                Else
                    If MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.No Then Return True
                    ChangeDraftMsgToLastRecentMessage(xArg)
                    Return False
                End If
            Else
                ' Other chats, except group chats and the Announcement plugin, store the text as a
                ' draft in the database and the recent tab, even when it is empty, unless
                ' IsValidChatCommand is true.
                If Not xArg.IsGroupChat AndAlso Not xArg.PluginName = "Announcement" AndAlso Not IsValidChatCommand() Then
                    Modcommon.OMDB.UpdateDraftMessage(UserID(xArg.Key), sendboxtext, xArg.Key, xArg.IsChatRoom)
                    ChangeDraftmsginRecentTab(xArg, xArg.Key, sendboxtext, True)
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Errors, and the cases that reach the end of the function, all return False, so the
            ' close proceeds.
            LogData(ex)
            Return False
        End Try
    End Function
#End Region
End Class
