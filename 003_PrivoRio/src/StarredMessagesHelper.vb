''' <summary>
''' Keeps an in-memory list of starred messages in step with the local log database, the open chat
''' pages and the server. Starring or unstarring updates the list, toggles the star through page
''' scripts and writes the database. It then sends a headline packet, or, when not authenticated or
''' running as a peer client, leaves the change recorded in the database instead.
''' RequestStarredMessages asks the server for stars since the last one held and switches AddQueue
''' into buffering. ProcessQueue later saves the buffered packets in batches, sends stored offline
''' stars and switches AddQueue back to saving each packet directly. _collectionLock guards the list
''' and _queueLock guards the buffer.
''' </summary>
Public Class StarredMessagesHelper
    ''' <summary>
    ''' Starts empty, so lookups made before Init find nothing; Init replaces the whole list with
    ''' what the log database returns, and every read or write of it goes through _collectionLock.
    ''' </summary>
    Private Shared _starredMessageCollection As New List(Of OM.OMDB.DTO.LimitedStarredMessages)
    ''' <summary>
    ''' Nothing means no sync is running and AddQueue saves each packet straight away; a live queue
    ''' means RequestStarredMessages has started a sync and packets wait for ProcessQueue.
    ''' </summary>
    Private Shared _elementQueue As Queue(Of OM.Packet.protocol.client.Message)
    Private Shared ReadOnly _collectionLock As New Object
    ''' <summary>
    ''' AddQueue takes this lock first and then _collectionLock through ParseMessage and AddMessage,
    ''' so any new code that holds both must take them in that same order.
    ''' </summary>
    Private Shared ReadOnly _queueLock As New Object

    Public Shared Sub Init()
        Try
            SyncLock _collectionLock
                ' The assignment happens only after the query returns, so a failed load is logged
                ' and the previous list stays in place.
                _starredMessageCollection = Modcommon.OMLOGDB.GetLimitedStarredMessages()
            End SyncLock
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckMessageExists(ByVal messageID As String) As Boolean
        Dim result As Boolean
        Try
            SyncLock _collectionLock
                ' The result stays False if the lookup throws, so a failure reads as not starred.
                result = _starredMessageCollection.Where(Function(s) s.MessageID = messageID).Count > 0
            End SyncLock
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return result
    End Function

    Public Shared Function GetStarredMessage(ByVal messageID As String) As OM.OMDB.DTO.LimitedStarredMessages
        SyncLock _collectionLock
            ' Returns Nothing when the ID is not held; if the ID appears more than once, the entry
            ' earliest in list order is returned.
            Return _starredMessageCollection.Where(Function(s) s.MessageID = messageID).FirstOrDefault()
        End SyncLock
    End Function

    Public Shared Sub AddMessage(ByVal tableName As String, ByVal userID As Long, _
                                 ByVal groupchatKey  As String, _
                                 ByVal messageID As String, ByVal displayName As String, _
                                 Optional isViewLog As Boolean = False, _
                                 Optional ByVal wBrowser As WebBrowser = Nothing)
        ' The list and the chat icon are updated before the database write, so if the save throws,
        ' the error is logged while the star stays shown and held in memory.
        Try
            AddMessage(userID, groupchatKey,
                       messageID, displayName)

            ' The view-log browser is touched only when isViewLog is set, and it must then be
            ' given, because a Nothing browser throws inside ToggleViewLogStarredIcon and is only
            ' logged.
            If(isViewLog = True) Then 
                ToggleViewLogStarredIcon(messageID, true, displayName,wBrowser)
            End If

            Dim isOfflineMode As Boolean
                ' Offline means not authenticated or running as a peer client; DeleteMessage uses
                ' the same test to choose its path.
                If Not ExClient.Client.Authenticated OrElse ExClient.Client.IsPeerClient Then isOfflineMode = True

            ' The offline flag goes into the save; only an online save that returns a log is sent
            ' at once, otherwise nothing reaches the server from here.
            Dim uLog As OM.OMDB.DTO.UserLog = Modcommon.OMLOGDB.SaveStarredMessage(tableName, userID, groupchatKey, messageID, isOfflineMode)

            If uLog IsNot Nothing AndAlso isOfflineMode = False Then
                SendStarredMessage(uLog)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the public AddMessage and ParseMessage; each entry gets CreatedTime = Now rather
    ''' than a server time, and any exception is swallowed without logging.
    ''' </summary>
    Private Shared Sub AddMessage(ByVal userID As Long,
                                  ByVal groupchatKey As String,
                                  ByVal messageID As String, _
                                  ByVal displayName As String)
        Try
            SyncLock _collectionLock
                _starredMessageCollection.Add(New OM.OMDB.DTO.LimitedStarredMessages With {
                                                    .MessageID = messageID,
                                                    .UserID = userID,
                                                    .GroupChatKey = groupchatKey,
                                                    .CreatedTime = Now
                                                    })
            End SyncLock

            ToggleStarredIcon(userID, groupchatKey, messageID, True, displayName)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub DeleteMessage(ByVal userID As Long, ByVal groupchatKey As String, ByVal messageID As String, Optional ByVal viewlog As Boolean = False, Optional ByVal wBrowser As WebBrowser = Nothing)
        Try
            SyncLock _collectionLock
                ' GetStarredMessage takes _collectionLock again, which works because SyncLock
                ' re-enters on the same thread; an unknown ID yields Nothing and Remove then
                ' leaves the list unchanged.
                _starredMessageCollection.Remove(GetStarredMessage(messageID))
            End SyncLock
            If(viewlog = True) Then
                ToggleViewLogStarredIcon(messageID, False,"", wBrowser)
            End If

            ToggleStarredIcon(userID, groupchatKey, messageID, False)
            ' The stored creation time comes back from the delete and is passed on as the dt
            ' attribute of the delete packet.
            Dim createdTime As DateTime = Modcommon.OMLOGDB.DeleteStarredMessage(messageID)

            If Not ExClient.Client.Authenticated OrElse ExClient.Client.IsPeerClient Then
                ' Offline, the unstar is not sent but recorded as an offline message ID in the
                ' table for today's date, with the SR marker.
                Call MessageAcknowledgement.SaveOfflineMessageIDs(userID, messageID, _
                                                                    Modcommon.OMLOGDB.CTableName(Now),
                                                                     False, False, groupchatKey, False, "SR")
            Else
                SendDeleteStarredMessage(messageID, userID, groupchatKey, createdTime)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A positive userID means a one-to-one chat found through the contact's key; zero or less
    ''' means a group chat found by groupchatKey. With no open form, nothing is toggled.
    ''' </summary>
    Private Shared Sub ToggleStarredIcon(ByVal userID As Long,
                                         ByVal groupchatKey As String,
                                         ByVal messageID As String,
                                         ByVal isShow As Boolean,
                                         Optional ByVal displayName As String = "")
        Try
            Dim cForm As ChatMaster
            Dim key As String 

            If userID > 0 Then
                    If UserCollection.GetUser(userID) IsNot Nothing Then
                        key = UserCollection.GetUser(userID).Key
                        If ICHAT_TABS.IsChatFormExsits(key) Then
                            cForm = ICHAT_TABS.GetChatForm(key)
                        End If
                    End If
                Else
                    If ICHAT_TABS.IsGroupChatFormExsits(groupchatKey) Then
                        cForm = ICHAT_TABS.GetGroupChatForm(groupchatKey)
                    End If
            End if

            If cForm IsNot Nothing Then
                ' BeginInvoke moves the script call onto the form's UI thread, which matters
                ' because ParseMessage reaches here from the thread pool via TreadProcessQueue; it
                ' returns at once, so the icon changes after this method ends.
                cForm.BeginInvoke(New MethodInvoker(Sub()
                                        If isShow = True Then
                                            ' The class starred-s is requested only when
                                            ' displayName equals the signed-in user's display
                                            ' name; otherwise an empty class is passed.
                                            Dim bgclassname As String = ICHAT_DESIGN.GetStarredMessage(messageID, IIf(displayName = ExClient.Client.Displayname, "starred-s",""))
                                            cForm.webChat.Document.InvokeScript("showstarredmessage",
                                                                         New String() {messageID, bgclassname})
                                        Else
                                            cForm.webChat.Document.InvokeScript("hidestarredmessage", _
                                                                     New String() {messageID})
                                        End If
                                    End Sub))
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub ToggleViewLogStarredIcon(ByVal messageID As String,
                                         ByVal isShow As Boolean,
                                         Optional ByVal displayName As String = "",
                                         Optional ByVal wBrowser As WebBrowser = Nothing)
        Try
            ' Unlike ToggleStarredIcon, the script runs on the calling thread without marshaling,
            ' so callers must already be on the browser's thread.
            If isShow = True Then
                Dim bgclassname As String = ICHAT_DESIGN.GetStarredMessage(messageID, IIf(displayName = ExClient.Client.Displayname, "starred-s",""))
                wBrowser.Document.InvokeScript("showstarredmessage",
                                                                 New String() {messageID, bgclassname})
            Else
                    wBrowser.Document.InvokeScript("hidestarredmessage", _
                                                                     New String() {messageID})
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a headline packet whose Id is the starred message's ID and sends it at once through
    ''' the connected client.
    ''' </summary>
    Public Shared Sub SendStarredMessage(ByVal uLog As OM.OMDB.DTO.UserLog)
        Try
            Dim m As New OM.Packet.protocol.client.Message()
            m.Type = OM.Packet.protocol.client.MessageType.cHeadline
            Dim key As String = ""

            If uLog.IsGroupChat Then
                ' A group star is addressed to groupchatKey/FromName, with chatroom=1 added for
                ' chat rooms; a direct star goes to the contact's key.
                m.To = New OM.Packet.Jid(String.Format("{0}/{1}", uLog.GroupChatKey, uLog.FromName))
                If uLog.IsChatRoom Then
                    m.SetAttribute("chatroom", "1")
                End If
            Else
                ' An unknown UserID makes this line throw, and the packet is then logged and not
                ' sent.
                key = UserCollection.GetUser(uLog.UserID).Key
                m.To = New OM.Packet.Jid(key)
            End If

            m.Id = uLog.MessageID
            m.From = ExClient.Client.Myjid
            m.Body = uLog.Message

            m.SetAttribute("mtype", uLog.Type)
            m.SetAttribute("dt", StringHelper.UTCFormatDate(OM.Common.Modcommon.ToDateTime(uLog.CreatedTime)))
            If uLog.IsFile Then
                m.SetAttribute("fi", "1")
                ' For a file with no text, the body carries the file name instead; for example, a
                ' starred attachment with an empty Message sends FileName.
                If String.IsNullOrEmpty(uLog.Message) Then m.Body = uLog.FileName
            End If
            ExClient.Client.Send(m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub SendOfflineStarredMessages()
        Try
            ' Each stored offline star is rebuilt as a UserLog and sent through
            ' SendStarredMessage; a Nothing result from the database sends nothing.
            Dim sMessages As List(Of OM.OMDB.DTO.StarredMessages) = Modcommon.OMLOGDB.GetOfflineStarredMessages

            If sMessages Is Nothing Then Exit Sub

            For Each sMessage As OM.OMDB.DTO.StarredMessages In sMessages
                SendStarredMessage(New OM.OMDB.DTO.UserLog() With {
                                                                .IsGroupChat = sMessage.IsGroupchat,
                                                                .IsChatRoom = sMessage.IsChatroom,
                                                                .UserID = sMessage.UserID,
                                                                .FromName = sMessage.FromName,
                                                                .GroupChatKey = sMessage.GroupchatKey,
                                                                .MessageID = sMessage.MessageID,
                                                                .Message = sMessage.Message,
                                                                .CreatedTime = sMessage.CreatedTime,
                                                                .IsFile = sMessage.IsFile,
                                                                .Type = sMessage.Type
                                                                })
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The #1/1/1900# default marks an unknown creation time: only years after 1900 add dt, so a
    ''' call without createdTime sends just Id, From and To.
    ''' </summary>
    Public Shared Sub SendDeleteStarredMessage(ByVal messageID As String, ByVal userID As Long, ByVal groupchatKey As String, Optional ByVal createdTime As Date = #1/1/1900#)
        Try
            Dim m As New OM.Packet.protocol.client.Message()
            m.Type = OM.Packet.protocol.client.MessageType.cHeadline

            ' A non-empty groupchatKey sends to the bare group address with no resource, unlike
            ' SendStarredMessage.
            If Not String.IsNullOrEmpty(groupchatKey) Then
                m.To = New OM.Packet.Jid(groupchatKey)
            Else
                Dim key As String = UserCollection.GetUser(userID).Key
                m.To = New OM.Packet.Jid(key)
            End If

            m.Id = messageID
            m.From = ExClient.Client.Myjid
            If createdTime.Year > 1900 Then m.SetAttribute("dt", StringHelper.UTCFormatDate(createdTime))
            ExClient.Client.Send(m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestStarredMessages()
        Try
            ' The buffer is created before the request goes out, so every reply that reaches
            ' AddQueue waits for ProcessQueue instead of being saved one by one.
            InitQueue()
            Dim M As New OM.Packet.protocol.client.Message()
            Dim LMessageID As String = String.Empty
            ' Fallback tdt used when no star is held.
            Dim LDate As Date = New Date(599266080000000000)
            Dim sMessage As OM.OMDB.DTO.LimitedStarredMessages

            SyncLock _collectionLock
            If _starredMessageCollection IsNot Nothing AndAlso
                _starredMessageCollection.Count > 0 Then
                ' The last entry in the list is the sync point: the most recent one added by
                ' AddMessage, or the last row Init loaded.
                sMessage = _starredMessageCollection(_starredMessageCollection.Count - 1)
                If sMessage IsNot Nothing Then
                    LMessageID = sMessage.MessageID
                    ' Only the date part is kept, so tdt is midnight of that day rather than the
                    ' star's exact time.
                    LDate = sMessage.CreatedTime.Date()
                End If
            End If
            End SyncLock

            M.Type = OM.Packet.protocol.client.MessageType.cIQStanza
            M.From = ExClient.Client.Myjid
            M.SetAttribute("mt", 15)
            M.SetAttribute("mid",LMessageID)
            M.SetAttribute("mtype", "star")
            M.SetAttribute("tdt", StringHelper.UTCFormatDate(LDate))
            ExClient.Client.Send(M)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub InitQueue()
        ' Replaces any existing buffer, so packets still waiting in an old one are dropped.
        _elementQueue = New Queue(Of OM.Packet.protocol.client.Message)
    End Sub

    Private Shared Sub ClearQueue()
        _elementQueue = Nothing
    End Sub

    ''' <summary>
    ''' Copies and empties the buffer under _queueLock and returns the copy; the copy is empty when
    ''' no buffer exists.
    ''' </summary>
    Private Shared Function DrainQueue(ByVal clear As Boolean) As List(Of OM.Packet.protocol.client.Message)
        SyncLock _queueLock
            Dim items As New List(Of OM.Packet.protocol.client.Message)
            If _elementQueue IsNot Nothing Then
                items.AddRange(_elementQueue)
                _elementQueue.Clear()
            End If
            ' Setting the buffer to Nothing inside the same lock means no packet can slip in
            ' between the final copy and the switch to direct saving.
            If clear Then ClearQueue()
            Return items
        End SyncLock
    End Function

    Public Shared Sub AddQueue(ByVal m As OM.Packet.protocol.client.Message)
        Try
            SyncLock _queueLock
                ' Without a buffer, the packet is parsed and saved at once; parsing also adds it
                ' to the in-memory list and shows the star.
                If _elementQueue Is Nothing Then
                    Dim sMessage As OM.OMDB.DTO.StarredMessages = ParseMessage(m)
                    If sMessage IsNot Nothing Then Call Modcommon.OMLOGDB.SaveStarredMessage(sMessage)
                Else
                    _elementQueue.Enqueue(m)
                End If
            End SyncLock
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub TreadProcessQueue()
        Try
            ' Runs ProcessQueue on a thread-pool thread, so the caller does not wait for the
            ' database writes.
            Threading.ThreadPool.QueueUserWorkItem(Sub() ProcessQueue())
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessQueue()
        Try
            Dim queued As List(Of OM.Packet.protocol.client.Message) = DrainQueue(False)
            ' Repeats until a drain comes back empty, since packets can arrive while a batch is
            ' being saved; for example, 3 are drained and saved, 2 arrive meanwhile, the next pass
            ' saves those 2, and the third drain ends the loop.
            Do While queued.Count > 0
                Dim sMessages As New List(Of OM.OMDB.DTO.StarredMessages)
                For Each pending As OM.Packet.protocol.client.Message In queued
                    Dim sMessage As OM.OMDB.DTO.StarredMessages = ParseMessage(pending)
                    If sMessage IsNot Nothing Then sMessages.Add(sMessage)
                Next

                If sMessages.Count > 0 Then
                    ' Packets that fail to parse are left out, so the batch can be smaller than
                    ' the drain.
                    Call Modcommon.OMLOGDB.SaveStarredMessage(sMessages)
                End If
                queued = DrainQueue(False)
            Loop

            ' Both calls run while the buffer is still live, so stars that arrive during them are
            ' held rather than saved directly.
            ActivityLogHelper.DeleteStarredMessages()
            SendOfflineStarredMessages()
            ' Cleared last, and packets buffered meanwhile are saved. From here on, AddQueue saves
            ' each packet directly.
            For Each pending As OM.Packet.protocol.client.Message In DrainQueue(True)
                Dim lateMessage As OM.OMDB.DTO.StarredMessages = ParseMessage(pending)
                If lateMessage IsNot Nothing Then Call Modcommon.OMLOGDB.SaveStarredMessage(lateMessage)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Function ParseMessage(ByVal m As OM.Packet.protocol.client.Message) As OM.OMDB.DTO.StarredMessages
        Try
            Dim sMessage As New OM.OMDB.DTO.StarredMessages()
            Dim displayName As String
            sMessage.MessageID = m.Id
            ' dt and dt2 are read as UTC and turned into local time; an absent attribute leaves
            ' that time unset.
            If m.HasAttribute("dt") Then sMessage.CreatedTime = StringHelper.UTCFormatDate(m.GetAttribute("dt")).ToLocalTime
            If m.HasAttribute("dt2") Then sMessage.UpdatedTime = StringHelper.UTCFormatDate(m.GetAttribute("dt2")).ToLocalTime
            sMessage.Type = m.GetAttribute("mtype")
            sMessage.Message = m.Body

            ' A sender address containing conference. is treated as a group: UserID 0, the bare
            ' address as GroupchatKey and the resource as the sender's name.
            If m.From.ToString().Contains("conference.") Then
                sMessage.UserID = 0
                sMessage.GroupchatKey = m.From.Bare
                sMessage.IsChatroom = m.HasAttribute("chatroom")
                displayName = m.From.Resource
            Else
                sMessage.UserID = Modcommon.UserID(m.From)
                ' With mtype S the sender name is the signed-in user's display name; otherwise it
                ' is the contact's name, and an unknown contact leaves it Nothing.
                If sMessage.Type = "S" Then
                    displayName = ExClient.Client.Displayname
                Else
                    Dim User As LUser = UserCollection.GetUser(sMessage.UserID)
                    If (User IsNot Nothing) Then displayName = User.Name
                End If

            End If
            sMessage.FromName = displayName
            sMessage.IsFile = m.HasAttribute("fi")

            ' Parsing has a side effect: the star is added to the in-memory list and shown in an
            ' open chat before the caller saves it.
            AddMessage(sMessage.UserID, sMessage.GroupchatKey, sMessage.MessageID, sMessage.FromName)
            Return sMessage
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        ' Any parse error is logged and Nothing is returned, which both callers treat as a packet
        ' to skip.
        Return Nothing
    End Function
End Class
