''' <summary>
''' Adapts the application's client connection, user and group collections, chat-room data and image
''' helpers to the OM.User.IUserHost interface, so the user services layer can query them through
''' one object. The constructor registers the instance with UserServices.Init, so the object must
''' exist before that layer calls back into it. Most members delegate to a single collection or
''' module. Anything about the current user (ID, role flags, display name, server) is read from
''' ExClient.Client(). Many methods catch exceptions, log them through Func.LogData and then fall
''' through to the function's default value, which is Nothing for objects and False for Boolean.
''' </summary>
Friend NotInheritable Class UserHost
    Implements OM.User.IUserHost
    Public Sub New()
        ' Hands this instance to UserServices during construction, so the interface callbacks are
        ' reachable as soon as the object is created.
        Call OM.User.UserServices.Init(Me)
    End Sub

    Public Function GetGroup(gname As String) As OM.User.GroupInfo Implements OM.User.IUserHost.GetGroup
        Return GroupCollection.GetGroup(gname)
    End Function

    Public Function GetGroupList() As System.Collections.Generic.List(Of OM.User.GroupInfo) Implements OM.User.IUserHost.GetGroupList
        Return GroupCollection.GetGroups().ToList()
    End Function

    Public Function GetUserGroupsOnly() As System.Collections.Generic.List(Of OM.User.GroupInfo) Implements OM.User.IUserHost.GetUserGroupsOnly
        Return GroupCollection.GetUserGroupsOnly()
    End Function

    Public Function GetManagerUserGroupsOnly() As System.Collections.Generic.List(Of OM.User.GroupInfo) Implements OM.User.IUserHost.GetManagerUserGroupsOnly
        Try
            ' Starts from the full user-group list and narrows it by the caller's role. An admin
            ' keeps every group. A manager with IS_MANAGER_FOR_ALL also keeps every group. If
            ' another manager has CUSTOM_DEPARTMENTS set to {"Sales","HR"}, only those two groups
            ' remain. Without custom departments, that manager keeps only their own group. Anyone
            ' else gets Nothing.
            Dim gList = GroupCollection.GetUserGroupsOnly()
            If Not ExClient.Client().IsAdmin Then
                If ExClient.Client().IsManager Then
                    If Not IS_MANAGER_FOR_ALL Then
                        ' A non-empty CUSTOM_DEPARTMENTS list takes precedence over the manager's
                        ' own group. Array Contains compares group names exactly, including case.
                        If CUSTOM_DEPARTMENTS.Length > 0 Then
                            gList = gList.Where(Function(g) CUSTOM_DEPARTMENTS.Contains(g.Groupname)).ToList()
                        Else
                            gList = gList.Where(Function(g) g.Groupname = ExClient.Client().Groupname).ToList()
                        End If
                    End If
                Else
                    ' Non-managers get Nothing rather than an empty list, so callers must check
                    ' for Nothing before iterating.
                    gList = Nothing
                End If
            End If
            Return gList
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetLanguageList() As System.Collections.Hashtable Implements OM.User.IUserHost.GetLanguageList
        Return Util.LanguageText
    End Function

    Public Function GetUser(userID As Long) As OM.User.UserInfo Implements OM.User.IUserHost.GetUser
        ' CInt narrows the Long ID, so an ID outside the Integer range raises OverflowException.
        ' Nothing catches it here, so it reaches the caller.
        Return UserCollection.GetUser(CInt(userID))
    End Function

    Public Function GetUserByName(usern As String) As OM.User.UserInfo Implements OM.User.IUserHost.GetUserByName
        Return UserCollection.GetUserByName(usern)
    End Function

    Public Function GetAllUsers() As System.Collections.Generic.List(Of OM.User.UserInfo) Implements OM.User.IUserHost.GetAllUsers
        Return UserCollection.GetAllUsers().ToList()
    End Function

    Public Function GetUserList() As System.Collections.Generic.List(Of OM.User.UserInfo) Implements OM.User.IUserHost.GetUserList
        Return UserCollection.GetUsers().ToList()
    End Function

    Public Sub SendMessage(e As OM.Packet.protocol.Element) Implements OM.User.IUserHost.SendMessage
        ' Marks the client as active before the packet goes out, so every message sent through
        ' this host counts as activity.
        ExClient.Client().IsActive = True
        Call ExClient.Client().Send(e)
    End Sub

    Public Function IsServerConnected() As Boolean Implements OM.User.IUserHost.IsServerConnected
        Try
            ' AndAlso skips HasConnection when there is no client object. Any exception from the
            ' client is logged and the method returns False.
            Return ExClient.Client() IsNot Nothing AndAlso ExClient.Client().HasConnection()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    Public Function GetCurrentUser() As OM.User.UserInfo Implements OM.User.IUserHost.GetCurrentUser
        Return UserCollection.GetUser(ExClient.Client().UserId)
    End Function

    Public Function GetCurrentUserFullDetails() As OM.User.UserFullInfo Implements OM.User.IUserHost.GetCurrentUserFullDetails
        Try
            ' Copies the cached user's fields into a new UserFullInfo, with the company name taken
            ' from a module-wide setting rather than from the user.
            Dim CurUser As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            Dim res As New OM.User.UserFullInfo
            ' When the current user is not in UserCollection, an empty UserFullInfo is returned
            ' rather than Nothing.
            If CurUser IsNot Nothing Then
                res.UserId = CurUser.UserId
                res.CompanyName = Modcommon.COMPANY_NAME
                res.Name = CurUser.Name
                res.Email = CurUser.Email
                res.Phone = CurUser.Phone
                res.UserStatus = CurUser.UserStatus
                res.Key = CurUser.Key
                res.JKey = CurUser.JKey
                res.NetworkID = CurUser.NetworkID
                res.PersonalMessage = CurUser.PersonalMessage
                res.Status = CurUser.Status
                res.Groupname = CurUser.Groupname
                res.StatusTime = CurUser.StatusTime
            End If
            Return res
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetMobileStatusImageCommon() As System.Drawing.Image Implements OM.User.IUserHost.GetMobileStatusImageCommon
        Return Modcommon.GetMobileStatusImage()
    End Function

    Public Function GetUserPhoto(user As OM.User.UserInfo, Optional displayName As String = "") As System.Drawing.Image Implements OM.User.IUserHost.GetUserPhoto
        Dim uid As Long
        Dim ustat As OM.User.UserStatus
        Try
            ' With a Nothing user, uid stays 0 and ustat keeps the enum's zero value, so a photo
            ' is still requested for ID 0.
            If user IsNot Nothing Then
                uid = user.UserId
                ustat = user.UserStatus
            End If
            ' Uses the same argument list as GetUserBigPhoto, except that loadPhoto is fixed at
            ' True and isBigPhoto at False.
            Return Modcommon.GetUserPhoto(CInt(uid), ustat, True, False, True, True, 5, False, displayName, "")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetUserBigPhoto(userID As Integer, stat As OM.User.UserStatus, Optional loadPhoto As Boolean = True, Optional isBigPhoto As Boolean = False, Optional displayName As String = "") As System.Drawing.Image Implements OM.User.IUserHost.GetUserBigPhoto
        ' Has no exception handling, so errors from the photo helper reach the caller.
        Return Modcommon.GetUserPhoto(userID, stat, loadPhoto, isBigPhoto, True, True, 5, False, displayName, "")
    End Function

    Public Function GetUserPhotoPath(user As OM.User.UserInfo, Optional displayName As String = "") As String Implements OM.User.IUserHost.GetUserPhotoPath
        Return HtmlHelper.GetUserImagePathOnly(user, displayName, False, False)
    End Function

    Public Function UserID() As Long Implements OM.User.IUserHost.UserID
        Return ExClient.Client().UserId
    End Function

    Public Function UserServer() As String Implements OM.User.IUserHost.UserServer
        Try
            If ExClient.Client().MyJid IsNot Nothing Then
                Return ExClient.Client().MyJid.Server
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        ' Returned when MyJid is Nothing or reading it throws.
        Return "a"
    End Function

    Public Function UserDisplayName() As String Implements OM.User.IUserHost.UserDisplayName
        Try
            Return ExClient.Client().Displayname
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function IsAmAdmin() As Boolean Implements OM.User.IUserHost.IsAmAdmin
        Return ExClient.Client().IsAdmin
    End Function

    Public Function IsAmManager() As Boolean Implements OM.User.IUserHost.IsAmManager
        Return ExClient.Client().IsManager
    End Function

    Public Function IsAmManagerForAll() As Boolean Implements OM.User.IUserHost.IsAmManagerForAll
        ' Mirrors the unfiltered case in GetManagerUserGroupsOnly. The result is true for admins,
        ' and for managers only when IS_MANAGER_FOR_ALL is set.
        Return ExClient.Client().IsAdmin OrElse (ExClient.Client().IsManager AndAlso IS_MANAGER_FOR_ALL)
    End Function

    Public Function IsEnabledIPRange() As Boolean Implements OM.User.IUserHost.IsEnabledIPRange
        Return IS_ENABLED_IP_RANGE
    End Function

    Public Function IsMobileStatusOnline() As Boolean Implements OM.User.IUserHost.IsMobileStatusOnline
        Return DISPLAY_MOBILE_STATUS_ONLINE
    End Function

    Public Function GetChatRoomList() As System.Collections.Generic.List(Of OM.User.ChatRoomInfo) Implements OM.User.IUserHost.GetChatRoomList
        Try
            Return ChatRoom.GetAllChatRooms()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetAdminChatRoomKeys(keys() As String) As String() Implements OM.User.IUserHost.GetAdminChatRoomKeys
        ' Passes the current user's ID along with the candidate keys, so the result depends on who
        ' is logged in.
        Return OMDB.GetAdminChatKeysOnly(keys, ExClient.Client().UserId)
    End Function

    Public Function GetChatRoomName(key As String) As String Implements OM.User.IUserHost.GetChatRoomName
        Try
            Return ChatRoom.GetChatRoomName(key)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetChatRoomUserList(roomIDs() As Long) As System.Collections.Generic.List(Of Long) Implements OM.User.IUserHost.GetChatRoomUserList
        Try
            Return OMDB.GetChatRoomUsersOnly(roomIDs)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetChatRoomFullUserList(roomIDs() As Long) As System.Collections.Generic.List(Of OM.User.ChatRoomUserInfo) Implements OM.User.IUserHost.GetChatRoomFullUserList
        Try
            Dim users = OMDB.GetChatRoomUsers(roomIDs)
            ' A null or empty result from the database falls through and returns Nothing, not an
            ' empty list.
            If users IsNot Nothing AndAlso users.Count > 0 Then
                ' Projects each row down to only ServerUserID and UserDisplayName, so other row
                ' data is dropped.
                Return users.Select(Function(cu) New OM.User.ChatRoomUserInfo With {.ServerUserID = cu.ServerUserID, .UserDisplayName = cu.UserDisplayName}).ToList()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' This overload resolves users by a remote server room key through ChatRoom instead of
    ''' querying by room IDs.
    ''' </summary>
    Public Function GetChatRoomFullUserList(roomKey As String) As System.Collections.Generic.List(Of OM.User.ChatRoomUserInfo) Implements OM.User.IUserHost.GetChatRoomFullUserList
        Try
            Return ChatRoom.GetChatRoomUsersByRemoteServerKey(roomKey)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetDepartmentImagePath() As String Implements OM.User.IUserHost.GetDepartmentImagePath
        ' Builds the department icon's path from the embedded c_gc resource rather than a file on
        ' disk.
        Return HtmlHelper.EmbedImageToSourcePath(My.Resources.c_gc, "c_gc.png")
    End Function

    Public Function IsCurrentUserChatroomAdmin(key As String) As Boolean Implements OM.User.IUserHost.IsCurrentUserChatroomAdmin
        Try
            Return OMDB.IsChatRoomOwnerAdminUser(key, ExClient.Client().UserId)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetCustomGroups() As System.Collections.Generic.List(Of OM.User.GroupInfo) Implements OM.User.IUserHost.GetCustomGroups
        Try
            Dim list As New List(Of OM.User.GroupInfo)
            Dim ugroups = OMDB.GetCustomGroups()
            If ugroups IsNot Nothing Then
                ' Loads every custom-group membership row once and filters it per group in memory.
                ' For example, groups with IDs 1 and 2 and membership rows 1, 1, 2 give UsersCount
                ' values of 2 and 1.
                Dim allUsers = OMDB.GetCustomGroupUsers()
                For Each grp In ugroups
                    Dim info As New OM.User.GroupInfo
                    info.Groupname = grp.CustomGroupName
                    info.IsCustomGroup = True
                    ' If the membership query returns Nothing, every group keeps the default
                    ' UsersCount.
                    If allUsers IsNot Nothing Then
                        Dim users = allUsers.Where(Function(u) u.CustomGroupID = grp.CustomGroupID).ToList()
                        If users IsNot Nothing Then
                            info.UsersCount = users.Count
                        End If
                    End If
                    list.Add(info)
                Next
            End If
            ' With no custom groups this returns an empty list. Only an exception leads to
            ' Nothing.
            Return list
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

End Class
