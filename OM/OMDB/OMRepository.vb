Imports OM.Common
Imports OM.OMDB.DTO

Namespace OMDB

    ''' <summary>
    ''' The client's own database (OM.db3): settings, users, photos, chat rooms, custom groups,
    ''' statuses, preset/escape messages and drive files. Tables are made when the file is new.
    ''' </summary>
    Public Class OMRepository

        Private ReadOnly _db As DbAccess
        Private Shared _memory As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Event OnClearSyncMessageID()
        Public Shared Event OnModifyMachineConfig()

        Public Sub New(dbPath As String)
            _db = DbAccess.OpenSQLite(dbPath)
            _db.EnsureTable("Settings", GetType(Settings), key:="Type")
            _db.EnsureTable("Users", GetType(DTO.User), key:="ServerUserID")
            _db.EnsureTable("Photo", GetType(Photo), key:="ServerUserID")
            _db.EnsureTable("ChatRoom", GetType(ChatRoom), "ChatRoomID", skip:="ChatRoomUsersCount")
            _db.EnsureTable("ChatRoomUser", GetType(ChatRoomUser), "ChatRoomUserID", skip:="ChatRoomKey,UserDisplayName")
            _db.EnsureTable("CustomGroup", GetType(CustomGroup), "CustomGroupID")
            _db.EnsureTable("CustomGroupUser", GetType(CustomGroupUser), "CustomGroupUserID", skip:="ServerCustomGroupId")
            _db.EnsureTable("CustomStatus", GetType(CustomStatus), "CustomStatusID")
            _db.EnsureTable("PresetMessage", GetType(PresetMessage), "PresetMessageID")
            _db.EnsureTable("EscapeMessage", GetType(EscapeMessage), "EscapeMessageID")
            _db.EnsureTable("HideUserGroup", GetType(HideUserGroup), "HideUserGroupID")
            _db.EnsureTable("AIChat", GetType(AIChat), "AIChatID")
            _db.EnsureTable("DriveFiles", GetType(DriveFiles), "DriveFileID")
            _db.EnsureTable("Note", GetType(Note), key:="MessageID")
        End Sub

        Private Shared Function InList(Of T)(values As IEnumerable(Of T)) As String
            ' Numbers only; text goes in as parameters.
            Dim s = String.Join(",", values.Select(Function(v) CLng(CObj(v)).ToString()))
            Return If(s = "", "NULL", s)
        End Function

