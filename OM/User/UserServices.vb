Imports OM.Packet.protocol

Namespace User
    ''' <summary>
    ''' Shared entry point through which plug-ins reach the client's users. The client registers
    ''' its IUserHost once with Init; every call before that returns Nothing (or empty values).
    ''' </summary>
    Public NotInheritable Class UserServices

        Private Shared _host As IUserHost

        ''' <summary>
        ''' Raised when a contact's presence changes, and for the own user on a status change.
        ''' </summary>
        Public Shared Event OnStatusChange(user As UserInfo)
        Public Shared Event OnSignOff(user As UserInfo)

        Private Sub New()
        End Sub

        Public Shared Sub Init(host As IUserHost)
            _host = host
        End Sub

        Public Shared Function GetCurrentUser() As UserInfo
            Return If(_host Is Nothing, Nothing, _host.GetCurrentUser())
        End Function

        Public Shared Function GetCurrentUserID() As Long
            Return If(_host Is Nothing, 0, _host.UserID())
        End Function

        Public Shared Function GetCurrentUserDisplayName() As String
            Return If(_host Is Nothing, String.Empty, _host.UserDisplayName())
        End Function

        Public Shared Function GetCurrentUserServer() As String
            Return If(_host Is Nothing, String.Empty, _host.UserServer())
        End Function

        Public Shared Function GetUser(userID As Long) As UserInfo
            Return If(_host Is Nothing, Nothing, _host.GetUser(userID))
        End Function

        Public Shared Function GetUserList() As List(Of UserInfo)
            Return If(_host Is Nothing, New List(Of UserInfo), _host.GetUserList())
        End Function

        Public Shared Function GetAllUsers() As List(Of UserInfo)
            Return If(_host Is Nothing, New List(Of UserInfo), _host.GetAllUsers())
        End Function

        Public Shared Function GetGroupList() As List(Of GroupInfo)
            Return If(_host Is Nothing, New List(Of GroupInfo), _host.GetGroupList())
        End Function

        Public Shared Function GetUserGroupsOnly() As List(Of GroupInfo)
            Return If(_host Is Nothing, New List(Of GroupInfo), _host.GetUserGroupsOnly())
        End Function

        Public Shared Function GetCustomGroups() As List(Of GroupInfo)
            Return If(_host Is Nothing, New List(Of GroupInfo), _host.GetCustomGroups())
        End Function

        Public Shared Function GetManagerUserGroupsOnly() As List(Of GroupInfo)
            Return If(_host Is Nothing, Nothing, _host.GetManagerUserGroupsOnly())
        End Function

        Public Shared Function GetChatRooms() As List(Of ChatRoomInfo)
            Return If(_host Is Nothing, New List(Of ChatRoomInfo), _host.GetChatRoomList())
        End Function

        ''' <summary>
        ''' The room with this key, or Nothing.
        ''' </summary>
        Public Shared Function GetChatRoom(key As String) As ChatRoomInfo
            Return GetChatRooms().FirstOrDefault(Function(c) String.Equals(c.ChatRoomKey, key, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Every member of the room, with display names.</summary>
        Public Shared Function GetChatRoomFullUserList(roomKey As String) As List(Of ChatRoomUserInfo)
            Return If(_host Is Nothing, New List(Of ChatRoomUserInfo), _host.GetChatRoomFullUserList(roomKey))
        End Function

        Public Shared Function GetChatRoomName(key As String) As String
            Return If(_host Is Nothing, String.Empty, _host.GetChatRoomName(key))
        End Function

        Public Shared Function GetUserPhoto(user As UserInfo, displayName As String) As Image
            Return If(_host Is Nothing, Nothing, _host.GetUserPhoto(user, displayName))
        End Function

        Public Shared Function GetUserPhotoPath(user As UserInfo, displayName As String) As String
            Return If(_host Is Nothing, String.Empty, _host.GetUserPhotoPath(user, displayName))
        End Function

        Public Shared Function GetDepartmentImagePath() As String
            Return If(_host Is Nothing, String.Empty, _host.GetDepartmentImagePath())
        End Function

        Public Shared Function IsMobileStatusOnline() As Boolean
            Return _host IsNot Nothing AndAlso _host.IsMobileStatusOnline()
        End Function

        Public Shared Function IsAmAdmin() As Boolean
            Return _host IsNot Nothing AndAlso _host.IsAmAdmin()
        End Function

        Public Shared Function IsAmManager() As Boolean
            Return _host IsNot Nothing AndAlso _host.IsAmManager()
        End Function

        Public Shared Sub SendMessage(e As Element)
            If _host IsNot Nothing Then _host.SendMessage(e)
        End Sub

        Public Shared Sub RaiseEvent_OnStatusChange(user As UserInfo)
            RaiseEvent OnStatusChange(user)
        End Sub

        Public Shared Sub RaiseEvent_OnSignOff(user As UserInfo)
            RaiseEvent OnSignOff(user)
        End Sub
    End Class
End Namespace
