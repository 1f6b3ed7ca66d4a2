' Turns chat packets received by this window into on-screen and stored state, and builds and sends
' the user's own messages. ProcessNewMessage finds the tab argument for the packet's key and then
' takes one branch. A packet with a body is shown as outgoing or incoming and may raise the chat
' window. A packet with a "se" attribute sets the seal, and one with an x.Event element updates
' delivery, acknowledgement, seen, reaction or vote marks. A subject renames an API group chat,
' and anything else is shown as a typing or chat status. Most updates reach the embedded page
' through webChat.Document.InvokeScript and, unless the packet says it is already saved, go to the
' local store through Actions. Send reads the text box, applies reply and quick-leave rules, and
' sends the message.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports OM
Imports OM.BrowserExtensions
Imports OM.Client
Imports OM.Common
Imports OM.DDF
Imports OM.DragDrop
Imports OM.IO
Imports OM.OMDB
Imports OM.Packet.iq.Base
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.x
Imports OM.Plugin
Imports OM.RDP
Imports BELREDOR.RDPro
Imports OM.Snip
Imports OM.User

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Variables"

#End Region

#Region "Web browser events"

#Region "Display events"
    ''' <summary>
    ''' Single dispatcher for every message packet, and the order of tests decides the branch: body
    ''' first, then the "se" attribute, then an x.Event child, then a subject, and otherwise a chat
    ''' status. Any exception is logged through Func.LogData and not rethrown.
    ''' </summary>
    Public Sub ProcessNewMessage(msg As OM.Packet.protocol.client.Message)
        Try
            Dim msgType = Actions.GetMessageTypeDetails(msg)
            Dim key = msgType.Key
            Dim xArg = ICHAT_TABS.GetExtendsArg(key)
            ' A "task" attribute makes a message from the user's own bare address go down the
            ' incoming path below instead of the outgoing one.
            Dim isTask As Boolean = msg.HasAttribute("task")
            ' Nothing is done for a key that has no tab argument, so packets for chats without one
            ' are dropped here.
            If xArg Is Nothing Then Exit Sub

            If msg.Body IsNot Nothing Then
                xArg.ClearSearchMessage()

                If msg.Type = MessageType.Message OrElse msg.Type = MessageType.File Then
                    ' The user's own messages, such as copies from another device, are drawn as
                    ' outgoing and never raise a notification. The only exception is a self-chat
                    ' message with rid "5", which still changes the window state.
                    If msg.From.Bare.ToString() = ExClient.Client().UserKey AndAlso Not isTask Then
                        OutgoingMessage(xArg, msg, True)
                        If xArg.Key = ExClient.Client().UserKey AndAlso CType(msg, OM.Packet.protocol.Element).HasAttribute("rid") Then
                            Dim rid As String = CType(msg, OM.Packet.protocol.Element).GetAttribute("rid")
                            If rid = "5" Then
                                ChangeChatWindowState(xArg, msg)
                            End If
                        End If
                        Exit Sub
                    End If
                End If

                ' Every other body message is drawn as incoming. The notification checks run only
                ' if Actions.CheckEscapeMessage rejects the body.
                IncomingMessage(xArg, msg, True, False)
                If Actions.CheckEscapeMessage(msg.Body) Then Exit Sub

                Dim isAPINotify As Boolean = CBool(Actions.IsAPINotify(msg))
                Dim isAPIAlert As Boolean = CBool(Actions.IsAPIAlert(msg))

                ' A call message whose canceller is this user ends here without a notification.
                If msg.HasAttribute("call") AndAlso msg.HasAttribute("canceller") AndAlso msg.GetAttribute("canceller") = ExClient.Client().UserKey Then Exit Sub

                ' API notifications go ahead only if they are also alerts and the tab has
                ' notifications on, is not snoozed and IS_PAUSE_NOTIFY is off. For ordinary
                ' messages those same settings mute the chat unless the body mentions the user's
                ' display name, ignoring case. For example, with display name "Anna" and the tab
                ' snoozed, "hi anna" still goes ahead.
                If isAPINotify Then
                    If Not isAPIAlert OrElse Not xArg.IsNotification OrElse xArg.IsSnooze OrElse IS_PAUSE_NOTIFY Then Exit Sub
                Else
                    If Not xArg.IsNotification OrElse xArg.IsSnooze OrElse IS_PAUSE_NOTIFY Then
                        If Not Modcommon.Contains(msg.Body, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then Exit Sub
                    End If
                End If

                Dim isChangeChatWindowstate = True

                ' Only group chats have extra rules: nothing is raised for the user's own bare
                ' address or own nickname, or for messages with a "delay" child, which the
                ' existing comment ties to a join replayed from the queue.
                Select Case xArg.MessageType

                    Case MessageType.GroupChat
                        Dim name As String = String.Empty
                        If msg.From IsNot Nothing Then
                            name = msg.From.Resource
                            If msg.From.Bare = ExClient.Client().UserKey Then isChangeChatWindowstate = False
                        End If
                        If name Is Nothing Then name = String.Empty

                        If name.Equals(ExClient.Client().Displayname) Then isChangeChatWindowstate = False

                        ' Recover join from queue
                        If isChangeChatWindowstate AndAlso CType(msg, OM.Packet.protocol.Element).SelectSingleElement("delay") IsNot Nothing Then isChangeChatWindowstate = False

                End Select
                ' The window state changes only while ExClient.Client().IsActive is true, so an
                ' inactive client draws the message but raises nothing.
                If ExClient.Client().IsActive Then
                    If isChangeChatWindowstate Then ChangeChatWindowState(xArg, msg)
                End If

            ElseIf CType(msg, OM.Packet.protocol.Element).HasAttribute("se") Then 'Chat sealed status
                ' A "se" value of exactly "1" means sealed, and any other value unseals. The last
                ' argument tells SetSeal whether the sender's user id is the current user's.
                SetSeal(xArg, CType(msg, OM.Packet.protocol.Element).GetAttribute("se").Equals("1"), (UserID(msg.From).Equals(CStr(ExClient.Client().UserId))))
            ElseIf CType(msg, OM.Packet.protocol.Element).SelectSingleElement(GetType(OM.Packet.protocol.x.Event)) IsNot Nothing Then
                Dim xEven As OM.Packet.protocol.x.Event = CType(CType(msg, OM.Packet.protocol.Element).SelectSingleElement(GetType(OM.Packet.protocol.x.Event)), OM.Packet.protocol.x.Event)
                Dim messageTable As String = CType(msg, OM.Packet.protocol.Element).GetAttribute("mtable")
                ' isUpdateToLocaldb is false when the packet carries "saveddb". It is passed to
                ' every local-store update below, so such packets refresh the page only.
                Dim isUpdateToLocaldb = Not CType(msg, OM.Packet.protocol.Element).HasAttribute("saveddb")

                ' Only the first event flag that is set is handled, in this order: Offline,
                ' ServerDelivered, Delivered, Acknowledge, Acknowledged, Displayed, and Reacted or
                ' Voted.
                If xEven.Offline Then
                    SetNondeliveredMessage(xArg, xEven.Id)
                ElseIf xEven.ServerDelivered Then
                    SetServerDeliveredMessage(xArg, xEven.Id, messageTable, CType(msg, Element).HasAttribute("error"), isUpdateToLocaldb)
                ElseIf xEven.Delivered Then
                    ' A delivery receipt from the user's own id counts as coming from another
                    ' device. It is handled only when it is also addressed to the user's own id,
                    ' and otherwise it is ignored.
                    Dim isOtherDevice As Boolean
                    If msg.From IsNot Nothing Then
                        If UserID(msg.From) = ExClient.Client().UserId Then
                            isOtherDevice = True
                            If UserID(msg.To) <> ExClient.Client().UserId Then Exit Sub
                        End If
                    End If

                    ' The event Id can hold several message ids joined by commas. For example,
                    ' "m1,m2" marks both messages delivered.
                    Dim msgIDs As String() = xEven.Id.Split(",")
                    SetDeliveredMessage(xArg, msgIDs, messageTable, isOtherDevice, isUpdateToLocaldb)
                ElseIf xEven.Acknowledge Then
                    ' The acknowledging user's name is the room nickname in group chats and rooms.
                    ' In single chats it is the contact's name looked up by user id, and it stays
                    ' empty if the lookup fails.
                    Dim username As String = String.Empty
                    If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                        username = msg.From.Resource
                    ElseIf msg.From IsNot Nothing Then
                        Dim user As LUser = UserCollection.GetUser(UserID(msg.From))
                        If user IsNot Nothing Then
                            username = user.Name
                        End If
                    End If

                    SetAcknowledgementMessage(xArg, xEven.Id, messageTable, CType(msg, Element).HasAttribute("otr"), username, False, isUpdateToLocaldb)
                    ' After the ack is recorded, acks from the user themselves stop here, so only
                    ' other people's acks raise the window and, in the tabbed view, change emoji
                    ' in the tab.
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        If (username = ExClient.Client().Displayname) Then Exit Sub
                    ElseIf (msg.From.User = ExClient.Client().UserId) Then
                        Exit Sub
                    End If

                    ChangeChatWindowState(xArg, msg)

                    If DEFAULTVIEW Then
                        ChangeEmojiMsgToCodeIntab(xArg, msg, False)
                    End If
                ElseIf xEven.Acknowledged Then
                    ' In the Acknowledged branch, status, clickAction and alertRemover start as an
                    ' active sender mark with a click action. They are switched to a receiver mark
                    ' below, depending on who acknowledged.
                    Dim msgIDs As String() = xEven.Id.Split(",")

                    If xEven.Acknowledged Then
                        Dim user As String = String.Empty
                        Dim isUpdateUnread As Boolean = True
                        Dim status As String = "s-active"
                        Dim clickAction As String = "ack-s-status"
                        Dim alertRemover As String = String.Empty
                        Dim sUser As String = String.Empty
                        ' In group chats the acknowledger is the nickname, and it is written to
                        ' the group's acknowledged-user list before IsSenderMessage is called with
                        ' the message id and sUser.
                        If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                            user = msg.From.Resource
                            sUser = user
                            If isUpdateToLocaldb Then
                                Actions.UpdateGroupAcknowledgedUsers(xArg.Key, xEven.Id, msg.From.Resource, messageTable)
                            End If
                            IsSenderMessage(xEven.Id, sUser)
                            ' When the user's own nickname acknowledged, the unread count is
                            ' updated, the ack button is hidden and MessageAcknowledgement is
                            ' refreshed. If sUser then differs from the display name, the status
                            ' becomes "r-inactive" with no click action, and isUpdateUnread is
                            ' cleared so the method stops after the page update.
                            If user = ExClient.Client().Displayname Then
                                ' Update unread message count
                                If isUpdateToLocaldb Then
                                    Actions.UpdateGroupUnreadMessage(xArg.Key, msgIDs, messageTable, False)
                                End If
                                ' Remove acknowledge button
                                webChat.Document.InvokeScript("hideacknowledgementbutton", {xEven.Id})
                                MessageAcknowledgement.UpdateAcknowledgement(Me, xArg, xEven.Id, messageTable, True)
                                If sUser <> ExClient.Client().Displayname Then
                                    If String.IsNullOrEmpty(sUser) Then
                                        sUser = user
                                    End If
                                    isUpdateUnread = False
                                    clickAction = String.Empty
                                    status = "r-inactive"
                                End If
                            ElseIf sUser <> ExClient.Client().Displayname Then
                                isUpdateUnread = False
                                clickAction = String.Empty
                                status = "r-inactive"
                                alertRemover = CStr(ICHAT_DESIGN.GetAckButton(xArg, xEven.Id, messageTable))
                            End If
                        Else
                            ' In single chats, user is always the contact's name. sUser is the
                            ' contact when the ack came from the user's own id, meaning another
                            ' device, and otherwise it is the user. When sUser is the contact, the
                            ' mark becomes "r-active" with no click action.
                            If xArg.ToUser IsNot Nothing Then
                                user = xArg.ToUser.Name
                                If UserID(msg.From) = ExClient.Client().UserId Then
                                    sUser = user
                                Else : sUser = ExClient.Client().Displayname
                                End If
                            End If

                            If sUser <> ExClient.Client().Displayname Then
                                status = "r-active"
                                clickAction = String.Empty
                            End If

                            If isUpdateToLocaldb Then
                                ' The unread count and the acknowledged user are both stored
                                ' against the numeric id taken from the tab key.
                                Actions.UpdateUnreadMessage(UserID(xArg.Key), msgIDs, messageTable, True, True)
                                Actions.UpdateSingleChatAcknowledgedUser(UserID(xArg.Key), xEven.Id, user, messageTable)
                            End If

                            ' Only an ack sent from the user's own id, such as one from another
                            ' device, hides the ack button in this window.
                            If msg.From.User = ExClient.Client().UserId Then
                                ' Remove acknowledge button
                                webChat.Document.InvokeScript("hideacknowledgementbutton", {xEven.Id})
                                MessageAcknowledgement.UpdateAcknowledgement(Me, xArg, xEven.Id, messageTable, True)
                            End If
                        End If

                        ' The status chosen above is inserted first. Then the page switches the
                        ' message's mark from "s-inactive" to "s-active" and adds the acknowledger
                        ' with the current local time.
                        InsertAckStatus(xArg, status, xEven.Id, messageTable, clickAction, alertRemover, sUser)

                        webChat.Document.InvokeScript("updateacknowledgement", {xEven.Id, "s-inactive", "s-active"})
                        webChat.Document.InvokeScript("addackuser", {xEven.Id, user, ToShortDateTimeFormat(Now)})

                        If Not isUpdateUnread Then Exit Sub
                    End If
                ElseIf xEven.Displayed Then
                    ' Seen receipts that carry this client's own session id are ignored, because
                    ' they were produced by this session.
                    Dim sessionid As String = CType(msg, Element).GetAttribute("sessionid")
                    If Not String.IsNullOrEmpty(sessionid) Then
                        If sessionid = ExClient.Client().SessionID Then Exit Sub
                    End If


                    ' The unread state is refreshed, the listed ids are marked seen and the orange
                    ' highlight is cleared from the recent list for this chat.
                    Dim msgIDs As String() = xEven.Id.Split(",")
                    UpdateUnreadMessage(xArg, messageTable, isUpdateToLocaldb)
                    SetSeenMessage(xArg, msgIDs, messageTable, False, "")
                    frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)

                    ' In the tabbed view, a background tab gets the inactive colour when a group
                    ' chat is seen, or when a single chat is seen from the user's own id.
                    If DEFAULTVIEW AndAlso ICHAT_TABS.IsTabExists AndAlso ICHAT_TABS.GetActiveChatKey <> xArg.Key Then
                        If (xArg.MessageType = MessageType.Message AndAlso UserID(msg.From) = ExClient.Client().UserId) OrElse
                            (xArg.MessageType = MessageType.GroupChat) Then
                            ICHAT_TABS.ChangeToInActiveTabColor(xArg.Key)
                        End If
                    End If

                    ' A seen receipt from the user's own id, such as from another device, removes
                    ' the chat from UnreadMessageCollection. In the tabbed view it also removes
                    ' the chat from TitlebarChatCount and updates the taskbar title.
                    If msg.From IsNot Nothing AndAlso UserID(msg.From) = CStr(ExClient.Client().UserId) Then
                        If UnreadMessageCollection.CheckUserExists(xArg.Key) Then
                            UnreadMessageCollection.Remove(xArg.Key)
                            If DEFAULTVIEW AndAlso TitlebarChatCount.CheckUserExists(xArg.Key) Then
                                TitlebarChatCount.ReplaceUser(xArg.Key)
                                frmMain.ChangeTitleInTaskBar(False)
                            End If
                        End If
                    End If
                ElseIf xEven.Reacted OrElse xEven.Voted Then
                    ' The reacting user is the room nickname in group chats. In single chats it is
                    ' the user's own display name when the packet came from the user's id, and
                    ' otherwise the contact's name. It stays Nothing when a single chat has no
                    ' ToUser.
                    Dim reactedUser As String
                    If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                        reactedUser = msg.From.Resource
                    Else
                        If xArg.ToUser IsNot Nothing Then
                            reactedUser = xArg.ToUser.Name
                            If UserID(msg.From) = ExClient.Client().UserId Then
                                reactedUser = ExClient.Client().Displayname
                            Else
                                reactedUser = xArg.ToUser.Name
                            End If
                        End If
                    End If
                    ' Without a "dt" attribute, reactDate keeps the default Date (year 1), so
                    ' BuildReactedUsersInMemory stamps the entry with the current time instead.
                    Dim reactDate As Date
                    If CType(msg, OM.Packet.protocol.Element).HasAttribute("dt") Then reactDate = StringHelper.UTCFormatDate(CType(msg, OM.Packet.protocol.Element).GetAttribute("dt")).ToLocalTime
                    Dim dbReactedUsers As String
                    ' Votes always go through Actions.UpdateVoteMessageUsers, using the "vm"
                    ' attribute. Reactions use the "rm" attribute and are rebuilt from the page's
                    ' current list when CHATLOG_SAVE is off, or from the local store when it is
                    ' on.
                    If xEven.Voted Then
                        dbReactedUsers = Actions.UpdateVoteMessageUsers(xEven.Id, CType(msg, OM.Packet.protocol.Element).GetAttribute("vm"), reactedUser, 0, messageTable, reactDate, isUpdateToLocaldb)
                        UpdateVoteMessage(xArg, xEven.Id, dbReactedUsers)
                    Else
                        If Not CHATLOG_SAVE Then
                            Dim existingUsers = GetReactedUsersFromHtml(xEven.Id)
                            dbReactedUsers = BuildReactedUsersInMemory(existingUsers, reactedUser, CType(msg, Element).GetAttribute("rm"), reactDate)
                        Else
                            dbReactedUsers = Actions.UpdateReactMessageUsers(xEven.Id, CType(msg, OM.Packet.protocol.Element).GetAttribute("rm"), reactedUser, 0, messageTable, reactDate, isUpdateToLocaldb)
                        End If
                        UpdateReactMessage(xArg, xEven.Id, dbReactedUsers)
                    End If

                    ' NewMessageExists marks the chat as having unseen activity. Its negation is
                    ' passed below as the "already seen" flag for the recent tab and the
                    ' notification.
                    If Not IsActiveWindowAndChat(xArg) Then
                        xArg.NewMessageExists = True
                    End If
                    Dim updated As Boolean
                    Dim reactMessage As String
                    If xEven.Voted Then
                        reactMessage = CType(msg, OM.Packet.protocol.Element).GetAttribute("vm")
                        updated = Actions.SetVoteMessageInRecentTab(messageTable, xArg.Key, xEven.Id, reactedUser, reactMessage, Not xArg.NewMessageExists, xArg.IsGroupChat, xArg.IsChatRoom)
                    Else
                        reactMessage = CType(msg, OM.Packet.protocol.Element).GetAttribute("rm")
                        updated = Actions.SetReactMessageInRecentTab(messageTable, xArg.Key, xEven.Id, reactedUser, reactMessage, Not xArg.NewMessageExists, xArg.IsGroupChat, xArg.IsChatRoom)
                    End If

                    ' Only a reaction or vote that changed the recent tab and came from someone
                    ' else raises the window, scrolls to the message without taking focus and
                    ' shows the reaction notification.
                    If updated AndAlso reactedUser <> ExClient.Client().Displayname Then
                        ChangeChatWindowState(xArg, msg)

                        If DEFAULTVIEW Then
                            ChangeEmojiMsgToCodeIntab(xArg, msg, False)
                        End If

                        SelectMessageWithoutFocus(xArg, xEven.Id)
                        ShowReactNotify(xArg, xEven.Id, reactedUser, reactMessage, messageTable, Not xArg.NewMessageExists, xEven.Voted)
                    End If
                End If

            ElseIf msg.Subject IsNot Nothing Then
                SetGroupChatTitle(xArg, msg)
            Else
                ' No body, seal, event or subject is left, so the packet is treated as a chat
                ' status such as typing. In single chats, statuses from the user's own id are
                ' ignored and the contact's name is used. In group chats the sender's nickname is
                ' used, and the user's own nickname is ignored.
                Dim chatStatusUser As String = String.Empty
                Select Case msg.Type
                    Case MessageType.Message, MessageType.File
                        If UserID(msg.From) = ExClient.Client().UserId Then Exit Sub
                        chatStatusUser = xArg.ToUser.Name

                        BeginInvokeUpdateUnreadMessage()
                    Case MessageType.GroupChat
                        chatStatusUser = msg.From.Resource
                        If chatStatusUser = ExClient.Client().Displayname Then Exit Sub
                End Select
                If Not String.IsNullOrEmpty(chatStatusUser) Then
                    If chatStatusUser.Equals(ExClient.Client().Displayname) Then Exit Sub
                    ' The status shows inside the chat in the non-tabbed view or when this tab is
                    ' active. Otherwise it shows in the recent tab, but only when that tab is
                    ' selected and the filter grid is hidden.
                    If Not DEFAULTVIEW OrElse ICHAT_TABS.GetActiveChatKey = xArg.Key Then
                        ShowChatStatus(xArg, chatStatusUser, msg.Type, CType(msg, Element).HasAttribute("mobile"))
                    ElseIf RECENT_TAB_SELECTED Then
                        If Not frmUsers.dgvFilterUsers.Visible Then
                            ShowTypingmsginRecentTab(xArg, chatStatusUser, msg.Type, CType(msg, Element).HasAttribute("mobile"), True)
                        End If
                    End If
                End If
            End If
            Exit Sub
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the reaction markup for one message from the full reacted-user string and replaces
    ''' it in the page. An empty message id does nothing.
    ''' </summary>
    Public Sub UpdateReactMessage(xArg As ExtendsChatArgs, messageID As String, reactedUsers As String)
        Try
            If String.IsNullOrEmpty(messageID) Then Return

            Dim reactedEmojiHtml As String = BrowserHelper.GetReactedEmojiHtml(messageID, False, reactedUsers, True)
            webChat.Document.InvokeScript("updatereactmessage", {messageID, reactedEmojiHtml})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the reacted-user string the page currently holds for a message through the
    ''' "getreactedusers" script. It returns an empty string if the script returns Nothing or
    ''' throws.
    ''' </summary>
    Public Function GetReactedUsersFromHtml(messageID As String) As String
        Try
            Dim isReactExists As Object = webChat.Document.InvokeScript("getreactedusers", {
                                                                      messageID
            })
            If isReactExists IsNot Nothing Then
                Return isReactExists.ToString()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Keeps at most one reaction per user in a ";"-separated list of "name||reaction||yyyy-MM-dd
    ''' HH:mm:ss" entries. The user's old entry is removed, and the new one is put first unless
    ''' reactMessage is empty, which only removes it. For example, "Bob||a||T1;Ann||b||T2" with Ann
    ''' reacting "c" gives "Ann||c||T3;Bob||a||T1", and with an empty reaction it gives
    ''' "Bob||a||T1".
    ''' </summary>
    Public Function BuildReactedUsersInMemory(existingReactedUsers As String, displayName As String, reactMessage As String, reactDate As Date) As String
        Try
            Dim reactedUsers As String = If(existingReactedUsers, String.Empty)
            ' The invariant culture and escaped separators keep the stamp's format the same
            ' whatever the machine's regional settings are.
            Dim reactedDate As String = Now.ToString("yyyy\-MM\-dd HH\:mm\:ss", CultureInfo.InvariantCulture)
            If reactDate.Year > 1900 Then reactedDate = reactDate.ToString("yyyy\-MM\-dd HH\:mm\:ss", CultureInfo.InvariantCulture)

            If Not String.IsNullOrEmpty(reactedUsers) Then
                Dim users As String() = reactedUsers.Split(";")
                ' The match is on the name followed by "||", so a user named "Ann" does not remove
                ' an entry for "Anna".
                If users.Where(Function(u)
                                   Return u.StartsWith(displayName & "||")
                               End Function).Count > 0 Then
                    users = users.Where(Function(u)
                                            Return Not u.StartsWith(displayName & "||")
                                        End Function).ToArray()
                    reactedUsers = String.Join(";", users)
                End If
            End If

            If Not String.IsNullOrEmpty(reactMessage) Then
                reactedUsers = String.Format("{0}||{1}||{2};{3}", displayName, reactMessage, reactedDate, reactedUsers)
            End If

            ' With an empty starting list, the format leaves a trailing ";", for example
            ' "Ann||c||T3;", which is trimmed here.
            If reactedUsers.EndsWith(";") Then reactedUsers = reactedUsers.Substring(0, reactedUsers.Length - 1)
            Return reactedUsers
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Sends the poll's vote text and emoji to the page for one message. With an empty voter list,
    ''' empty strings are sent and BrowserHelper.GetVotedPollCount is not called.
    ''' </summary>
    Public Sub UpdateVoteMessage(xArg As ExtendsChatArgs, messageID As String, votedUsers As String)
        Try
            Dim votedEmoji As String = String.Empty
            Dim votedPercent As String = String.Empty
            If Not String.IsNullOrEmpty(votedUsers) Then votedPercent = BrowserHelper.GetVotedPollCount(votedUsers, votedEmoji)
            webChat.Document.InvokeScript("updatepollvote", {messageID, votedPercent, votedEmoji})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scrolls the page to the element "c_" plus the message id in this chat's view, without moving
    ''' keyboard focus.
    ''' </summary>
    Private Sub SelectMessageWithoutFocus(xArg As ExtendsChatArgs, messageID As String)
        Try
            webChat.Document.InvokeScript("scrolltoelement", New String() {
                                        String.Format("c_{0}", messageID), xArg.Key, 1, "", "", 1})


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies only to messages that carry a "Title" tag. It sets the window and label text, marks
    ''' the chat as an API group chat and uses "&lt;pluginid&gt;.png" as the chat's image name.
    ''' </summary>
    Public Sub SetGroupChatTitle(xArg As ExtendsChatArgs, msg As client.Message)
        Try
            Dim isTitle = CType(msg, Element).GetTag("Title")
            If isTitle Is Nothing Then Exit Sub

            Dim pluginID As String = CType(msg, Element).GetAttribute("pluginid")
            Dim imgName As String = String.Format("{0}.png", pluginID)
            Me.Text = CType(msg, Element).GetTag("Title")
            lblTitle.Text = Me.Text
            xArg.IsAPIGroupChat = True

            ' Set group chat subject
            If msg.Subject IsNot Nothing AndAlso Not String.IsNullOrEmpty(msg.Subject) Then
                ' If a subject element for this chat already exists, the method returns at once,
                ' which also skips the photo and tab-title updates below.
                Dim ele As HtmlElement = webChat.Document.Body.Document.GetElementById(String.Format("subject_{0}", xArg.Key))
                If ele IsNot Nothing Then
                    Exit Sub
                End If

                ' The subject is HTML-encoded before the newline and URL conversions, so the
                ' markup those conversions add is not escaped.
                Dim subjectHtml As String = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", System.Net.WebUtility.HtmlEncode(msg.Subject), xArg.Key)
                subjectHtml = StringHelper.ReplaceNewlineToBR(subjectHtml)
                subjectHtml = Pathing.ConvertUrl(subjectHtml)
                InsertHtml(xArg.Key, subjectHtml)

                ' Save group chat subject
                Dim msgTime As Date = Now
                ' The subject's log time is the packet's UTC "dt" converted to local time, or the
                ' current time when "dt" is absent.
                If CType(msg, Element).HasAttribute("dt") Then
                    msgTime = StringHelper.UTCFormatDate(CType(msg, Element).GetAttribute("dt")).ToLocalTime()
                End If
                Actions.SaveLog(msgTime, String.Empty, xArg.Key, msg.Subject, msg.Id, xArg.IsChatRoom, String.Empty, False, False, String.Empty, String.Empty, imgName, String.Empty, True, False, True, False, False, String.Empty, False, False, False, String.Empty)
            End If

            Dim imageFull As String = Nothing
            ' An attached photo is written as a PNG into TEMP_PATH under the plugin-id name,
            ' replacing any earlier file, and then loaded into the recent tab.
            If CType(msg, Element).SelectSingleElement(GetType(OM.Packet.protocol.iq.Photo)) IsNot Nothing Then
                Application.DoEvents()
                Dim photoElement As OM.Packet.protocol.iq.Photo = CType(CType(msg, Element).SelectSingleElement(GetType(OM.Packet.protocol.iq.Photo)), OM.Packet.protocol.iq.Photo)

                imageFull = System.IO.Path.Combine(TEMP_PATH, System.IO.Path.GetFileName(imgName))
                Func.DeleteFile(imageFull)
                photoElement.Image.Save(imageFull, System.Drawing.Imaging.ImageFormat.Png)

                frmUsers.ChangeImageInRecentTab(xArg.Key, ImageFromFile(imageFull))
            End If

            ' In the tabbed view the tab's title and image are updated as well. imageFull is
            ' Nothing when the packet had no photo.
            If DEFAULTVIEW Then ICHAT_TABS.ChangeTabTitleAndImage(xArg.Key, Me.Text, imageFull)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    Public Function ReplaceEmojiToCode(htm As String) As String
        Return Actions.ReplaceEmojiToCode(htm)
    End Function

    ''' <summary>
    ''' With no content argument, the text box text is sent, with emoji codes turned into Unicode on
    ''' systems other than Windows 10. Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub Send(Optional content As String = "", Optional replyID As String = "", Optional isTableMessage As Boolean = False)

        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub

            txtSend.ClearUndo()
            CheckNewMessageExists()

            Dim message As New OM.Packet.protocol.client.Message
            message.Type = xArg.MessageType
            If content.Equals("") Then
                content = txtSend.Text
                If Not IS_WINDOWS_10 Then content = StringHelper.ReplaceEmojiCodeToUniCode(content)
            End If
            message.Body = content

            ' A leading "!!" with no other reply context becomes reply id "6". For example, "  !!
            ' hello" is sent as "hello" with rid "6", and the body is rebuilt by
            ' GetReplyJsonMessage below.
            If String.IsNullOrEmpty(replyID) AndAlso _replyControl Is Nothing AndAlso Not isTableMessage Then
                Dim trimContent As String = content.TrimStart
                If trimContent.StartsWith("!!") Then
                    content = trimContent.Substring(2).TrimStart
                    replyID = "6"
                End If
            End If

            If Not String.IsNullOrEmpty(replyID) Then
                If _replyControl IsNot Nothing Then
                    ' With a reply control, reply id "101" sends the control's file with the text,
                    ' through SendDropFile, instead of sending a message.
                    If replyID = "101" Then
                        txtSend.Text = String.Empty
                        content = StringHelper.ReplaceMessageForSend(content)
                        SendDropFile(_replyControl.FileFullPath, content, xArg)
                        Exit Sub
                    ElseIf _replyControl.IsLeave Then
                        txtSend.Text = String.Empty
                        message.Body = content
                        Select Case replyID
                            Case "3", "popup"
                                message.Body = CStr(webChat.Document.InvokeScript("getquickleavedetails", {xArg.Key}))
                                RemoveQuickLeave(xArg)
                                If replyID = "popup" Then
                                    HideReplyMessage(True)
                                    SetSendFocus(False)
                                Else
                                    Select Case content.ToLower()
                                        Case "y", "yes"
                                        Case Else
                                            Exit Sub
                                    End Select
                                End If
                        End Select

                        TryCast(message, OM.Packet.protocol.Element).SetAttribute("Q", replyID)
                        TryCast(message, OM.Packet.protocol.Element).SetAttribute("quickleave", 1)
                        TryCast(message, OM.Packet.protocol.XElement).To = GetSendToKey(xArg)
                        PluginServices.SendMessageToPlugin("Meeting", message)
                        Exit Sub
                    End If
                End If

                ' Any other reply id is stored as the "rid" attribute, and the body becomes the
                ' reply JSON built from the content, except for id "4", which keeps the plain
                ' text.
                CType(message, OM.Packet.protocol.Element).SetAttribute("rid", replyID)

                If Not replyID = "4" Then
                    message.Body = GetReplyJsonMessage(content)
                End If
            End If
            ' Empty content is not sent, except for reply id "3", whose body was set elsewhere.
            If String.IsNullOrEmpty(content) AndAlso replyID <> "3" Then Exit Sub

            Send(message, isTableMessage, xArg)
            ' Processing the message from local user
            If frmMain.GetServerDisconnect OrElse ExClient.Client().IsPeerClient Then
                If xArg.IsChatRoom Then
                    CType(message, OM.Packet.protocol.XElement).Swap()
                    IncomingMessage(xArg, message, False, False)
                End If
            End If

            ' After a reply-id "3" send outside chat rooms, the reply control's file is shared on
            ' the drive with the recipients, unless its path contains "conference.".
            If Not xArg.IsChatRoom AndAlso replyID = "3" AndAlso Not _replyControl.FileFullPath.Contains("conference.") Then
                If xArg.IsGroupChat Then
                    Dim userCount As Long = 0
                    ' GetGroupChatUsers gives the member names for this group; when it returns
                    ' Nothing, no sharing is done.
                    Dim offlineList = ICHAT_TABS.GetGroupChatUsers(Me, xArg, userCount)
                    If offlineList Is Nothing Then Exit Sub

                    Dim users() As UserInfo = UserCollection.GetUsers()
                    ' Names from that list are matched to known users and turned into user ids,
                    ' ordered by name. The share is made only if at least one id matched.
                    Dim usersList() As Long = (From us As OM.User.UserInfo In users.OrderBy(Function(u) u.Name)
                                            Where offlineList.Contains(us.Name)).Select(Function(u) u.UserId).ToArray

                    If usersList.Count > 0 Then DriveActions.AddDriveSharedUser(Modcommon.ConvertToDriveFileKey(_replyControl.FileFullPath), usersList)
                Else
                    ' In a single chat the file is shared only with the contact whose id comes
                    ' from the send-to key.
                    DriveActions.AddDriveSharedUser(Modcommon.ConvertToDriveFileKey(_replyControl.FileFullPath), New Long() {UserID(GetSendToKey(xArg))})
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region




End Class
