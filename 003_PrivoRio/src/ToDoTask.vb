Imports OM.Client
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.client

Friend NotInheritable Class ToDoTask

    ''' <summary>
    ''' Maps each key to its TaskInfo; Dispose sets it to Nothing, and Init or Add creates it again.
    ''' </summary>
    Private Shared _taskList As SafeDictionary(Of String, TaskInfo)

    ''' <summary>
    ''' Initializes the delegate and file task helpers first, then discards any existing list with
    ''' its queued elements and starts an empty one; errors are written to file rather than thrown.
    ''' </summary>
    Public Shared Sub Init()
        Try
            ToDoDelegateTask.Init()
            ToDoFileTask.Init()

            If _taskList IsNot Nothing Then
                _taskList.Clear()
                _taskList = Nothing
            End If

            InitTaskList()
        Catch ex As Exception
            OM.Common.Func.AppendFile(ex)
        End Try
    End Sub

    Private Shared Sub InitTaskList()
        Try
            _taskList = New SafeDictionary(Of String, TaskInfo)
        Catch ex As Exception
            OM.Common.Func.AppendFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the Jid's string form as the key, so it shares tasks with the String overload for the
    ''' same address.
    ''' </summary>
    Public Shared Sub Add(ByVal xClient As XMPPClient, ByVal key As Jid, ByVal ele As Element, Optional ByVal needVcardInfo As Boolean = False)
        Add(xClient, key.ToString(), ele, needVcardInfo)
    End Sub

    ''' <summary>
    ''' Queues ele under key. An existing task keeps its IsNewMessages value but always takes the
    ''' new interval, so calling with the default 0 turns off timed replay for that key. Only a
    ''' newly created task triggers the vCard request. Any exception is swallowed.
    ''' </summary>
    Public Shared Sub Add(ByVal xClient As XMPPClient, ByVal key As String, ByVal ele As Element, Optional ByVal needVcardInfo As Boolean = False, Optional ByVal isNewMessages As Boolean = False, Optional ByVal interval As Short = 0)
        Try
            Dim newTask As Boolean
            Dim task As TaskInfo = Nothing

            'Return for same element is already in todotask queue
            If ele.HasAttribute("todotask") Then Return

            If CheckTaskExists(key) Then
                task = GetTask(key)
            End If

            ' A missing key and a failed lookup both leave task as Nothing, so either one makes a
            ' fresh TaskInfo.
            If task Is Nothing Then
                task = New TaskInfo
                task.Key = key
                task.IsNewMessages = isNewMessages
                newTask = True
            End If

            task.Interval = interval
            ' The marker lets the guard above reject this same element if it is offered again
            ' while it is queued.
            ele.SetAttribute("todotask", "1")
            task.ElementQueue.Enqueue(ele)

            If newTask = True Then
                ' After Dispose the list is Nothing; CheckTaskExists then reported no task, so the
                ' list is rebuilt here before the new entry is stored.
                If _taskList Is Nothing Then
                    InitTaskList()
                End If

                _taskList.Add(key, task)

                If needVcardInfo Then
                    Actions.RequestFilterVCard(key, False, False, False, False, False, True, False, False, False, False, "", "", False, False, "")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        Try
            If _taskList Is Nothing Then Exit Sub

            _taskList.Remove(key)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for a missing list or a null key; if ContainsKey throws, the error is logged
    ''' and the function falls through to its default False.
    ''' </summary>
    Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
        Try
            If _taskList Is Nothing OrElse key Is Nothing Then Return False

            Return _taskList.ContainsKey(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Keys without a task report False.
    ''' </summary>
    Public Shared Function IsNewMessageTask(ByVal key As String) As Boolean
        Dim task As TaskInfo = GetTask(key)
        If task IsNot Nothing Then
            Return task.IsNewMessages
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is absent or the lookup throws.
    ''' </summary>
    Public Shared Function GetTask(ByVal key As String) As TaskInfo
        Dim tInfo As TaskInfo = Nothing
        Try
            If CheckTaskExists(key) Then
                tInfo = _taskList(key)
            End If
        Catch ex As Exception
        End Try
        Return tInfo
    End Function

    ''' <summary>
    ''' Needs _taskList to be set by Init or Add; callers loop over this array instead of the
    ''' dictionary, which DoTask changes while they run.
    ''' </summary>
    Public Shared Function GetTasks() As TaskInfo()
        Return _taskList.Copy
    End Function

    Public Shared Function GetTasksCount() As Integer
        Return _taskList.Count()
    End Function

    ''' <summary>
    ''' Marks the task as in process, then empties its queue in first-in, first-out order. The loop
    ''' checks Count again on each pass, so elements added under the same key while it runs are
    ''' handled in this same call. A failing element is logged inside the per-element overload and
    ''' does not stop the loop; the key is removed only after the queue is empty.
    ''' </summary>
    Public Shared Sub DoTask(ByVal key As String)
        Try
            Dim task As TaskInfo = GetTask(key)

            If task IsNot Nothing Then
                task.IsProcess = True

                While task.ElementQueue.Count > 0
                    Dim ele As Element = task.ElementQueue.Dequeue
                    DoTask(task, ele)
                End While

                Remove(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one element only; on an empty queue Dequeue throws InvalidOperationException, which
    ''' is logged.
    ''' </summary>
    Private Shared Sub DoTask(ByVal tInfo As TaskInfo)
        Try
            Dim ele As Element = tInfo.ElementQueue.Dequeue

            DoTask(tInfo, ele)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches by exact runtime type: Select Case compares Type objects for equality, so a
    ''' subclass of IQ, Message or Presence matches no case and is skipped. Any exception is logged
    ''' and ends handling of this element only.
    ''' </summary>
    Private Shared Sub DoTask(ByVal tInfo As TaskInfo, ByVal ele As Element)
        Try
            Select Case ele.GetType
                Case GetType(client.IQ)
                    My.Forms.frmMain.OnIq(Nothing, TryCast(ele, client.IQ))
                Case GetType(client.Message)
                    Dim msg As client.Message = ele
                    Dim fromJid As String, uid As Long, lUsr As LUser
                    Dim tabKey As String
                    Dim cadCmd As CAD

                    ' Commands are handled here only when the message is not flagged "unread";
                    ' each recognised command below exits early, while an unrecognised command
                    ' falls through to the type switch further down.
                    If msg.HasAttribute("cmd") AndAlso Not msg.HasAttribute("unread") Then
                        ' The attribute text is converted to the CAD enum, so it must hold a
                        ' numeric value; other text makes the conversion throw and the element is
                        ' only logged.
                        cadCmd = msg.GetAttribute("cmd")

                        If cadCmd = CAD.SearchUserChatRoom Then

                            Actions.SaveLog(msg, True)
                            Exit Sub

                        ElseIf cadCmd = CAD.Acknowledgement Then

                            Actions.ProcessAcknowledgementMessage(msg)
                            Exit Sub

                        ElseIf cadCmd = CAD.SetMessageIsReadMulti Then
                            ' Read-status updates go to an open chat form when there is one; in
                            ' every other case they end at SaveLog below.
                            Select Case msg.Type
                                Case client.MessageType.Chat
                                    If msg.From IsNot Nothing Then
                                        fromJid = msg.From.Bare
                                        uid = Modcommon.UserID(fromJid)
                                        ' A message whose sender is the logged-in user came from
                                        ' this account, so the peer is taken from To instead; when
                                        ' To has no server part, the local user's Key is used as
                                        ' the form key.
                                        If uid = ExClient.Client().UserId Then
                                            fromJid = msg.To.Bare
                                            uid = Modcommon.UserID(msg.To)
                                            If msg.To.Server Is Nothing Then
                                                lUsr = UserCollection.GetUser(uid)
                                                If lUsr IsNot Nothing Then
                                                    fromJid = lUsr.Key
                                                End If
                                            End If
                                        End If

                                        If ICHAT_TABS.IsChatFormExsits(fromJid) Then
                                            CType(ICHAT_TABS.GetChatForm(fromJid), frmChat).ProcessMessage(msg, fromJid, Nothing)
                                            Exit Sub
                                        End If
                                    End If
                                Case client.MessageType.GroupChat

                                    If msg.From IsNot Nothing Then
                                        tabKey = msg.From.Bare
                                        If ICHAT_TABS.IsGroupChatFormExsits(tabKey) Then
                                            ' Only messages with the "chatroom" attribute go to
                                            ' the open group form.
                                            If msg.HasAttribute("chatroom") Then
                                                ICHAT_TABS.GetGroupChatForm(tabKey).ProcessMessage(msg, tabKey, Nothing)
                                                Exit Sub
                                            End If

                                        End If
                                    End If
                            End Select


                            Actions.SaveLog(msg, True)
                            Exit Sub
                        ElseIf cadCmd = CAD.RemoveChatRoomUsers Then

                            If msg.From IsNot Nothing Then
                                tabKey = msg.From.Bare
                                If ICHAT_TABS.IsGroupChatFormExsits(tabKey) Then
                                    ' The user to remove is taken from the To address and matched
                                    ' in the group form by display name.
                                    Dim lu As LUser = UserCollection.GetUser(UserID(msg.To))
                                    If lu IsNot Nothing Then
                                        Dim ichat As ChatMaster = ICHAT_TABS.GetGroupChatForm(tabKey)
                                        Dim cArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ichat, tabKey)

                                        ' -1 means the user is not listed, so there is
                                        ' nothing to remove.
                                        Dim rowIndex As Integer = ICHAT_TABS.FindGroupUserIndex(ichat, cArg, lu.Name)
                                        If rowIndex > -1 Then
                                            ICHAT_TABS.RemoveUser(ichat, cArg, rowIndex)
                                        End If
                                    End If
                                End If
                            End If
                            Exit Sub

                        ElseIf cadCmd = CAD.Attention Then

                            My.Forms.frmMain.OnMessage(Nothing, msg)
                            Exit Sub
                        End If
                    Else

                        ' Runs for messages that have no command or are flagged "unread"; these
                        ' then continue to the type switch.
                        Select Case tInfo.Key
                            Case "CLEARSYNCMESSAGEID"
                                OMDB.ClearSyncMessageIDs()
                        End Select

                    End If

                    Select Case msg.Type
                        Case client.MessageType.Normal
                            ' A Normal message carrying an x child with an Invite is treated as a
                            ' group chat invitation, and the sender's bare JID names the group.
                            If msg.SelectSingleElement("x") IsNot Nothing AndAlso msg.SelectSingleElement("x").SelectSingleElement(GetType(Invite)) IsNot Nothing Then
                                Dim fromUser As String = msg.From.Bare
                                OMLOGDB.UpdateGroupChatExit(fromUser, False)

                                If msg.HasAttribute("noneedpresence") Then
                                    ActiveChatHelper.SetActiveKey(fromUser, True)
                                    My.Forms.frmMain.CreatGroupChat(msg.From, False, False, msg.GetAttribute("chatheader"), False, "", msg.HasAttribute("rssinglechat"))
                                Else
                                    ' With the marker cleared, Add's guard no longer rejects this
                                    ' same element if it is queued again.
                                    msg.RemoveAttribute("todotask")

                                    My.Forms.frmMain.OnMessage(Nothing, TryCast(ele, client.Message))
                                End If

                            ElseIf msg.HasAttribute("autoupdate") Then
                                AutoUpdateClient.SetAutoUpdateOnRestart()
                            End If

                        Case client.MessageType.GroupChat
                            Dim fromUser As String = msg.From.Bare
                            ' An open group form receives the message directly; otherwise the code
                            ' decides whether to open a window or only log it.
                            If ICHAT_TABS.IsGroupChatFormExsits(fromUser) Then
                                ICHAT_TABS.GetGroupChatForm(fromUser).ProcessMessage(msg, fromUser, Nothing)
                            Else
                                If msg.HasAttribute("chatroom") Then
                                    If msg.HasAttribute("cmd") Then
                                        cadCmd = msg.GetAttribute("cmd")

                                        ' Read-status and search commands for a room without an
                                        ' open form are only logged.
                                        If cadCmd = CAD.SetMessageIsReadMulti OrElse cadCmd = CAD.SearchUserChatRoom Then
                                            Actions.SaveLog(ExClient.Client(), msg)

                                            Exit Sub
                                        End If
                                    End If

                                    ' When GetChatRoomNotificationByRoomKey returns False or the
                                    ' room is snoozed, the message opens a form only if its body
                                    ' mentions the user's display name, compared
                                    ' case-insensitively.
                                    If Not OMDB.GetChatRoomNotificationByRoomKey(fromUser) OrElse CollectionHelper.CheckSnoozeExists(fromUser) Then
                                        If Not Modcommon.Contains(msg.Body, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                                            Actions.SaveLog(ExClient.Client(), msg)
                                            Exit Sub
                                        End If
                                    End If

                                    ChatRoom.CreateChatRoomForm(ExClient.Client(), msg, False)
                                Else
                                    ' Group messages without a body and without an open form are
                                    ' written to the console and otherwise ignored.
                                    If msg.Body IsNot Nothing Then
                                        If Not OMLOGDB.HaveNotificationGroupChat(fromUser) Then
                                            If Not Modcommon.Contains(msg.Body, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                                                Actions.SaveLog(ExClient.Client(), msg)
                                                Exit Sub
                                            End If
                                        End If

                                        Dim singleChatWith As String = Nothing
                                        Dim rsSingleChat As Boolean = False

                                        ' For "rssinglechat" messages the sender's resource
                                        ' becomes the single-chat partner unless it equals the
                                        ' user's own display name, in which case singleChatWith
                                        ' stays Nothing.
                                        If msg.HasAttribute("rssinglechat") Then

                                            If msg.From.Resource <> ExClient.Client().Displayname Then
                                                singleChatWith = msg.From.Resource
                                            End If
                                            rsSingleChat = True
                                        End If

                                        My.Forms.frmMain.CreatGroupChat(msg.From, True, False, "", True, singleChatWith, rsSingleChat)

                                        ICHAT_TABS.GetGroupChatForm(fromUser).ProcessMessage(msg, fromUser, Nothing)
                                    Else
                                        Console.WriteLine("This is empty gchat: " & msg.ToString)
                                    End If


                                End If

                            End If

                        Case Else
                            ' mt keeps its default when the attribute is missing, so only messages
                            ' carrying an mt of 15 take the earlier-logs path.
                            Dim mt As MESSAGE_TYPE

                            If msg.HasAttribute("mt") Then
                                mt = msg.GetAttribute("mt")
                            End If

                            If mt = 15 Then
                                Dim cID As String = String.Empty
                                If msg.To IsNot Nothing Then
                                    cID = msg.To.Bare
                                End If

                                ' Arg1, when set, is copied into the "tcnt" attribute before the
                                ' logs are loaded.
                                If Not String.IsNullOrEmpty(tInfo.Arg1) Then
                                    msg.SetAttribute("tcnt", tInfo.Arg1)
                                End If

                                ' A "chatroom" message whose group form is not open is ignored
                                ' rather than sent to a one-to-one form; a chat form is used only
                                ' when neither condition holds.
                                If ICHAT_TABS.IsGroupChatFormExsits(cID) OrElse msg.HasAttribute("chatroom") Then
                                    If ICHAT_TABS.IsGroupChatFormExsits(cID) Then
                                        ICHAT_TABS.GetGroupChatForm(cID).LoadEarlierMessageLogs(cID, msg)
                                    End If
                                ElseIf ICHAT_TABS.IsChatFormExsits(cID) Then
                                    ICHAT_TABS.GetChatForm(cID).LoadEarlierMessageLogs(cID, msg)
                                End If
                            Else

                                My.Forms.frmMain.OnMessage(Nothing, TryCast(ele, client.Message))
                            End If
                    End Select

                Case GetType(client.Presence)

                    Dim x1 As client.Presence = TryCast(ele, client.Presence)

                    If x1 IsNot Nothing Then
                        ' The "send" attribute marks a presence to transmit, and it is stripped
                        ' before sending; presences without it are treated as received and passed
                        ' to OnPresence.
                        If x1.HasAttribute("send") Then
                            x1.RemoveAttribute("send")

                            ExClient.Client.Send(x1)
                        Else
                            My.Forms.frmMain.OnPresence(Nothing, x1)
                        End If
                    End If

            End Select
        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replays every key that still has queued elements; like GetTasks it needs _taskList set,
    ''' because Count is read without a null check.
    ''' </summary>
    Public Shared Sub DoAllTask()
        Try
            If _taskList.Count = 0 Then Exit Sub

            Dim currentTaskList As TaskInfo() = GetTasks()
            For Each task As TaskInfo In currentTaskList
                If task.ElementQueue.Count > 0 Then
                    DoTask(task.Key)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Meant to be called repeatedly. Each call adds one to CountDown for every task with Interval
    ''' above 0 and replays a task once CountDown reaches Interval. Example: with Interval 3,
    ''' CountDown goes 1, 2, then 3 on the third call, when DoTask runs and removes the key. Tasks
    ''' with Interval 0 are never counted here.
    ''' </summary>
    Public Shared Sub DoInteralTask()
        Try
            If _taskList Is Nothing OrElse _taskList.Count = 0 Then Exit Sub
            Dim tasks As TaskInfo() = GetTasks()

            Dim currentTaskList As TaskInfo() = (From t In tasks
                                                 Where t.Interval > 0).ToArray

            If currentTaskList Is Nothing OrElse currentTaskList.Count = 0 Then Exit Sub

            For Each task As TaskInfo In currentTaskList
                task.CountDown += 1

                If task.CountDown >= task.Interval Then
                    DoTask(task.Key)
                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties and discards the list, then disposes the delegate, file, interval and
    ''' delegate-argument task helpers; a later Add or Init creates the list again.
    ''' </summary>
    Public Shared Sub Dispose()
        Try
            If _taskList IsNot Nothing Then
                _taskList.Clear()
            End If

            _taskList = Nothing

            ToDoDelegateTask.Dispose()
            ToDoFileTask.Dispose()
            ToDoIntervalTask.Dispose()
            ToDoDelegateArgTask.Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class

''' <summary>
''' Per-key record of deferred elements and their timing state.
''' </summary>
Friend NotInheritable Class TaskInfo

    Public Key As String

    ''' <summary>
    ''' Elements in arrival order; DoTask takes them out first-in, first-out.
    ''' </summary>
    Public ElementQueue As Queue(Of Element)
    ''' <summary>
    ''' Copied into the "tcnt" attribute of a message replayed on the earlier-logs path.
    ''' </summary>
    Public Arg1 As String

    ''' <summary>
    ''' Set to True when DoTask starts emptying the queue.
    ''' </summary>
    Public IsProcess As Boolean
    ''' <summary>
    ''' Fixed when the task is created; later Adds for the same key do not change it.
    ''' </summary>
    Public IsNewMessages As Boolean

    'Countdown interval
    Public Interval As Short
    ''' <summary>
    ''' Counts DoInteralTask calls; reaching Interval triggers the replay.
    ''' </summary>
    Public CountDown As Short

    Public Sub New()
        ElementQueue = New Queue(Of Element)
        Interval = 0
    End Sub
End Class
