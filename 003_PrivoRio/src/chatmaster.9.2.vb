Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Globalization
Imports OM.Plugin
Imports OM.File.DriveActions
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports OM.Common
Imports OM.Common.Func
Imports OM.Common.Pathing
Imports OM.Snip
Imports System.Data.Entity
Imports OM.OMDB
Imports System.Threading.Tasks
Imports OM.Client
Imports OM.File
Imports OM.Common.StringHelper
Imports OM.User
Imports OM.Packet


Partial Public Class ChatMaster
    Inherits Details

#Region "Variables"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Handles one received message by its shape, checking in order: a body is rendered and may
    ''' trigger an alert; an "se" attribute sets the seal state; an x.Event element updates
    ''' delivery, acknowledgement, seen, reaction or vote state; a subject sets the group title;
    ''' anything else is shown as a chat status such as typing. Any exception is logged and
    ''' swallowed, so the message is simply dropped from that point on.
    ''' </summary>
    Public Sub ProcessNewMessage(msg As protocol.client.Message)
        Try
            Dim msgDetails As MessageTypeDetails = Actions.GetMessageTypeDetails(msg)
            ' The tab arguments are looked up by the key derived from the message, so one handler
            ' serves every open conversation.
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(msgDetails.Key)
            Dim displayname As String
            Dim isSelfUserid As Boolean
            Dim eventTime As Date
            Dim ishtml As Boolean = msg.HasAttribute("task")

            ' With no arguments for this key there is no tab to render into, so every kind of
            ' message for that conversation, status events included, is ignored.
            If xArg Is Nothing Then
                Return
            End If

            If msg.Body IsNot Nothing Then
                ' Any active search in the conversation is cleared before the new message is
                ' added.
                xArg.ClearSearchMessage()
                Dim rid As String

                ' Only chat and normal messages go through the own-account check, so groupchat
                ' messages from the user's own account take the incoming path below.
                If msg.Type = protocol.client.MessageType.chat OrElse msg.Type = protocol.client.MessageType.normal Then
                    'Messages sent by the user from other devices are shown as outgoing messages.
                    'Html messages (sent e.g. when a message is deleted from another device) are still processed as incoming.
                    If msg.From.Bare.ToString = Client().UserKey AndAlso
                       Not ishtml Then
                        ' The message is shown as outgoing, and the Return below skips all alert
                        ' logic, because the user wrote it on another device.
                        OutgoingMessage(xArg, msg, True)

                        ' A key equal to the user's own key is the conversation with oneself;
                        ' there, and only when rid is "5", the window state is still changed.
                        If xArg.Key = Client().UserKey Then
                            If msg.HasAttribute("rid") Then
                                rid = msg.GetAttribute("rid")

                                If rid = "5" Then
                                    ChangeChatWindowState(xArg, msg)
                                End If
                            End If
                        End If

                        Return
                    End If
                End If

                ' Every other body message is rendered as incoming here, before any filter, so the
                ' checks below only decide whether to alert and never whether to display.
                IncomingMessage(xArg, msg, True, False)

                ' A message flagged by CheckEscapeMessage stays displayed but raises no alert or
                ' window-state change.
                If Actions.CheckEscapeMessage(msg.Body) Then Return

                Dim notifyApiMessage As Boolean = Actions.IsAPINotify(msg)
                Dim isAlertMessage As Boolean = Actions.IsAPIAlert(msg)
                Dim escapeNotification As Boolean = False

                ' A call message whose canceller is this user produces no alert, because the user
                ' caused the cancel.
                If msg.HasAttribute("call") AndAlso
                    msg.HasAttribute("canceller") Then
                    Dim canceller As String = msg.GetAttribute("canceller")

                    If canceller = Client().UserKey Then
                        escapeNotification = True
                    End If
                End If

                If escapeNotification Then
                    Return
                End If

                ' API notify messages alert only when they are alerts, the tab allows
                ' notifications, it is not snoozed and notifications are not paused. Other
                ' messages that are muted, snoozed or paused still alert if the body contains the
                ' user's display name, ignoring case. For example, with the display name "alex",
                ' the body "Hi Alex" passes a muted tab.
                If notifyApiMessage Then
                    If Not isAlertMessage Then
                        Return
                    ElseIf Not xArg.IsNotification Then
                        Return
                    ElseIf xArg.IsSnooze Then
                        Return
                    ElseIf IS_PAUSE_NOTIFY Then
                        Return
                    End If
                ElseIf Not xArg.IsNotification OrElse xArg.IsSnooze OrElse IS_PAUSE_NOTIFY Then
                    If Not msg.Body.Contains(Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                        Return
                    End If
                End If

                ' The window state is changed by default. For groupchat it is kept unchanged when
                ' the message is from the user's own bare address, when the nickname equals the
                ' display name, or when it carries a delay element.
                Dim changeStateCheck As Boolean = True

                Select Case xArg.MessageType
                    Case protocol.client.MessageType.groupchat
                        Dim resource As String = String.Empty

                        If msg.From IsNot Nothing Then
                            resource = msg.From.Resource

                            If msg.From.Bare = Client().UserKey Then
                                changeStateCheck = False
                            End If
                        End If

                        ' A null resource is turned into an empty string so that the Equals call
                        ' below cannot throw.
                        If resource Is Nothing Then
                            resource = String.Empty
                        End If

                        ' This nickname comparison is case-sensitive, unlike the case-insensitive
                        ' mention check on the body above.
                        If resource.Equals(Client().Displayname) Then
                            changeStateCheck = False
                        ElseIf changeStateCheck Then
                            If msg.SelectSingleElement("delay") IsNot Nothing Then
                                changeStateCheck = False
                            End If
                        End If
                End Select

                ' The tab or window state is only changed while the client reports itself active.
                If Client().IsActive Then
                    If changeStateCheck Then
                        ChangeChatWindowState(xArg, msg)
                    End If
                End If
            ElseIf msg.HasAttribute("se") Then
                ' Only the exact value "1" seals the conversation; any other value unseals it. The
                ' sender flag compares the user id in From with the user's own id.
                Dim sealed As Boolean = (msg.GetAttribute("se").Equals("1"))
                Dim isMessageSender As Boolean = (UserID(msg.From).Equals(Client().UserId))

                SetSeal(xArg, sealed, isMessageSender)
            ElseIf msg.SelectSingleElement(GetType(protocol.x.Event)) IsNot Nothing Then
                Dim x As protocol.x.Event

                x = msg.SelectSingleElement(GetType(protocol.x.Event))

                Dim tableName As String = msg.GetAttribute("mtable")
                ' The presence of "saveddb" means the state is already stored. In that case the
                ' calls below update only the page and skip the local database writes.
                Dim updateInLocalDb As Boolean = Not msg.HasAttribute("saveddb")

                If x.Offline Then
                    SetNondeliveredMessage(xArg, x.Id)
                ElseIf x.ServerDelivered Then
                    SetServerDeliveredMessage(xArg, x.Id, tableName, msg.HasAttribute("error"), updateInLocalDb)
                ElseIf x.Delivered Then
                    ' A delivery receipt from the user's own account is flagged as self. It is
                    ' ignored unless it is also addressed to the user's own id.
                    If msg.From IsNot Nothing AndAlso
                        UserID(msg.From) = Client().UserID Then
                        isSelfUserid = True

                        If UserID(msg.To) <> Client().UserID Then
                            Return
                        End If
                    End If

                    ' The event id can list several message ids. For example, "a1,b2" becomes
                    ' {"a1","b2"}; no trimming is done, so spaces stay in the ids.
                    Dim ids As String() = x.Id.Split(","c)
                    SetDeliveredMessage(xArg, ids, tableName,
                                        isSelfUserid, updateInLocalDb)
                ElseIf x.Acknowledge Then
                    ' The acknowledger's name is the room nickname in rooms and groups. In
                    ' one-to-one chats it comes from UserCollection and stays empty when the
                    ' sender is unknown.
                    Dim ackDisplayName As String = String.Empty

                    If xArg.IsChatRoom OrElse
                    xArg.IsGroupChat Then
                        ackDisplayName = msg.From.Resource
                    Else
                        If msg.From IsNot Nothing Then
                            Dim user As LUser

                            user = UserCollection.GetUser(UserID(msg.From))

                            If user IsNot Nothing Then
                                ackDisplayName = user.Name
                            End If
                        End If
                    End If

                    ' The acknowledgement is recorded before the self checks below, so the user's
                    ' own acknowledgements still update the message, while the window-state change
                    ' and emoji conversion are skipped for them.
                    SetAcknowledgementMessage(xArg, x.Id, tableName, msg.HasAttribute("otr"), ackDisplayName, False, updateInLocalDb)

                    If xArg.IsChatRoom OrElse
                        xArg.IsGroupChat Then
                        If ackDisplayName = Client().Displayname Then Return
                    Else
                        If msg.From.User = Client().UserId Then Return
                    End If

                    ChangeChatWindowState(xArg, msg)

                    If DEFAULTVIEW Then
                        ChangeEmojiMsgToCodeIntab(xArg, msg, False)
                    End If
                ElseIf x.Acknowledged Then
                    Dim ids As String() = x.Id.Split(","c)

                    If x.Acknowledged Then
                        ' The defaults describe the sender's view: "s-active", the "ack-s-status"
                        ' attribute and the sender flag set. The branches below switch to the
                        ' receiver classes "r-inactive" or "r-active" when the acknowledging user
                        ' differs from the display name.
                        Dim ackDisplayName As String = String.Empty
                        Dim isMessageSender As Boolean = True
                        Dim statusClass As String = "s-active"
                        Dim statusAttr As String = "ack-s-status"
                        Dim ackButton As String = String.Empty
                        Dim currentUser As String = String.Empty

                        ' In rooms and groups the acknowledger is the nickname in the message
                        ' resource. Group acknowledged users are only written to the database when
                        ' updateInLocalDb is set.
                        If xArg.IsChatRoom OrElse
                            xArg.IsGroupChat Then
                            ackDisplayName = msg.From.Resource

                            currentUser = ackDisplayName

                            If updateInLocalDb Then
                                Actions.UpdateGroupAcknowledgedUsers(xArg.Key, x.Id, msg.From.Resource, tableName)
                            End If

                            IsSenderMessage(x.Id, currentUser)

                            ' When the user's own nickname acknowledged, the group unread flags
                            ' are cleared, the page's acknowledgement button is hidden and the
                            ' acknowledgement record is updated.
                            If ackDisplayName = Client().Displayname Then
                                If updateInLocalDb Then
                                    Actions.UpdateGroupUnreadMessage(xArg.Key, ids, tableName, False)
                                End If

                                webChat.Document.InvokeScript("hideacknowledgementbutton", {x.Id})
                                MessageAcknowledgement.UpdateAcknowledgement(Me, xArg, x.Id, tableName, True)

                                If currentUser <> Client().Displayname Then
                                    If String.IsNullOrEmpty(currentUser) Then
                                        currentUser = ackDisplayName
                                    End If

                                    isMessageSender = False
                                    statusAttr = String.Empty
                                    statusClass = "r-inactive"
                                End If
                            Else
                                ' When another member acknowledged, this client shows the receiver
                                ' status and gets its own acknowledgement button built by
                                ' ICHAT_DESIGN.
                                If currentUser <> Client().Displayname Then
                                    isMessageSender = False
                                    statusAttr = String.Empty
                                    statusClass = "r-inactive"
                                    ackButton = ICHAT_DESIGN.GetAckButton(xArg, x.Id, tableName)
                                End If
                            End If
                        Else
                            ' In one-to-one chats the name is the peer's. currentUser becomes the
                            ' peer's name when the receipt came from the user's own account, and
                            ' the user's display name otherwise. Only the first case differs from
                            ' the display name and gives "r-active".
                            If xArg.ToUser IsNot Nothing Then
                                ackDisplayName = xArg.ToUser.Name

                                If UserID(msg.From) = Client().UserId Then
                                    currentUser = ackDisplayName
                                Else
                                    currentUser = Client().Displayname
                                End If
                            End If

                            If currentUser <> Client().Displayname Then
                                statusClass = "r-active"
                                statusAttr = String.Empty
                            End If

                            If updateInLocalDb Then
                                ' Database updates are keyed by the user id derived from the
                                ' conversation key, not by the sender of the receipt.
                                Actions.UpdateUnreadMessage(UserID(xArg.Key), ids, tableName, True, True)
                                Actions.UpdateSingleChatAcknowledgedUser(UserID(xArg.Key), x.Id, ackDisplayName, tableName)
                            End If


                            If msg.From.User = Client().UserId Then
                                'This is executed for sender, hide the acknowledgement button for sender
                                webChat.Document.InvokeScript("hideacknowledgementbutton", {x.Id})

                                MessageAcknowledgement.UpdateAcknowledgement(Me, xArg, x.Id, tableName, True)
                            End If
                        End If

                        ' The status row is inserted first. The two script calls then switch the
                        ' marker class from "s-inactive" to "s-active" and append the
                        ' acknowledger, stamped with the local time of receipt rather than any
                        ' time in the message.
                        InsertAckStatus(xArg, statusClass, x.Id, tableName, statusAttr, ackButton, currentUser)

                        'When you receive acknowledge message then update the acknowledge user
                        webChat.Document.InvokeScript("updateacknowledgement", {x.Id, "s-inactive", "s-active"})
                        webChat.Document.InvokeScript("addackuser", {x.Id, ackDisplayName, ToShortDateTimeFormat(Now)})

                        If Not isMessageSender Then Return
                    End If
                ElseIf x.Displayed Then
                    ' A seen receipt whose sessionid equals this client's session was produced
                    ' here, so it is skipped. A receipt with no sessionid is processed.
                    Dim sessionid As String = msg.GetAttribute("sessionid")

                    If Not String.IsNullOrEmpty(sessionid) AndAlso sessionid = Client().SessionID Then Return

                    ' Seen receipts can also list several comma-separated ids. The unread state is
                    ' updated before the messages are marked seen and the orange recent-tab
                    ' highlight is cleared.
                    Dim ids As String() = x.Id.Split(","c)

                    UpdateUnreadMessage(xArg, tableName, updateInLocalDb)

                    SetSeenMessage(xArg, ids, tableName, False, "")
                    frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)


                    ' In tabbed view a background tab is recoloured as inactive. AndAlso binds
                    ' tighter than OrElse, so this happens for a chat only when the user's own
                    ' account read it, and for any groupchat whoever read it.
                    If DEFAULTVIEW Then
                        If ICHAT_TABS.IsTabExists AndAlso
                        ICHAT_TABS.GetActiveChatKey <> xArg.Key Then
                            If xArg.MessageType = protocol.client.MessageType.chat AndAlso
                            UserID(msg.From) = Client().UserId OrElse xArg.MessageType = protocol.client.MessageType.groupchat Then
                                ICHAT_TABS.ChangeToInActiveTabColor(xArg.Key)
                            End If
                        End If
                    End If

                    ' When the user's own account read the conversation on another device, it is
                    ' removed from the unread collection, and in tabbed view its title bar count
                    ' is replaced and the taskbar title is refreshed.
                    If msg.From IsNot Nothing AndAlso
                        UserID(msg.From) = Client().UserId Then
                        If UnreadMessageCollection.CheckUserExists(xArg.Key) Then
                            UnreadMessageCollection.Remove(xArg.Key)

                            If DEFAULTVIEW Then
                                If TitlebarChatCount.CheckUserExists(xArg.Key) Then
                                    TitlebarChatCount.ReplaceUser(xArg.Key)
                                    frmMain.ChangeTitleInTaskBar(False)
                                End If
                            End If
                        End If
                    End If
                ElseIf x.Reacted OrElse
                    x.Voted Then
                    ' The reactor's name is the nickname in rooms and groups. In one-to-one chats
                    ' it is the user's own name when the reaction came from the user's own id and
                    ' the peer's name otherwise. It stays unassigned when ToUser is Nothing.
                    If xArg.IsChatRoom OrElse
                    xArg.IsGroupChat Then
                        displayname = msg.From.Resource
                    Else
                        If xArg.ToUser IsNot Nothing Then
                            displayname = xArg.ToUser.Name

                            If UserID(msg.From) = Client().UserId Then
                                displayname = Client().Displayname
                            Else
                                displayname = xArg.ToUser.Name
                            End If
                        End If
                    End If

                    ' Without a "dt" attribute, eventTime keeps the default Date of year 1.
                    ' BuildReactedUsersInMemory then falls back to the current time.
                    If msg.HasAttribute("dt") Then
                        eventTime = UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                    End If


                    Dim votedUsers As String, reactMessage As String
                    Dim addedMessage As Boolean

                    ' Votes always go through Actions.UpdateVoteMessageUsers. Reactions do too
                    ' when CHATLOG_SAVE is on; otherwise they are merged with the reacted-user
                    ' string read back from the page.
                    If x.Voted Then
                        votedUsers = Actions.UpdateVoteMessageUsers(x.Id, msg.GetAttribute("vm"), displayname, 0, tableName, eventTime, updateInLocalDb)
                        UpdateVoteMessage(xArg, x.Id, votedUsers)
                    Else
                        If Not CHATLOG_SAVE Then
                            Dim existingReactedUsers As String = GetReactedUsersFromHtml(x.Id)
                            votedUsers = BuildReactedUsersInMemory(existingReactedUsers, displayname, msg.GetAttribute("rm"), eventTime)
                        Else
                            votedUsers = Actions.UpdateReactMessageUsers(x.Id, msg.GetAttribute("rm"), displayname, 0, tableName, eventTime, updateInLocalDb)
                        End If

                        UpdateReactMessage(xArg, x.Id, votedUsers)
                    End If

                    ' NewMessageExists is only ever set here, never cleared. Its negation is
                    ' passed below, so an inactive window or chat records the reaction in the
                    ' recent tab as not yet seen.
                    If Not IsActiveWindowAndChat(xArg) Then
                        xArg.NewMessageExists = True
                    End If

                    If x.Voted Then
                        reactMessage = msg.GetAttribute("vm")
                        addedMessage = Actions.SetVoteMessageInRecentTab(tableName, xArg.Key, x.Id, displayname, reactMessage, Not xArg.NewMessageExists, xArg.IsGroupChat, xArg.IsChatRoom)
                    Else
                        reactMessage = msg.GetAttribute("rm")
                        addedMessage = Actions.SetReactMessageInRecentTab(tableName, xArg.Key, x.Id, displayname, reactMessage, Not xArg.NewMessageExists, xArg.IsGroupChat, xArg.IsChatRoom)
                    End If

                    ' Only when the recent tab accepted the entry and the reactor is someone else
                    ' does the tab change state, scroll to the reacted message without taking
                    ' focus, and show a reaction notification.
                    If addedMessage Then
                        If displayname <> Client().Displayname Then
                            'Update the conversation tab state
                            ChangeChatWindowState(xArg, msg)

                            If DEFAULTVIEW Then
                                ChangeEmojiMsgToCodeIntab(xArg, msg, False)
                            End If

                            SelectMessageWithoutFocus(xArg, x.Id)
                            ShowReactNotify(xArg, x.Id, displayname, reactMessage, tableName, Not xArg.NewMessageExists, x.Voted)
                        End If
                    End If
                End If
            ElseIf msg.Subject IsNot Nothing Then
                ' A subject-only message updates the group title, the subject banner and possibly
                ' the photo.
                SetGroupChatTitle(xArg, msg)
            Else
                ' Remaining messages have no body, seal, event or subject and are shown as chat
                ' status. Chat statuses from the user's own id are ignored, and for the peer the
                ' unread count is refreshed asynchronously. Groupchat statuses use the nickname,
                ' and other types are ignored.
                Select Case msg.Type
                    Case protocol.client.MessageType.chat, protocol.client.MessageType.normal
                        If UserID(msg.From) = Client().UserId Then Return

                        displayname = xArg.ToUser.Name

                        BeginInvokeUpdateUnreadMessage()
                    Case protocol.client.MessageType.groupchat
                        displayname = msg.From.Resource

                        If displayname = Client().Displayname Then Return
                    Case Else
                        displayname = String.Empty
                End Select

                If Not String.IsNullOrEmpty(displayname) Then
                    If displayname.Equals(Client().Displayname) Then Return

                    ' The status appears inside the chat when tabs are off or this is the active
                    ' tab. Otherwise it appears in the recent tab, and only while the recent tab
                    ' is selected and the filter grid is hidden.
                    If Not DEFAULTVIEW OrElse
                        ICHAT_TABS.GetActiveChatKey = xArg.Key Then
                        ShowChatStatus(xArg, displayname, msg.Type, msg.HasAttribute("mobile"))
                    Else
                        If RECENT_TAB_SELECTED AndAlso
                       Not frmUsers.dgvFilterUsers.Visible Then
                            ShowTypingmsginRecentTab(xArg, displayname, msg.Type, msg.HasAttribute("mobile"), True)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Converts the reacted-user string into collapsed emoji HTML with BrowserHelper and pushes it
    ''' into the page by message id. An empty id is ignored.
    ''' </summary>
    Public Sub UpdateReactMessage(xArg As ExtendsChatArgs, messageID As String, reactedUsers As String)
        Try
            If String.IsNullOrEmpty(messageID) Then Return

            Dim collapsedReactedUsers As String = BrowserHelper.GetReactedEmojiHtml(messageID, False, reactedUsers, True)

            webChat.Document.InvokeScript("updatereactmessage", {messageID, collapsedReactedUsers})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the reacted-user string back from the page's script. A null result or any exception
    ''' gives an empty string, which callers treat as no earlier reactions.
    ''' </summary>
    Public Function GetReactedUsersFromHtml(messageID As String) As String
        Try
            Dim o As Object

            o = webChat.Document.InvokeScript("getreactedusers", {messageID})

            If o IsNot Nothing Then
                Return o.ToString
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' Entries have the form "name||emoji||yyyy-MM-dd HH:mm:ss", are joined by ";" and put the
    ''' newest first. For example, existing "Bo||x||T1;Cy,Dee" loses the comma entry and becomes
    ''' "Bo||x||T1". A reaction "y" from Al at T2 then gives "Al||y||T2;Bo||x||T1". Earlier entries
    ''' by the same name are kept.
    ''' </summary>
    Public Function BuildReactedUsersInMemory(existingReactedUsers As String, displayName As String, reactMessage As String, reactDate As Date) As String
        Try
            Dim allReactedUsers As String = If(existingReactedUsers, String.Empty)
            ' Escaped literals and the invariant culture keep the separators fixed whatever the
            ' machine's locale is.
            Dim votedTime As String = Now.ToString("yyyy\-MM\-dd HH\:mm\:ss", CultureInfo.InvariantCulture)

            ' A year of 1900 or earlier, such as the default Date, is treated as missing, so the
            ' current local time is used instead.
            If reactDate.Year > 1900 Then
                votedTime = reactDate.ToString("yyyy\-MM\-dd HH\:mm\:ss", CultureInfo.InvariantCulture)
            End If

            If Not String.IsNullOrEmpty(allReactedUsers) Then
                Dim reacts As String() = allReactedUsers.Split(";"c)
                Dim commaReacts As Integer

                ' Every entry containing a comma is removed; entries without one pass through
                ' unchanged.
                commaReacts = reacts.Where(Function(r) r.ToString.Contains(",")).Count

                If commaReacts > 0 Then
                    reacts = reacts.Where(Function(r) Not r.ToString.Contains(",")).ToArray

                    allReactedUsers = String.Join(";", reacts)
                End If
            End If


            ' An empty reaction adds nothing and returns only the cleaned list. A first reaction
            ' on an empty list produces a trailing ";", which is cut off below.
            If Not String.IsNullOrEmpty(reactMessage) Then
                allReactedUsers = $"{displayName}||{reactMessage}||{votedTime};{allReactedUsers}"
            End If

            If allReactedUsers.EndsWith(";") Then
                allReactedUsers = allReactedUsers.Substring(0, allReactedUsers.Length - 1)
            End If

            Return allReactedUsers
        Catch ex As Exception
            LogData(ex)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Empty votedUsers leaves both strings empty. Otherwise BrowserHelper builds the collapsed
    ''' poll counts, and votedUserList is passed to it as well before both go to the page's
    ''' updatepollvote script.
    ''' </summary>
    Public Sub UpdateVoteMessage(xArg As ExtendsChatArgs, messageID As String, votedUsers As String)
        Try
            Dim votedUserList As String = String.Empty

            Dim collapsedVoters As String = String.Empty

            If Not String.IsNullOrEmpty(votedUsers) Then
                collapsedVoters = BrowserHelper.GetVotedPollCount(votedUsers, votedUserList)
            End If

            webChat.Document.InvokeScript("updatepollvote", {messageID, collapsedVoters, votedUserList})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SelectMessageWithoutFocus(xArg As ExtendsChatArgs, messageID As String)
        Try
            'Auto select the react message
            webChat.Document.InvokeScript("scrolltoelement", New String() {$"c_{messageID}", xArg.Key, 1, "", "", 1})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a Title tag and sets the form caption and label from it, then marks the tab as an API
    ''' group chat. It then inserts the subject banner once, logs it, saves any attached photo, and
    ''' in tabbed view updates the tab title and image.
    ''' </summary>
    Public Sub SetGroupChatTitle(xArg As ExtendsChatArgs, msg As protocol.client.Message)
        Try
            Dim pluginid As String
            Dim pImage As String
            Dim filePath As String

            If msg.GetTag("Title") Is Nothing Then Return

            pluginid = msg.GetAttribute("pluginid")
            pImage = $"{pluginid}.png"

            Text = msg.GetTag("Title")
            Me.lblTitle.Text = Text

            xArg.IsAPIGroupChat = True

            If msg.Subject IsNot Nothing AndAlso
                Not String.IsNullOrEmpty(msg.Subject) Then
                ' An existing banner for this key ends the method here, which also skips the photo
                ' and tab update for repeated subjects.
                If webChat.Document.Body.Document.GetElementById($"subject_{xArg.Key}") IsNot Nothing Then Return

                Dim htm As String

                ' The subject is HTML-encoded before newlines become BR tags and URLs are
                ' converted, so its text cannot add markup to the page.
                htm = $"<div id='subject_{xArg.Key}' class='subject'>{HttpUtility.HtmlEncode(msg.Subject)}</div>"

                htm = StringHelper.ReplaceNewlineToBR(htm)
                htm = Pathing.ConvertUrl(htm)

                InsertHtml(xArg.Key, htm)

                ' The log time is the message's "dt" converted to local time when present,
                ' otherwise the time of arrival.
                Dim dateTm As DateTime = Now

                If msg.HasAttribute("dt") Then
                    dateTm = UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime
                End If

                Actions.SaveLog(dateTm, String.Empty, xArg.Key, msg.Subject, msg.Id, _
                         xArg.IsChatRoom, String.Empty, False, False, _
                         String.Empty, String.Empty, pImage, String.Empty, True, False, True, False, False, _
                         String.Empty, False, False, False, String.Empty)
            End If

            If msg.SelectSingleElement(GetType(protocol.iq.Photo)) IsNot Nothing Then
                Application.DoEvents()

                Dim iqPhot As protocol.iq.Photo

                iqPhot = msg.SelectSingleElement(GetType(protocol.iq.Photo))

                ' The photo is stored in the temp folder as "pluginid.png". The old file is
                ' deleted first so that the save replaces it.
                filePath = Path.Combine(TEMP_PATH, Path.GetFileName(pImage))

                DeleteFile(filePath)

                iqPhot.Image.Save(filePath, ImageFormat.Png)

                frmUsers.ChangeImageInRecentTab(xArg.Key, filePath)
            End If

            ' filePath is still Nothing here when the message has no photo element.
            If DEFAULTVIEW Then
                ICHAT_TABS.ChangeTabTitleAndImage(xArg.Key, Text, filePath)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to Actions.ReplaceEmojiToCode, so this form and Actions share the same emoji
    ''' conversion.
    ''' </summary>
    Public Function ReplaceEmojiToCode(htm As String) As String
        Return Actions.ReplaceEmojiToCode(htm)
    End Function

    ''' <summary>
    ''' Builds and sends a message from the given content or, if that is empty, from the text box.
    ''' It handles the "!!" shortcut, replies, quick leave and file drops, echoes chat-room messages
    ''' locally when the server is disconnected or this is a peer client, and for rid "3" shares the
    ''' reply file with the recipients.
    ''' </summary>
    Public Sub Send(Optional content As String = "", Optional replyID As String = "", Optional isTableMessage As Boolean = False)
        Try
            Dim xArg As ExtendsChatArgs
            Dim msg As protocol.client.Message

            xArg = GetExtendsArg()

            If xArg Is Nothing Then Return

            txtSend.ClearUndo()

            CheckNewMessageExists()

            msg = New protocol.client.Message
            msg.Type = xArg.MessageType

            ' Text box content gets emoji codes converted to Unicode only when IS_WINDOWS_10 is
            ' false; passed-in content is left as it is.
            If content.Equals(String.Empty) Then
                content = txtSend.Text

                If Not IS_WINDOWS_10 Then
                    content = StringHelper.ReplaceEmojiCodeToUniCode(content)
                End If
            End If

            ' The body is set before the "!!" check. Later branches replace it with reply JSON,
            ' the quick-leave details or the plain content.
            msg.Body = content

            ' The "!!" shortcut applies only with no reply id, no reply control and no table
            ' message. For example, "  !!hello" becomes content "hello" with rid "6", and the body
            ' becomes the reply JSON of "hello".
            If String.IsNullOrEmpty(replyID) AndAlso
                _replyControl Is Nothing AndAlso
                Not isTableMessage Then
                Dim trimContent As String = content.TrimStart

                If trimContent.StartsWith("!!") Then
                    content = trimContent.Substring(2).TrimStart
                    replyID = "6"
                End If
            End If

            If Not String.IsNullOrEmpty(replyID) Then
                If _replyControl IsNot Nothing Then
                    ' rid "101" with a reply control sends the control's file as a dropped file,
                    ' using the content as its text, and bypasses normal sending.
                    If replyID = "101" Then
                        txtSend.Text = String.Empty
                        content = StringHelper.ReplaceMessageForSend(content)
                        SendDropFile(_replyControl.FileFullPath, content, xArg)
                        Return
                    End If

                    ' Quick-leave messages go to the "Meeting" plugin, never through normal Send.
                    ' For "3" and "popup" the body is replaced by the page's quick-leave details.
                    ' "3" is sent only when the content is "y" or "yes", ignoring case.
                    If _replyControl.IsLeave Then
                        txtSend.Text = String.Empty

                        msg.Body = content

                        Select Case replyID
                            Case "3", "popup"
                                'It's leave command and send the current chat html to keep it in history while possible
                                msg.Body = webChat.Document.InvokeScript("getquickleavedetails", {xArg.Key})

                                RemoveQuickLeave(xArg)

                                If replyID = "popup" Then
                                    HideReplyMessage(True)
                                    SetSendFocus(False)
                                Else
                                    Select Case content.ToLower
                                        Case "y", "yes"
                                        Case Else
                                            Return
                                    End Select
                                End If
                        End Select

                        msg.SetAttribute("Q", replyID)
                        msg.SetAttribute("quickleave", 1)

                        msg.To = GetSendToKey(xArg)

                        PluginServices.SendMessageToPlugin("Meeting", msg)

                        Return
                    End If
                End If

                ' Every reply carries its id in "rid". The body becomes reply JSON for every id
                ' except "4", which keeps the plain content.
                msg.SetAttribute("rid", replyID)

                If replyID <> "4" Then
                    msg.Body = GetReplyJsonMessage(content)
                End If
            End If

            ' Empty content cancels sending, except with rid "3", which is sent even with no text.
            If String.IsNullOrEmpty(content) AndAlso
                replyID <> "3" Then
                Return
            End If

            Send(msg, isTableMessage, xArg)

            ' Without the server, or on a peer client, a chat room would not echo the message
            ' back. So after msg.Swap() it is rendered locally as incoming.
            If frmMain.GetServerDisconnect OrElse
                Client().IsPeerClient Then
                If xArg.IsChatRoom Then
                    msg.Swap()
                    IncomingMessage(xArg, msg, False, False)
                End If
            End If

            ' With rid "3", outside chat rooms and when the reply file path lacks "conference.",
            ' the drive file is shared. In groups it goes to the members found by name, in
            ' one-to-one chats to the recipient's user id.
            If xArg.IsChatRoom = False AndAlso
                replyID = "3" AndAlso
               Not _replyControl.FileFullPath.Contains("conference.") Then
                If xArg.IsGroupChat Then
                    Dim userKeys As Long()
                    Dim users As IEnumerable(Of UserInfo)
                    Dim userKey As Long = 0
                    Dim groupUsers As String()

                    ' Group member names are matched against UserCollection by Name to get their
                    ' ids. A null list stops here, and sharing happens only when at least one id
                    ' matches.
                    groupUsers = ICHAT_TABS.GetGroupChatUsers(Me, xArg, userKey)

                    If groupUsers Is Nothing Then Return

                    users = UserCollection.GetUsers().OrderBy(Function(us) us.Name) _
                                                     .Where(Function(us) groupUsers.Contains(us.Name))
                    userKeys = users.Select(Function(u) u.UserId).ToArray

                    If userKeys.Count > 0 Then
                        AddDriveSharedUser(ConvertToDriveFileKey(_replyControl.FileFullPath), userKeys)
                    End If
                Else
                    AddDriveSharedUser(ConvertToDriveFileKey(_replyControl.FileFullPath), {UserID(GetSendToKey(xArg))})
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
End Class
