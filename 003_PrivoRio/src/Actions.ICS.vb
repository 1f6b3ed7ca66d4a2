Imports System.Xml.XPath
Imports OM.Packet
Imports OM.Snip
Imports System.Runtime.CompilerServices
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.DragDrop
Imports System.Net.Http
Imports OM.User
Imports Newtonsoft.Json.Linq
Imports OM.Common
Imports OM.Common.Commands

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' The room id is parsed from args(0), and a value that fails to parse leaves roomID at 0, so
    ''' the method returns without touching the log database. args(1) is converted to the unread
    ''' flag with the CBoolean extension and stored for that room.
    ''' </summary>
    Public Shared Sub UpdateUnreadMessage(args As String())
        Try
            Dim roomID As Long
            Long.TryParse(args(0), roomID)
            If roomID = 0 Then Exit Sub
            Dim unread As Boolean = args(1).ToString().CBoolean()
            OMLOGDB.UpdateUnreadMessage(roomID, unread)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Disable Warning IDE0051 ' Remove unused private members
    Private Shared Sub RequestDeviceInfo(ByVal m As Message)
#Enable Warning IDE0051 ' Remove unused private members
        Try
            ' The incoming message object is reused as the reply: cmd becomes 101, the sender's
            ' esid value is moved into sid, and esid is removed so it is not echoed back.
            m.SetAttribute("cmd", 101)
            m.SetAttribute("sid", m.GetAttribute("esid"))
            m.RemoveAttribute("esid")
            ' The body has the form "UserA||PC1 (V" followed by the application version string and
            ' ")". The Windows user name and the machine name are separated by a double pipe.
            Dim str As String = String.Format("{0}||{1}", Environment.UserName, String.Format("{0} (V{1})", Environment.MachineName, My.Application.Info.Version.ToVersionString()))
            m.Body = str
            ' Swap is called on the same message after the body is set and before Send, so the
            ' reply leaves from this reused object rather than a new one.
            m.Swap()
            ExClient.Client.Send(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ResponseDeviceInfo(ByVal m As Message)
        Try
            ' The sender's user part is converted with CInt, so a non-numeric value throws and is
            ' only logged. Users that are not LUser instances are ignored.
            Dim _user = TryCast(UserCollection.GetUser(CInt(m.From.User)), OM.User.LUser)
            If _user Is Nothing Then Exit Sub
            _user.RaiseEvent_OnDeviceInfo(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the keys of all local chat rooms joined by commas, for example rooms "a" and "b"
    ''' give "a,b". It returns Nothing both when there are no rooms and when reading them fails, so
    ''' callers cannot tell the two cases apart.
    ''' </summary>
    Public Shared Function GetChatRoomsKey() As String
        Try
            Dim chatrooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms()
            If Not chatrooms Is Nothing AndAlso chatrooms.Count > 0 Then Return String.Join(",", chatrooms.Select(Function(r) r.GetRoomKey).ToArray())
            Return Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Refreshes stored photos for the users that UserCollection reports as offline. Their DB
    ''' records are loaded in one call, and every photo that UpdatePhotoToDB accepts is collected
    ''' into one list written with a single AddPhotos call.
    ''' </summary>
    Public Shared Sub RequestUserPhotosAndUpdateToDB()
        Try
            Dim ids() As Long = UserCollection.GetOfflineUsers.Select(Function(ou) ou.UserId).ToArray()
            Dim lusers() As OM.OMDB.DTO.User = OMDB.GetUserList(ids)
            Dim dbUser As OM.OMDB.DTO.User, user As LUser, userList As New List(Of OM.OMDB.DTO.Photo)
            If Not lusers Is Nothing Then
                For i As Short = 0 To lusers.Length - 1
                    dbUser = lusers(i)
                    If Not dbUser Is Nothing Then
                        ' The signed-in user's own record is skipped, so only other users' photos
                        ' are refreshed here.
                        If dbUser.ServerUserID.Equals(ExClient.Client().UserId) Then Continue For
                        user = UserCollection.GetUser(dbUser.ServerUserID)
                        ' A photo DTO is queued only when the in-memory user exists and
                        ' UpdatePhotoToDB returns True for that user's current PhotoKey, called
                        ' with False as its third argument.
                        If Not user Is Nothing AndAlso UpdatePhotoToDB(dbUser, user.PhotoKey, False) Then
                            userList.Add(GetDTOPhoto(user, dbUser.ServerUserID, user.PhotoKey, ""))
                        End If
                    End If
                Next
                If Not userList Is Nothing AndAlso userList.Count > 0 Then OMDB.AddPhotos(userList)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters. The choice is persisted to the registry first, then the shared flag is
    ''' set before the change event is raised, so handlers that read Template.IS_DARK_THEME already
    ''' see the new value. The menu is updated last.
    ''' </summary>
    Public Shared Sub ChangeTheme(ByVal val As Boolean)
        Try
            RegistryHelper.SetDarkTheme(val)
            Template.IS_DARK_THEME = val
            Template.RaiseEvent_OnThemeChange()
            frmUsers.SetDarkModeToMenu()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Shared Sub SetAndSendPersonalMessage(ByVal pMessage As String)
        Try
            'Send Personal Message
            Dim mypresence As New Presence
            mypresence.Type = PresenceType.Presence
            mypresence.Show = ExClient.Client().UserStatus
            mypresence.Status = pMessage
            ExClient.Client().Send(mypresence)

            'Update Client Instance
            ExClient.Client().PersonalMessage = pMessage

            'Update user List Instance
            Dim user As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            If Not user Is Nothing Then
                user.PersonalMessage = pMessage

                'Update User List
                frmUsers.ChangePersonalMessageAndStatus(user)
            End If

            'Update Title
            frmMain.ChangeStatus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The value is written under the settings key as spelled here, trailing space included, so any
    ''' code that reads it back must use the identical key.
    ''' </summary>
    Public Shared Sub SaveLastSyncMessageID(ByVal lastMessageID As String)
        Try
            OMDB.SaveSettingstoDB("LastSyncMessageID ", lastMessageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets both the message and the activity sync markers by saving an empty string for each.
    ''' </summary>
    Public Shared Sub ClearLastSyncMessageID()
        Try
            SaveLastSyncMessageID(String.Empty)
            ClearLastActivitySyncMessageID()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveChatRoomLastSyncMessageID(ByVal roomKeyWithLastMessageIDs As String)
        Try
            ' Room markers are saved only when Is_Above_1_9_33_Server returns True, otherwise the
            ' call does nothing. Clearing them in ClearChatRoomLastSyncMessageID has no such
            ' check.
            If Not Is_Above_1_9_33_Server() Then Exit Sub
            OMDB.UpdateChatRoomLastMessageIDs(roomKeyWithLastMessageIDs)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearChatRoomLastSyncMessageID()
        Try
            OMDB.ClearChatRoomLastMessageIDs()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveLastSyncActivityMessageID(ByVal lastMessageID As String)
        Try
            OMDB.SaveSettingstoDB("LastSyncActivityMessageID ", lastMessageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearLastActivitySyncMessageID()
        Try
            SaveLastSyncActivityMessageID(String.Empty)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Simply reports the shared IS_SYNC_LOG flag.
    ''' </summary>
    Public Shared Function IsSyncTime() As Boolean
        Return IS_SYNC_LOG
    End Function

    ''' <summary>
    ''' No return type is declared, so the Boolean comes back boxed as Object. Only an attribute
    ''' value of exactly "1" gives True. A missing attribute or any other value gives False.
    ''' </summary>
    Public Shared Function IsAPINotify(ByVal msg As Message)
        Dim IsNotify As Boolean = False
        Try
            If Not msg Is Nothing AndAlso msg.HasAttribute("notify") Then
                Dim strNotify As String = msg.GetAttribute("notify")
                If Not strNotify Is Nothing Then IsNotify = strNotify.Equals("1")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return IsNotify
    End Function

    ''' <summary>
    ''' Unlike the notify and deleted checks, this defaults to True: a message without the alert
    ''' attribute counts as an alert. When the attribute is present, only "1" keeps it True, so
    ''' alert="0" gives False.
    ''' </summary>
    Public Shared Function IsAPIAlert(ByVal msg As Message)
        Dim IsAlert As Boolean = True
        Try
            If Not msg Is Nothing AndAlso msg.HasAttribute(ApiConstants.ALERT) Then
                Dim strAlert As String = msg.GetAttribute(ApiConstants.ALERT)
                If Not strAlert Is Nothing Then IsAlert = strAlert.Equals("1")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return IsAlert
    End Function

    ''' <summary>
    ''' Same pattern as IsAPINotify. The deleted attribute must be exactly "1" for True, and
    ''' everything else gives False.
    ''' </summary>
    Public Shared Function IsAPIDeleted(ByVal msg As Message)
        Dim result As Boolean = False
        Try
            If Not msg Is Nothing AndAlso msg.HasAttribute(ApiConstants.DELETED) Then
                Dim value As String = msg.GetAttribute(ApiConstants.DELETED)
                If Not value Is Nothing Then result = value.Equals("1")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return result
    End Function

    Public Shared Sub RemoveUserChat(ByVal chatKey As String, ByVal name As String)
        Try
            'Send Remove Request
            Dim ciq As New IQ()
            ciq.From = New Jid(String.Format("{0}/{1}", chatKey, ExClient.Client().Displayname))
            ciq.To = New Jid(chatKey)
            ciq.Type = IqType.[set]
            Dim xPayloadAdmin As New Admin()
            xPayloadAdmin.AddItem(New AdminItem() With {.Nickname = name.Trim(), .Role = RoomRole.none, .Reason = "Removed"})
            ciq.AddChild(xPayloadAdmin)
            ExClient.Client().Send(ciq)

            'Disable Send
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArg Is Nothing Then Exit Sub
            Dim fChat As ChatMaster = ICHAT_TABS.GetChatForm(chatKey)
            If fChat Is Nothing Then Exit Sub
            ICHAT_TABS.ChangeGroupChatTitle(fChat, xArg)
            ICHAT_TABS.GroupChatDisableSend(fChat, xArg)
            ExtendsGroupChat.RemoveShortCutCommandUser(fChat, xArg, name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SyncTaskPlugin(ByVal body As String)
        Try
            ' The check is a case-sensitive substring test, so any body containing "task" anywhere
            ' triggers a cmd 116 notice to the Task plugin.
            If Not body.Contains("task") Then Exit Sub
            Dim msg As New Message()
            msg.SetAttribute("cmd", 116)
            msg.SetAttribute("source", "ot")
            PluginServices.SendMessageToPlugin("Task", msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SendRemoteServerConnectedToPlugins(ByVal args() As String)
        Try
            ' Messages queued under "REMOTESERVERCONNECTED_" plus args(0) are drained in FIFO
            ' order to the selected plugins. The task entry is removed only after the queue is
            ' empty.
            Dim key As String = String.Format("REMOTESERVERCONNECTED_{0}", args(0))
            Dim task As TaskInfo = ToDoTask.GetTask(key)
            If Not task Is Nothing Then
                While task.ElementQueue.Count > 0
                    SendMessageToSelectedPlugins(task.ElementQueue.Dequeue())
                End While
                ' Remove
                ToDoTask.Remove(key)
            Else
                Console.WriteLine("NotExists")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SendMessageToSelectedPlugins(ByVal m As Message)
        Try
            ' Each message goes to the Notes, Meeting and Drive plugins in that order, and the
            ' same Message instance is passed to all three.
            Dim plugins() As String = New String() {"Notes", "Meeting", "Drive"}
            For Each plug In plugins
                PluginServices.SendMessageToPlugin(plug, m)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a createtask request for the Meeting plugin. The task name travels as the body and
    ''' the chatroom flag is added only for rooms.
    ''' </summary>
    Public Shared Sub CreateMessageAsTask(fromJid As Jid, toJid As Jid, taskName As String, projectName As String, ByVal parentKey As String, ByVal isChatRoom As Boolean)
        Try
            Dim msg = New Message()
            msg.From = fromJid
            msg.To = toJid
            msg.SetAttribute("createtask", "1")
            msg.SetAttribute("source", "")
            msg.SetAttribute("projectname", projectName)
            msg.SetAttribute("parentkey", parentKey)
            If isChatRoom Then msg.SetAttribute("chatroom", 1)
            msg.Body = taskName
            PluginServices.SendMessageToPlugin("Meeting", msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an autocreatetask request for the Task plugin instead. rsid is added only when
    ''' isChatroom is True and remoteServerID is positive, so a remote server id is dropped for
    ''' one-to-one chats.
    ''' </summary>
    Public Shared Sub AutoCreateTask(fromJid As Jid, toJid As Jid, taskName As String, projectName As String, ByVal parentKey As String, Optional isChatroom As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            Dim msg = New Message()
            msg.From = fromJid
            msg.To = toJid
            msg.SetAttribute("autocreatetask", "1")
            msg.SetAttribute("source", "")
            msg.SetAttribute("projectname", projectName)
            msg.SetAttribute("parentkey", parentKey)
            If isChatroom Then
                msg.SetAttribute("chatroom", 1)
                If remoteServerID > 0L Then msg.SetAttribute("rsid", remoteServerID)
            End If
            msg.Body = taskName
            PluginServices.SendMessageToPlugin("Task", msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ResetWebApi(ByVal data As String)
        Try
            ' The data is split on "^": "1^8443" turns SSL on and sets the port to 8443. A port
            ' that fails to parse makes TryParse set WEB_API_PORT to 0. A missing second part
            ' throws after the SSL flag has already changed.
            Dim values() As String = data.Split("^")
            IS_SSL_WEB_API = values(0).Equals("1")
            Integer.TryParse(values(1), WEB_API_PORT)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records that the user started a call setup for this key. Entries older than 60000 ms are
    ''' purged first. Their keys are collected before removal because the dictionary cannot be
    ''' changed while it is being enumerated. Marking an existing key refreshes its timestamp.
    ''' </summary>
    Private Shared Sub MarkPendingCallSetup(ByVal key As String)
        If Not String.IsNullOrEmpty(key) Then
            SyncLock _pendingCallSetupLock
                Dim expiredKeys As List(Of String) = Nothing
                For Each entry As KeyValuePair(Of String, DateTime) In _pendingCallSetup
                    If (DateTime.UtcNow - entry.Value).TotalMilliseconds > 60000 Then
                        If expiredKeys Is Nothing Then expiredKeys = New List(Of String)
                        expiredKeys.Add(entry.Key)
                    End If
                Next
                If Not expiredKeys Is Nothing Then
                    For Each expiredKey As String In expiredKeys
                        _pendingCallSetup.Remove(expiredKey)
                    Next
                End If
                _pendingCallSetup(key) = DateTime.UtcNow
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The check is one-shot: a found key is always removed, and True is returned only if it was
    ''' marked within 60000 ms. A key marked at t and taken at t+45s gives True. At t+75s it gives
    ''' False, and a second call for the same key gives False either way.
    ''' </summary>
    Private Shared Function TakePendingCallSetup(ByVal key As String) As Boolean
        If String.IsNullOrEmpty(key) Then Return False
        SyncLock _pendingCallSetupLock
            Dim requestedAt As DateTime
            If _pendingCallSetup.TryGetValue(key, requestedAt) Then
                _pendingCallSetup.Remove(key)
                Return (DateTime.UtcNow - requestedAt).TotalMilliseconds <= 60000
            End If
            Return False
        End SyncLock
    End Function

    Public Shared Sub GetVoiceCodecSettingsFromServer(xArg As ExtendsChatArgs, voicevideoCmd As CAD, Optional arg1 As String = "")
        Try
            Dim msgRequest = New Message
            msgRequest.Type = MessageType.normal
            If Not xArg Is Nothing Then
                msgRequest.To = xArg.SendKey
                ' Both the room or chat key and the bare send key are marked because the reply is
                ' matched later on its sender's bare JID, which may equal either one.
                MarkPendingCallSetup(xArg.Key)
                If Not xArg.SendKey Is Nothing Then MarkPendingCallSetup(xArg.SendKey.Bare)
            End If
            msgRequest.From = ExClient.Client().MyJid
            msgRequest.SetAttribute("mt", 5)
            msgRequest.SetAttribute("cmd", CMD.ADaVA)
            msgRequest.SetAttribute("cmd2", voicevideoCmd)
            If Not String.IsNullOrEmpty(arg1) Then msgRequest.SetAttribute("arg1", arg1)
            ExClient.Client.Send(msgRequest)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessVoiceCodecSettings(msg As Message)
        Try
            ' The codec settings are stored globally before any other check, so even replies that
            ' are later ignored update VOICE_CODEC_SETTINGS.
            If Not msg Is Nothing Then OM.Common.Modcommon.VOICE_CODEC_SETTINGS = msg.Body
            ' A reply with no sender only refreshes the settings screen when it is open, and no
            ' call is started.
            If msg.From Is Nothing Then
                Dim sSet As frmSettings = frmMain.GetSettingsScreen()
                If Not sSet Is Nothing Then
                    sSet.LoadRDInit(True)
                End If
                Exit Sub
            End If
            Dim chatFormKey As String = msg.From.Bare
            If Not ICHAT_TABS.IsChatFormExsits(chatFormKey) Then
                Exit Sub
            End If
            ' A call request is sent only for an open chat form that still has a fresh pending
            ' mark from GetVoiceCodecSettingsFromServer. Anything else is logged and dropped.
            If Not TakePendingCallSetup(chatFormKey) Then
                LogData("CALL-SETUP: ignored unsolicited VoiceCodecSettings for " & chatFormKey & " cmd2=" & CStr(Val(msg.GetAttribute("cmd2"))) & " (no pending user-initiated call request)")
                Exit Sub
            End If
            Dim cForm As ChatMaster = ICHAT_TABS.GetChatForm(chatFormKey)
            Dim cmd2 As CAD = Val(msg.GetAttribute("cmd2"))
            ' cmd2 echoes the call type from the request. Desktop share and video have their own
            ' paths, and every other value falls through to a voice call.
            Select Case cmd2
                Case CAD.RB_DESKTOP_SHARE_SUBSCRIPTION
                    cForm.SendDesktopShareRequest(ICHAT_TABS.GetExtendsArg(cForm, chatFormKey), msg, "")
                Case CAD.RB_VIDEO_CALL
                    cForm.SendVideoCallRequest(ICHAT_TABS.GetExtendsArg(cForm, chatFormKey), msg)
                Case Else
                    cForm.SendVoiceCallRequest(ICHAT_TABS.GetExtendsArg(cForm, chatFormKey), msg)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a Drive listing request and returns the sent message so the caller can match the reply
    ''' by its Id. It returns Nothing if building or sending fails. By default it asks for 20
    ''' entries dated from 1/1/1900.
    ''' </summary>
    Public Shared Function SendDriveFileRequest(Optional lastMessageID As String = "", Optional lastMessageDate As Date = #1/1/1900#, Optional noOfMessages As Int16 = 20, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal searchValue As String = "", Optional ByVal subFolder As String = "", Optional ByVal orderBy As String = "", Optional ByVal orderType As String = "", Optional remoteServerID As Long = 0) As protocol.client.Message
        Try
            Dim msg = New Message()
            msg.Type = MessageType.normal
            msg.Id = GetUniqueAlphaNumericID()
            msg.From = OM.User.UserServices.GetCurrentUser().JKey
            ' userKey takes priority over roomKey. When both are empty, no To is set.
            If Not String.IsNullOrEmpty(userKey) Then
                msg.To = New Jid(userKey)
            ElseIf Not String.IsNullOrEmpty(roomKey) Then
                msg.To = New Jid(roomKey)
            End If
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", CMD.DRV)
            msg.SetAttribute("mid", lastMessageID)
            msg.SetAttribute("dt", lastMessageDate.UTCFormatDate())
            msg.SetAttribute("tmsg", noOfMessages)
            msg.SetAttribute("sval", searchValue)
            ' If the sub folder is available then pass it to the API
            If Not String.IsNullOrEmpty(subFolder) AndAlso String.IsNullOrEmpty(searchValue) Then
                msg.SetAttribute("folder", subFolder)
            End If
            If Not String.IsNullOrEmpty(orderBy) Then msg.SetAttribute("orderby", orderBy)
            If Not String.IsNullOrEmpty(orderType) Then msg.SetAttribute("ordertype", orderType)
            If remoteServerID > 0L Then msg.SetAttribute("rsid", remoteServerID)
            OM.User.UserServices.SendMessage(msg)
            Return msg
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles the reply to a Drive file open. The local version key from the vkey attribute is
    ''' compared with the server key in the body to decide whether the cached temp copy can be
    ''' reused.
    ''' </summary>
    Private Shared Sub ProcessDriveFileVersionKey(ByVal msg As Message)
        Dim remoteServerID As Long = 0
        Try
            Dim fileName As String = msg.GetAttribute("fname")
            Dim localVersionKey As String = msg.GetAttribute("vkey")
            Dim remoteVersionKey As String = msg.Body
            Dim driveFileKey As String = ConvertToDriveFileKey(fileName)
            ' The cache name joins the message Id with the file name, for example Id "x1" and
            ' "docs/a.pdf" give TEMP_PATH\Drive\x1_a.pdf.
            Dim localFileName As String = String.Format("{0}_{1}", msg.Id, IO.Path.GetFileName(fileName))
            Dim filePath As String = IO.Path.Combine(TEMP_PATH, "Drive", localFileName)
            Dim role As String = msg.GetAttribute("role")
            ' When the keys differ, the cached copy is deleted so it will be downloaded again, and
            ' the new key and role are stored. When they match and are non-empty, only a non-empty
            ' role is updated.
            If localVersionKey <> remoteVersionKey Then
                If IO.File.Exists(filePath) Then IO.File.Delete(filePath)
                OMDB.UpdateDriveFileVersionKey(driveFileKey, remoteVersionKey, role)
            ElseIf Not String.IsNullOrEmpty(localVersionKey) AndAlso Not String.IsNullOrEmpty(role) Then
                OMDB.UpdateDriveFileRole(driveFileKey, role)
            End If
            ' Return if it from sync
            If msg.HasAttribute("updateonly") Then Exit Sub

            ' An existing cached copy is handed to Process.Start. Otherwise the file is downloaded
            ' from the sender, with rsid parsed when present and 0 kept otherwise.
            If IO.File.Exists(filePath) Then
                Process.Start(filePath)
            Else
                If msg.HasAttribute("rsid") Then Long.TryParse(msg.GetAttribute("rsid"), remoteServerID)
                DownloadDriveFile(msg.From, fileName, msg.GetAttribute("mid"), msg.GetAttribute("sourcefrom"), remoteServerID)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

End Class
