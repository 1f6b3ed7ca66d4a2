' Handles each incoming XMPP presence stanza and applies it to the contact list, the group-chat
' tabs and the local database. ProcessPresence queues every stanza until the roster has finished
' loading. It then resolves the sender as a room or as a known contact and branches on presence
' type: unavailable stanzas close rooms or sign contacts off, while online ones update status,
' personal message, server key and photo. When the signed-in account's own presence first arrives,
' SetReceivedPresense runs and reconfigures the user grid, and DoTasks is scheduled on an interval
' to drain the queued "IQSI" and "Message" tasks.
Imports OM
Imports OM.Packet
Imports System.IO
Imports OM.Common.Extension
Imports OM.Common.Translation
Imports OM.User
Imports System.Drawing.Text

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Any exception is logged rather than rethrown, so a stanza that fails part-way is dropped and
    ''' later stanzas are still processed.
    ''' </summary>
    Public Shared Sub ProcessPresence(ByVal xClient As OM.Client.XMPPClient, ByVal pres As OM.Packet.protocol.client.Presence)

        Try
            If pres.From Is Nothing Then Exit Sub

            ' Room detection is a substring test on the full sender JID: any address containing
            ' "conference." counts as a room. The "bulk" attribute suppresses the status
            ' timestamp, the personal-message database write and the login notification.
            Dim IsRoom As Boolean = pres.From.ToString.Contains("conference.")
            Dim IsChatroom As Boolean = pres.HasAttribute("chatroom")
            Dim bulkmode As Boolean = pres.HasAttribute("bulk")
            Dim syncpm As Boolean = pres.HasAttribute("syncpersonalmessage")

            ' Until the roster end is signalled, the contact may not exist in UserCollection yet,
            ' so the stanza is queued under the "Presence" task key and processing stops.
            If Not xClient.IsRosterEnd Then
                PrivoRio.ToDoTask.Add(xClient, "Presence", pres, False, False, 5)
                Exit Sub
            End If

            Dim u As LUser = Nothing

            If Not IsRoom AndAlso Not IsChatroom Then
                ' The contact is looked up by the numeric id taken from the sender JID; if CInt
                ' cannot convert it, the outer Catch logs the error.
                u = UserCollection.GetUser(CInt(UserID(pres.From)))
            End If

            ' A non-room sender that is not in the contact collection is ignored. From here on, u
            ' is non-null in every branch where IsRoom is False, including a "chatroom" sender
            ' whose address lacks "conference.".
            If u Is Nothing AndAlso Not IsRoom Then Exit Sub

            Dim oldstatus As OM.User.UserStatus
            Dim reversetext As String
            Dim ispersonalmsg As Boolean

            If u IsNot Nothing Then

                If Not bulkmode Then
                    u.StatusTime = Now()
                End If

                ' oldstatus holds the status from before this stanza, so later steps can tell
                ' whether it changed; it is only left unset for rooms, and both room branches exit
                ' before reading it.
                oldstatus = u.UserStatus

                If pres.HasAttribute("nid") Then
                    u.NetworkID = CShort(pres.GetAttribute("nid"))
                End If

                If pres.HasAttribute("tclient") Then
                    u.IsTerminalClient = Common.Func.CBitToBoolean(pres.GetAttribute("tclient"))
                End If

            End If

            ' With DISPLAY_MOBILE_STATUS_ONLINE set, a remote-mobile presence is rewritten as
            ' typeless and its network id is cleared, so it goes through the online branch below
            ' instead of the unavailable one.
            If pres.Show = protocol.client.ShowType.RemoteMobile Then
                If Modcommon.DISPLAY_MOBILE_STATUS_ONLINE Then
                    pres.Type = protocol.client.PresenceType.none

                    If u IsNot Nothing Then
                        u.NetworkID = 0
                    End If

                End If
            End If

            ' Runs for online presences and for any presence carrying "profile", including
            ' unavailable ones, so reversetext is ready for the sign-off profile update.
            ' ispersonalmsg is True when the decoded status differs from the stored message; for
            ' example, a stored "" and an incoming "Busy" give True.
            If pres.Type = protocol.client.PresenceType.none OrElse pres.Type = protocol.client.PresenceType.available OrElse pres.HasAttribute("profile") Then

                If u IsNot Nothing AndAlso u.PersonalMessage Is Nothing Then
                    u.PersonalMessage = String.Empty
                End If

                reversetext = PresenceReverseReplaceData(pres.Status)

                If u IsNot Nothing Then
                    ispersonalmsg = Not u.PersonalMessage.Equals(reversetext)
                End If


                ' The comparison above runs before this normalisation, so a Nothing result from
                ' PresenceReverseReplaceData counts as a change even when the stored message is
                ' empty; after this line, Trim is safe to call.
                If reversetext Is Nothing Then reversetext = String.Empty
            End If

            Select Case pres.Type
                Case protocol.client.PresenceType.unavailable
                    ' Rooms that are marked chatroom are deleted outright. Group chats hand the
                    ' stanza to the open tab if there is one. Otherwise, our own departure
                    ' (resource equal to the display name) drops that room's pending tasks, and
                    ' another occupant's departure is queued only when a task for the room already
                    ' exists.
                    If IsRoom Then
                        If IsChatroom Then
                            ChatRoom.DeleteChatRoom(pres)
                        Else
                            Dim toid As String = pres.From.Bare

                            If ICHAT_TABS.IsGroupChatFormExsits(toid) Then
                                ICHAT_TABS.ProcessPresence(ICHAT_TABS.GetGroupChatForm(toid), ICHAT_TABS.GetExtendsArg(toid), pres)
                            Else
                                If pres.From.Resource IsNot Nothing Then
                                    If pres.From.Resource.Equals(xClient.Displayname) Then
                                        PrivoRio.ToDoTask.Remove(toid)
                                    Else
                                        If PrivoRio.ToDoTask.CheckTaskExists(toid) Then
                                            PrivoRio.ToDoTask.Add(xClient, toid, pres, False, False, 0)
                                        End If
                                    End If
                                Else
                                    If PrivoRio.ToDoTask.CheckTaskExists(toid) Then
                                        PrivoRio.ToDoTask.Add(xClient, toid, pres, False, False, 0)
                                    End If
                                End If

                            End If

                            RemoveGroupChatUserInDB(pres)
                        End If
                        Exit Sub
                    Else 'Not Room

                        ' An unavailable stanza from the signed-in account's own bare JID never
                        ' touches the contact grid. It resets idle state, marks the client active,
                        ' runs first-presence setup if still pending, schedules DoTasks and
                        ' restores the main window's status.
                        If u.JKey.Bare.Equals(xClient.UserKey) Then
                            SystemIdleTimer.ResetIdleValue()

                            xClient.IsActive = True

                            If Not xClient.ReceivedPresense Then

                                SetReceivedPresense(u)
                            End If

                            ToDoIntervalTask.Add("DoTasks", AddressOf DoTasks, 5)
                            frmMain.ChangeStatus(xClient.UserStatus)

                            Exit Sub
                        Else


                            ' When the mobile rewrite above is off, a remote-mobile sign-off marks
                            ' the contact as online from mobile rather than offline.
                            If pres.Show = protocol.client.ShowType.RemoteMobile Then
                                u.UserStatus = OM.User.UserStatus.OnlineFromMobile
                            Else
                                u.UserStatus = OM.User.UserStatus.offline
                            End If

                            ' The profile attribute updates the personal message even on sign-off,
                            ' and this runs before the unchanged-status exit below.
                            If pres.HasAttribute("profile") Then
                                u.PersonalMessage = reversetext.Trim
                                frmUsers.ChangePersonalMessageAndStatus(u, oldstatus)
                                Modcommon.OMDB.UpdatePersonalMessage(u.UserId, u.PersonalMessage, False)
                            End If

                            ' An unchanged status, for example a second unavailable stanza from an
                            ' already offline contact, stops here. Otherwise the contact leaves
                            ' the online grid, events fire, and a "Logged Off" notification
                            ' appears only after initial presence and only for contacts that are
                            ' neither filtered nor hidden.
                            If u.UserStatus = oldstatus Then Exit Sub

                            OM.User.GroupCollection.GetGroup(u.Groupname)

                            If Not u.IsFilterUser Then
                                If xClient.ReceivedPresense AndAlso Not u.IsFilterUser AndAlso CheckHideUser(u.UserId, u.Groupname) = False Then frmUsers.changegrid = False
                                frmUsers.RemoveUserOnline(u)
                            End If

                            OM.User.UserServices.RaiseEvent_OnStatusChange(u)

                            If xClient.ReceivedPresense AndAlso Not u.IsFilterUser AndAlso CheckHideUser(u.UserId, u.Groupname) = False Then
                                ShowStatusNotification(u.UserId, String.Format("{0}{1} " & ChangeLanguageForText("Logged Off") & ".", u.Name, vbCrLf))
                            End If

                            OM.User.UserServices.RaiseEvent_OnSignOff(u)

                            SealHelper.RemoveUser(u.UserId)

                        End If
                    End If
                Case protocol.client.PresenceType.none, protocol.client.PresenceType.available
                    ' An online presence carries no type attribute, which OM.Packet reads as available.

                    If IsRoom Then
                        ' Online room presence goes to an open tab; if no tab exists, it is queued
                        ' under the room's bare JID unless it carries "received".
                        Dim toid As String = pres.From.Bare


                        If ICHAT_TABS.IsGroupChatFormExsits(toid) Then
                            ICHAT_TABS.ProcessPresence(ICHAT_TABS.GetGroupChatForm(toid), ICHAT_TABS.GetExtendsArg(toid), pres)
                        Else
                            If Not pres.HasAttribute("received") Then
                                ToDoTask.Add(xClient, toid, pres, False, False, 0)
                            End If
                        End If

                        Exit Sub
                    End If

                    Try
                        Dim isapi As Boolean = pres.HasAttribute("api")

                        ' For an API-sourced presence with an empty status: if the database holds
                        ' a non-empty API message that differs from the contact's non-empty
                        ' current one, SendPresence("") is scheduled under key "UP" and this
                        ' stanza is not applied.
                        If isapi AndAlso String.IsNullOrEmpty(pres.Status) Then

                            Dim apipersonalmessage As String = Modcommon.OMDB.GetApiPersonalMessage(CInt(u.UserId))

                            If apipersonalmessage IsNot Nothing AndAlso Not String.IsNullOrEmpty(apipersonalmessage) _
                                AndAlso Not String.IsNullOrEmpty(u.PersonalMessage) AndAlso Not u.PersonalMessage.Equals(apipersonalmessage) Then
                                PrivoRio.ToDoIntervalTask.Add("UP", Sub()
                                                                               SendPresence("")
                                                                           End Sub, 2)
                                Exit Sub
                            End If
                        End If

                        ' If the server part of the stored key is empty or differs from the
                        ' sending server, the grid key and the chat key are moved to the new bare
                        ' JID. JKey is then replaced with the full sender JID, including its
                        ' resource.
                        Dim psvr As String = ServerKey(u.Key).Trim
                        Dim typsvr As String = pres.From.Server.Trim

                        If String.IsNullOrEmpty(psvr) OrElse psvr <> typsvr Then
                            If Not String.IsNullOrEmpty(typsvr) Then

                                frmUsers.ChangeUserKey(u, pres.From.Bare)

                                ChangeChatKey(u, pres.From)

                            End If
                        End If
                        u.JKey = pres.From


                        u.Status = CStr(IIf(pres.Show = protocol.client.ShowType.none, String.Empty, pres.Show.ToString))

                        ' Mobile-online contacts and syncpm stanzas keep the old personal message
                        ' when the incoming one is empty. In every other case the message is
                        ' overwritten, so an empty status clears it.
                        If u.UserStatus = OM.User.UserStatus.OnlineFromMobile Then

                            If Not String.IsNullOrEmpty(reversetext) Then
                                u.PersonalMessage = reversetext.Trim
                            End If

                        Else
                            If syncpm Then
                                If Not String.IsNullOrEmpty(reversetext) Then
                                    u.PersonalMessage = reversetext.Trim
                                End If
                            Else
                                u.PersonalMessage = reversetext.Trim
                            End If
                        End If

                        ' Only contacts that were already online get an in-place grid update;
                        ' previously offline ones are added further down through AddUserOnline.
                        If oldstatus <> OM.User.UserStatus.offline Then
                            frmUsers.ChangePersonalMessageAndStatus(u, oldstatus)
                        End If

                        OM.User.UserServices.RaiseEvent_OnStatusChange(u)


                        If Not bulkmode Then

                            If ispersonalmsg Then
                                Modcommon.OMDB.UpdatePersonalMessage(u.UserId, u.PersonalMessage, isapi)
                            End If
                        End If

                        ' "Logged In" is announced only for a transition from offline or mobile,
                        ' after initial presence, outside bulk mode and roster refresh, and only
                        ' for contacts that are not filtered or hidden.
                        If Not bulkmode AndAlso xClient.ReceivedPresense AndAlso Not u.IsFilterUser AndAlso Not xClient.IsRefreshRoster Then
                            If oldstatus.Equals(OM.User.UserStatus.offline) OrElse oldstatus.Equals(OM.User.UserStatus.OnlineFromMobile) Then
                                If CheckHideUser(u.UserId, u.Groupname) = False Then
                                    ShowStatusNotification(u.UserId, String.Format("{0}{1} " & ChangeLanguageForText("Logged In") & ".", u.Name, vbCrLf))
                                    frmUsers.changegrid = False
                                End If
                            End If
                        End If


                    Catch ex As Exception
                        Common.Func.LogData("ProcessPresence-Available", ex)
                    End Try


                    ' The account's own presence resets the idle timer when "nsid" is missing or
                    ' differs from the current session id, then copies status and message onto the
                    ' client. The first such presence runs SetReceivedPresense (and, for peer
                    ' clients, adds the account to the grid); later ones drain the queued tasks
                    ' directly.
                    If u.UserId.Equals(xClient.UserId) Then 'Logged in user

                        Dim sidhash As String = pres.GetAttribute("nsid")

                        If String.IsNullOrEmpty(sidhash) OrElse sidhash <> xClient.SessionID Then
                            SystemIdleTimer.ResetIdle()
                        End If

                        xClient.Status = u.Status
                        xClient.PersonalMessage = u.PersonalMessage

                        If Not xClient.ReceivedPresense Then

                            SetReceivedPresense(u)

                            Dim IsPeerClient As Boolean = xClient.IsPeerClient

                            If IsPeerClient Then

                                frmUsers.AddUserOnline(u)
                            End If
                            xClient.IsUsersLoaded = True
                        Else
                            PrivoRio.ToDoTask.DoTask("IQSI")
                            PrivoRio.ToDoTask.DoTask("Message")
                            frmMain.ChangeStatus()
                        End If


                        ToDoIntervalTask.Add("DoTasks", AddressOf DoTasks, 5)
                    Else

                        ' For other contacts, an unchanged UserStatus or a filtered contact stops
                        ' processing here, so the photo check below is skipped too.
                        If u.UserStatus = oldstatus OrElse u.IsFilterUser Then
                            Exit Sub
                        Else
                            frmUsers.AddUserOnline(u)
                        End If
                    End If

                    ' The vCard photo value is compared with the photo key stored in the database.
                    ' If they differ, or the file is missing under PROFILE_PATH, the photo is
                    ' recorded through AddPhotoToDB; if they match but the user's cached key
                    ' changed, the image is loaded and set in the grid.
                    If pres.SelectSingleElement(Of OM.Packet.protocol.x.VcardUpdate)() IsNot Nothing Then
                        Dim vupdate As OM.Packet.protocol.x.VcardUpdate = pres.SelectSingleElement(Of OM.Packet.protocol.x.VcardUpdate)()

                        If Not String.IsNullOrEmpty(vupdate.Photo) Then
                            Dim p As OM.OMDB.DTO.Photo = Modcommon.OMDB.GetPhoto(u.UserId)
                            Dim newkey As String = String.Empty
                            Dim oldkey As String = u.PhotoKey
                            If p IsNot Nothing Then
                                newkey = p.PhotoKey
                                u.PhotoKey = newkey 'save photokey to user so again not fetch in database
                            End If

                            If newkey Is Nothing Then newkey = String.Empty
                            Dim photopath As String = IO.Path.Combine(PROFILE_PATH, newkey)

                            If Not vupdate.Photo.Equals(newkey) OrElse Not IO.File.Exists(photopath) Then
                                AddPhotoToDB(u.UserId, vupdate.Photo, "") 'Add photo in database

                                If IO.File.Exists(photopath) Then 'Copy photo in letter path
                                    LetterImage.CopyProfilePhotosToLetterPath(newkey, u.PhotoLetterKey)
                                End If
                            ElseIf oldkey <> newkey Then
                                Dim photo As Image = GetUserPhotofromkey(newkey, CInt(u.UserId))
                                frmUsers.SetUserPhoto(CInt(u.UserId), photo)
                            End If

                        End If
                    End If
            End Select


        Catch ex As Exception
            Common.Func.LogData("ProcessPresence", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to ICHAT_TABS so that open chats follow the contact's new JID after a server
    ''' change.
    ''' </summary>
    Private Shared Sub ChangeChatKey(ByVal u As LUser, ByVal newKey As OM.Packet.Jid)
        ICHAT_TABS.ChangeChatKey(u, newKey)
    End Sub

    ''' <summary>
    ''' Sets ReceivedPresense first, then suspends the grid and turns off its virtual mode while the
    ''' initial setup runs. The Finally block restores virtual mode and layout and clears Signout
    ''' even when a step throws or the roster-refresh check exits early.
    ''' </summary>
    Private Shared Sub SetReceivedPresense(ByVal u As LUser)

        Try
            ExClient.Client.ReceivedPresense = True

            frmUsers.dgvUsers.SuspendLayout()

            frmUsers.dgvUsers.VirtualMode = False

            frmUsers.ChangeHidePhoto()

            PrivoRio.ToDoTask.DoTask("IQSI")


            PrivoRio.ToDoTask.DoTask("Message")

            If ExClient.Client.IsRefreshRoster Then Exit Sub

            frmMain.UserProcess()
            ' The sign-in sync: the messages sent and received elsewhere since the last one (RequestViewLog).
            ToDoIntervalTask.Add("RequestViewLog", AddressOf RequestViewLog, 1)

            ' A lblServer Tag of "D" adds the account to the grid once and is then cleared.
            If frmMain.lblServer.Tag = "D" Then
                frmUsers.AddUserOnline(u)
                frmMain.lblServer.Tag = String.Empty
            End If

            frmUsers.dgvUsers.Refresh()
        Catch ex As Exception
            Common.Func.LogData(ex)
        Finally
            frmUsers.dgvUsers.VirtualMode = True

            frmUsers.dgvUsers.ResumeLayout()

            ExClient.Signout = False
        End Try
    End Sub


    ''' <summary>
    ''' Interval callback that drains the "IQSI" and "Message" queues only when any task is pending;
    ''' errors are logged so the callback never throws.
    ''' </summary>
    Private Shared Sub DoTasks()

        Try
            If ToDoTask.GetTasksCount > 0 Then
                ToDoTask.DoTask("IQSI")
                ToDoTask.DoTask("Message")
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the message unchanged to Voicechat.
    ''' </summary>
    Public Shared Sub DispatchVoiceChat(ByVal msg As OM.Packet.protocol.client.Message)
        Voicechat(msg)
    End Sub

End Class
