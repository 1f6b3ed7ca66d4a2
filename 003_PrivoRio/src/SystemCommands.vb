' Registers the chat's slash commands with CommandFactory and holds the handler each command
' calls. Init fills the factory once, giving each command its help HTML, a flag and typed argument
' descriptors. AddTaskCmd adds or removes the two task commands and can be called again later.
' Each registered handler receives the chat key, the tokenised message (arguments start at index
' 1) and the original text. It finds the window through GetChatForm or GetGroupChatForm, acts on
' it, and returns a Boolean; exceptions are logged through LogData instead of being raised.
' EditLastMessage and FindTextChat are not registered here and take different parameters.
Imports OM.ChatCommands
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.RD
Imports OM.User
Imports OM.User.UserContact
Imports PrivoRio.ExtendsChat
Friend NotInheritable Class SystemCommands

    ''' <summary>
    ''' Constants matching the command literals. Init and AddTaskCmd pass the literal strings, not
    ''' these constants, so editing a value here does not change what gets registered.
    ''' </summary>
    Public Class CommandType
        Public Const AlertOnStatus As String = "/a"
        Public Const Chat As String = "/c"
        Public Const AtChat As String = "@"
        Public Const Help As String = "/h"
        Public Const InviteUser As String = "/i"
        Public Const Log As String = "/log"
        Public Const Notification As String = "/n"
        Public Const PersonalStatus As String = "/p"
        Public Const ConfidencialChat As String = "/s"
        Public Const QuitChat As String = "/q"
        Public Const SealChat As String = "/x"
        Public Const BuzzChat As String = "/b"
        Public Const RemindChat As String = "/remind"
        Public Const Acknowledgement As String = "/ack"
        Public Const Task As String = "/task"
        Public Const SingleChatTask As String = "/stask"
        Public Const LeaveRequest As String = "/l"
    End Class
    ''' <summary>
    ''' Add system commands to the chat command service
    ''' </summary>
    Public Shared Sub Init()
        Try

            ' Any existing entry makes Init return, so repeated calls do not register twice. It
            ' also means that if anything else populated the factory first, none of these commands
            ' are added.
            If CommandFactory.Count > 0 Then Return

            CommandFactory.Add("/a", "<b>/a</b> :: alert on status change of the user", True, AddressOf AlertOnStatusChange)

            CommandFactory.Add("/c", "<b>/c {user name} [{message}]</b> :: open chat with the specified user", True,
                               AddressOf ChatUser,
                               New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.User},
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.Text})
            ' "@" is registered with the False flag and the same help text as "/c". Its handler,
            ' AtChatUser, returns False without acting.
            CommandFactory.Add("@", "<b>/c {user name} [{message}]</b> :: open chat with the specified user", False,
                               AddressOf AtChatUser,
                               New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.User})
            CommandFactory.Add("/h", "<b>/h</b> :: this help message", True, AddressOf HelpMessage)
            CommandFactory.Add("/i", "<b>/i {username}</b> :: invite user for group chat", True, AddressOf InviteUserGroupchat,
                               New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.User})
            CommandFactory.Add("/log", "<b>/log [{search text}]</b> :: open log window", True, AddressOf OpenLogWindow,
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.Text})
            CommandFactory.Add("/n", "<b>/n</b> :: toggle notification ON/OFF for this chat. Will be notified if message contains your name", True, AddressOf ToggleNotificationChat)
            CommandFactory.Add("/p", "<b>/p {message}</b> :: set the personal status message", True, AddressOf SetPersonalStatusMessage,
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.Text})
            ' "/s" exists only while ENABLE_CONFIDENTICAL_MESSAGE is set. OTRChatWindow checks the
            ' same flag again when it runs.
            If ENABLE_CONFIDENTICAL_MESSAGE Then CommandFactory.Add("/s", "<b>/s</b> :: Off-the-Record message ON/OFF", True, AddressOf OTRChatWindow)
            CommandFactory.Add("/q", "<b>/q</b> :: quit & close the chat", True, AddressOf QuitChatWindow)
            CommandFactory.Add("/x", "<b>/x {message}</b> :: send sealed message", True, AddressOf SealChat,
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.Text})
            CommandFactory.Add("/b", "<b>/b</b> :: send buzz", True, AddressOf BuzzChat)
            CommandFactory.Add("/remind", "<b>/remind {user name} [{message}]</b> :: remind [me|all|@user] [message] [at|on|in] [time]", True, AddressOf RemindChat,
                               New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.User},
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.Text})
            ' "/ack" is likewise registered only while ENABLED_ACKNOWLEDGEMENT_MESSAGE is set, and
            ' AcknowledgementMessage rechecks it.
            If ENABLED_ACKNOWLEDGEMENT_MESSAGE Then CommandFactory.Add("/ack", "<b>/ack {message}</b> :: send acknowledgement message", True, AddressOf AcknowledgementMessage,
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.Text})
            ' The task commands go through AddTaskCmd, so the first registration and any later
            ' refresh share one code path.
            AddTaskCmd()
            CommandFactory.Add("/l", "<b>/l</b> :: new leave request", True, AddressOf OpenLeaveRequest)

        Catch ex As Exception
            LogData("SystemCommands-Init", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Can run again after Init to follow the task plugin state. When the plugin is disabled,
    ''' "/task" and "/stask" are removed here.
    ''' </summary>
    Public Shared Sub AddTaskCmd()
        Try
            ' "/stask" takes only a task name because CreateTaskInSingleChat uses the current chat
            ' as the assignee. "/task" takes a user and a name.
            If PluginServices.IsTaskPluginEnabled() Then
                CommandFactory.Add("/stask", "<b>/stask {task name} [{assignee}]</b> :: Create new task to user", False, AddressOf CreateTaskInSingleChat,
                                   New ChatCommandArgs With {.Name = "Task Name", .Type = ChatCommandArgsType.Text})
                CommandFactory.Add("/task", "<b>/task [{assignee}] {task name}</b> :: Create new task to user", True, AddressOf CreateTask,
                                   New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.User},
                                   New ChatCommandArgs With {.Name = "Task Name", .Type = ChatCommandArgsType.Text})
            Else
                CommandFactory.Remove("/task")
                CommandFactory.Remove("/stask")
            End If
        Catch ex As Exception
            ' Failures from the plugin check or the factory are logged and leave the command set
            ' as it was.
            LogData(ex)

        End Try

    End Sub

#Region "Chat commands implementation"

    ''' <summary>
    ''' Toggles whether status changes of this chat's user are alerted. The toggle runs only when
    ''' the key maps to a one-to-one frmChat window, yet the function returns True either way. If no
    ''' window exists, GetType on Nothing throws, the error is logged, and the function returns
    ''' False.
    ''' </summary>
    Public Shared Function AlertOnStatusChange(ByVal chatKey As String, ByVal message() As String,
                                               ByVal orgMessage As String) As Boolean
        Try
            If GetChatForm(chatKey).GetType.Equals(GetType(frmChat)) Then

                If AlertUserStatusChange.CheckUserExists(UserID(chatKey)) = True Then
                    AlertUserStatusChange.RemoveUser(UserID(chatKey))
                Else
                    AlertUserStatusChange.AddUser(UserID(chatKey))

                End If

            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens or activates a one-to-one chat with message(1) and sends any remaining tokens as a
    ''' message. For example, ["/c","bob","hi","there"] gives userName "bob" and body "hi there "
    ''' (each token is followed by a space). It returns False only when the user is unknown or an
    ''' error occurs. With fewer than two tokens it does nothing and returns True.
    ''' </summary>
    Public Shared Function ChatUser(ByVal chatKey As String, ByVal message() As String,
                                    ByVal orgMessage As String) As Boolean
        Dim chatForm As ChatMaster = GetChatForm(chatKey)
        ' These extension args belong to the chat where the command was typed. The scroll call
        ' below uses them even though the message is sent to the target chat.
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)

        Try

            Dim userName As String = String.Empty
            Dim chatText As String = String.Empty

            If (message.Count >= 2) Then

                userName = Convert.ToString(message(1)).Replace("""", "")

                If (message.Count >= 3) Then
                    For index As Integer = 2 To (message.Count - 1)
                        chatText += Convert.ToString(message(index)).Replace("""", "") & " "
                    Next

                End If

                ' The typed name is compared, unchanged, with the lower-cased own display name.
                ' Naming yourself in lower case therefore skips everything and returns True.
                If ExClient.Client.Displayname.ToLower <> userName Then

                    Dim toUser As LUser = UserCollection.GetUserByName(userName)

                    If toUser IsNot Nothing Then

                        Dim msg As Message = Nothing

                        ' A Message is built only when there is text, so a bare "/c user" just
                        ' opens or focuses the chat.
                        If String.IsNullOrEmpty(chatText) = False Then
                            msg = New Message
                            msg.Id = GetUniqueAlphaNumericID()
                            msg.Type = MessageType.chat
                            msg.From = ExClient.Client().MyJid
                            msg.To = toUser.JKey
                            msg.Body = chatText

                        End If

                        'send chat message
                        Dim CHAT_FORM As ChatMaster
                        ' A new window is opened with no initial message when none exists for the
                        ' user's key; otherwise the existing one is reused.
                        If Not ICHAT_TABS.IsChatFormExsits(toUser.Key) Then
                            CHAT_FORM = DirectCast(ICHAT_TABS, IChatTabs).OpenChatWindow(toUser, CType(Nothing, Message), True)
                        Else
                            CHAT_FORM = ICHAT_TABS.GetChatForm(toUser.Key)
                        End If

                        ' The target chat is activated first (also when no message is sent), so the
                        ' message and the lines typed next go to it in the tabbed view too.
                        SetActiveChatWindow(toUser.Key)
                        If CHAT_FORM IsNot Nothing AndAlso Not CHAT_FORM.IsActiveChatTab(toUser.Key) Then CHAT_FORM.ActiveChatTab(toUser.Key)

                        If msg IsNot Nothing AndAlso CHAT_FORM IsNot Nothing Then
                            CHAT_FORM.Send(msg)
                            CHAT_FORM.ScrollToBottom(xArg)

                        End If

                    Else
                        Return False

                    End If

                End If

            End If
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function AtChatUser(ByVal chatKey As String, ByVal message() As String,
                                      ByVal orgMessage As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Scans the chat's own-message divs from newest to oldest and opens the first eligible one for
    ''' editing. Status divs, messages whose un attribute is not the own display name, workflow
    ''' messages, and file messages without a file description are skipped. The loop stops at the
    ''' first own message that passes these filters, whether or not it may be edited, so only the
    ''' latest such message is ever offered. The function returns False only on an exception.
    ''' </summary>
    Public Shared Function EditLastMessage(ByVal xArg As ExtendsChatArgs, Optional ByVal message() As String = Nothing) As Boolean
        Try
            Dim chatForm = GetChatForm(xArg.Key)

            If chatForm Is Nothing Then
                chatForm = GetGroupChatForm(xArg.Key)
            End If

            Dim chatUser = ExClient.Client().Displayname

            ' The own-message CSS class, with its "message " prefix removed, is the selector used
            ' both for counting the divs and for fetching them by index.
            Dim strMsgClassName As String = ICHAT_DESIGN.GetMessageCSS(chatUser).Replace("message ", "").Trim
            Dim pmcount As Short = ICHAT_TABS.GetClassNameDivCount(chatForm, xArg, strMsgClassName)

            Dim divElement As HtmlElement = Nothing
            Dim un As String
            Dim tm As String

            Dim timeDiff As TimeSpan

            Dim sentStatus As String = String.Empty
            ' pmcount is a Short, so the index counts down from pmcount - 1. No divs means the
            ' loop body never runs and the function returns True.
            For index As Integer = pmcount - 1 To 0 Step -1
                divElement = ICHAT_TABS.GetClassNameDivElementByIndex(chatForm, xArg, strMsgClassName, index)
                If divElement IsNot Nothing Then
                    If divElement.GetAttribute("classname").ToLower.Equals("status") Then Continue For
                    tm = divElement.GetAttribute("tm")

                    un = divElement.GetAttribute("un")

                    ' IsEditFile is reset for every candidate and set again only when the div is a
                    ' file message that has a description.
                    xArg.IsEditFile = False

                    If StringHelper.DecodeEscapeSingleQuotes(un).Equals(ExClient.Client().Displayname) Then
                        Dim _sendMessage As String = divElement.InnerHtml

                        If Not RegexHelper.IsWorkflowMessage(_sendMessage) Then

                            If _sendMessage.Contains("window.external.OpenReceivedFile") OrElse
                               _sendMessage.Contains("window.external.OpenOrDownloadFile") Then
                                If Not _sendMessage.Contains("class=""file-description""") Then
                                    Continue For
                                Else
                                    xArg.IsEditFile = True
                                End If
                            End If

                            ' The companion status element is found by taking the text after the
                            ' first underscore of the div's id, so an id "m_abc" looks up "b_abc".
                            ' An id with no underscore throws here, is logged, and the function
                            ' returns False.
                            Dim img As HtmlElement = chatForm.webChat.Document.GetElementById(String.Format("b_{0}", divElement.GetAttribute("id").Split("_"c)(1)))

                            ' The current time is formatted as "hh:mm tt" and parsed back, which
                            ' drops the seconds and puts both values on the same date. For
                            ' example, 10:15 AM minus a tm of "10:05 AM" gives 10 minutes.
                            timeDiff = DateTime.Parse(Now.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)) - DateTime.Parse(tm)

                            If img IsNot Nothing Then
                                ' The read state is the class of the first img inside the status
                                ' element. If the element is missing, sentStatus keeps its empty
                                ' value and counts as not read.
                                sentStatus = img.GetElementsByTagName("img")(0).GetAttribute("className")
                            End If

                            ' In a one-to-one chat an unread message can be edited at any age. A
                            ' read message, or any message in a group chat or room, can be edited
                            ' only within EDIT_DELETE_MINUTES.
                            If Not sentStatus.Equals("read") AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                                xArg.IsEdit = True
                                chatForm.EditLastMessage(divElement)
                                Exit For
                            ElseIf timeDiff.TotalMinutes <= EDIT_DELETE_MINUTES Then
                                xArg.IsEdit = True
                                chatForm.EditLastMessage(divElement)
                                Exit For
                            Else
                                Exit For
                            End If

                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs a text search in the one-to-one window, using message(1) with quotes removed, or an
    ''' empty string when no argument is given. A missing window throws inside the Try, and the
    ''' function then returns its default False.
    ''' </summary>
    Public Shared Function FindTextChat(ByVal chatKey As String, ByVal message() As String) As Boolean
        Try


            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            Dim searchText As String = String.Empty
            If (message.Count >= 2) Then
                searchText = Convert.ToString(message(1)).Replace("""", "")
            End If
            chatForm.SearchText(searchText)
            Return True
        Catch ex As Exception
            LogData(ex)

        End Try
    End Function

    ''' <summary>
    ''' Appends the command help as an HTML block to the current chat. The block holds a close
    ''' button, the help from CommandService, and a section on markdown and "!!" usage. Keys
    ''' containing "conference." are treated as group chats; all other keys are resolved as
    ''' one-to-one windows.
    ''' </summary>
    Public Shared Function HelpMessage(ByVal chatKey As String, ByVal message() As String,
                                       ByVal orgMessage As String) As Boolean

        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)

        Try
            Dim cForm As ChatMaster

            If chatKey.Contains("conference.") Then
                cForm = GetGroupChatForm(chatKey)
            Else

                cForm = GetChatForm(chatKey)
            End If
            Dim htmlMessage As String = String.Empty
            Dim minSize As String = String.Format("style='height:{0}pt'", 12)

            Dim img As String = HtmlHelper.GetBulletImage("", "read")

            Dim closeCmd As String = "<div class='close_cmd' onclick='javascript:closechatcommand(this);'>" & _
                                     HtmlHelper.EmbedImageToHtmlImage(My.Resources.closegc, _
                                                                      "closegc.png", _
                                                                      "Close", _
                                                                      "middle") & "</div>"
            Dim textFormatHelp As String = "<div class='cmd_extra_sep' style='padding:0 !important; border-bottom:0 !important; border-top:1px solid rgba(128,128,128,0.4); margin:6px 0 4px;'></div>" & _
                                           "<div><b>*bold*  _italic_  ~strike~  `code`  ```block```</b> :: format your message using markdown shortcuts</div>" & _
                                           "<div><b>!! {message}</b> :: send an important message (brings the chat to front)</div>"

            ' Removing the "<br />" after each closing div tightens the help list. The outer div's
            ' id "c_help" and the trailing "sep" div wrap the whole block.
            htmlMessage =
                "<div id=""c_help""" & "class=""msg_body chat_cmd"">" & closeCmd & CommandService.GetCommandsHelp().ToString.Replace("</div><br />", "</div>") & textFormatHelp & "</div>" & "<div class='sep'></div>"

            cForm.AppendHtml(chatKey, htmlMessage, "")

            cForm.ScrollToBottom(xArg)

            Return True

        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Toggles the sealed mode of a one-to-one chat and sends the matching notification. When the
    ''' feature is off it returns False. For a client that is not a manager it returns True without
    ''' acting. The toggle happens only when the chat partner is not OffLine; the function returns
    ''' True otherwise too, including after a logged error.
    ''' </summary>
    Public Shared Function OTRChatWindow(ByVal chatKey As String, ByVal message() As String,
                                         ByVal orgMessage As String) As Boolean
        Try
            If ENABLE_CONFIDENTICAL_MESSAGE = False Then Return False
            If Not ExClient.Client.IsManager Then Return True

            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            If Not UserCollection.GetUser(CInt(UserID(chatForm._sendKey))).UserStatus = UserStatus.OffLine Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
                chatForm.ToggleSeal(xArg)
                chatForm.SendSealedChatNotification(xArg)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' If the current chat is a group chat, the named user is invited into it, and the function
    ''' returns False when that user is unknown. Chat rooms are refused with False. Any other key,
    ''' including one with no browser chat entry, starts a new group chat with a fresh room key and
    ''' the current partner, then invites the named user if found.
    ''' </summary>
    Public Shared Function InviteUserGroupchat(ByVal chatKey As String, ByVal message() As String,
                                               ByVal orgMessage As String) As Boolean
        Try

            Dim bcht = BrowserChatCollection.GetChat(chatKey)
            Dim groupChatForm As ChatMaster

            If bcht IsNot Nothing Then
                If bcht.ExtendsArgs.IsGroupChat Then
                    groupChatForm = GetGroupChatForm(chatKey)
                ElseIf bcht.ExtendsArgs.IsChatRoom Then
                    Return False
                End If
            End If

            Dim chatUser As String = String.Empty
            Dim inviteUser As LUser
            ' inviteUser stays Nothing when no user name argument was typed.
            If (message.Count >= 2) Then
                inviteUser = UserCollection.GetUserByName(Convert.ToString(message(1)).Replace("""", ""))
            End If

            If groupChatForm IsNot Nothing Then

                If inviteUser Is Nothing Then Return False

                ExtendsGroupChat.InviteUser(groupChatForm, ICHAT_TABS.GetExtendsArg(chatKey), inviteUser.JKey)
                Return True
            Else

                'open as group chat
                Dim key As Jid = CreateRoomKey()
                ' UserID(chatKey) is converted to the partner's numeric id to fetch their JID. The
                ' new group's extension args are then looked up by key.Bare, because the room is
                ' keyed by its bare JID.
                groupChatForm = ICHAT_TABS.OpenGroupChat(key, UserCollection.GetUser(CInt(UserID(chatKey))).JKey,
                            True)

                If inviteUser IsNot Nothing Then
                    ExtendsGroupChat.InviteUser(groupChatForm, ICHAT_TABS.GetExtendsArg(key.Bare), inviteUser.JKey)
                End If

                Return True
            End If

        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens the log viewer for the chat partner's name, optionally pre-filled with message(1) as
    ''' the search text. The four flags are passed as False and both date arguments get the same
    ''' fixed date.
    ''' </summary>
    Public Shared Function OpenLogWindow(ByVal chatKey As String, ByVal message() As String,
                                         ByVal orgMessage As String) As Boolean
        Try

            Dim chatName, searchText As String
            searchText = String.Empty
            chatName = String.Empty
            If (message.Count >= 2) Then
                searchText = Convert.ToString(message(1)).Replace("""", "")
            End If
            chatName = UserCollection.GetUser(CInt(UserID(chatKey))).Name

            OpenViewLogForm(ICHAT_TABS.GetExtendsArg(chatKey), chatName, searchText, False, False, False, False, New DateTime(1900, 1, 1), New DateTime(1900, 1, 1))
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends a buzz in a one-to-one window. It returns False only when no such window exists, and
    ''' True otherwise, including after a logged error.
    ''' </summary>
    Public Shared Function BuzzChat(ByVal chatKey As String, ByVal message() As String,
                                    ByVal orgMessage As String) As Boolean
        Try

            Dim nickname As String = String.Empty

            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            If chatForm Is Nothing Then Return False
            chatForm.SendBuzzMessage()

        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' message(1) is the reminder target and message(2) the reminder text. Tokens 3 to 6 are
    ''' appended only when the count is exactly 5, 6 or 7; a count of 4 ignores token 3. For
    ''' example, ["/remind","me","call","in","10","mins"] gives "call in 10 mins", with "call" kept
    ''' as actualText. The function always returns True.
    ''' </summary>
    Public Shared Function RemindChat(ByVal chatKey As String, ByVal message() As String, ByVal orgMessage As String) As Boolean
        Try
            Dim chatUser As String = String.Empty
            Dim chatText As String = String.Empty
            Dim actualText As String = String.Empty

            If (message.Count >= 2) Then

                chatUser = Convert.ToString(message(1)).Replace("""", "")
                chatText = If(message.Count >= 3, Convert.ToString(message(2)).Replace("""", ""), String.Empty)
                actualText = chatText

                If message.Count = 5 Then
                    chatText = chatText & " " & message(3).Trim & " " & message(4).Trim
                ElseIf message.Count = 6 Then
                    chatText = chatText & " " & message(3).Trim & " " & message(4).Trim & " " & message(5).Trim
                ElseIf message.Count = 7 Then
                    chatText = chatText & " " & message(3).Trim & " " & message(4).Trim & " " & message(5).Trim & " " & message(6).Trim
                End If

                ' Both tests are plain substring checks over the whole text, including the
                ' reminder message itself. "mins" is matched with case intact, while "in", "at",
                ' "on", "pm" and "am" are matched after lower-casing.
                If (chatText.ToLower.Contains("in") OrElse chatText.ToLower.Contains("at") OrElse chatText.ToLower.Contains("on")) AndAlso
                   (chatText.Contains("mins") OrElse chatText.ToLower.Contains("pm") OrElse chatText.ToLower.Contains("am")) Then
                    frmMain.AddReminderinchat(chatUser, chatText, actualText, chatKey)
                Else
                    ' A failed check is reported as "Invalid Reminder" in the one-to-one window,
                    ' or in the group window when no one-to-one window exists.
                    Dim chatForm As ChatMaster = GetChatForm(chatKey)
                    If chatForm Is Nothing Then
                        chatForm = GetGroupChatForm(chatKey)
                    End If
                    If chatForm IsNot Nothing Then
                        chatForm.ShowUserNotify("Invalid Reminder")
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' message(1) is the assignee and message(2) the task description. relatedKey keeps the chat
    ''' where the command was typed, and roomKey is filled only for chat rooms. The function always
    ''' returns True.
    ''' </summary>
    Public Shared Function CreateTask(ByVal chatKey As String, ByVal message() As String, ByVal orgMessage As String) As Boolean
        Try
            Dim taskDescription As String = String.Empty
            Dim taskUserReceiver As String = String.Empty
            Dim countID As Short = CShort(message.Count)
            Dim relatedKey As String = chatKey
            Dim roomKey As String = String.Empty
            Dim xArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArgs.IsChatRoom Then
                roomKey = chatKey
            End If
            If (countID > 1) Then
                taskUserReceiver = Convert.ToString(message(1)).Replace("""", "")
                If countID > 2 Then
                    taskDescription = Convert.ToString(message(2)).Replace("""", "")
                End If
            End If
            ' Naming an assignee replaces chatKey with that user's key. An unknown name leaves
            ' chatKey as an empty string before CreateJID. With no assignee, the current chat key
            ' is the target.
            If Not String.IsNullOrEmpty(taskUserReceiver) Then
                chatKey = String.Empty
                Dim toUser As LUser = UserCollection.GetUserByName(taskUserReceiver)
                If toUser IsNot Nothing Then
                    chatKey = toUser.Key
                End If
            End If
            Actions.AutoCreateTask(ExClient.Client().MyJid, CreateJID(chatKey), taskDescription, roomKey, relatedKey, xArgs.IsChatRoom, xArgs.RemoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The task name is message(1), and the assignee is always the current chat's own key. roomKey
    ''' is set only when the chat is a room. The function always returns True.
    ''' </summary>
    Public Shared Function CreateTaskInSingleChat(ByVal chatKey As String, ByVal message() As String, ByVal orgMessage As String) As Boolean

        Try
            Dim taskDescription As String = String.Empty
            Dim taskUserReceiver As String = String.Empty
            Dim countID As Short = CShort(message.Count)
            Dim relatedCharKey As String = chatKey
            Dim roomKey As String = String.Empty
            Dim xArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArgs.IsChatRoom Then
                roomKey = chatKey
            End If
            If (countID > 1) Then
                taskDescription = Convert.ToString(message(1)).Replace("""", "")
            End If

            Actions.AutoCreateTask(ExClient.Client().MyJid, CreateJID(chatKey), taskDescription, roomKey, relatedCharKey, xArgs.IsChatRoom, xArgs.RemoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Only group windows are looked up, so in a one-to-one chat the command does nothing and
    ''' returns True. For a group chat or room, it flips the stored IsNotification value. If a
    ''' window is found but its args mark neither a group chat nor a room, the function returns
    ''' False.
    ''' </summary>
    Public Shared Function ToggleNotificationChat(ByVal chatKey As String, ByVal message() As String,
                                                  ByVal orgMessage As String) As Boolean
        Try
            Dim chatForm As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
            End If

            If chatForm IsNot Nothing Then
                Dim xArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatForm, chatKey)
                If xArgs.IsGroupChat OrElse xArgs.IsChatRoom Then
                    ICHAT_TABS.ChangeGroupChatNotification(chatForm, xArgs, Not xArgs.IsNotification)
                Else
                    Return False
                End If
            Else
                Return True

            End If
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends message(1) with quotes removed as the personal status, or an empty string when no
    ''' argument was given.
    ''' </summary>
    Public Shared Function SetPersonalStatusMessage(ByVal chatKey As String, ByVal message() As String,
                                                    ByVal orgMessage As String) As Boolean
        Try
            Dim personalMessage As String = String.Empty
            If (message.Count >= 2) Then
                personalMessage = Convert.ToString(message(1)).Replace("""", "")
            End If
            SetAndSendPersonalMessage(personalMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The result of closing the chat comes straight from ICHAT_TABS.
    ''' </summary>
    Public Shared Function QuitChatWindow(ByVal chatKey As String, ByVal message() As String,
                                          ByVal orgMessage As String) As Boolean
        Return ICHAT_TABS.QuitChatWindow(chatKey)
    End Function

    ''' <summary>
    ''' The text comes from orgMessage rather than the tokens, so spacing inside the message is
    ''' kept. Only the first "/x" is removed, then the result is trimmed, and one leading and one
    ''' trailing quote are stripped. For example, /x "hello world" becomes hello world. With fewer
    ''' than two tokens, an empty sealed message is sent.
    ''' </summary>
    Public Shared Function SealChat(ByVal chatKey As String, ByVal message() As String,
                                    ByVal orgMessage As String) As Boolean
        Try

            Dim searchText As String = String.Empty

            If (message.Count >= 2) Then
                searchText = ReplaceFirst(orgMessage, "/x", "").Trim
                If searchText.StartsWith("""") Then
                    searchText = searchText.Substring(1, searchText.Length - 1)
                End If
                If searchText.EndsWith("""") Then
                    searchText = searchText.Substring(0, searchText.Length - 1)
                End If
            End If

            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            If chatForm Is Nothing Then Return False
            chatForm.SendSealMessage(searchText)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the one-to-one window for the key, or Nothing when none exists or the lookup throws.
    ''' </summary>
    Private Shared Function GetChatForm(ByVal chatKey As String) As ChatMaster
        Try
            Dim cForm As ChatMaster
            If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                cForm = ICHAT_TABS.GetChatForm(chatKey)
            End If
            Return cForm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetChatForm but for group chat windows.
    ''' </summary>
    Private Shared Function GetGroupChatForm(ByVal chatKey As String) As ChatMaster
        Try
            Dim groupChatForm As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                groupChatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
            End If
            Return groupChatForm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sends message(1) as an acknowledgement, trying the one-to-one window first and then the
    ''' group window. It returns False when the feature is off or neither window exists.
    ''' </summary>
    Public Shared Function AcknowledgementMessage(ByVal chatKey As String, ByVal message() As String, ByVal orgMessage As String) As Boolean
        Try
            If ENABLED_ACKNOWLEDGEMENT_MESSAGE = False Then Return False
            Dim ackMessage As String = String.Empty

            If (message.Count >= 2) Then
                ackMessage = Convert.ToString(message(1)).Replace("""", "")
            End If

            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            If chatForm Is Nothing Then
                chatForm = GetGroupChatForm(chatKey)
            End If
            If chatForm Is Nothing Then Return False
            Dim xArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            chatForm.SendAcknowledgementMessage(xArgs, ackMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Opens a new leave request from a one-to-one window only. It returns False when no such
    ''' window exists.
    ''' </summary>
    Public Shared Function OpenLeaveRequest(ByVal chatKey As String, ByVal message() As String, ByVal orgMessage As String) As Boolean
        Try
            Dim ackMessage As String = String.Empty

            Dim chatForm As ChatMaster = GetChatForm(chatKey)

            If chatForm Is Nothing Then Return False
            chatForm.OpenNewLeave()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Replaces only the first occurrence of search and returns text unchanged when it is absent.
    ''' For example, ("/x a /x", "/x", "") gives " a /x".
    ''' </summary>
    Private Shared Function ReplaceFirst(text As String, search As String, replace As String) As String
        Dim pos As Integer = text.IndexOf(search)
        If pos < 0 Then
            Return text
        End If
        Return text.Substring(0, pos) & replace & text.Substring(pos + search.Length)
    End Function

#End Region

End Class