#Region "Settings"

        Public Function GetSettingsValue(name As String, Optional defaultValue As String = "", Optional readFromDB As Boolean = False) As String
            Try
                If Not readFromDB Then
                    SyncLock _memory
                        If _memory.ContainsKey(name) Then Return _memory(name)
                    End SyncLock
                End If
                Dim s = _db.QueryFirst(Of Settings)("SELECT * FROM Settings WHERE Type=@p0", name)
                If s Is Nothing Then Return defaultValue
                Return If(String.IsNullOrEmpty(s.BigValue), s.Value, s.BigValue)
            Catch ex As Exception
                Func.LogData(ex)
            End Try
            Return defaultValue
        End Function

        Public Function GetSettingsValue(names() As String, readFromDB As Boolean) As List(Of Settings)
            Dim list As New List(Of Settings)
            For Each n In names
                Dim s = _db.QueryFirst(Of Settings)("SELECT * FROM Settings WHERE Type=@p0", n)
                If s IsNot Nothing Then list.Add(s)
            Next
            Return list
        End Function

        Public Function GetSettingsCount() As Integer
            Return CInt(_db.Scalar("SELECT COUNT(*) FROM Settings"))
        End Function

        Public Sub SaveSettingstoDB(name As String, value As String)
            SaveSettings(New Settings With {.Type = name, .Value = value})
        End Sub

        Public Sub SaveSettings(setting As Settings)
            Try
                If _db.Execute("UPDATE Settings SET Value=@p1, BigValue=@p2 WHERE Type=@p0", setting.Type, setting.Value, setting.BigValue) = 0 Then
                    _db.Insert("Settings", setting)
                End If
                UpdateSettingsInMemory(setting.Type, If(String.IsNullOrEmpty(setting.BigValue), setting.Value, setting.BigValue))
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        Public Sub SaveSettings(settings As IEnumerable(Of Settings))
            For Each s In settings
                SaveSettings(s)
            Next
        End Sub

        Public Shared Sub SetSettingsToMemory(settings As IEnumerable(Of Settings))
            If settings Is Nothing Then Exit Sub
            SyncLock _memory
                For Each s In settings
                    _memory(s.Type) = If(String.IsNullOrEmpty(s.BigValue), s.Value, s.BigValue)
                Next
            End SyncLock
        End Sub

        ''' <summary>Changes a value only where it is already held in memory.</summary>
        Public Shared Sub UpdateSettingsInMemory(name As String, value As String)
            SyncLock _memory
                If _memory.ContainsKey(name) Then _memory(name) = value
            End SyncLock
        End Sub

        Public Shared Sub UpdateSettingsInMemory(settings As IEnumerable(Of Settings))
            For Each s In settings
                UpdateSettingsInMemory(s.Type, s.Value)
            Next
        End Sub

        Public Shared Sub ClearSettingsFromMemory()
            SyncLock _memory
                _memory.Clear()
            End SyncLock
        End Sub

        Public Sub SetServerVersion(version As Version)
            SaveSettingstoDB("ServerVersion", If(version Is Nothing, "", version.ToString()))
        End Sub

        Public Sub ClearSyncMessageIDs()
            SaveSettingstoDB("LastSyncMessageID ", "")
            SaveSettingstoDB("LastSyncActivityMessageID ", "")
            RaiseEvent OnClearSyncMessageID()
        End Sub

#End Region

#Region "Users and photos"

        Private Function FillPhoto(users As List(Of DTO.User)) As DTO.User()
            For Each u In users
                u.UserPhoto = GetPhoto(u.ServerUserID)
            Next
            Return users.ToArray()
        End Function

        ''' <summary>Adds or updates the users; a full refresh marks every user not in the list inactive.</summary>
        Public Sub AddUser(users As IEnumerable(Of DTO.User), Optional isFullRefresh As Boolean = False)
            Try
                If isFullRefresh Then _db.Execute("UPDATE Users SET IsActive=0")
                For Each u In users
                    AddUser(u)
                Next
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        Public Sub AddUser(u As DTO.User)
            Dim old = _db.QueryFirst(Of DTO.User)("SELECT * FROM Users WHERE ServerUserID=@p0", u.ServerUserID)
            u.IsActive = True
            If old Is Nothing Then
                _db.Insert("Users", u)
            Else
                _db.Execute("UPDATE Users SET UserKey=@p1, DisplayName=@p2, GroupName=@p3, NewGroupName=@p4, IsHidden=@p5, IsActive=1, Status=COALESCE(@p6,Status), PersonalMessage=COALESCE(@p7,PersonalMessage), PinMessage=COALESCE(@p8,PinMessage) WHERE ServerUserID=@p0",
                            u.ServerUserID, u.UserKey, u.DisplayName, u.GroupName, u.NewGroupName, u.IsHidden, u.Status, u.PersonalMessage, u.PinMessage)
            End If
        End Sub

        Public Function GetUser(serverUserID As Long) As DTO.User
            Return FillPhoto(_db.Query(Of DTO.User)("SELECT * FROM Users WHERE ServerUserID=@p0", serverUserID)).FirstOrDefault()
        End Function

        Public Function GetUserList(ids As IEnumerable(Of Long)) As DTO.User()
            Return FillPhoto(_db.Query(Of DTO.User)("SELECT * FROM Users WHERE ServerUserID IN (" & InList(ids) & ")"))
        End Function

        Public Function GetActiveUserList() As DTO.User()
            Return FillPhoto(_db.Query(Of DTO.User)("SELECT * FROM Users WHERE IsActive=1"))
        End Function

        Public Sub UpdateUserActive(serverUserID As Long, active As Boolean)
            _db.Execute("UPDATE Users SET IsActive=@p1 WHERE ServerUserID=@p0", serverUserID, active)
        End Sub

        Public Sub UpdatePersonalMessage(serverUserID As Long, message As String, isApi As Boolean)
            _db.Execute(If(isApi, "UPDATE Users SET ApiPersonalMessage=@p1 WHERE ServerUserID=@p0", "UPDATE Users SET PersonalMessage=@p1 WHERE ServerUserID=@p0"), serverUserID, message)
        End Sub

        Public Function GetApiPersonalMessage(serverUserID As Long) As String
            Return CStr(_db.Scalar("SELECT ApiPersonalMessage FROM Users WHERE ServerUserID=@p0", serverUserID))
        End Function

        Public Sub UpdatePinMessage(serverUserID As Long, message As String)
            _db.Execute("UPDATE Users SET PinMessage=@p1 WHERE ServerUserID=@p0", serverUserID, message)
        End Sub

        Public Sub UpdatePinMessageList(list As IEnumerable(Of PinMessageDetails))
            For Each p In list
                UpdatePinMessage(p.UserID, p.Message)
            Next
        End Sub

        Public Function GetUserPinMessage(serverUserID As Long) As String
            Return CStr(_db.Scalar("SELECT PinMessage FROM Users WHERE ServerUserID=@p0", serverUserID))
        End Function

        ''' <summary>Keeps the unsent text of a chat with a user, or with a room when isChatRoom.</summary>
        Public Sub UpdateDraftMessage(serverUserID As String, message As String, key As String, isChatRoom As Boolean)
            If isChatRoom Then
                _db.Execute("UPDATE ChatRoom SET DraftMessage=@p1 WHERE ChatRoomKey=@p0", key, message)
            Else
                _db.Execute("UPDATE Users SET DraftMessage=@p1 WHERE ServerUserID=@p0", CLng(serverUserID), message)
            End If
        End Sub

        Public Function GetUserDraftMessage(serverUserID As Long) As String
            Return CStr(_db.Scalar("SELECT DraftMessage FROM Users WHERE ServerUserID=@p0", serverUserID))
        End Function

        Public Function GetRankUserList() As List(Of DTO.User)
            Return _db.Query(Of DTO.User)("SELECT * FROM Users WHERE Rank IS NOT NULL AND Rank<>0")
        End Function

        ''' <summary>Ranks in the order given: the first user gets rank 1.</summary>
        Public Sub UpdateRank(users As IEnumerable(Of Long))
            _db.Execute("UPDATE Users SET Rank=0")
            Dim r = 1
            For Each id In users
                _db.Execute("UPDATE Users SET Rank=@p1 WHERE ServerUserID=@p0", id, r)
                r += 1
            Next
        End Sub

        Public Function GetPhoto(serverUserID As Long) As Photo
            Return _db.QueryFirst(Of Photo)("SELECT * FROM Photo WHERE ServerUserID=@p0", serverUserID)
        End Function

        Public Function GetPhotos(ids As IEnumerable(Of Long)) As Photo()
            Return _db.Query(Of Photo)("SELECT * FROM Photo WHERE ServerUserID IN (" & InList(ids) & ")").ToArray()
        End Function

        ''' <summary>Stores the user's photo key; returns the rows written (0 on failure).</summary>
        Public Function AddPhoto(p As Photo) As Integer
            Try
                Dim n = _db.Execute("UPDATE Photo SET PhotoKey=@p1, PhotoFormat=@p2 WHERE ServerUserID=@p0", p.ServerUserID, p.PhotoKey, p.PhotoFormat)
                If n = 0 Then
                    _db.Insert("Photo", p)
                    n = 1
                End If
                Return n
            Catch ex As Exception
                Func.LogData(ex)
            End Try
            Return 0
        End Function

        Public Sub AddPhotos(photos As IEnumerable(Of Photo))
            For Each p In photos
                AddPhoto(p)
            Next
        End Sub

        Public Sub DeletePhoto(serverUserID As Long)
            _db.Execute("DELETE FROM Photo WHERE ServerUserID=@p0", serverUserID)
        End Sub

#End Region

#Region "Chat rooms"

        Public Function GetChatRoom(key As String) As ChatRoom
            Return _db.QueryFirst(Of ChatRoom)("SELECT * FROM ChatRoom WHERE ChatRoomKey=@p0", key)
        End Function

        ''' <summary>A room by its local id (the contact list's and the chat window's ChatRoomID).</summary>
        Public Function GetChatRoom(chatRoomID As Long) As ChatRoom
            Return _db.QueryFirst(Of ChatRoom)("SELECT * FROM ChatRoom WHERE ChatRoomID=@p0", chatRoomID)
        End Function

        Public Function GetChatRooms() As List(Of ChatRoom)
            Return _db.Query(Of ChatRoom)("SELECT * FROM ChatRoom ORDER BY ChatRoomName")
        End Function

        ''' <summary>The rooms of one server: the user's own (0) or a remote server.</summary>
        Public Function GetChatRooms(remoteServerID As Long) As List(Of ChatRoom)
            Return _db.Query(Of ChatRoom)("SELECT * FROM ChatRoom WHERE IFNULL(RemoteServerID,0)=@p0 ORDER BY ChatRoomName", remoteServerID)
        End Function

        Public Function GetChatRooms(keys As IEnumerable(Of String)) As List(Of ChatRoom)
            Return GetChatRooms().Where(Function(r) keys.Contains(r.ChatRoomKey)).ToList()
        End Function

        Public Function GetChatRoomsWithCount() As List(Of ChatRoom)
            Return _db.Query(Of ChatRoom)("SELECT r.*, (SELECT COUNT(*) FROM ChatRoomUser u WHERE u.ChatRoomID=r.ChatRoomID) AS ChatRoomUsersCount FROM ChatRoom r ORDER BY ChatRoomName")
        End Function

        Public Function GetChatRoomsKey() As String()
            Return _db.Column(Of String)("SELECT ChatRoomKey FROM ChatRoom").ToArray()
        End Function

        Public Function GetChatRoomIdBykey(key As String) As Long
            Return Convert.ToInt64(If(_db.Scalar("SELECT ChatRoomID FROM ChatRoom WHERE ChatRoomKey=@p0", key), 0))
        End Function

        Public Function GetChatRoomKeyByName(name As String) As String
            Return CStr(_db.Scalar("SELECT ChatRoomKey FROM ChatRoom WHERE ChatRoomName=@p0", name))
        End Function

        ''' <summary>True when another room (not id) already has this name.</summary>
        Public Function CheckChatRoom(name As String, id As Long) As Boolean
            Return Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM ChatRoom WHERE ChatRoomName=@p0 AND ChatRoomID<>@p1", name, id)) > 0
        End Function

        ''' <summary>Adds the room, or updates the one with the same key; returns its ID.</summary>
        Public Function AddChatRoom(room As ChatRoom) As Long
            Dim id = GetChatRoomIdBykey(room.ChatRoomKey)
            If id = 0 AndAlso room.ChatRoomID > 0 Then id = room.ChatRoomID
            Dim old = If(id = 0, Nothing, _db.QueryFirst(Of ChatRoom)("SELECT * FROM ChatRoom WHERE ChatRoomID=@p0", id))
            ' what the record leaves empty stays as it was; a new room is an active room of this server
            If room.IsRemoteServer Is Nothing Then room.IsRemoteServer = If(old?.IsRemoteServer, False)
            If room.RemoteServerID Is Nothing Then room.RemoteServerID = If(old?.RemoteServerID, 0)
            If room.IsActive Is Nothing Then room.IsActive = If(old?.IsActive, True)
            If old Is Nothing Then Return _db.Insert("ChatRoom", room, "ChatRoomID")
            room.ChatRoomID = id
            If room.DraftMessage Is Nothing Then room.DraftMessage = old.DraftMessage
            If room.LastMessageId Is Nothing Then room.LastMessageId = old.LastMessageId
            If room.LastMessageDate Is Nothing Then room.LastMessageDate = old.LastMessageDate
            If room.PhotoKey Is Nothing Then room.PhotoKey = old.PhotoKey
            If room.PinMessage Is Nothing Then room.PinMessage = old.PinMessage
            _db.Update("ChatRoom", room, "ChatRoomID")
            Return id
        End Function

        Public Sub DeleteChatRoom(id As Long)
            _db.Execute("DELETE FROM ChatRoomUser WHERE ChatRoomID=@p0", id)
            _db.Execute("DELETE FROM ChatRoom WHERE ChatRoomID=@p0", id)
        End Sub

        Public Function CanLeaveChatRoom(id As Long) As Boolean
            Return Not Convert.ToBoolean(If(_db.Scalar("SELECT AdminOnlyChat FROM ChatRoom WHERE ChatRoomID=@p0", id), False)) OrElse
                Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM ChatRoomUser WHERE ChatRoomID=@p0 AND Role='O'", id)) > 1
        End Function

        Public Function GetChatRoomNotification(id As Long) As Boolean
            Return Convert.ToBoolean(If(_db.Scalar("SELECT ChatRoomNotification FROM ChatRoom WHERE ChatRoomID=@p0", id), True))
        End Function

        Public Function GetChatRoomNotificationByRoomKey(key As String) As Boolean
            Return Convert.ToBoolean(If(_db.Scalar("SELECT ChatRoomNotification FROM ChatRoom WHERE ChatRoomKey=@p0", key), True))
        End Function

        Public Sub UpdateChatRoomNotification(id As Long, notify As Boolean)
            _db.Execute("UPDATE ChatRoom SET ChatRoomNotification=@p1 WHERE ChatRoomID=@p0", id, notify)
        End Sub

        Public Sub UpdateChatRoomNotificationByRoomKey(key As String, notify As Boolean)
            _db.Execute("UPDATE ChatRoom SET ChatRoomNotification=@p1 WHERE ChatRoomKey=@p0", key, notify)
        End Sub

        Public Function GetChatRoomPhoto(key As String) As String
            Return CStr(_db.Scalar("SELECT PhotoKey FROM ChatRoom WHERE ChatRoomKey=@p0", key))
        End Function

        Public Sub UpdateChatRoomPhoto(key As String, photoKey As String)
            _db.Execute("UPDATE ChatRoom SET PhotoKey=@p1 WHERE ChatRoomKey=@p0", key, photoKey)
        End Sub

        Public Sub UpdateChatRoomPhotoKeys(rooms As IEnumerable(Of ChatRoom))
            For Each r In rooms
                UpdateChatRoomPhoto(r.ChatRoomKey, r.PhotoKey)
            Next
        End Sub

        Public Sub UpdateChatRoomPinMessage(key As String, message As String)
            _db.Execute("UPDATE ChatRoom SET PinMessage=@p1 WHERE ChatRoomKey=@p0", key, message)
        End Sub

        Public Function GetChatRoomDraftMessage(key As String) As String
            Return CStr(_db.Scalar("SELECT DraftMessage FROM ChatRoom WHERE ChatRoomKey=@p0", key))
        End Function

        Public Function GetChatRoomRemoteServerID(key As String) As Long
            Return Convert.ToInt64(If(_db.Scalar("SELECT RemoteServerID FROM ChatRoom WHERE ChatRoomKey=@p0", key), 0))
        End Function

        ''' <summary>"roomKey|lastMessageID;..." as the server sends it.</summary>
        Public Sub UpdateChatRoomLastMessageIDs(roomKeyWithLastMessageIDs As String)
            If String.IsNullOrEmpty(roomKeyWithLastMessageIDs) Then Exit Sub
            For Each item In roomKeyWithLastMessageIDs.Split(";"c)
                Dim p = item.Split("|"c)
                If p.Length > 1 Then _db.Execute("UPDATE ChatRoom SET LastMessageId=@p1 WHERE ChatRoomKey=@p0", p(0), p(1))
            Next
        End Sub

        Public Sub ClearChatRoomLastMessageIDs()
            _db.Execute("UPDATE ChatRoom SET LastMessageId=NULL")
        End Sub

        Public Sub UpdateChatRoomLastMessageDate(logs As IEnumerable(Of LastChatRoomLog))
            For Each l In logs
                _db.Execute("UPDATE ChatRoom SET LastMessageDate=@p1 WHERE ChatRoomKey=@p0", l.GroupChatKey, l.ReadDate)
            Next
        End Sub

        Private Const RoomUserSql As String = "SELECT cu.*, r.ChatRoomKey, COALESCE(u.DisplayName, '') AS UserDisplayName FROM ChatRoomUser cu JOIN ChatRoom r ON r.ChatRoomID=cu.ChatRoomID LEFT JOIN Users u ON u.ServerUserID=cu.ServerUserID "

        ''' <summary>Replaces the members: "userID|role[|remoteUserKey];...".</summary>
        Public Sub AddChatRoomUsers(chatRoomID As Long, users As String, isRemoteServer As Boolean)
            _db.Execute("DELETE FROM ChatRoomUser WHERE ChatRoomID=@p0", chatRoomID)
            If String.IsNullOrEmpty(users) Then Exit Sub
            For Each item In users.Split(";"c)
                Dim p = item.Split("|"c)
                If p.Length < 2 OrElse Not IsNumeric(p(0)) Then Continue For
                _db.Insert("ChatRoomUser", New ChatRoomUser With {.ChatRoomID = chatRoomID, .ServerUserID = CLng(p(0)), .UserId = CLng(p(0)),
                           .Role = p(1), .RemoteServerKey = If(p.Length > 2, p(2), "")}, "ChatRoomUserID")
            Next
        End Sub

        Public Sub DeleteChatRoomUser(chatRoomID As Long, serverUserID As Long)
            _db.Execute("DELETE FROM ChatRoomUser WHERE ChatRoomID=@p0 AND ServerUserID=@p1", chatRoomID, serverUserID)
        End Sub

        Public Function GetChatRoomUsers(chatRoomID As Long) As List(Of ChatRoomUser)
            Return _db.Query(Of ChatRoomUser)(RoomUserSql & "WHERE cu.ChatRoomID=@p0", chatRoomID)
        End Function

        Public Function GetChatRoomUsers(roomIDs As IEnumerable(Of Long)) As List(Of ChatRoomUser)
            Return _db.Query(Of ChatRoomUser)(RoomUserSql & "WHERE cu.ChatRoomID IN (" & InList(roomIDs) & ")")
        End Function

        Public Function GetChatRoomUsersOnly(roomIDs As IEnumerable(Of Long)) As List(Of Long)
            Return _db.Column(Of Long)("SELECT DISTINCT ServerUserID FROM ChatRoomUser WHERE ChatRoomID IN (" & InList(roomIDs) & ")")
        End Function

        Public Function GetChatRoomUsersByRemoteServerKey(roomKey As String) As List(Of ChatRoomUser)
            Return _db.Query(Of ChatRoomUser)(RoomUserSql & "WHERE r.ChatRoomKey=@p0", roomKey)
        End Function

        Public Function GetChatRoomUser(chatRoomID As Long, serverUserID As Long) As ChatRoomUser
            Return _db.Query(Of ChatRoomUser)(RoomUserSql & "WHERE cu.ChatRoomID=@p0 AND cu.ServerUserID=@p1", chatRoomID, serverUserID).FirstOrDefault()
        End Function

        Public Sub UpdateChatRoomUserRole(chatRoomID As Long, serverUserID As Long, role As String)
            _db.Execute("UPDATE ChatRoomUser SET Role=@p2 WHERE ChatRoomID=@p0 AND ServerUserID=@p1", chatRoomID, serverUserID, role)
        End Sub

        Public Function GetChatRoomOwnerUser(chatRoomID As Long) As Long
            Return Convert.ToInt64(If(_db.Scalar("SELECT ServerUserID FROM ChatRoomUser WHERE ChatRoomID=@p0 AND Role='O'", chatRoomID), 0))
        End Function

        Public Function IsChatRoomOwnerAdminUser(key As String, serverUserID As Long) As Boolean
            Return Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM ChatRoomUser cu JOIN ChatRoom r ON r.ChatRoomID=cu.ChatRoomID WHERE r.ChatRoomKey=@p0 AND cu.ServerUserID=@p1 AND cu.Role IN ('O','A')", key, serverUserID)) > 0
        End Function

        Public Function GetAdminChatKeysOnly(keys() As String, serverUserID As Long) As String()
            Return keys.Where(Function(k) IsChatRoomOwnerAdminUser(k, serverUserID)).ToArray()
        End Function

        ''' <summary>True when the user is a member of the room with this key.</summary>
        Public Function CheckRoomUserExists(roomKey As String, serverUserID As Long) As Boolean
            Return Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM ChatRoomUser cu JOIN ChatRoom r ON r.ChatRoomID=cu.ChatRoomID WHERE r.ChatRoomKey=@p0 AND cu.ServerUserID=@p1", roomKey, serverUserID)) > 0
        End Function

