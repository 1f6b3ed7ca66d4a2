' Handles incoming XMPP presence stanzas, updating the in-memory user records, the users grid, the
' database and the group chat tabs. ProcessPresence is the entry point: it defers stanzas until
' the roster has ended, finds the sender, then branches on unavailable versus available and on
' group chat versus contact. The first presence seen for the local user calls SetReceivedPresense,
' which flags the client, rebuilds the grid and runs the "IQSI" and "Message" queues. Later work
' relies on DoTasks, scheduled as an interval task, to drain those queues. Flags such as
' ReceivedPresense and IsRefreshRoster on the client object are read across all three methods.
Imports PrivoRio.Common
Imports PrivoRio.Common.Tools
Imports PrivoRio.Logs
Imports PrivoRio.Configuration
Imports PrivoRio.Services
Imports PrivoRio.Forms.UControls
Imports System.Security.Cryptography
Imports System.DirectoryServices
Imports System.IO
Imports PrivoRio.ServerServices
Imports OM.Common
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.x

Partial Friend NotInheritable Class Actions

#Region "XMPP Handlers"

    ''' <summary>
    ''' Any exception below, such as CShort failing on a non-numeric "nid" attribute, is caught by
    ''' the outer handler and logged, and the rest of the stanza is skipped.
    ''' </summary>
    Public Shared Sub ProcessPresence(ByVal xClient As OM.Client.XMPPClient, pres As protocol.client.Presence)
        Try
            If pres.From Is Nothing Then Return

            ' A sender is treated as a group chat when its full address contains "conference.";
            ' the "chatroom", "bulk" and "syncpersonalmessage" attributes then select sub-paths
            ' below.
            Dim IsGroupChat As Boolean = pres.From.ToString.Contains("conference.")
            Dim IsChatRoom As Boolean = pres.HasAttribute("chatroom")
            Dim IsBulkSet As Boolean = pres.HasAttribute("bulk")
            Dim IsSyncPeronalMessage As Boolean = pres.HasAttribute("syncpersonalmessage")

            ' Presence arriving before the roster has ended is queued under the "Presence" key and
            ' not processed now, so user lookups below only run against a loaded roster.
            If Not xClient.IsRosterEnd Then
                ToDoTask.Add(xClient, "Presence", pres, False, False, 5)
                Return
            End If

            Dim u As LUser = Nothing
            ' Group chat and chat room stanzas never resolve a contact, so u stays Nothing on
            ' those paths.
            If Not IsGroupChat AndAlso Not IsChatRoom Then
                u = UserCollection.GetUser(UserID(pres.From))
            End If

            ' An unknown contact is dropped, which guarantees u is not Nothing in every
            ' non-group-chat branch further down.
            If u Is Nothing AndAlso Not IsGroupChat Then
                Return
            End If

            Dim oldStatus As UserStatus

            If Not u Is Nothing Then

                ' Bulk updates leave StatusTime untouched, so only live changes move the
                ' timestamp.
                If Not IsBulkSet Then u.StatusTime = Now
                oldStatus = u.UserStatus

                If pres.HasAttribute("nid") Then
                    u.NetworkID = CShort(pres.GetAttribute("nid"))
                End If

                If pres.HasAttribute("tclient") Then
                    u.IsTerminalClient = CBitToBoolean(pres.GetAttribute("tclient"))
                End If

            End If

            ' When the option is set, a mobile-online show is rewritten as a plain available
            ' presence with NetworkID 0, so it takes the available branch below.
            If pres.Show = protocol.client.ShowType.mobile_online AndAlso DISPLAY_MOBILE_STATUS_ONLINE Then
                pres.Type = protocol.client.PresenceType.available
                If Not u Is Nothing Then
                    u.NetworkID = 0
                End If
            End If
            Dim p As String
            Dim changepmsg As Boolean

            If pres.Type = protocol.client.PresenceType.available OrElse pres.HasAttribute("profile") Then

                ' Blanking a missing personal message first lets the Equals comparison on the next
                ' lines run without a null reference.
                If Not u Is Nothing AndAlso u.PersonalMessage Is Nothing Then u.PersonalMessage = ""

                p = PresenceReverseReplaceData(pres.Status)
                ' If p is Nothing, Equals returns False, so changepmsg becomes True; p is then
                ' normalised to an empty string for the trims further down.
                If Not u Is Nothing Then changepmsg = Not u.PersonalMessage.Equals(p)
                If p Is Nothing Then p = ""
            End If

            Select Case pres.Type
                Case protocol.client.PresenceType.unavailable

                    ' Chat rooms are deleted outright; other group chats either pass the presence
                    ' to an open tab or adjust the queued task for that room.
                    If IsGroupChat Then
                        If IsChatRoom Then
                            ChatRoom.DeleteChatRoom(pres)
                        Else
                            Dim gck = pres.From.Bare
                            If ICHAT_TABS.IsGroupChatFormExsits(gck) Then

                                ICHAT_TABS.ProcessPresence(ICHAT_TABS.GetGroupChatForm(gck), ICHAT_TABS.GetExtendsArg(gck), pres)
                            ElseIf pres.From.Resource IsNot Nothing AndAlso pres.From.Resource.Equals(xClient.Displayname) Then
                                ToDoTask.Remove(gck)
                            Else
                                ' Otherwise the leave is only queued when a task for the room
                                ' already exists, so a departure alone never creates one.
                                If ToDoTask.CheckTaskExists(gck) Then
                                    ToDoTask.Add(xClient, gck, pres, False, False, 0)
                                End If
                            End If
                            ' The database membership row is removed for every non-chat-room group
                            ' chat leave, whatever happened to the tab.
                            RemoveGroupChatUserInDB(pres)
                        End If
                    Else

                        ' An unavailable stanza carrying the local user's own bare address resets
                        ' idle state and re-applies the client's status instead of marking the
                        ' user offline.
                        If u.JKey.Bare.Equals(xClient.UserKey) Then
                            SystemIdleTimer.ResetIdleValue()
                            xClient.IsActive = True
                            If Not xClient.ReceivedPresense Then
                                SetReceivedPresense(u)
                            End If
                            ToDoIntervalTask.Add("DoTasks", AddressOf DoTasks, 5)
                            frmMain.ChangeStatus(xClient.UserStatus)
                        Else
                            If pres.Show = protocol.client.ShowType.mobile_online Then
                                u.UserStatus = UserStatus.OMMobile
                            Else
                                u.UserStatus = UserStatus.GoneOffline
                            End If

                            If pres.HasAttribute("profile") Then
                                u.PersonalMessage = p.Trim
                                frmUsers.ChangePersonalMessageAndStatus(u, oldStatus)

                                OMDB.UpdatePersonalMessage(u.UserId, u.PersonalMessage, False)
                            End If

                            ' If the status did not change, the grid removal, notifications,
                            ' sign-off event and SealHelper cleanup are all skipped.
                            If u.UserStatus = oldStatus Then Return

                            Dim cGroup As LGroup
                            cGroup = GroupCollection.GetGroup(u.Groupname)
                            ' Filtered users are never in the online grid, so they are not removed
                            ' from it.
                            If Not u.IsFilterUser Then
                                If xClient.ReceivedPresense AndAlso Not u.IsFilterUser _
                                    AndAlso CheckHideUser(u.UserId, u.Groupname) = False Then
                                    frmUsers.changegrid = False
                                End If
                                frmUsers.RemoveUserOnline(u)
                            End If

                            UserServices.RaiseEvent_OnStatusChange(u)

                            If xClient.ReceivedPresense AndAlso Not u.IsFilterUser AndAlso
                                CheckHideUser(u.UserId, u.Groupname) = False Then
                                ' The text is the user's name, a new line, then the translated
                                ' "Logged Off" and a period, for example "Ann" + newline + "Logged
                                ' Off.".
                                ShowStatusNotification(u.UserId, String.Format("{0}{1} " & ChangeLanguageForText("Logged Off") & ".", u.Name, vbNewLine))
                            End If

                            UserServices.RaiseEvent_OnSignOff(u)

                            SealHelper.RemoveUser(u.UserId)
                        End If
                    End If


                Case protocol.client.PresenceType.available

                    If IsGroupChat Then 'Group chat
                        Dim gck = pres.From.Bare

                        If ICHAT_TABS.IsGroupChatFormExsits(gck) Then
                            ICHAT_TABS.ProcessPresence(ICHAT_TABS.GetGroupChatForm(gck), ICHAT_TABS.GetExtendsArg(gck), pres)
                        Else
                            ' Without an open form, a stanza marked "received" is ignored; any
                            ' other is queued under the room's bare address.
                            If pres.HasAttribute("received") Then Return
                            ToDoTask.Add(xClient, gck, pres, False, False, 0)
                        End If

                    Else

                        Try
                            Dim api As Boolean = pres.HasAttribute("api")
                            ' An API presence with no status text is compared with the API
                            ' personal message stored in the database. If both are non-empty and
                            ' differ, a blank SendPresence is scheduled under the "UP" key and
                            ' this stanza is abandoned.
                            If api AndAlso String.IsNullOrEmpty(pres.Status) Then

                                Dim omppm = OMDB.GetApiPersonalMessage(u.UserId)
                                If Not omppm Is Nothing AndAlso Not String.IsNullOrEmpty(omppm) Then
                                    If Not String.IsNullOrEmpty(u.PersonalMessage) AndAlso Not u.PersonalMessage.Equals(omppm) Then
                                        ToDoIntervalTask.Add("UP", Sub()
                                                                       SendPresence("")
                                                                   End Sub, 2)
                                        Return
                                    End If
                                End If
                            End If

                            ' When the stored server part differs from the sender's, or is empty,
                            ' the user and chat tab keys are moved to the new address. This
                            ' happens before JKey is overwritten, so u still holds the old key
                            ' during those calls.
                            Dim fkey As String = ServerKey(u.Key).Trim
                            Dim nkey As String = pres.From.Server.Trim

                            If String.IsNullOrEmpty(fkey) OrElse fkey <> nkey Then
                                If Not String.IsNullOrEmpty(nkey) Then
                                    frmUsers.ChangeUserKey(u, pres.From.Bare)
                                    ChangeChatKey(u, pres.From)
                                End If
                            End If

                            'new key
                            u.JKey = pres.From

                            ' Status becomes an empty string for ShowType.NONE, otherwise the show
                            ' value's name.
                            u.Status = IIf(pres.Show = protocol.client.ShowType.NONE, "", pres.Show.ToString)

                            ' Mobile users and personal-message sync stanzas only replace the
                            ' message when the new one is non-empty. Any other available presence
                            ' overwrites it, even with an empty string.
                            If u.UserStatus = UserStatus.OMMobile Then
                                If Not String.IsNullOrEmpty(p) Then
                                    u.PersonalMessage = p.Trim
                                End If
                            Else
                                If Not IsSyncPeronalMessage OrElse (IsSyncPeronalMessage AndAlso Not String.IsNullOrEmpty(p)) Then
                                    u.PersonalMessage = p.Trim
                                End If
                            End If

                            ' A user coming back from GoneOffline skips the in-place grid update;
                            ' AddUserOnline further down handles that case.
                            If oldStatus <> UserStatus.GoneOffline Then
                                frmUsers.ChangePersonalMessageAndStatus(u, oldStatus)
                            End If

                            UserServices.RaiseEvent_OnStatusChange(u)

                            ' Only non-bulk stanzas persist the message, and only when changepmsg
                            ' found a difference.
                            If Not IsBulkSet Then
                                If changepmsg Then OMDB.UpdatePersonalMessage(u.UserId, u.PersonalMessage, api)
                            End If

                            ' The login notice fires only for a real transition from offline or
                            ' mobile, outside bulk sets and roster refreshes, once initial
                            ' presence has been received.
                            If Not IsBulkSet AndAlso xClient.ReceivedPresense AndAlso Not u.IsFilterUser AndAlso
                                Not xClient.IsRefreshRoster AndAlso (oldStatus.Equals(UserStatus.GoneOffline) OrElse oldStatus.Equals(UserStatus.OMMobile)) Then
                                If CheckHideUser(u.UserId, u.Groupname) = False Then
                                    ShowStatusNotification(u.UserId, String.Format("{0}{1} " & ChangeLanguageForText("Logged In") & ".", u.Name, vbNewLine))
                                    frmUsers.changegrid = False

                                End If
                            End If
                        Catch ex As Exception
                            LogData("ProcessPresence-Available", ex)
                        End Try

                        ' This runs even if the inner block failed and logged, since that
                        ' exception was caught there.
                        If u.UserId.Equals(xClient.UserId) Then 'If local user

                            Dim nsid As String = pres.GetAttribute("nsid")
                            ' A missing nsid, or one that differs from this session's ID, means
                            ' the presence came from elsewhere, so idle tracking is reset.
                            If String.IsNullOrEmpty(nsid) OrElse nsid <> xClient.SessionID Then
                                SystemIdleTimer.ResetIdle()
                            End If

                            xClient.Status = u.Status
                            xClient.PersonalMessage = u.PersonalMessage

                            ' The first self-presence completes the initial load through
                            ' SetReceivedPresense; later ones just flush the "IQSI" and "Message"
                            ' queues and refresh the main status.
                            If Not xClient.ReceivedPresense Then
                                SetReceivedPresense(u)

                                If xClient.IsPeerClient Then
                                    frmUsers.AddUserOnline(u)
                                End If

                                xClient.IsUsersLoaded = True
                            Else
                                ToDoTask.DoTask("IQSI")
                                ToDoTask.DoTask("Message")
                                frmMain.ChangeStatus()
                            End If

                            ToDoIntervalTask.Add("DoTasks", AddressOf DoTasks, 5)
                        Else

                            ' Other contacts are added to the online grid only on an actual status
                            ' change, and never when filtered.
                            If u.UserStatus = oldStatus Then Return

                            If u.IsFilterUser Then
                                Return
                            End If

                            frmUsers.AddUserOnline(u)
                        End If

                        ' The avatar hash is compared with the photo key stored in the database,
                        ' which also updates u.PhotoKey. If they match and the file exists, the
                        ' image is only re-read when the key differs from u's previous key.
                        ' Otherwise the new hash is recorded and, if the file at the stored key's
                        ' path exists, it is copied to the letter path.
                        If pres.SelectSingleElement(Of VcardUpdate)() IsNot Nothing Then
                            Dim avatar As VcardUpdate = pres.SelectSingleElement(Of VcardUpdate)()
                            If Not String.IsNullOrEmpty(avatar.Photo) Then
                                Dim photoKey As String
                                Dim uphoto = OMDB.GetPhoto(u.UserId)

                                photoKey = String.Empty
                                Dim previousPhotoKey = u.PhotoKey
                                If Not uphoto Is Nothing Then
                                    photoKey = uphoto.PhotoKey
                                    u.PhotoKey = photoKey
                                End If
                                If photoKey Is Nothing Then photoKey = String.Empty
                                Dim lpath = Path.Combine(PROFILE_PATH, photoKey)
                                If avatar.Photo.Equals(photoKey) AndAlso File.Exists(lpath) Then

                                    If previousPhotoKey <> photoKey Then
                                        Dim img = GetUserPhotofromkey(photoKey, u.UserId)
                                        frmUsers.SetUserPhoto(u.UserId, img)
                                    End If

                                Else
                                    Dim ppid = AddPhotoToDB(u.UserId, avatar.Photo, "")
                                    If File.Exists(lpath) Then
                                        LetterImage.CopyProfilePhotosToLetterPath(photoKey, u.PhotoLetterKey)
                                    End If
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            LogData("ProcessPresence", ex)
        End Try

    End Sub

    Private Shared Sub ChangeChatKey(u As LUser, newKey As Jid)
        ICHAT_TABS.ChangeChatKey(u, newKey)
    End Sub

    ''' <summary>
    ''' Runs once, on the first presence for the local user. Grid layout is suspended and virtual
    ''' mode turned off while users are processed, then the grid is refreshed and both are restored.
    ''' </summary>
    Private Shared Sub SetReceivedPresense(u As LUser)
        Try
            ExClient.Client.ReceivedPresense = True

            frmUsers.dgvUsers.SuspendLayout()
            frmUsers.dgvUsers.VirtualMode = False
            frmUsers.ChangeHidePhoto()

            ToDoTask.DoTask("IQSI")
            ToDoTask.DoTask("Message")

            ' During a roster refresh the user processing steps are skipped.
            If Not ExClient.Client.IsRefreshRoster Then
                frmMain.UserProcess()

                If frmMain.lblServer.Tag = "D" Then
                    frmUsers.AddUserOnline(u)
                    frmMain.lblServer.Tag = String.Empty
                End If
            End If
            frmUsers.dgvUsers.Refresh()
            frmUsers.dgvUsers.VirtualMode = True
            frmUsers.dgvUsers.ResumeLayout()

            ExClient.Signout = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub DoTasks()
        Try
            If ToDoTask.GetTasksCount > 0 Then
                ToDoTask.DoTask("IQSI")
                ToDoTask.DoTask("Message")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
