' Holds outgoing forwards and incoming file messages until the files they name are no longer being
' transferred, then sends or processes them. Add puts a TaskFileInfo in the shared list and starts
' a one-second Windows Forms timer. Each tick snapshots the list, bumps every task's wait counter,
' and lets ProcessFile check the task against the live transfers in Util.FileForms. A task that
' passes is handled once, by Actions.ProcessMessage for "R" tasks or SendForwardMessage otherwise,
' and is then removed. The timer stops on the first tick that finds the list empty. Init must run
' before Add, or the list is Nothing and Add's empty Catch drops the task.
Imports System.Text
Imports OM.Packet.protocol
Imports OM.Common
Imports OM.Common.Func
Imports OM.Packet
Imports OM.File
Imports VB = Microsoft.VisualBasic

Friend NotInheritable Class ToDoFileTask
    ''' <summary>
    ''' Taken by Add and GetTasksCount; the tick-side snapshot and removals run without it.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Private Shared _taskList As List(Of TaskFileInfo)
    Private Shared _timer As Windows.Forms.Timer

    ''' <summary>
    ''' Discards any queued tasks and starts with an empty list.
    ''' </summary>
    Public Shared Sub Init()
        If _taskList IsNot Nothing Then
            _taskList.Clear()
            _taskList = Nothing
        End If
        _taskList = New List(Of TaskFileInfo)()
    End Sub

    Private Shared Sub StartTimer()
        ' While tasks are pending a timer already exists, so further Adds don't create another;
        ' EndTimer nulls it, so the next Add after the queue drains builds a fresh one.
        If _timer Is Nothing Then
            _timer = New Windows.Forms.Timer()
            _timer.Enabled = True
            _timer.Interval = 1000
            AddHandler _timer.Tick, AddressOf TimerElapsed
        End If
    End Sub

    Public Shared Sub EndTimer()
        If _timer IsNot Nothing Then
            _timer.Enabled = False
            _timer = Nothing
        End If
    End Sub

    Private Shared Sub TimerElapsed()
        DoTask()
    End Sub

    ''' <summary>
    ''' Queues a forward task. files is a ';'-separated list, so "a.pdf;b.png" becomes two entries,
    ''' and serverList holds the recipient groups walked by SendForwardMessage. Errors are
    ''' swallowed, so a failed Add leaves no trace.
    ''' </summary>
    Public Shared Sub Add(currentUserKey As String, serverList As VB.Collection, files As String, mailMessage As client.Message)
        Try
            SyncLock _lock
                Dim taskInfo As New TaskFileInfo
                taskInfo.CurrentUserKey = currentUserKey
                taskInfo.ServerList = serverList
                taskInfo.Files = files.Split(";"c)
                taskInfo.UserMessage = mailMessage
                _taskList.Add(taskInfo)
            End SyncLock

            StartTimer()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Queues a received-message task tied to one transfer's fileID, so a same-named file in a
    ''' different transfer can't hold it back.
    ''' </summary>
    Public Shared Sub Add(files As String, mailMessage As client.Message, fileID As String)
        Try
            SyncLock _lock
                Dim taskInfo As New TaskFileInfo
                taskInfo.TaskType = "R"
                taskInfo.Files = files.Split(";"c)
                taskInfo.FileId = fileID
                taskInfo.UserMessage = mailMessage
                _taskList.Add(taskInfo)
            End SyncLock

            StartTimer()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called only from ProcessFile during a tick, which iterates a snapshot, so removing here
    ''' doesn't break the loop in DoTask.
    ''' </summary>
    Private Shared Sub Remove(tInfo As TaskFileInfo)
        Try
            _taskList.Remove(tInfo)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the list to an array so tasks can be removed while DoTask iterates; an empty list
    ''' gives a zero-length array through the 0 To -1 bounds.
    ''' </summary>
    Private Shared Function GetTasks() As TaskFileInfo()
        Dim filesTasks As TaskFileInfo()
        ReDim filesTasks(0 To _taskList.Count - 1)

        _taskList.CopyTo(filesTasks)

        Return filesTasks
    End Function

    Private Shared Function GetTasksCount() As Integer
        Dim fileTaskCount As Integer
        SyncLock _lock
            fileTaskCount = _taskList.Count
        End SyncLock

        Return fileTaskCount
    End Function

    Private Shared Sub DoTask()
        Try
            ' An empty queue stops the timer here, so it runs only while there is work.
            If GetTasksCount() = 0 Then
                EndTimer()
                Exit Sub
            End If

            Dim transferFiles = Util.FileForms
            Dim taskItems = GetTasks()
            For Each f In taskItems
                ' With the 1000 ms interval the counter roughly equals seconds waited; the cap
                ' keeps the Short from overflowing for a task that never clears.
                If f.ProcessCount < Short.MaxValue Then f.ProcessCount += 1S
                ProcessFile(f, transferFiles)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first transfer whose file name is in tInfo.Files is examined (for "R" tasks its
    ''' FileID must match too). It blocks the task unless it is still at 0% after more than 60
    ''' ticks. For example, a stalled 0% transfer holds the task on ticks 1–60 and releases it on
    ''' tick 61, while a transfer in progress holds it until it leaves Util.FileForms.
    ''' </summary>
    Private Shared Sub ProcessFile(tInfo As TaskFileInfo, transferFiles As Hashtable)
        Try
            Dim isProcess As Boolean = True
            For Each transFile As DictionaryEntry In transferFiles
                Dim fTransfer As FileTransfer = CType(transFile.Value, FileTransfer)
                Dim m As Boolean = True
                If tInfo.TaskType = "R" Then
                    m = tInfo.FileId.Equals(fTransfer.FileID)
                End If

                If m AndAlso tInfo.Files.Contains(fTransfer.FileName) Then
                    'wait and try after 60 seconds
                    If fTransfer.PProgress = 0 AndAlso tInfo.ProcessCount > 60 Then
                        'do nothing, not able to check way back
                    Else
                        isProcess = False
                    End If

                    Exit For
                End If
            Next

            If (Util.FileForms.Count = 0) OrElse isProcess Then
                ' IsProcessed makes handling one-shot, even if the task is seen again before it is
                ' removed.
                If Not tInfo.IsProcessed Then
                    tInfo.IsProcessed = True
                    If tInfo.TaskType = "R" Then 'save
                        'change msg.body if file renamed'
                        Dim jmsg = JsonToObject(Of JsonMessage)(tInfo.UserMessage.Body)
                        If jmsg IsNot Nothing Then
                            ' Each rename record for this file ID replaces the first file entry
                            ' (IsFile "1") whose text is the old name, so the processed body
                            ' carries the new name.
                            Dim msgList = MessageFileCollection.DequeueMessageFiles(jmsg.FileID)
                            If msgList IsNot Nothing Then
                                Dim isModify As Boolean = False
                                Dim jMsgDetail As OM.Common.JsonMessageDetails
                                For Each f In msgList
                                    If f.OldFilename <> f.NewFilename Then
                                        jMsgDetail = jmsg.UsersMessages.Where(Function(m) m.IsFile = "1" AndAlso m.Message = f.OldFilename).FirstOrDefault()
                                        If jMsgDetail IsNot Nothing Then
                                            jMsgDetail.Message = f.NewFilename
                                            isModify = True
                                        End If
                                    End If
                                Next

                                ' The body is re-serialised only when an entry changed; otherwise
                                ' the original JSON is kept.
                                If isModify Then
                                    tInfo.UserMessage.Body = ObjectToJson(jmsg)
                                End If
                            End If
                        End If
                        'change msg.body if file renamed'

                        Actions.ProcessMessage(ExClient.Client, tInfo.UserMessage)
                    Else 'send
                        SendForwardMessage(tInfo)
                    End If

                    Remove(tInfo)
                End If
            End If
        Catch ex As Exception
            ' A task that failed before IsProcessed was set stays queued and is retried next tick;
            ' one that failed while being handled is dropped rather than handled twice.
            LogData(ex)
            If tInfo.IsProcessed Then Remove(tInfo)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the forward to every recipient in tInfo.ServerList, a collection of groups whose
    ''' string items are room JIDs (containing "conference.") or user keys; empty items and unknown
    ''' users are skipped. The same two message objects are reused for every recipient: UserMessage
    ''' is sent to the server, and the clone is shown in local chat windows. count runs across all
    ''' groups and counts only recipients actually sent to.
    ''' </summary>
    Public Shared Sub SendForwardMessage(tInfo As TaskFileInfo)
        Try
            Dim sb As New StringBuilder
            Dim currentUserId As Long = ServerKey(tInfo.CurrentUserKey)
            Dim count As Short = 0
            Dim fileStr As String = String.Empty

            If tInfo.Files IsNot Nothing Then fileStr = String.Join(";", tInfo.Files)
            Dim mailMessage As client.Message = CType(tInfo.UserMessage.Clone(), client.Message)
            For Each uID In tInfo.ServerList
                sb = New StringBuilder
                If uID.Count > 0 Then
                    Dim gUserID As Long = ServerKey(uID(1).ToString)

                    For Each u As String In uID
                        If Not String.IsNullOrEmpty(u) Then
                            Dim to_j As OM.Packet.Jid
                            Dim lUser As LUser
                            Dim isRoom As Boolean = False
                            If u.Contains("conference.") Then
                                to_j = CreateJID(u, ExClient.Client.Displayname)
                                isRoom = True
                            Else
                                lUser = UserCollection.GetUser(UserID(u))
                                If lUser Is Nothing Then
                                    Continue For
                                End If
                                to_j = lUser.JKey
                            End If

                            Dim isFormOpen = ICHAT_TABS.IsChatFormExsits(to_j.Bare)
                            Dim frmChat As ChatMaster = Nothing
                            If isFormOpen Then
                                frmChat = ICHAT_TABS.GetChatForm(to_j.Bare)
                            End If

                            ' Each recipient gets a fresh ID on both copies, so the repeated sends
                            ' stay distinct messages.
                            tInfo.UserMessage.Id = OM.Common.Func.GetUniqueAlphaNumericID()
                            tInfo.UserMessage.To = to_j
                            mailMessage.Id = tInfo.UserMessage.Id
                            mailMessage.To = to_j
                            mailMessage.SetAttribute("files", fileStr)
                            ' The chatroom attribute is set or removed every time, because it
                            ' would otherwise carry over from the previous recipient.
                            If isRoom Then
                                mailMessage.Type = client.MessageType.GroupChat
                                mailMessage.SetAttribute("chatroom", "1")
                                tInfo.UserMessage.SetAttribute("chatroom", "1")
                            Else
                                mailMessage.Type = client.MessageType.Chat
                                mailMessage.RemoveAttribute("chatroom")
                                tInfo.UserMessage.RemoveAttribute("chatroom")
                            End If

                            tInfo.UserMessage.Type = mailMessage.Type
                            ' An open window dictates the send type; rooms are not echoed into it
                            ' here, and only the very first recipient's window is brought to the
                            ' front.
                            If isFormOpen Then
                                Dim extArgs = ICHAT_TABS.GetExtendsArg(to_j.Bare)
                                mailMessage.Type = extArgs.SendMessageType
                                tInfo.UserMessage.Type = extArgs.SendMessageType

                                If Not isRoom Then
                                    frmChat.ProcessMessage(mailMessage, "", extArgs)
                                End If

                                If count = 0 Then
                                    ActivateChatWindow(frmChat, extArgs)
                                End If
                            ElseIf count < 3 Then
                                If isRoom Then
                                    Dim chatRoom = OMDB.GetChatRoom(to_j.Bare)
                                    If chatRoom IsNot Nothing Then
                                        ICHAT_TABS.OpenChatRoom(chatRoom, Nothing, False, True, "", "", "", False)
                                    End If
                                Else
                                    frmChat = ICHAT_TABS.OpenChatWindow(lUser, Nothing, True, True, False, True, False, False, False)
                                    frmChat.ProcessMessage(mailMessage, lUser.Key, Nothing)
                                End If
                            Else
                                If Not isRoom Then
                                    Actions.SaveLog(Now, lUser.UserId, "S", lUser.Name.ToString, ExClient.Client.Displayname, tInfo.UserMessage.Id, tInfo.UserMessage.Body, False, False, True, False, "", "", "", "", False, True, False, False, "",
                                            tInfo.ReplyMessageID, False, fileStr, False, False, "", False, False, False, False, "", False, 0L)
                                End If
                            End If

                            ' Every branch ends in this send; for users, the recent-chats grid is
                            ' then updated with the body.
                            ExClient.Client.Send(tInfo.UserMessage)
                            If Not isRoom Then
                                frmUsers.ChangeRecentTabUserGrid(to_j.Bare, True, tInfo.UserMessage.Body, False, isRoom, True, False, ExClient.Client.Displayname, False, tInfo.ReplyMessageID,
                                            False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                            End If

                            count += 1
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the queue and stops the timer; Init is needed again before further Adds.
    ''' </summary>
    Public Shared Sub Dispose()
        If _taskList IsNot Nothing Then _taskList.Clear()
        _taskList = Nothing
        EndTimer()
    End Sub
End Class

''' <summary>
''' One queued job: TaskType "S" (the default) forwards through SendForwardMessage and "R" processes
''' a received message. ProcessCount counts ticks waited, and IsProcessed marks that handling has
''' begun.
''' </summary>
Friend NotInheritable Class TaskFileInfo
    Public CurrentUserKey As String
    Public ServerList As VB.Collection
    Public UserMessage As client.Message
    Public Files As String()
    Public ProcessCount As Short
    Public FileId As String
    Public TaskType As String = "S"
    Public IsProcessed As Boolean
    Public ReplyMessageID As String = "1"
End Class