#End Region

#Region "Custom groups"

        ''' <summary>The custom groups, the default one (Favorites) among them: the My tab shows them all.</summary>
        Public Function GetCustomGroups() As List(Of CustomGroup)
            Return GetAllCustomGroups()
        End Function

        Public Function GetAllCustomGroups() As List(Of CustomGroup)
            Return _db.Query(Of CustomGroup)("SELECT * FROM CustomGroup ORDER BY SortOrder, CustomGroupName")
        End Function

        Public Function GetDefaultCustomGroup() As List(Of CustomGroup)
            Return _db.Query(Of CustomGroup)("SELECT * FROM CustomGroup WHERE IsDefault=1")
        End Function

        Public Function GetCustomGroup(customGroupID As Long) As CustomGroup
            Return _db.QueryFirst(Of CustomGroup)("SELECT * FROM CustomGroup WHERE CustomGroupID=@p0", customGroupID)
        End Function

        Public Function GetCustomGroupByName(name As String) As CustomGroup
            Return _db.QueryFirst(Of CustomGroup)("SELECT * FROM CustomGroup WHERE CustomGroupName=@p0", name)
        End Function

        Public Function GetServerCustomGroupID(customGroupID As Long) As Long
            Return Convert.ToInt64(If(_db.Scalar("SELECT ServerCustomGroupID FROM CustomGroup WHERE CustomGroupID=@p0", customGroupID), 0))
        End Function

        Public Function GetServerCustomGroupIDForDefault() As Long
            Return Convert.ToInt64(If(_db.Scalar("SELECT ServerCustomGroupID FROM CustomGroup WHERE IsDefault=1"), 0))
        End Function

        ''' <summary>Adds the group, or updates the one with the same server ID; returns its ID.</summary>
        Public Function AddCustomGroup(g As CustomGroup) As Long
            Dim id = Convert.ToInt64(If(_db.Scalar("SELECT CustomGroupID FROM CustomGroup WHERE ServerCustomGroupID=@p0 AND ServerCustomGroupID<>0", g.ServerCustomGroupID), 0))
            If id = 0 Then Return _db.Insert("CustomGroup", g, "CustomGroupID")
            g.CustomGroupID = id
            _db.Update("CustomGroup", g, "CustomGroupID")
            Return id
        End Function

        ''' <summary>Replaces the members of a custom group.</summary>
        Public Sub AddCusGroupUsers(customGroupID As Long, users As IEnumerable(Of CustomGroupUser))
            _db.Execute("DELETE FROM CustomGroupUser WHERE CustomGroupID=@p0", customGroupID)
            For Each u In users
                u.CustomGroupID = customGroupID
                _db.Insert("CustomGroupUser", u, "CustomGroupUserID")
            Next
        End Sub

        ''' <summary>Deletes the groups with these server IDs.</summary>
        Public Sub DeleteCustomGroup(serverCustomGroupIDs As IEnumerable(Of Long))
            Dim ids = InList(serverCustomGroupIDs)
            _db.Execute("DELETE FROM CustomGroupUser WHERE CustomGroupID IN (SELECT CustomGroupID FROM CustomGroup WHERE ServerCustomGroupID IN (" & ids & "))")
            _db.Execute("DELETE FROM CustomGroup WHERE ServerCustomGroupID IN (" & ids & ")")
        End Sub

        Public Sub UpdateSortOrder(customGroupID As Long, sortOrder As Integer)
            _db.Execute("UPDATE CustomGroup SET SortOrder=@p1 WHERE CustomGroupID=@p0", customGroupID, sortOrder)
        End Sub

        ''' <summary>A member's ChatroomKey reads empty unless it is a chat room (the group menus compare it with "").</summary>
        Private Const GroupUserSql As String = "SELECT cu.IsActive, cu.CustomGroupUserID, cu.CustomGroupID, cu.GroupName, cu.ServerUserID, cu.ParentServerCustomGroupId, COALESCE(cu.ChatroomKey, '') AS ChatroomKey, " &
            "g.ServerCustomGroupID AS ServerCustomGroupId FROM CustomGroupUser cu JOIN CustomGroup g ON g.CustomGroupID=cu.CustomGroupID "

        Public Function GetCustomGroupUsers() As List(Of CustomGroupUser)
            Return _db.Query(Of CustomGroupUser)(GroupUserSql)
        End Function

        Public Function GetCustomGroupUsers(customGroupID As Long) As List(Of CustomGroupUser)
            Return _db.Query(Of CustomGroupUser)(GroupUserSql & "WHERE cu.CustomGroupID=@p0", customGroupID)
        End Function

        Public Function GetFavoriteUsers() As List(Of CustomGroupUser)
            Return _db.Query(Of CustomGroupUser)(GroupUserSql & "WHERE g.IsDefault=1")
        End Function

        Public Function GetDistinctCustomGroupUserIDs() As List(Of Long)
            Return _db.Column(Of Long)("SELECT DISTINCT ServerUserID FROM CustomGroupUser WHERE ServerUserID > 0")
        End Function

        ''' <summary>True when the user (by ID) or the room (by key) is already in the group.</summary>
        Public Function CheckUserExistsInCustomGroup(customGroupID As Long, serverUserID As Long, chatroomKey As String) As Boolean
            If serverUserID > 0 Then
                Return Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM CustomGroupUser WHERE CustomGroupID=@p0 AND ServerUserID=@p1", customGroupID, serverUserID)) > 0
            End If
            Return Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM CustomGroupUser WHERE CustomGroupID=@p0 AND ChatroomKey=@p1", customGroupID, chatroomKey)) > 0
        End Function

