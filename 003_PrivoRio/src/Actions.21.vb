' Applies roster results from the XMPP client to the in-memory users, the user grid and the local
' database. The IQ-level ProcessRoster passes each roster item to the item-level overload, which
' creates or updates the matching LUser, keeps group counts in step, and removes and re-adds the
' user's grid row. It then runs presence tasks, sorts the grid and, on a manual refresh, may queue
' AddUsersToDB on the thread pool to copy users into the database. UserCollection,
' GroupCollection, Client() and frmUsers hold the state these methods share. RequestUsersAsFile
' sends a normal message carrying mt and cmd attributes.
Imports System.Threading
Imports OM.Client
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.User
Imports OM.Common
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq

Partial Friend NotInheritable Class Actions


    ''' <summary>
    ''' On a partial refresh, users whose key, name, group and personal message already equal an
    ''' active database row with the same server user id are skipped. A full refresh writes every
    ''' user. For example, with 10 users of which 7 are unchanged, 3 DTOs are written.
    ''' </summary>
    Public Shared Sub AddUsersToDB()
        Try
            Dim users As UserInfo() = UserCollection.GetUsers()
            Dim userDTOs As List(Of DTO.User)
            If Not Client().IsFullRefresh Then
                Dim userInfos = users
                Dim dbUsers As User() = Modcommon.OMDB.GetActiveUserList()
                ' The join is on UserId = ServerUserID, so users with no database row never match
                ' and are kept. The group is compared against the database's NewGroupName.
                Dim matchedUsers = (From u In userInfos
                                    Join dbU In dbUsers On u.UserId Equals dbU.ServerUserID
                                    Where dbU.UserKey = u.Key AndAlso
                                          dbU.DisplayName = u.Name AndAlso
                                          dbU.NewGroupName = u.Groupname AndAlso
                                         dbU.PersonalMessage = u.PersonalMessage
                                    Select u).ToList()
                If Not matchedUsers Is Nothing AndAlso matchedUsers.Count > 0 Then
                    ' matchedUsers holds the same instances selected from users, so Contains finds
                    ' them and only changed or new users remain.
                    users = (From u In users Where Not matchedUsers.Contains(u)).ToArray()
                End If
            End If

            userDTOs = (From u In users Select New User With
                                           {.ServerUserID = u.UserId,
                                           .DisplayName = u.Name,
                                           .GroupName = u.Groupname,
                                           .NewGroupName = u.Groupname,
                                           .UserKey = u.Key,
                                           .Status = u.Status,
                                           .PersonalMessage = u.PersonalMessage,
                                           .PinMessage = u.PinMessage,
                                           .IsHidden = u.IsHidden}).ToList()
            ' The full-refresh flag is passed through, so AddUser can tell a full rewrite from a
            ' partial update.
            Modcommon.OMDB.AddUser(userDTOs, Client().IsFullRefresh)
            ' The flag is reset only after a successful write. If an exception occurs it stays
            ' set, and the next call writes all users again.
            Client().IsFullRefresh = False
        Catch ex As Exception
            LogData("AddUsersToDB", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a normal message from the user's own JID and tags it with mt and cmd attributes
    ''' before sending. Errors are logged and not rethrown.
    ''' </summary>
    Public Shared Sub RequestUsersAsFile()
        Try
            Dim msg As New OM.Packet.protocol.client.Message() With {.Type = MessageType.normal}
            msg.From = Client().MyJid
            CType(msg, Element).SetAttribute("mt", 5)
            CType(msg, Element).SetAttribute("cmd", 152)
            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An IQ of type set counts as an initial load. That flag becomes needSortGrid for each item,
    ''' so the per-item photo database update and detail refresh run only for set IQs.
    ''' </summary>
    Public Shared Sub ProcessRoster(ByVal xClient As XMPPClient, ByVal rosters As IQ)
        Try
            Dim startDate = Now()
            Dim rs As Roster = TryCast(rosters.Query, Roster)
            Dim isInitialLoad As Boolean = False
            Dim rosterItemCount = 0

            Application.DoEvents()

            If rosters.Type = IqType.set Then
                isInitialLoad = True
            End If

            frmUsers.dgvUsers.SuspendLayout()

            If Not rs Is Nothing Then
                rosterItemCount = 0

                For Each item As RosterItem In rs.Items
                    ProcessRoster(xClient, item, True, False, isInitialLoad)
                    rosterItemCount += 1

                    ' Pumps UI messages every 100 items to keep the window responsive. With 250
                    ' items, this happens after items 100 and 200.
                    If rosterItemCount Mod 100 = 0 Then
                        Application.DoEvents()
                    End If
                Next

                'This is for a new installation with 1.00 build
                If rs.Items.Count = 0 AndAlso rosters.Type = 2 AndAlso frmUsers.dgvUsers.ColumnCount = 0 Then
                    ' Handles an empty roster arriving before any grid columns exist. It builds
                    ' the grid and loads the current user's row, but only when the all-users tab
                    ' is selected and the client is authenticated.
                    frmUsers.InitializeUserGrid(True)
                    If ALL_USERS_TAB_SELECTED AndAlso xClient.Authenticated Then
                        frmUsers.LoadCurrentUser()
                    End If
                End If
            End If

            ' Sorting is skipped while the recent tab shows recent users.
            If Not (RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS) Then
                frmUsers.SortGrid()
            End If
            frmUsers.dgvUsers.ResumeLayout()
            ''set Smiley Mark to openchats while chat open because smileylaoding reset form to original position.

            frmMain.OpenChatForsmileyLoading()
            ' Presence tasks run only when authenticated and the IQ lacks the skippresence
            ' attribute. IsRosterEnd is set before the tasks are started.
            If xClient.Authenticated AndAlso Not CType(rosters, Element).HasAttribute("skippresence") Then
                xClient.IsRosterEnd = True
                ToDoTask.DoTask("Presence")
                ToDoTask.DoTask("UserPresence")
            End If

            frmMain.DockToRight()

            ' Marks presence as received and users as loaded. Accepting table changes lets idle
            ' users appear in search.
            If xClient.IsRefreshRoster Then
                Client().ReceivedPresense = True
                frmUsers.ChangeHidePhoto()
                Client().IsUsersLoaded = True
                '''to Show IDLE user in SEARCH
                frmUsers.userstable.AcceptChanges()
                RequestTodayTomoLeaves()
            End If

            ' A manualrefresh attribute also rebuilds chat rooms and AI chats and reassigns ranks.
            ' The background database sync is queued only when Is_Above_1_9_25_Server returns
            ' false.
            If CType(rosters, Element).HasAttribute("manualrefresh") Then
                frmUsers.AddChatRooms()
                frmUsers.AddAIChats()

                If Not Is_Above_1_9_25_Server() Then
                    ThreadPool.QueueUserWorkItem(AddressOf AddUsersToDB)
                End If

                AssignUsersRank()
            End If
        Catch ex As Exception
            LogData("ProcessRoster1", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A null Jid is ignored. An existing user's grid row is removed first, by offline or online
    ''' status; mobile users go by DISPLAY_MOBILE_STATUS_ONLINE. The row is re-added near the end
    ''' when displayInGrid is set. A new user starts offline and is added to UserCollection and
    ''' counted in its group.
    ''' </summary>
    Public Shared Sub ProcessRoster(ByVal xClient As XMPPClient, ByVal item As RosterItem, Optional ByVal displayInGrid As Boolean = True, Optional ByVal saveToDb As Boolean = False, Optional ByVal needSortGrid As Boolean = True)
        Try
            If (item.Jid Is Nothing) Then Return

            Dim userID As Integer = CInt(Modcommon.UserID(item.Jid))
            Dim isMyInfo As Boolean = (userID = Client().UserId)
            Dim lmyTitle = String.Empty
            Dim u As LUser = UserCollection.GetUser(userID)
            Dim addToGroupCollection As Boolean = False
            Dim resource As String = String.Empty
            Dim oldgroupName As String = String.Empty

            If u Is Nothing Then
                u = New LUser()
                addToGroupCollection = True
                u.UserStatus = OM.User.UserStatus.offline
            Else
                resource = u.JKey.Resource
                oldgroupName = u.Groupname

                If displayInGrid Then
                    Select Case u.UserStatus
                        Case UserStatus.offline
                            frmUsers.RemoveOfflineUserFromGrid(u)

                        Case UserStatus.onlinewithmobile
                            If (Modcommon.DISPLAY_MOBILE_STATUS_ONLINE) Then
                                frmUsers.RemoveOnlineUserFromGrid(u)
                            Else
                                frmUsers.RemoveOfflineUserFromGrid(u)
                            End If

                        Case Else
                            frmUsers.RemoveOnlineUserFromGrid(u)
                    End Select
                End If
            End If

            ' A remove subscription only marks the user as filtered and returns. The user stays in
            ' UserCollection and its grid row stays removed.
            If item.Subscription = SubscriptionType.remove Then
                If Not u Is Nothing Then
                    u.IsFilterUser = True
                End If

                Return
            End If

            ' Items not shown in the grid are treated as hidden and filtered. Displayed items
            ' clear any earlier filter mark.
            If Not displayInGrid Then
                u.UserStatus = OM.User.UserStatus.hidden
                u.IsFilterUser = True
            ElseIf u.IsFilterUser Then
                u.IsFilterUser = False
            End If

            Dim oldPhotoKey = u.PhotoKey

            ' A missing pk attribute clears the photo key and deletes the letter image. If the key
            ' changed from a non-empty value, the old photo is deleted; for example, a change from
            ' "a" to "b" deletes photo "a".
            If CType(item, Element).HasAttribute("pk") Then
                u.PhotoKey = CType(item, Element).GetAttribute("pk")
            Else
                If (Not String.IsNullOrEmpty(u.PhotoKey)) Then LetterImage.DeleteLetterImage(u.PhotoLetterKey)
                u.PhotoKey = String.Empty
            End If

            If (Not String.IsNullOrEmpty(oldPhotoKey) AndAlso u.PhotoKey <> oldPhotoKey) Then
                DeleteUserPhoto(oldPhotoKey)
            End If

            ' The hd attribute can only set IsHidden to true. An item without it leaves the
            ' current value unchanged.
            If (CType(item, Element).HasAttribute("hd")) Then
                u.IsHidden = True
            End If

            If (CType(item, Element).HasAttribute("pmsg")) Then
                u.PersonalMessage = CType(item, Element).GetAttribute("pmsg")
            End If

            If (CType(item, Element).HasAttribute("pinmsg")) Then
                u.PinMessage = CType(item, Element).GetAttribute("pinmsg")
            End If

            If (CType(item, Element).HasAttribute("rank")) Then
                Dim rankStr = CType(item, Element).GetAttribute("rank")
                ' TryParse writes straight into Rank, so a value that cannot be parsed sets Rank
                ' to 0.
                Int64.TryParse(rankStr, u.Rank)
            End If

            ' The title is stored only for the user's own entry, both in the database settings and
            ' in memory.
            If isMyInfo AndAlso (CType(item, Element).HasAttribute("title")) Then
                lmyTitle = CType(item, Element).GetAttribute("title")
                Modcommon.OMDB.SaveSettingstoDB("UserTitle", lmyTitle)
                OM.OMDB.OMRepository.UpdateSettingsInMemory("UserTitle", lmyTitle)
            End If

            ' Keeps the known resource when the item carries a bare JID. For example, bare x@host
            ' with stored resource pc gives x@host/pc.
            If Not item.Jid.HasResource AndAlso Not String.IsNullOrEmpty(resource) Then
                u.JKey = New OM.Packet.Jid(String.Format("{0}/{1}", item.Jid.Bare, resource))
            Else
                u.JKey = item.Jid
            End If

            u.Name = item.Name
            ' The letter image name depends on the id and name. When it differs from the stored
            ' key, the old image is deleted before the new key is kept.
            Dim letterImageName As String = LetterImage.GetLetterImageName(u.UserId, u.Name, False)

            If (Not String.IsNullOrEmpty(u.PhotoLetterKey) AndAlso letterImageName <> u.PhotoLetterKey) Then
                LetterImage.DeleteLetterImage(u.PhotoLetterKey)
            End If

            u.PhotoLetterKey = letterImageName

            If u.UserId = xClient.UserId Then
                frmMain.SetCurrentUserName(item.Name)
            End If

            'Avoid iq with xmlns= "http://www.w3.org/1999/xhtml" as group is added in Iq packet?
            If item.GetGroups().Count > 0 Then
                ' Only the first group is used, with surrounding spaces trimmed. The user's own
                ' group and name are copied to Client().
                Dim g As Group = item.GetGroups().Item(0)
                u.Groupname = g.Name.Trim()

                If isMyInfo Then
                    Client().Groupname = u.Groupname
                    Client().Displayname = u.Name
                End If
            End If

            ' For existing users, counts change only when both the old and new group names are
            ' non-empty and differ. For example, moving from Sales to Ops takes Sales from 5 to 4
            ' and Ops from 2 to 3.
            If addToGroupCollection Then
                AddGroupInCollection(u.Groupname)
                UserCollection.Add(CInt(u.UserId), u)
            Else
                If (Not String.IsNullOrEmpty(oldgroupName) AndAlso Not String.IsNullOrEmpty(u.Groupname)) AndAlso (Not oldgroupName.Equals(u.Groupname)) Then
                    RemoveUserInGroupCollection(oldgroupName)
                    AddGroupInCollection(u.Groupname)
                End If
            End If

            ' Only basic fields are written. Users not shown in the grid are also marked inactive
            ' in the database.
            If saveToDb Then
                Dim dbUser = New OM.OMDB.DTO.User
                dbUser.DisplayName = u.Name
                dbUser.ServerUserID = u.UserId
                dbUser.UserKey = u.Key
                dbUser.GroupName = u.Groupname
                dbUser.NewGroupName = u.Groupname
                dbUser.IsHidden = New Nullable(Of Boolean)(u.IsHidden)
                Modcommon.OMDB.AddUser(dbUser)

                If Not displayInGrid Then
                    Modcommon.OMDB.UpdateUserActive(u.UserId, False)
                End If
            End If

            If displayInGrid Then
                frmUsers.AddUsersToGrid(u, needSortGrid, True)
            End If

            ' needSortGrid also controls the photo database update and the detail refresh, not
            ' just sorting.
            If (needSortGrid) Then
                UpdatePhotoToDB(u.UserId, u.PhotoKey)
                frmUsers.ChangeUserDetailfromServer(u)
            End If
        Catch ex As Exception
            LogData("ProcessRoster", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A null or blank name is ignored. The name is trimmed before lookup; an unknown group is
    ''' created with count 1, otherwise its count is increased.
    ''' </summary>
    Private Shared Sub AddGroupInCollection(ByVal groupName As String)
        Try
            If (groupName Is Nothing) Then
                groupName = String.Empty
            End If

            groupName = groupName.Trim()
            If String.IsNullOrEmpty(groupName) Then Return

            Dim group As UserGroup = GroupCollection.GetGroup(groupName)

            If group Is Nothing Then
                group = New UserGroup
                group.Groupname = groupName
                group.UsersCount = 1
                GroupCollection.Add(groupName, group)
            Else
                group.UsersCount += 1
            End If
        Catch ex As Exception
            LogData("AddGroupInCollection", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The name is looked up without trimming, and unknown groups are ignored. A group stays in the
    ''' collection even when its count reaches zero.
    ''' </summary>
    Private Shared Sub RemoveUserInGroupCollection(ByVal groupName As String)
        Try
            Dim group As UserGroup = GroupCollection.GetGroup(groupName)

            If Not group Is Nothing Then
                group.UsersCount -= 1
            End If
        Catch ex As Exception
            LogData("RemoveUserInGroupCollection", ex)
        End Try
    End Sub
End Class
