' Syncs the server roster into the client's in-memory users, group counts, user grid and local
' database. The IQ overload of ProcessRoster walks each roster item through the per-item overload,
' which updates or creates a user, re-files it in the grid and keeps group counts in step. The IQ
' overload then sorts the grid and starts the follow-up presence and refresh tasks. AddUsersToDB
' may then run on a worker thread to write changed users to the database, and RequestUsersAsFile
' sends a command message to the server.
Imports System.Drawing.Imaging
Imports System.Threading
Imports OM.Client
Imports OM.Common
Imports OM.Common.Common.FileLoc
Imports OM.CommonLibs
Imports OM.DirectoryTraverser
Imports OM.File
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.User
Imports PrivoRio.ModClasses

Partial Friend NotInheritable Class Actions
    Public Shared UNREAD_MESSAGE_IDS As List(Of String)
    Public Shared ACKNOWLEDGEMENT_MESSAGE_IDS As List(Of String)
    ''' <summary>
    ''' Sixty seconds, expressed in milliseconds.
    ''' </summary>
    Private Const PendingCallSetupMs As Integer = 60000
    ''' <summary>
    ''' Lock object that guards the dictionary below, since it is shared across threads.
    ''' </summary>
    Private Shared ReadOnly _pendingCallSetupLock As Object = New Object()
    Private Shared ReadOnly _pendingCallSetup As New Dictionary(Of String, DateTime)()

    Public Shared Sub AddUsersToDB()
        Try
            ' On a full refresh, every roster user is written. Otherwise, only users whose stored
            ' data differs are written.
            Dim fullUserList = UserCollection.GetUsers()
            Dim dbUsers As List(Of OM.OMDB.DTO.User)

            If Not ExClient.Client().IsFullRefresh Then
                Dim userList = Modcommon.OMDB.GetActiveUserList()
                ' Matches each roster user to the stored active user with the same id, and keeps
                ' the pairs whose key, name, group and personal message are all unchanged. These
                ' unchanged users are then left out of the write.
                Dim menActiveUserList = From u In fullUserList
                                        Join dbU In userList On u.UserId Equals dbU.ServerUserID
                                        Where (dbU.UserKey = u.Key) AndAlso dbU.DisplayName = u.Name _
                                                      AndAlso dbU.NewGroupName = u.Groupname _
                                                      AndAlso dbU.PersonalMessage = u.PersonalMessage Select u
                Dim userListtoRemove As List(Of UserInfo) = menActiveUserList.ToList()

                If userListtoRemove IsNot Nothing AndAlso userListtoRemove.Count > 0 Then
                    fullUserList = fullUserList.Where(Function(x) Not userListtoRemove.Contains(x)).ToArray()
                End If
            End If

            ' Both the old and the new group name columns get the current group.
            dbUsers = (From u In fullUserList Select
                           New OM.OMDB.DTO.User With {.ServerUserID = u.UserId, _
                                               .DisplayName = u.Name,
                                               .GroupName = u.Groupname,
                                               .NewGroupName = u.Groupname,
                                               .UserKey = u.Key,
                                               .Status = u.Status,
                                               .PersonalMessage = u.PersonalMessage,
                                               .PinMessage = u.PinMessage,
                                               .IsHidden = u.IsHidden}).ToList()
            ' The full-refresh flag is passed to the database call before it is cleared. If an
            ' exception is thrown first, the flag stays set, so the next call still does a full
            ' write.
            Modcommon.OMDB.AddUser(dbUsers, ExClient.Client().IsFullRefresh)
            ExClient.Client().IsFullRefresh = False
        Catch ex As Exception
            LogData("AddUsersToDB", ex)
        End Try
    End Sub

    Public Shared Sub RequestUsersAsFile()
        Try
            ' Sends a superadmin command from the current user's own JID. Send failures are only
            ' logged.
            Dim m As New Message
            m.Type = MessageType.superadmin
            m.From = ExClient.Client.MyJid
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 152)
            SendMessage(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessRoster(xClient As XMPPClient, rosters As IQ)
        Try
            ' A set-type IQ is a roster push, so refreshRost becomes true only in that case. It is
            ' passed as needSortGrid to each item, which lets pushes sort per item and refresh
            ' details.
            Dim start = Now
            Dim roster = TryCast(rosters.Query, Roster)
            Dim refreshRost = False
            Application.DoEvents()
            If rosters.Type = IqType.[set] Then
                refreshRost = True
            End If

            ' Layout stays suspended while many rows are removed and re-added, and resumes after
            ' the single sort below.
            frmUsers.dgvUsers.SuspendLayout()

            If roster IsNot Nothing Then
                Dim count = 0
                For Each item As RosterItem In roster.Items
                    ' needSortGrid is true only for roster pushes (IqType.set). A full result
                    ' skips per-item sorting and detail refreshes and sorts once below.
                    ProcessRoster(xClient, item, True, False, refreshRost)
                    count += 1
                    ' Every 100 items, queued UI messages are pumped so the window stays
                    ' responsive during a large roster.
                    If count Mod 100 = 0 Then Application.DoEvents()
                Next

                ' An empty result roster still needs the grid columns built the first time, so the
                ' current user can be shown.
                If roster.Items.Count = 0 Then
                    If rosters.Type = IqType.result AndAlso frmUsers.dgvUsers.ColumnCount = 0 Then
                        frmUsers.InitializeUserGrid(True)
                        If ALL_USERS_TAB_SELECTED AndAlso xClient.Authenticated Then
                            frmUsers.LoadCurrentUser()
                        End If
                    End If
                End If
            End If

            ' The sort is skipped when the recent-users view is showing.
            If Not (RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS) Then
                frmUsers.SortGrid()
            End If
            frmUsers.dgvUsers.ResumeLayout()

            frmMain.OpenChatForsmileyLoading()
            ' The server can set skippresence to suppress the presence tasks for this roster.
            ' Otherwise, the end of the roster is flagged, which lets the queued presence tasks
            ' run.
            If xClient.Authenticated AndAlso Not rosters.HasAttribute("skippresence") Then
                xClient.IsRosterEnd = True
                ToDoTask.DoTask("Presence")
                ToDoTask.DoTask("UserPresence")
            End If

            frmMain.DockToRight()

            ' Only a refresh roster marks the users as loaded and commits the grid's table
            ' changes.
            If xClient.IsRefreshRoster Then
                ExClient.Client().ReceivedPresense = True
                frmUsers.ChangeHidePhoto()
                ExClient.Client.IsUsersLoaded = True
                frmUsers.userstable.AcceptChanges()
                RequestTodayTomoLeaves()
            End If

            If rosters.HasAttribute("manualrefresh") Then
                frmUsers.AddChatRooms()
                frmUsers.AddAIChats()
                ' On older servers, the database write runs on a thread-pool thread so the UI
                ' thread is not blocked.
                If Not Is_Above_1_9_25_Server() Then ThreadPool.QueueUserWorkItem(AddressOf AddUsersToDB)
                AssignUsersRank()
            End If

        Catch ex As Exception
            LogData("ProcessRoster1", ex)
        End Try
    End Sub

    Public Shared Sub ProcessRoster(xClient As XMPPClient, item As RosterItem, Optional displayInGrid As Boolean = True, Optional saveToDb As Boolean = False, Optional needSortGrid As Boolean = True)
        Try
            ' Items without a JID cannot be mapped to a user id and are ignored.
            If item.Jid Is Nothing Then Return

            Dim uid As Integer = Modcommon.UserID(item.Jid)
            Dim isCurrentUser As Boolean = uid = ExClient.Client.UserId
            Dim userTitle As String = String.Empty
            Dim user = UserCollection.GetUser(uid)
            Dim isNew As Boolean
            Dim oldResource As String
            Dim oldGroupname As String

            ' New users start offline. Existing users are first taken out of whichever grid list
            ' their status puts them in, so the re-add below files them correctly.
            If user Is Nothing Then
                user = New User() With {.UserId = uid}
                isNew = True
                user.UserStatus = UserStatus.Offline
            Else
                oldResource = user.JKey.Resource
                oldGroupname = user.Groupname
                If displayInGrid Then
                    Select Case user.UserStatus
                        Case UserStatus.Offline
                            frmUsers.RemoveOfflineUserFromGrid(user)

                        ' Mobile users are listed as online or offline depending on the display
                        ' setting.
                        Case UserStatus.OnlineFromMobile
                            If DISPLAY_MOBILE_STATUS_ONLINE Then
                                frmUsers.RemoveOnlineUserFromGrid(user)
                            Else
                                frmUsers.RemoveOfflineUserFromGrid(user)
                            End If
                        Case Else
                            frmUsers.RemoveOnlineUserFromGrid(user)
                    End Select
                End If
            End If

            ' A removed subscription only marks the user as filtered, after the user has already
            ' been pulled from the grid. A user that is new at this point is never added to the
            ' collection.
            If item.Subscription = SubscriptionType.Remove Then
                If user IsNot Nothing Then
                    user.IsFilterUser = True
                End If

                Return
            Else
                ' Users not shown in the grid are marked disconnected and filtered. Users shown
                ' again lose the filter.
                If Not displayInGrid Then
                    user.UserStatus = UserStatus.DisConnected
                    user.IsFilterUser = True
                ElseIf user.IsFilterUser Then
                    user.IsFilterUser = False
                End If

            End If

            Dim oldPhotoKey As String = user.PhotoKey

            ' A missing pk attribute means the user has no photo, so the key is cleared and the
            ' letter image is dropped.
            If item.HasAttribute("pk") Then
                user.PhotoKey = item.GetAttribute("pk")

            Else
                If Not String.IsNullOrEmpty(user.PhotoKey) Then
                    LetterImage.DeleteLetterImage(user.PhotoLetterKey)
                End If
                user.PhotoKey = String.Empty
            End If

            ' The old photo is deleted only when there was one and it was replaced or removed.
            If Not String.IsNullOrEmpty(oldPhotoKey) AndAlso oldPhotoKey <> user.PhotoKey Then
                DeleteUserPhoto(oldPhotoKey)
            End If

            ' The hd attribute can only set hidden to true. Its absence leaves the earlier value.
            If item.HasAttribute("hd") Then user.IsHidden = True
            If item.HasAttribute("pmsg") Then user.PersonalMessage = item.GetAttribute("pmsg")
            If item.HasAttribute("pinmsg") Then user.PinMessage = item.GetAttribute("pinmsg")
            ' Rank is passed ByRef as a property, so it is copied back even when parsing fails. A
            ' non-numeric rank therefore sets Rank to 0.
            If item.HasAttribute("rank") Then Long.TryParse(item.GetAttribute("rank"), user.Rank)
            ' The current user's title is stored in both the database settings and the in-memory
            ' settings.
            If isCurrentUser AndAlso item.HasAttribute("title") Then
                userTitle = item.GetAttribute("title")
                Modcommon.OMDB.SaveSettingstoDB("UserTitle", userTitle)
                OMRepository.UpdateSettingsInMemory("UserTitle", userTitle)
            End If

            ' A bare JID keeps the resource already known. For example, bare a@b with old resource
            ' pc gives a@b/pc. New users have no old resource, so they take the item's JID as
            ' sent.
            If Not item.Jid.HasResource AndAlso Not String.IsNullOrEmpty(oldResource) Then
                user.JKey = New Jid(String.Format("{0}/{1}", item.Jid.Bare, oldResource))
            Else
                user.JKey = item.Jid
            End If

            user.Name = item.Name
            Dim imageName As String = LetterImage.GetLetterImageName(user.UserId, user.Name, False)
            ' The letter image name depends on the id and name. A rename produces a new name, and
            ' the old image is deleted.
            If Not String.IsNullOrEmpty(user.PhotoLetterKey) AndAlso imageName <> user.PhotoLetterKey Then
                LetterImage.DeleteLetterImage(user.PhotoLetterKey)
            End If

            user.PhotoLetterKey = imageName

            If user.UserId = xClient.UserId Then
                frmMain.SetCurrentUserName(item.Name)
            End If

            ' Only the first group of the item is used, trimmed. For the current user, the
            ' client's group and display name follow it.
            If item.GetGroups().Count > 0 Then
                Dim groupItem = DirectCast(item.GetGroups().Item(0), Group)
                user.Groupname = groupItem.Name.Trim()
                If isCurrentUser Then
                    ExClient.Client().Groupname = user.Groupname
                    ExClient.Client().Displayname = user.Name
                End If
            End If

            ' A new user adds one to its group's count. An existing user moving between two
            ' non-empty groups shifts one count from the old group to the new one.
            If isNew Then
                AddGroupInCollection(user.Groupname)
                UserCollection.Add(CInt(user.UserId), user)
            Else
                If Not String.IsNullOrEmpty(oldGroupname) AndAlso
                        Not String.IsNullOrEmpty(user.Groupname) AndAlso Not oldGroupname.Equals(user.Groupname) Then
                    RemoveUserInGroupCollection(oldGroupname)
                    AddGroupInCollection(user.Groupname)
                End If
            End If

            ' Writes a single user at once. Users hidden from the grid are also marked inactive in
            ' the database.
            If saveToDb Then
                Dim dbUser As New OM.OMDB.DTO.User
                dbUser.DisplayName = user.Name
                dbUser.ServerUserID = user.UserId
                dbUser.UserKey = user.Key
                dbUser.GroupName = user.Groupname
                dbUser.NewGroupName = user.Groupname
                dbUser.IsHidden = user.IsHidden
                Modcommon.OMDB.AddUser(dbUser)
                If Not displayInGrid Then Modcommon.OMDB.UpdateUserActive(user.UserId, False)
            End If

            If displayInGrid Then
                frmUsers.AddUsersToGrid(user, needSortGrid, True)
            End If

            ' The photo of the key is asked for when it is not here yet (also from the sign-in roster);
            ' needSortGrid gates the detail refresh.
            UpdatePhotoToDB(user.UserId, user.PhotoKey)
            If needSortGrid Then
                frmUsers.ChangeUserDetailfromServer(user)
            End If

        Catch ex As Exception
            LogData("ProcessRoster", ex)
        End Try
    End Sub

    Private Shared Sub AddGroupInCollection(groupName As String)
        Try
            ' Null or blank names are ignored, and names are trimmed so they match the trimmed
            ' names set in ProcessRoster.
            If groupName Is Nothing Then groupName = String.Empty
            groupName = groupName.Trim()
            If String.IsNullOrEmpty(groupName) Then Return

            Dim getGroupUser = GroupCollection.GetGroup(groupName)

            ' The first user creates the group with a count of 1. Later users add 1 to it.
            If getGroupUser Is Nothing Then
                getGroupUser = New UserGroup
                getGroupUser.Groupname = groupName
                getGroupUser.UsersCount = 1
                GroupCollection.Add(groupName, getGroupUser)

            Else
                getGroupUser.UsersCount += 1
            End If

        Catch ex As Exception
            LogData("AddGroupInCollection", ex)
        End Try
    End Sub

    Private Shared Sub RemoveUserInGroupCollection(groupName As String)
        Try
            ' Unknown groups are ignored. The entry is kept even when its count drops to zero.
            Dim getGroupUser = GroupCollection.GetGroup(groupName)
            If getGroupUser IsNot Nothing Then
                getGroupUser.UsersCount -= 1
            End If

        Catch ex As Exception
            LogData("RemoveUserInGroupCollection", ex)
        End Try
    End Sub


End Class
