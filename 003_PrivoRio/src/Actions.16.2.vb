Imports System.IO
Imports System.Text
Imports OM.Core.IChat
Imports OM.Common
Imports OM.Common.Commands
Imports OM.User
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.iq.roster
Imports OM.Plugin

Partial Class Actions

    ''' <summary>
    ''' Pulls the stored user records for every offline user, refreshes each one's photo through
    ''' UpdatePhotoToDB, and writes only the photos that call reports as updated back to the
    ''' database in a single batch at the end.
    ''' </summary>
    Public Shared Sub RequestUserPhotosAndUpdateToDB()
        Try
            Dim offlineUsers As OM.User.UserInfo() = UserCollection.GetOfflineUsers()
            Dim userKeys As Long() = offlineUsers.Select(Function(ou) ou.UserId).ToArray()
            ' The lookup uses the offline users' numeric IDs, so users who are online are never
            ' part of this refresh.
            Dim photoUserList As OM.OMDB.DTO.User() = Modcommon.OMDB.GetUserList(userKeys)
            If photoUserList IsNot Nothing Then
                Dim userDto As OM.OMDB.DTO.User
                Dim user As LUser
                Dim photoList As New List(Of OM.OMDB.DTO.Photo)
                For index As Int16 = 0 To photoUserList.Length - 1 Step 1
                    userDto = photoUserList(index)
                    If userDto IsNot Nothing Then
                        ' The signed-in user's own record is skipped even if the database returns
                        ' it.
                        If Not userDto.ServerUserID.Equals(ExClient.Client().UserId) Then
                            user = UserCollection.GetUser(userDto.ServerUserID)
                            If user IsNot Nothing Then
                                ' The third argument is False here, and a photo is queued only
                                ' when UpdatePhotoToDB returns True, so unchanged or failed photos
                                ' are not rewritten.
                                If UpdatePhotoToDB(userDto, user.PhotoKey, False) Then
                                    ' The photo is built from the live user's PhotoKey, not from
                                    ' the database row, with an empty string for the final
                                    ' argument.
                                    photoList.Add(GetDTOPhoto(user, userDto.ServerUserID, user.PhotoKey, ""))
                                End If
                            End If
                        End If

                    End If
                Next

                ' All collected photos go to AddPhotos in one call; when no user qualified, the
                ' database is not touched.
                If photoList IsNot Nothing AndAlso photoList.Count > 0 Then
                    Modcommon.OMDB.AddPhotos(photoList)
                End If
            End If
        Catch ex As Exception
            ' Any failure, including one from the database lookup, is logged and the whole refresh
            ' is abandoned, so photos already collected in this run are not saved.
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Theme"
    ''' <summary>
    ''' Applies a light or dark theme choice and keeps it for later sessions.
    ''' </summary>
    Public Shared Sub ChangeTheme(ByVal [val] As Boolean)
        Try
            ' The choice is written to the registry first, then to the shared flag, and only then
            ' is the change event raised, so handlers that read Template.IS_DARK_THEME see the new
            ' value.
            RegistryHelper.SetDarkTheme([val])
            OM.Common.Template.IS_DARK_THEME = [val]
            Template.RaiseEvent_OnThemeChange()
            ' The user list menu is refreshed last, after the event handlers have run.
            frmUsers.SetDarkModeToMenu()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Personal Message"
    ''' <summary>
    ''' Set the personal message and send to the server for the current user
    ''' </summary>
    Public Shared Sub SetAndSendPersonalMessage(ByVal pMessage As String)
        ' The presence packet is sent before any local state changes, so a send failure leaves the
        ' cached personal message and the user list unchanged.
        Try
            Dim presence As protocol.client.Presence = New protocol.client.Presence()
            presence.Type = OM.Packet.protocol.client.PresenceType.PersonalMessage
            ' Show carries the current status so that changing the message does not also change
            ' the user's visible status.
            presence.Show = ExClient.Client().UserStatus
            presence.Status = pMessage
            ExClient.Client().Send(presence)
            ExClient.Client().PersonalMessage = pMessage
            ' The user's own entry in the user collection is updated too, because the contact list
            ' draws from that entry rather than from the client object.
            Dim user As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            If user IsNot Nothing Then
                user.PersonalMessage = pMessage
                ' UserStatus.None is passed so the list refreshes the message without applying a
                ' new status.
                frmUsers.ChangePersonalMessageAndStatus(user, OM.User.UserStatus.None)
            End If
            frmMain.ChangeStatus()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Stores the ID of the last synced message in the settings table, which later syncs can read.
    ''' </summary>
    Public Shared Sub SaveLastSyncMessageID(ByVal lastMessageID As String)
        Try
            ' The setting key is used exactly as written, including its trailing space, so any
            ' code reading this setting must use the same text.
            Modcommon.OMDB.SaveSettingstoDB("LastSyncMessageID ", lastMessageID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets both the message sync marker and the activity sync marker, so the next sync starts
    ''' with neither position set.
    ''' </summary>
    Public Shared Sub ClearLastSyncMessageID()
        Try
            SaveLastSyncMessageID(String.Empty)
            ClearLastActivitySyncMessageID()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The argument is passed to the database as a single string holding room keys with their last
    ''' message IDs; this method does not parse it.
    ''' </summary>
    Public Shared Sub SaveChatRoomLastSyncMessageID(ByVal roomKeyWithLastMessageIDs As String)
        Try
            ' Nothing is saved unless Modcommon.Is_Above_1_9_33_Server returns True.
            If Not Modcommon.Is_Above_1_9_33_Server() Then
                Return
            End If
            Modcommon.OMDB.UpdateChatRoomLastMessageIDs(roomKeyWithLastMessageIDs)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the save, clearing runs whatever server is connected.
    ''' </summary>
    Public Shared Sub ClearChatRoomLastSyncMessageID()
        Try
            Modcommon.OMDB.ClearChatRoomLastMessageIDs()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses its own key, separate from the message sync marker, and that key also ends with a
    ''' space.
    ''' </summary>
    Public Shared Sub SaveLastSyncActivityMessageID(ByVal lastMessageID As String)
        Try
            Modcommon.OMDB.SaveSettingstoDB("LastSyncActivityMessageID ", lastMessageID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearLastActivitySyncMessageID()
        Try
            ' Clearing means saving an empty string under the same key, not deleting the setting.
            Actions.SaveLastSyncActivityMessageID(String.Empty)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the shared Modcommon.IS_SYNC_LOG flag as it stands; nothing here sets it.
    ''' </summary>
    Public Shared Function IsSyncTime() As Boolean
        Return Modcommon.IS_SYNC_LOG
    End Function

    ''' <summary>
    ''' Returns True only when the message has a "notify" attribute whose value is exactly "1"; a
    ''' missing message, a missing attribute or any other value gives False.
    ''' </summary>
    Public Shared Function IsAPINotify(ByVal msg As OM.Packet.protocol.client.Message)
        Dim isNotify As Boolean = False
        Try
            If msg IsNot Nothing AndAlso msg.HasAttribute("notify") Then
                Select Case msg.GetAttribute("notify")
                    Case "1"
                        isNotify = True
                End Select
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return isNotify
    End Function

    ''' <summary>
    ''' The default here is the opposite of IsAPINotify: a message with no alert attribute counts as
    ''' an alert. Only when the attribute is present does its value decide, so "1" gives True while
    ''' "0" or "yes" gives False.
    ''' </summary>
    Public Shared Function IsAPIAlert(ByVal msg As OM.Packet.protocol.client.Message)
        Dim isAlert As Boolean = True
        Try
            If msg IsNot Nothing AndAlso msg.HasAttribute(ApiConstants.ALERT) Then
                Dim alertValue As String = msg.GetAttribute(ApiConstants.ALERT)
                ' A present but null attribute value keeps the default of True.
                If alertValue IsNot Nothing Then
                    isAlert = alertValue.Equals("1")
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return isAlert
    End Function

    ''' <summary>
    ''' Like IsAPINotify, a message counts as deleted only when the deleted attribute is exactly
    ''' "1"; every other case gives False.
    ''' </summary>
    Public Shared Function IsAPIDeleted(ByVal msg As Message)
        Dim isDeleted As Boolean = False
        Try
            If msg IsNot Nothing AndAlso msg.HasAttribute(ApiConstants.DELETED) Then
                Select Case msg.GetAttribute(ApiConstants.DELETED)
                    Case "1"
                        isDeleted = True
                End Select
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return isDeleted
    End Function

    ''' <summary>
    ''' Asks the group chat room to remove a member by nickname, then refreshes the open chat tab
    ''' for that room if there is one.
    ''' </summary>
    Public Shared Sub RemoveUserChat(ByVal chatKey As String, ByVal name As String)
        Try
            ' The IQ is sent from the current user's nickname inside the room (room key, slash,
            ' display name) and addressed to the room itself.
            Dim iq As IQ = New IQ With {
                .From = New Jid(String.Format("{0}/{1}", chatKey, ExClient.Client().Displayname)),
                .[To] = New Jid(chatKey),
                .Type = OM.Packet.protocol.client.IqType.[set]
            }
            Dim admin = New OM.Packet.protocol.iq.Admin()
            ' Setting the role to none in an admin item is the request that removes the occupant;
            ' the nickname is trimmed so stray spaces in the list do not stop it from matching.
            admin.AddItem(New AdminItem() With {
                          .Nickname = name.Trim,
                          .Role = OM.Packet.protocol.iq.RoomRole.none,
                          .Reason = "Removed"})
            iq.AddChild(admin)
            ExClient.Client().Send(iq)
            ' The request has already been sent at this point, so if the room has no open tab the
            ' method simply ends without UI work.
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArg Is Nothing Then Return
            Dim chat As ChatMaster = ICHAT_TABS.GetChatForm(chatKey)
            If chat Is Nothing Then Return
            ' The tab title, the send controls and the shortcut command list are all refreshed
            ' after the removal request.
            ICHAT_TABS.ChangeGroupChatTitle(chat, xArg)
            ICHAT_TABS.GroupChatDisableSend(chat, xArg)
            ExtendsGroupChat.RemoveShortCutCommandUser(chat, xArg, name)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Task Plugin"
    ''' <summary>
    ''' Notifies the Task plugin to sync only when the body contains "task"; the match is
    ''' case-sensitive, so "Task" alone does not trigger it.
    ''' </summary>
    Public Shared Sub SyncTaskPlugin(ByVal body As String)
        Try
            If Not body.Contains("task") Then
                Return
            End If
            Dim message As New Message
            ' The command number and source value are fixed; the plugin receives no other data
            ' from the body.
            message.SetAttribute("cmd", 116)
            message.SetAttribute("source", "ot")
            PluginServices.SendMessageToPlugin("Task", message)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delivers the messages queued for a remote server connection, whose key is built from the
    ''' first argument, for example "REMOTESERVERCONNECTED_7" when args(0) is "7".
    ''' </summary>
    Private Shared Sub SendRemoteServerConnectedToPlugins(ByVal args As String())
        Try
            Dim key As String = String.Format("REMOTESERVERCONNECTED_{0}", args(0))
            Dim task As TaskInfo = ToDoTask.GetTask(key)
            If task IsNot Nothing Then
                ' The queue is drained in arrival order, and each message goes to every plugin in
                ' the fixed list before the next one is taken.
                While task.ElementQueue.Count > 0
                    SendMessageToSelectedPlugins(task.ElementQueue.Dequeue)
                End While
                ToDoTask.Remove(key)
            Else
                ' When no task exists for the key, the only trace is a console line; nothing is
                ' logged.
                Console.WriteLine("NotExists")
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub SendMessageToSelectedPlugins(ByVal m As Message)
        Try
            ' The same message object is handed to all three plugins in the order Notes, Meeting,
            ' Drive; a failure in one send ends the loop for the plugins after it.
            Dim pluginList As String() = New String() {"Notes", "Meeting", "Drive"}
            For Each plugin As String In pluginList
                PluginServices.SendMessageToPlugin(plugin, m)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Meetings"
    ''' <summary>
    ''' Sends the message text to the meeting plugin to be created as a task.
    ''' </summary>
    Public Shared Sub CreateMessageAsTask(ByVal fromJid As OM.Packet.Jid, ByVal toJid As OM.Packet.Jid, ByVal taskName As String, ByVal projectName As String, ByVal parentKey As String, ByVal isChatRoom As Boolean)
        ' Builds a plugin message marked with createtask and hands it to the Meeting plugin; the
        ' task name travels as the body.
        Try
            Dim asTask As New OM.Packet.protocol.client.Message()
            asTask.From = fromJid
            asTask.To = toJid
            asTask.SetAttribute("createtask", "1")
            asTask.SetAttribute("source", "")
            asTask.SetAttribute("projectname", projectName)
            asTask.SetAttribute("parentkey", parentKey)
            If isChatRoom Then
                ' The chatroom attribute is added only for chat rooms; direct chats leave it out
                ' instead of setting it to 0.
                asTask.SetAttribute("chatroom", 1)
            End If
            asTask.Body = taskName
            OM.Plugin.PluginServices.SendMessageToPlugin("Meeting", asTask)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "AutoTask"
    ''' <summary>
    ''' Same shape as CreateMessageAsTask, but marked autocreatetask and sent to the Task plugin
    ''' instead of Meeting.
    ''' </summary>
    Public Shared Sub AutoCreateTask(ByVal fromJid As OM.Packet.Jid, ByVal toJid As OM.Packet.Jid, ByVal taskName As String, ByVal projectName As String, ByVal parentKey As String, Optional ByVal isChatroom As Boolean = False, Optional ByVal remoteServerID As Long = 0L)
        Try
            Dim asTask As New OM.Packet.protocol.client.Message()
            asTask.From = fromJid
            asTask.To = toJid
            asTask.SetAttribute("autocreatetask", "1")
            asTask.SetAttribute("source", "")
            asTask.SetAttribute("projectname", projectName)
            asTask.SetAttribute("parentkey", parentKey)
            If isChatroom Then
                asTask.SetAttribute("chatroom", 1)
                ' The remote server ID is attached only to chat room tasks with an ID above zero;
                ' for direct chats it is ignored even if given.
                If remoteServerID > 0 Then
                    asTask.SetAttribute("rsid", remoteServerID)
                End If
            End If
            asTask.Body = taskName
            OM.Plugin.PluginServices.SendMessageToPlugin("Task", asTask)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Reads a caret-separated pair, where the first field "1" turns on SSL and the second is the
    ''' port; "1^8443" gives SSL on port 8443, and "0^80" gives no SSL on port 80.
    ''' </summary>
    Private Shared Sub ResetWebApi(ByVal data As String)
        Try
            Dim splitData As String() = data.Split("^")
            IS_SSL_WEB_API = (splitData(0).Equals("1"))
            ' A non-numeric port field leaves WEB_API_PORT at 0, and input with no caret throws
            ' here after the SSL flag has already been set.
            Integer.TryParse(splitData(1), WEB_API_PORT)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Voice Call"

    ''' <summary>
    ''' Asks the server for the voice codec settings, and the reply is handled by
    ''' ProcessVoiceCodecSettings.
    ''' </summary>
    Public Shared Sub GetVoiceCodecSettingsFromServer(ByVal xArg As ExtendsChatArgs, ByVal voicevideoCmd As CAD, Optional ByVal arg1 As String = "")
        Try
            Dim msg As New protocol.client.Message()
            msg.Type = protocol.client.MessageType.response
            If xArg IsNot Nothing Then
                ' When xArg is Nothing, the request has no To, and ProcessVoiceCodecSettings
                ' treats a reply without From as belonging to the settings screen.
                msg.To = xArg.SendKey
            End If
            msg.From = ExClient.Client.myJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 122)
            ' cmd2 carries the call command so that the reply can be routed to the matching call
            ' request in a chat.
            msg.SetAttribute("cmd2", voicevideoCmd)
            ' arg1 is attached only when it is not empty.
            If Not String.IsNullOrEmpty(arg1) Then
                msg.SetAttribute("arg1", arg1)
            End If

            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the codec settings from the reply body, then either reloads the settings screen or
    ''' resumes the pending call in the chat named by the sender.
    ''' </summary>
    Public Shared Sub ProcessVoiceCodecSettings(ByVal msg As protocol.client.Message)
        Try
            If msg IsNot Nothing Then
                ' VOICE_CODEC_SETTINGS is set before any call request is sent, so the chat form's
                ' send methods can use the new settings.
                VOICE_CODEC_SETTINGS = msg.Body
            End If
            If msg.From Is Nothing Then
                Dim frm As frmSettings = frmMain.GetSettingsScreen()
                If frm IsNot Nothing Then
                    frm.LoadRDInit(True)
                End If
            Else
                Dim ckey As String = msg.From.Bare
                If ICHAT_TABS.IsChatFormExsits(ckey) Then
                    Dim chatForm As ChatMaster = ICHAT_TABS.GetChatForm(ckey)
                    ' The cmd2 value echoed back picks the action: 54 starts a desktop share
                    ' request, 55 a video call request, and any other value, including a missing
                    ' one that Val reads as 0, a voice call request.
                    Select Case CShort(Val(msg.GetAttribute("cmd2")))
                        Case 54
                            chatForm.SendDesktopShareRequest(ICHAT_TABS.GetExtendsArg(chatForm, ckey), msg, "")
                        Case 55
                            chatForm.SendVideoCallRequest(ICHAT_TABS.GetExtendsArg(chatForm, ckey), msg)
                        Case Else
                            chatForm.SendVoiceCallRequest(ICHAT_TABS.GetExtendsArg(chatForm, ckey), msg)
                    End Select
                End If
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Drive File"
    ''' <summary>
    ''' Sends a drive file listing request and returns the sent message so callers can match the
    ''' reply by its Id; it returns Nothing if building or sending fails.
    ''' </summary>
    Public Shared Function SendDriveFileRequest(Optional ByVal lastMessageID As String = "", Optional ByVal lastMessageDate As Date = #1/1/1900#, Optional ByVal noOfMessages As Int16 = 20, Optional ByVal userKey As String = "", Optional ByVal roomKey As String = "", Optional ByVal searchValue As String = "", Optional ByVal subFolder As String = "", Optional ByVal orderBy As String = "", Optional ByVal orderType As String = "", Optional ByVal remoteServerID As Long = 0L) As OM.Packet.protocol.client.Message
        Try
            Dim msg As New protocol.client.Message()
            msg.Type = protocol.client.MessageType.response
            msg.Id = OM.Common.Func.GetUniqueAlphaNumericID
            msg.From = UserServices.GetCurrentUser.JKey
            ' When both a user key and a room key are given, the user key wins; with neither, the
            ' message has no To.
            If Not String.IsNullOrEmpty(userKey) Then
                msg.To = New Jid(userKey)
            ElseIf Not String.IsNullOrEmpty(roomKey) Then
                msg.To = New Jid(roomKey)
            End If
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 125)
            msg.SetAttribute("mid", lastMessageID)
            ' The default date of 1 January 1900 is still formatted and sent, since dt is always
            ' included.
            msg.SetAttribute("dt", StringHelper.UTCFormatDate(lastMessageDate))
            msg.SetAttribute("tmsg", noOfMessages)
            msg.SetAttribute("sval", searchValue)
            ' The folder is sent only when there is no search value, so a search always runs
            ' without the subfolder filter.
            If Not String.IsNullOrEmpty(subFolder) AndAlso String.IsNullOrEmpty(searchValue) Then
                msg.SetAttribute("folder", subFolder)
            End If
            If Not String.IsNullOrEmpty(orderBy) Then
                msg.SetAttribute("orderby", orderBy)
            End If
            If Not String.IsNullOrEmpty(orderType) Then
                msg.SetAttribute("ordertype", orderType)
            End If
            If remoteServerID > 0 Then
                msg.SetAttribute("rsid", remoteServerID)
            End If
            UserServices.SendMessage(msg)
            Return msg
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles the server's version reply for a drive file: it syncs the stored version key and
    ''' role, then opens the cached copy or requests a fresh download.
    ''' </summary>
    Private Shared Sub ProcessDriveFileVersionKey(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            Dim fileName As String = msg.GetAttribute("fname")
            Dim vkey As String = msg.GetAttribute("vkey")
            Dim vkeyCurrent As String = msg.Body
            ' The file key is the name of the folder holding the file, for example "KEY" for
            ' "docs/KEY/report.pdf".
            Dim fileKey As String = ConvertToDriveFileKey(fileName)
            ' The cached copy is named with the message Id as a prefix, for example
            ' "ab12_report.pdf", so different requests for the same file name do not collide.
            Dim tempFileName As String = String.Format("{0}_{1}", msg.Id, IO.Path.GetFileName(fileName))
            Dim driveFolder As String = Path.GetFullPath(Path.Combine(Modcommon.TEMP_PATH, "Drive"))
            Dim tempFilePath As String = Path.GetFullPath(Path.Combine(driveFolder, tempFileName))
            ' The resolved path must lie inside the Drive temp folder; a name that resolves
            ' outside it ends processing before any file is deleted or opened.
            If Not tempFilePath.StartsWith(driveFolder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If
            Dim role As String = msg.GetAttribute("role")
            'If versionkeys are not same then the old temporary file is removed so that it is downloaded again.
            If (vkey <> vkeyCurrent) Then
                If FILE.Exists(tempFilePath) Then
                    FILE.Delete(tempFilePath)
                End If
                ' When the versions differ, the stored key becomes the current one from the body,
                ' and the role is saved with it.
                Modcommon.OMDB.UpdateDriveFileVersionKey(fileKey, vkeyCurrent, role)
            Else
                ' With matching versions only the role is refreshed, and only when both the
                ' version key and the role are present.
                If Not String.IsNullOrEmpty(vkey) AndAlso Not String.IsNullOrEmpty(role) Then
                    Modcommon.OMDB.UpdateDriveFileRole(fileKey, role)
                End If
            End If

            'No need to download the file when only an update is requested.
            If msg.HasAttribute("updateonly") Then
                Return
            End If
            ' An existing cached file is opened directly; only a missing one triggers a download,
            ' which passes on the remote server ID when it is present and parseable.
            If FILE.Exists(tempFilePath) Then
                Process.Start(tempFilePath)
            Else
                Dim remoteServerID As Long
                If msg.HasAttribute("rsid") Then
                    Long.TryParse(msg.GetAttribute("rsid"), remoteServerID)
                End If
                DownloadDriveFile(msg.From, fileName, msg.GetAttribute("mid"), msg.GetAttribute("sourcefrom"), remoteServerID)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Requests a drive file from the server, reusing the caller's message ID as the message Id so
    ''' the reply can be tied to that request.
    ''' </summary>
    Public Shared Sub DownloadDriveFile(ByVal toJid As OM.Packet.Jid, ByVal filePath As String, ByVal messageID As String, Optional ByVal sourceFrom As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            ' fileKey is computed here but not used later in this method.
            Dim fileKey As String = OM.Common.Modcommon.ConvertToDriveFileKey(filePath)
            Dim msg As New OM.Packet.protocol.client.Message()
            msg.Type = client.MessageType.response
            msg.Id = messageID
            msg.To = toJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 66)
            msg.SetAttribute("filename", filePath)
            msg.SetAttribute("drivefile", 1)
            If remoteServerID > 0 Then
                msg.SetAttribute("rsid", remoteServerID)
            End If
            ' Any non-empty sourceFrom marks the request as coming from the view log: the ID is
            ' registered with ViewLogDownloadFileHelper and the attribute is always sent as
            ' "viewlog", whatever value was passed.
            If Not String.IsNullOrEmpty(sourceFrom) Then
                ViewLogDownloadFileHelper.AddFile(messageID)
                msg.SetAttribute("sourcefrom", "viewlog")
            End If
            UserServices.SendMessage(msg)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the last folder name in the path, for example "KEY" from "a/KEY/file.txt", and an
    ''' empty string when the path has no folder part.
    ''' </summary>
    Private Shared Function ConvertToDriveFileKey(ByVal fPath As String) As String
        Return Path.GetFileName(Path.GetDirectoryName(fPath))
    End Function
#End Region

#Region "Group Chat Announcements"
    ''' <summary>
    ''' Closes the announcements of the group chat that are no longer new.
    ''' </summary>
    Public Shared Sub CloseGroupAnnouncements(ByVal chatForm As ChatMaster)
        ' Iterates a copy of the announcement keys, so closing a plugin does not disturb the loop
        ' even if the announcement dictionary changes.
        Try
            Dim caKeys As New List(Of String)
            Dim plugin As OM.Plugin.Details
            Dim xArg As ExtendsChatArgs
            For Each akey As String In Util.AnnouncementForms.Keys.ToArray()
                plugin = Util.AnnouncementForms.Item(akey)
                ' Only announcements that IsNewAnnouncement rejects are closed, and only when chat
                ' args still exist for them; new ones stay open.
                If Not IsNewAnnouncement(plugin) Then
                    xArg = ICHAT_TABS.GetExtendsArg(plugin.Key)
                    If xArg IsNot Nothing Then
                        ' The browser chat entry is removed before the plugin is closed in the
                        ' given chat form.
                        ICHAT_TABS.RemoveBrowserChatCollection(plugin.Key)
                        chatForm.ClosePlugin(xArg)
                    End If
                End If
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "iChatServerRooms"
    ''' <summary>
    ''' Builds an HTML list of the users who have seen a room message, using the semicolon-separated
    ''' user IDs in the body, and shows it in the view log or in the open group chat.
    ''' </summary>
    Private Shared Sub ProcessLastSeenRoomUsers(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            Dim seenUsers As New StringBuilder()
            Dim roomKey As String = msg.From.Bare
            Dim seenData As String = msg.Body
            Dim users As String()
            If Not String.IsNullOrEmpty(seenData) Then
                users = seenData.Split(";")
                Dim userInfos As UserInfo() = UserCollection.GetUsers()
                ' Only known users whose IDs appear in the body are kept, sorted by name; IDs that
                ' match no user are dropped.
                userInfos = userInfos.Where(Function(u) users.Contains(u.UserId)).OrderBy(Function(u) u.Name).ToArray()
                If userInfos IsNot Nothing AndAlso userInfos.Count > 0 Then
                    Dim luinfo As LUser
                    For Each userInfo In userInfos
                        luinfo = userInfo
                        seenUsers.Append("<li class='ack-item'>")
                        ' Names are HTML-encoded because the list is injected into the page as
                        ' markup.
                        seenUsers.AppendFormat("<span class='ack-user'>{0}</span>", System.Net.WebUtility.HtmlEncode(luinfo.Name))
                        seenUsers.Append("</li>")
                    Next
                End If
            Else
                ' An empty body shows a single "-" entry, while a body whose IDs match nobody
                ' produces an empty list.
                seenUsers.Append("<li class='ack-item'>")
                seenUsers.Append("<span class='ack-user'>-</span>")
                seenUsers.Append("</li>")
            End If
            ' The viewlog attribute picks the target, and the list is shown only if that target is
            ' visible or open.
            If msg.HasAttribute("viewlog") Then
                If My.Forms.frmViewLog.Visible Then
                    My.Forms.frmViewLog.webViewLog.Document.InvokeScript("showlastseenusers", New String() {roomKey, msg.Id, seenUsers.ToString()})
                End If
            Else
                If ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then
                    Dim chatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(roomKey)
                    If chatForm IsNot Nothing Then
                        ' The seen-users container is created on the page before the list is
                        ' inserted into it.
                        chatForm.webChat.Document.InvokeScript("createseenusers", New String() {BrowserHelper.GetSeenUsersInnerHtml()})
                        chatForm.webChat.Document.InvokeScript("showlastseenusers", New String() {roomKey, msg.Id, seenUsers.ToString()})
                    End If
                End If
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows when a message was seen as a one-item list, in the view log or in the chat tab for the
    ''' key.
    ''' </summary>
    Public Shared Sub ShowMessageSeenDate(ByVal messageID As String, ByVal cKey As String, ByVal msgTime As Date, Optional ByVal isViewLog As Boolean = False)
        Try
            Dim seenUsers As New StringBuilder()
            Dim seenTime As Date = OMLOGDB.GetSeenDate(messageID, msgTime)
            ' A seen date with a year of 1900 or earlier means no date is recorded, so nothing is
            ' shown and the page is left unchanged.
            If seenTime.Year > 1900 Then
                seenUsers.Append("<li class='ack-item'>")
                seenUsers.AppendFormat("<span class='ack-user'>{0}</span>", StringHelper.GetDateString(seenTime))
                seenUsers.Append("</li>")
            Else
                Return
            End If
            If isViewLog Then
                If My.Forms.frmViewLog.Visible Then
                    My.Forms.frmViewLog.webViewLog.Document.InvokeScript("showlastseenusers", New String() {cKey, messageID, seenUsers.ToString()})
                End If
            Else
                ' Unlike the room version, this looks up a regular chat form for the key.
                If ICHAT_TABS.IsChatFormExsits(cKey) Then
                    Dim chatForm As ChatMaster = ICHAT_TABS.GetChatForm(cKey)
                    If chatForm IsNot Nothing Then
                        chatForm.webChat.Document.InvokeScript("createseenusers", New String() {BrowserHelper.GetSeenUsersInnerHtml()})
                        chatForm.webChat.Document.InvokeScript("showlastseenusers", New String() {cKey, messageID, seenUsers.ToString()})
                    End If
                End If
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region
End Class
