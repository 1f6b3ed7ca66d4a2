' Implements IUserHost by forwarding each request to shared stores: the group and user
' collections, the current client session from ExClient.Client(), the OMDB database layer, the
' ChatRoom helper and the image helpers. The constructor registers the instance with UserServices,
' so the host is reachable there only once an instance exists. Permission-sensitive answers
' combine the session's admin and manager flags with the IS_MANAGER_FOR_ALL and CUSTOM_DEPARTMENTS
' settings. Many methods catch exceptions, log them through LogData and then fall out of the
' function, so the caller gets the type's default value: Nothing, or False for Boolean.
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.User

Friend NotInheritable Class UserHost
    Implements IUserHost

    ''' <summary>
    ''' Hands this instance to UserServices.Init during construction, so anything UserServices does
    ''' with the host can rely on it only after a UserHost has been created.
    ''' </summary>
    Public Sub New()
        UserServices.Init(Me)
    End Sub

    Public Function GetGroup(ByVal gname As String) As GroupInfo Implements IUserHost.GetGroup
        Return GroupCollection.GetGroup(gname)
    End Function

    Public Function GetGroupList() As List(Of GroupInfo) Implements IUserHost.GetGroupList
        Return GroupCollection.GetGroups.ToList()
    End Function

    Public Function GetUserGroupsOnly() As List(Of GroupInfo) Implements IUserHost.GetUserGroupsOnly
        Return GroupCollection.GetUserGroupsOnly()
    End Function

    ''' <summary>
    ''' Narrows the user groups by role. An admin gets every user group, and so does a manager when
    ''' IS_MANAGER_FOR_ALL is set. For example, a manager with CUSTOM_DEPARTMENTS {"Sales","HR"}
    ''' gets only the groups with those names. A manager with no custom departments gets only the
    ''' group matching their own Groupname.
    ''' </summary>
    Public Function GetManagerUserGroupsOnly() As List(Of GroupInfo) Implements IUserHost.GetManagerUserGroupsOnly
        Try
            Dim groupData As List(Of GroupInfo) = GroupCollection.GetUserGroupsOnly()

            If Not ExClient.Client().IsAdmin Then
                If ExClient.Client().IsManager Then
                    If Not IS_MANAGER_FOR_ALL Then
                        If CUSTOM_DEPARTMENTS.Length > 0 Then
                            groupData = (From g As GroupInfo In groupData
                                         Where CUSTOM_DEPARTMENTS.Contains(g.Groupname)).ToList()
                        Else
                            groupData = (From g As GroupInfo In groupData
                                         Where g.Groupname = ExClient.Client().Groupname).ToList()
                        End If
                    End If
                Else
                    ' A user who is neither admin nor manager gets Nothing rather than an empty
                    ' list, so callers must check for Nothing before enumerating.
                    groupData = Nothing
                End If
            End If

            Return groupData
        Catch ex As Exception
            ' After logging, the function ends without a Return, so the caller receives Nothing.
            LogData(ex)
        End Try
    End Function

    Public Function GetLanguageList() As Hashtable Implements IUserHost.GetLanguageList
        Return Util.LanguageText
    End Function

    Public Function GetUser(ByVal userID As Long) As UserInfo Implements IUserHost.GetUser
        ' CInt narrows the Long ID to Integer, and an ID outside the Integer range raises
        ' OverflowException, which this method does not catch.
        Return UserCollection.GetUser(CInt(userID))
    End Function

    Public Function GetUserByName(ByVal usern As String) As UserInfo Implements IUserHost.GetUserByName
        Return UserCollection.GetUserByName(usern)
    End Function

    Public Function GetAllUsers() As List(Of UserInfo) Implements IUserHost.GetAllUsers
        Return UserCollection.GetAllUsers().ToList()
    End Function

    Public Function GetUserList() As List(Of UserInfo) Implements IUserHost.GetUserList
        Return UserCollection.GetUsers.ToList()
    End Function

    Public Sub SendMessage(ByVal e As Element) Implements IUserHost.SendMessage
        ' The session is flagged active before every outbound element, whether or not the send
        ' that follows succeeds.
        ExClient.Client.IsActive = True
        ExClient.Client().Send(e)
    End Sub

    Public Function IsServerConnected() As Boolean Implements IUserHost.IsServerConnected
        Try
            ' AndAlso short-circuits, so HasConnection is called only when a client exists. Any
            ' exception is logged and reported as not connected.
            Return ExClient.Client() IsNot Nothing AndAlso ExClient.Client().HasConnection()
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    Public Function GetCurrentUser() As UserInfo Implements IUserHost.GetCurrentUser
        Return UserCollection.GetUser(ExClient.Client().UserId)
    End Function

    Public Function GetCurrentUserFullDetails() As UserFullInfo Implements IUserHost.GetCurrentUserFullDetails
        Try
            ' Reads the session's user from UserCollection as an LUser so its fields can be copied
            ' one by one into the full-details object.
            Dim LU As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            Dim User As New UserFullInfo

            ' When no user is found, an empty UserFullInfo is returned rather than Nothing.
            ' CompanyName comes from the COMPANY_NAME setting, not from the user record.
            If LU IsNot Nothing Then
                User.UserId = LU.UserId
                User.CompanyName = COMPANY_NAME
                User.Name = LU.Name
                User.Email = LU.Email
                User.Phone = LU.Phone
                User.UserStatus = LU.UserStatus
                User.Key = LU.Key
                User.JKey = LU.JKey
                User.NetworkID = LU.NetworkID
                User.PersonalMessage = LU.PersonalMessage
                User.Status = LU.Status
                User.Groupname = LU.Groupname
                User.StatusTime = LU.StatusTime
            End If

            Return User
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetMobileStatusImageCommon() As Image Implements IUserHost.GetMobileStatusImageCommon
        Return Modcommon.GetMobileStatusImage()
    End Function

    Public Function GetUserPhoto(ByVal user As UserInfo,
                                 Optional ByVal displayName As String = "") As Image Implements IUserHost.GetUserPhoto
        Dim id As Long
        Dim status As UserStatus

        Try
            ' With a Nothing user, id stays 0 and status keeps its enum default, so the photo
            ' lookup still runs for ID 0.
            If user IsNot Nothing Then
                id = user.UserId
                status = user.UserStatus
            End If

            ' Unlike GetUserBigPhoto, loadPhoto is fixed to True and isBigPhoto to False. The
            ' remaining arguments match that method's.
            Return Modcommon.GetUserPhoto(CInt(id), status, True, False, True, True, 5, False, displayName, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetUserBigPhoto(ByVal userID As Integer,
                                    ByVal stat As UserStatus,
                                    Optional ByVal loadPhoto As Boolean = True,
                                    Optional ByVal isBigPhoto As Boolean = False,
                                    Optional ByVal displayName As String = "") As Image Implements IUserHost.GetUserBigPhoto
        Return Modcommon.GetUserPhoto(userID, stat, loadPhoto, isBigPhoto, True, True, 5, False, displayName, "")
    End Function

    Public Function GetUserPhotoPath(ByVal user As UserInfo,
                                     Optional ByVal displayName As String = "") As String Implements IUserHost.GetUserPhotoPath
        Return HtmlHelper.GetUserImagePathOnly(user, displayName, False, False)
    End Function

    Public Function UserID() As Long Implements IUserHost.UserID
        Return ExClient.Client().UserId()
    End Function

    Public Function UserServer() As String Implements IUserHost.UserServer
        Try
            ' If the client or its MyJid cannot be read, the exception is logged and the literal
            ' fallback below is returned instead.
            Return ExClient.Client().MyJid.Server
        Catch ex As Exception
            LogData(ex)
        End Try

        Return "a"
    End Function

    Public Function UserDisplayName() As String Implements IUserHost.UserDisplayName
        Try
            ' Returns Nothing if reading the display name throws.
            Return ExClient.Client().Displayname
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function IsAmAdmin() As Boolean Implements IUserHost.IsAmAdmin
        Return ExClient.Client().IsAdmin
    End Function

    Public Function IsAmManager() As Boolean Implements IUserHost.IsAmManager
        Return ExClient.Client().IsManager
    End Function

    Public Function IsAmManagerForAll() As Boolean Implements IUserHost.IsAmManagerForAll
        ' An admin always counts as manager-for-all. A manager counts only when IS_MANAGER_FOR_ALL
        ' is set; for example, IsManager True with the setting False gives False.
        Return ExClient.Client().IsAdmin OrElse (ExClient.Client().IsManager AndAlso IS_MANAGER_FOR_ALL)
    End Function

    Public Function IsEnabledIPRange() As Boolean Implements IUserHost.IsEnabledIPRange
        Return IS_ENABLED_IP_RANGE
    End Function

    Public Function IsMobileStatusOnline() As Boolean Implements IUserHost.IsMobileStatusOnline
        Return DISPLAY_MOBILE_STATUS_ONLINE
    End Function

    Public Function GetChatRoomList() As List(Of ChatRoomInfo) Implements IUserHost.GetChatRoomList
        Try
            Return ChatRoom.GetAllChatRooms()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetAdminChatRoomKeys(ByVal keys() As String) As String() Implements IUserHost.GetAdminChatRoomKeys
        ' Passes the candidate keys together with the current user's ID, so the database decides
        ' which of them this user administers.
        Return OMDB.GetAdminChatKeysOnly(keys, ExClient.Client().UserId)
    End Function

    Public Function GetChatRoomName(ByVal key As String) As String Implements IUserHost.GetChatRoomName
        Try
            Return ChatRoom.GetChatRoomName(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetChatRoomUserList(ByVal roomIDs() As Long) As List(Of Long) Implements IUserHost.GetChatRoomUserList
        Try
            Return OMDB.GetChatRoomUsersOnly(roomIDs)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetChatRoomFullUserList(ByVal roomIDs() As Long) As List(Of ChatRoomUserInfo) Implements IUserHost.GetChatRoomFullUserList
        Try
            ' Converts database rows to ChatRoomUserInfo, keeping only ServerUserID and
            ' UserDisplayName. When the query returns Nothing or no rows, the result is Nothing,
            ' not an empty list.
            Dim users As List(Of ChatRoomUser) = OMDB.GetChatRoomUsers(roomIDs)
            Dim cusers As List(Of ChatRoomUserInfo) = Nothing

            If users IsNot Nothing AndAlso users.Count > 0 Then
                cusers = (From cu As ChatRoomUser In users
                          Select New ChatRoomUserInfo With {.ServerUserID = cu.ServerUserID,
                                                            .UserDisplayName = cu.UserDisplayName}).ToList()
            End If

            Return cusers
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetChatRoomFullUserList(ByVal roomKey As String) As List(Of ChatRoomUserInfo) Implements IUserHost.GetChatRoomFullUserList
        Try
            ' This overload resolves the members through the room's remote-server key instead of
            ' numeric room IDs.
            Return ChatRoom.GetChatRoomUsersByRemoteServerKey(roomKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetDepartmentImagePath() As String Implements IUserHost.GetDepartmentImagePath
        ' Turns the embedded c_gc resource into an image source path named c_gc.png.
        Return HtmlHelper.EmbedImageToSourcePath(My.Resources.c_gc, "c_gc.png")
    End Function

    Public Function IsCurrentUserChatroomAdmin(ByVal key As String) As Boolean Implements IUserHost.IsCurrentUserChatroomAdmin
        Try
            ' Checks ownership or admin rights for the current user's ID. If the check throws, the
            ' result is the Boolean default, False.
            Return OMDB.IsChatRoomOwnerAdminUser(key, ExClient.Client().UserId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one GroupInfo per custom group, marked IsCustomGroup, with UsersCount set to the
    ''' number of membership rows sharing its CustomGroupID. For example, membership rows with group
    ''' IDs 1, 1 and 2 give group 1 a count of 2, group 2 a count of 1, and any other group the
    ''' default count.
    ''' </summary>
    Public Function GetCustomGroups() As List(Of GroupInfo) Implements IUserHost.GetCustomGroups
        Try
            Dim cgs = New List(Of GroupInfo)()

            Dim groups As List(Of CustomGroup) = OMDB.GetCustomGroups()

            If groups IsNot Nothing Then
                ' Membership rows are loaded once, outside the loop, and filtered in memory for
                ' each group.
                Dim users As List(Of CustomGroupUser) = OMDB.GetCustomGroupUsers()

                For Each gp As CustomGroup In groups
                    Dim g As New GroupInfo()
                    g.Groupname = gp.CustomGroupName
                    g.IsCustomGroup = True

                    If users IsNot Nothing Then
                        Dim us = (From u In users Where u.CustomGroupID = gp.CustomGroupID).ToList()

                        If us IsNot Nothing Then
                            g.UsersCount = us.Count
                        End If
                    End If

                    cgs.Add(g)
                Next
            End If

            ' Returns an empty list, not Nothing, when OMDB returns no custom groups.
            Return cgs
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