#End Region

#Region "Statuses, preset and escape messages, hidden groups"

        Public Function GetCustomStatus() As List(Of CustomStatus)
            Return _db.Query(Of CustomStatus)("SELECT * FROM CustomStatus ORDER BY CustomStatusID")
        End Function

        Public Sub AddCustomStatuses(list As IEnumerable(Of CustomStatus))
            For Each s In list
                _db.Insert("CustomStatus", s, "CustomStatusID")
            Next
        End Sub

        Public Sub DeleteCustomStatus()
            _db.Execute("DELETE FROM CustomStatus")
        End Sub

        Public Function GetPresetMessages() As List(Of PresetMessage)
            Return _db.Query(Of PresetMessage)("SELECT * FROM PresetMessage ORDER BY PresetMessageID")
        End Function

        Public Sub AddPresetMessages(list As IEnumerable(Of PresetMessage))
            For Each s In list
                _db.Insert("PresetMessage", s, "PresetMessageID")
            Next
        End Sub

        Public Sub DeletePresetMessages()
            _db.Execute("DELETE FROM PresetMessage")
        End Sub

        Public Function GetEscapeMessages() As List(Of EscapeMessage)
            Return _db.Query(Of EscapeMessage)("SELECT * FROM EscapeMessage ORDER BY EscapeMessageID")
        End Function

        Public Sub AddEscapeMessages(list As IEnumerable(Of EscapeMessage))
            For Each s In list
                _db.Insert("EscapeMessage", s, "EscapeMessageID")
            Next
        End Sub

        Public Sub DeleteEscapeMessages()
            _db.Execute("DELETE FROM EscapeMessage")
        End Sub

        Public Function GetHideUserGroup() As List(Of HideUserGroup)
            Return _db.Query(Of HideUserGroup)("SELECT * FROM HideUserGroup")
        End Function

        Public Sub AddHideUserGroup(g As HideUserGroup)
            _db.Insert("HideUserGroup", g, "HideUserGroupID")
        End Sub

        Public Sub AddHideUserGroups(list As IEnumerable(Of HideUserGroup))
            For Each g In list
                AddHideUserGroup(g)
            Next
        End Sub

        Public Sub DeleteHideUserGroup()
            _db.Execute("DELETE FROM HideUserGroup")
        End Sub

        ''' <summary>Removes one hidden user (userId), or with userId 0 the hidden group groupName.</summary>
        Public Sub RemoveHideUserGroup(userId As Long, Optional groupName As String = "")
            If userId = 0 Then
                _db.Execute("DELETE FROM HideUserGroup WHERE UserID=0 AND GroupName=@p0", groupName)
            Else
                _db.Execute("DELETE FROM HideUserGroup WHERE UserID=@p0", userId)
            End If
        End Sub

#End Region

#Region "AI chats, drive files, notes"

        Public Function GetAIChat(id As Long) As AIChat
            Return _db.QueryFirst(Of AIChat)("SELECT * FROM AIChat WHERE AIChatID=@p0", id)
        End Function

        Public Function GetActiveAIChats() As List(Of AIChat)
            Return _db.Query(Of AIChat)("SELECT * FROM AIChat WHERE IsActive=1")
        End Function

        Public Function AddAIChat(chat As AIChat) As Long
            Return _db.Insert("AIChat", chat, "AIChatID")
        End Function

        Public Sub UpdateAIChat(chat As AIChat)
            _db.Update("AIChat", chat, "AIChatID")
        End Sub

        Public Sub AddDriveFile(f As DriveFiles)
            _db.Execute("DELETE FROM DriveFiles WHERE FileKey=@p0", f.FileKey)
            _db.Insert("DriveFiles", f, "DriveFileID")
        End Sub

        Public Function GetDriveFileVersionKey(fileKey As String) As String
            Return CStr(_db.Scalar("SELECT VersionKey FROM DriveFiles WHERE FileKey=@p0", fileKey))
        End Function

        Public Sub UpdateDriveFileVersionKey(fileKey As String, versionKey As String, role As String)
            _db.Execute("UPDATE DriveFiles SET VersionKey=@p1, Role=@p2 WHERE FileKey=@p0", fileKey, versionKey, role)
        End Sub

        Public Sub UpdateDriveFileRole(fileKey As String, role As String)
            _db.Execute("UPDATE DriveFiles SET Role=@p1 WHERE FileKey=@p0", fileKey, role)
        End Sub

        ''' <summary>The note saved from this message; a note never saved is not deleted.</summary>
        Public Function GetNoteByMessageID(messageID As String) As Note
            Return If(_db.QueryFirst(Of Note)("SELECT * FROM Note WHERE MessageID=@p0", messageID), New Note With {.MessageID = messageID, .IsDeleted = False})
        End Function

#End Region

    End Class

End Namespace
