Imports OM.Packet.protocol

Namespace User
    ''' <summary>
    ''' What the client offers UserServices: its user list, groups, rooms and connection.
    ''' </summary>
    Public Interface IUserHost
        Function GetAdminChatRoomKeys(keys() As String) As String()
        Function GetAllUsers() As List(Of UserInfo)
        Function GetChatRoomFullUserList(roomIDs() As Long) As List(Of ChatRoomUserInfo)
        Function GetChatRoomFullUserList(roomKey As String) As List(Of ChatRoomUserInfo)
        Function GetChatRoomList() As List(Of ChatRoomInfo)
        Function GetChatRoomName(key As String) As String
        Function GetChatRoomUserList(roomIDs() As Long) As List(Of Long)
        Function GetCurrentUser() As UserInfo
        Function GetCurrentUserFullDetails() As UserFullInfo
        Function GetCustomGroups() As List(Of GroupInfo)
        Function GetDepartmentImagePath() As String
        Function GetGroup(gname As String) As GroupInfo
        Function GetGroupList() As List(Of GroupInfo)
        Function GetLanguageList() As Hashtable
        Function GetManagerUserGroupsOnly() As List(Of GroupInfo)
        Function GetMobileStatusImageCommon() As Image
        Function GetUser(userID As Long) As UserInfo
        Function GetUserBigPhoto(userID As Integer, stat As UserStatus, Optional loadPhoto As Boolean = True, Optional isBigPhoto As Boolean = False, Optional displayName As String = "") As Image
        Function GetUserByName(usern As String) As UserInfo
        Function GetUserGroupsOnly() As List(Of GroupInfo)
        Function GetUserList() As List(Of UserInfo)
        Function GetUserPhoto(user As UserInfo, Optional displayName As String = "") As Image
        Function GetUserPhotoPath(user As UserInfo, Optional displayName As String = "") As String
        Function IsAmAdmin() As Boolean
        Function IsAmManager() As Boolean
        Function IsAmManagerForAll() As Boolean
        Function IsCurrentUserChatroomAdmin(key As String) As Boolean
        Function IsEnabledIPRange() As Boolean
        Function IsMobileStatusOnline() As Boolean
        Function IsServerConnected() As Boolean
        Sub SendMessage(e As Element)
        Function UserDisplayName() As String
        Function UserID() As Long
        Function UserServer() As String
    End Interface
End Namespace
