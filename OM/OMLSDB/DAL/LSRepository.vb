Imports System.Text
Imports OM.Common
Imports OM.OMDB
Imports OM.OMLSDB.DTO

Namespace OMLSDB.DAL

    ''' <summary>
    ''' The chat server's database (users, groups, chat rooms, API keys, plug-ins, settings),
    ''' used by ServerManager as gLS and by the server. Database type as ServerManager's
    ''' DatabaseType option: "D" SQLite (connection = the .db3 file path), "M" MySQL/MariaDB,
    ''' "S" SQL Server (connection = a connection string). Tables are made when missing.
    ''' </summary>
    Public Class LSRepository

        Private ReadOnly _db As DbAccess
        Private Const Secret As String = "OMLS"

        Public Sub New(databaseType As String, connection As String)
            Select Case databaseType
                Case "M"
                    _db = New DbAccess(New MySql.Data.MySqlClient.MySqlConnection(connection), "M")
                Case "S"
                    _db = New DbAccess(New SqlClient.SqlConnection(connection), "S")
                Case Else
                    _db = DbAccess.OpenSQLite(connection)
            End Select
            _db.EnsureTable("Company", GetType(Company), "CompanyID")
            _db.EnsureTable("Users", GetType(DTO.User), "UserID")
            _db.EnsureTable("UserGroup", GetType(Group), "GroupID")
            _db.EnsureTable("GroupRestriction", GetType(GroupRestriction), skip:="DisplayName")
            _db.EnsureTable("ChatRoom", GetType(ChatRoom), "ChatRoomID", skip:="OwnerName,UserCount")
            _db.EnsureTable("ChatRoomUser", GetType(ChatRoomUser), skip:="UserDisplayName")
            _db.EnsureTable("API", GetType(API), "ApikeyID")
            _db.EnsureTable("Settings", GetType(Settings))
            _db.EnsureTable("ClientSettings", GetType(ClientSettings))
            _db.EnsureTable("Plugins", GetType(Plugins), "PluginID")
            _db.EnsureTable("Photo", GetType(Photo))
            _db.EnsureTable("UserStatusHistory", GetType(UserStatusHistory))
        End Sub

        Public Sub Close()
            _db.Close()
        End Sub

#Region "Users"

        ''' <summary>The form in which passwords are stored: MD5 (hex) of the password and the server's secret.</summary>
        Public Function SaltMd5AddSecret(password As String) As String
            Using md5 = System.Security.Cryptography.MD5.Create()
                Dim hash = md5.ComputeHash(Encoding.UTF8.GetBytes(password & Secret))
                Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        Private Const UserSql As String = "SELECT u.UserID, u.CompanyID, u.DisplayName, u.LoginName, u.Password, u.Email, u.GroupId, COALESCE(g.GroupName, u.GroupName) AS GroupName, " &
            "u.MobilePhone, u.Gender, u.Role, u.Active, u.UserKey, u.Resource, u.CreatedDate, u.LastLoggedIN FROM Users u LEFT JOIN UserGroup g ON g.GroupID=u.GroupId "

        Private Function Users(sql As String, ParamArray values() As Object) As List(Of DTO.User)
            Return _db.Query(Of DTO.User)(sql, values)
        End Function

        Public Function GetUserList(companyID As Long) As DTO.User()
            Return Users(UserSql & "WHERE u.CompanyID=@p0 ORDER BY u.DisplayName", companyID).ToArray()
        End Function

        ''' <summary>One page (1-based) of the users, filtered by group (0 = all) and part of the name; total gets the count before paging.</summary>
        Public Function GetUserList(companyID As Long, pageIndex As Integer, rows As Integer, sortName As String, sortOrder As String, ByRef total As Integer, groupID As Long, nameFilter As String) As DTO.User()
            Dim list = Users(UserSql & "WHERE u.CompanyID=@p0 AND (@p1=0 OR u.GroupId=@p1) AND u.DisplayName LIKE @p2", companyID, groupID, "%" & nameFilter & "%")
            total = list.Count
            Dim pi = GetType(DTO.User).GetProperty(If(String.IsNullOrEmpty(sortName), "DisplayName", sortName))
            Dim sorted = If(String.Equals(sortOrder, "desc", StringComparison.OrdinalIgnoreCase),
                            list.OrderByDescending(Function(u) pi.GetValue(u, Nothing)),
                            list.OrderBy(Function(u) pi.GetValue(u, Nothing)))
            If rows <= 0 Then Return sorted.ToArray()
            Return sorted.Skip((Math.Max(pageIndex, 1) - 1) * rows).Take(rows).ToArray()
        End Function

        Public Function GetUserList(userIDs As String()) As DTO.User()
            Return GetUserList(userIDs.Select(Function(i) CLng(i)))
        End Function

        Private Function GetUserList(userIDs As IEnumerable(Of Long)) As DTO.User()
            Dim ids = String.Join(",", userIDs.Select(Function(i) i.ToString()))
            If ids = "" Then Return New DTO.User() {}
            Return Users(UserSql & "WHERE u.UserID IN (" & ids & ")").ToArray()
        End Function

        Public Function GetUserListWithPhoto(companyID As Long) As DTO.User()
            Dim list = GetUserList(companyID)
            For Each u In list
                u.UserPhoto = _db.QueryFirst(Of Photo)("SELECT * FROM Photo WHERE UserID=@p0", u.UserID)
            Next
            Return list
        End Function

        Public Function GetUser(userID As Long) As DTO.User
            Dim u = Users(UserSql & "WHERE u.UserID=@p0", userID).FirstOrDefault()
            If u IsNot Nothing Then u.UserPhoto = _db.QueryFirst(Of Photo)("SELECT * FROM Photo WHERE UserID=@p0", userID)
            Return u
        End Function

        ''' <summary>The user with this login name (any company), as the server signs users in.</summary>
        Public Function GetUserByLoginName(loginName As String) As DTO.User
            Return Users(UserSql & "WHERE u.LoginName=@p0", loginName).FirstOrDefault()
        End Function

        Public Function AddUser(u As DTO.User) As Long
            Return _db.Insert("Users", u, "UserID")
        End Function

        ''' <summary>Saves the user; UserKey and Resource are written only when updateUserKey (the server sets them).</summary>
        Public Sub UpdateUser(u As DTO.User, updateUserKey As Boolean)
            If Not updateUserKey Then
                Dim old = GetUser(u.UserID)
                If old IsNot Nothing Then
                    u.UserKey = old.UserKey
                    u.Resource = old.Resource
                    u.CreatedDate = old.CreatedDate
                    u.LastLoggedIN = old.LastLoggedIN
                End If
            End If
            _db.Update("Users", u, "UserID")
        End Sub

        Public Sub DeleteUser(userIDs As List(Of Long))
            For Each id In userIDs
                _db.Execute("DELETE FROM ChatRoomUser WHERE UserID=@p0", id)
                _db.Execute("DELETE FROM Photo WHERE UserID=@p0", id)
                _db.Execute("DELETE FROM Users WHERE UserID=@p0", id)
            Next
        End Sub

        Public Function GetUserKey(userID As Long) As String
            Return CStr(_db.Scalar("SELECT UserKey FROM Users WHERE UserID=@p0", userID))
        End Function

        Public Function GetUserDisplayName(userID As Long) As String
            Return CStr(_db.Scalar("SELECT DisplayName FROM Users WHERE UserID=@p0", userID))
        End Function

        Public Function GetPhotoKey(userID As Long) As String
            Return CStr(_db.Scalar("SELECT PhotoKey FROM Photo WHERE UserID=@p0", userID))
        End Function

        ''' <summary>Stores the photo under a new key, which is set on the DTO.</summary>
        Public Sub AddPhoto(p As Photo)
            p.PhotoKey = Guid.NewGuid().ToString("N")
            DeletePhoto(p.UserID)
            _db.Insert("Photo", p)
        End Sub

        Public Sub DeletePhoto(userID As Long)
            _db.Execute("DELETE FROM Photo WHERE UserID=@p0", userID)
        End Sub

        Public Sub AddUserStatusHistory(userID As Long, status As String)
            _db.Insert("UserStatusHistory", New UserStatusHistory With {.UserID = userID, .UserName = GetUserDisplayName(userID), .Status = status, .StatusDate = Date.UtcNow})
        End Sub

        ''' <summary>Status changes of a user (0 = all users), of one status (empty = all), newest first.</summary>
        Public Function GetUserStatusHistory(userID As Long, status As String) As UserStatusHistory()
            Return _db.Query(Of UserStatusHistory)("SELECT * FROM UserStatusHistory WHERE (@p0=0 OR UserID=@p0) AND (@p1='' OR Status=@p1) ORDER BY StatusDate DESC", userID, If(status, "")).ToArray()
        End Function

#End Region

#Region "Groups"

        Private Function FillRestrictions(groups As List(Of Group)) As List(Of Group)
            For Each g In groups
                g.RestrictionGroups = _db.Query(Of GroupRestriction)("SELECT r.GroupID, r.RestrictionGroupID, g.GroupName AS DisplayName FROM GroupRestriction r JOIN UserGroup g ON g.GroupID=r.RestrictionGroupID WHERE r.GroupID=@p0", g.GroupID)
            Next
            Return groups
        End Function

        Public Function GetGroups(companyID As Long) As List(Of Group)
            Return FillRestrictions(_db.Query(Of Group)("SELECT * FROM UserGroup WHERE CompanyID=@p0 ORDER BY GroupName", companyID))
        End Function

        Public Function GetGroupList(companyID As Long) As Group()
            Return GetGroups(companyID).ToArray()
        End Function

        Public Function GetGroup(groupID As Long) As Group
            Return FillRestrictions(_db.Query(Of Group)("SELECT * FROM UserGroup WHERE GroupID=@p0", groupID)).FirstOrDefault()
        End Function

        Private Sub SaveRestrictions(g As Group)
            _db.Execute("DELETE FROM GroupRestriction WHERE GroupID=@p0", g.GroupID)
            If String.IsNullOrEmpty(g.FilterType) OrElse g.RestrictionGroups Is Nothing Then Exit Sub
            For Each r In g.RestrictionGroups
                _db.Execute("INSERT INTO GroupRestriction (GroupID, RestrictionGroupID) VALUES (@p0, @p1)", g.GroupID, r.RestrictionGroupID)
            Next
        End Sub

        Public Function AddGroup(g As Group) As Long
            _db.Insert("UserGroup", g, "GroupID")
            SaveRestrictions(g)
            Return g.GroupID
        End Function

        Public Sub UpdateGroup(g As Group)
            _db.Update("UserGroup", g, "GroupID")
            SaveRestrictions(g)
        End Sub

        Public Function DeleteGroup(companyID As Long, groupID As Long) As Boolean
            _db.Execute("DELETE FROM GroupRestriction WHERE GroupID=@p0 OR RestrictionGroupID=@p0", groupID)
            Return _db.Execute("DELETE FROM UserGroup WHERE CompanyID=@p0 AND GroupID=@p1", companyID, groupID) > 0
        End Function

#End Region

#Region "Chat rooms"

        Private Const RoomSql As String = "SELECT r.ChatRoomID, r.CompanyID, r.RoomName, r.RoomKey, r.UpdatedDate, " &
            "(SELECT COUNT(*) FROM ChatRoomUser cu WHERE cu.ChatRoomID=r.ChatRoomID) AS UserCount, " &
            "(SELECT MIN(u.DisplayName) FROM ChatRoomUser cu JOIN Users u ON u.UserID=cu.UserID WHERE cu.ChatRoomID=r.ChatRoomID AND cu.Role IN ('O','A')) AS OwnerName FROM ChatRoom r "

        Public Function GetChatRoomList(companyID As Long) As ChatRoom()
            Return _db.Query(Of ChatRoom)(RoomSql & "WHERE r.CompanyID=@p0 ORDER BY r.RoomName", companyID).ToArray()
        End Function

        Public Function GetChatRoomListWithUserCount(companyID As Long) As ChatRoom()
            Return GetChatRoomList(companyID)
        End Function

        ''' <summary>The room with its members, or Nothing.</summary>
        Public Function GetChatRoomByRoomID(chatRoomID As Long) As ChatRoom
            Dim r = _db.Query(Of ChatRoom)(RoomSql & "WHERE r.ChatRoomID=@p0", chatRoomID).FirstOrDefault()
            If r IsNot Nothing Then r.ChatRoomUserList = GetChatRoomUser(r.RoomKey)
            Return r
        End Function

        Public Function GetChatRoomByRoomKey(roomKey As String) As ChatRoom
            Dim id = _db.Scalar("SELECT ChatRoomID FROM ChatRoom WHERE RoomKey=@p0", roomKey)
            Return If(id Is Nothing, Nothing, GetChatRoomByRoomID(Convert.ToInt64(id)))
        End Function

        ''' <summary>Adds the room (ChatRoomID 0) or updates it; returns it with its ID.</summary>
        Public Function AddChatRoom(room As ChatRoom) As ChatRoom
            If room.ChatRoomID > 0 Then
                _db.Update("ChatRoom", room, "ChatRoomID")
            Else
                _db.Insert("ChatRoom", room, "ChatRoomID")
            End If
            Return room
        End Function

        ''' <summary>Replaces the members of a room: "userID|userKey|role;..."</summary>
        Public Sub AddChatRoomUser(chatRoomID As Long, users As String)
            _db.Execute("DELETE FROM ChatRoomUser WHERE ChatRoomID=@p0", chatRoomID)
            If String.IsNullOrEmpty(users) Then Exit Sub
            For Each item In users.Split(";"c)
                Dim p = item.Split("|"c)
                If p.Length < 3 Then Continue For
                _db.Execute("INSERT INTO ChatRoomUser (ChatRoomID, UserID, UserKey, Role) VALUES (@p0, @p1, @p2, @p3)", chatRoomID, CLng(p(0)), p(1), p(2))
            Next
        End Sub

        Public Function GetChatRoomUser(roomKey As String) As List(Of ChatRoomUser)
            Return GetChatRoomUserWithDisplayname(roomKey)
        End Function

        Public Function GetChatRoomUserWithDisplayname(roomKey As String) As List(Of ChatRoomUser)
            Return _db.Query(Of ChatRoomUser)("SELECT cu.ChatRoomID, cu.UserID, cu.UserKey, cu.Role, u.DisplayName AS UserDisplayName FROM ChatRoomUser cu JOIN ChatRoom r ON r.ChatRoomID=cu.ChatRoomID LEFT JOIN Users u ON u.UserID=cu.UserID WHERE r.RoomKey=@p0", roomKey)
        End Function

        ''' <summary>True when another room (not chatRoomID) already has this name.</summary>
        Public Function CheckChatRoom(chatRoomID As Long, roomName As String) As Boolean
            Return Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM ChatRoom WHERE RoomName=@p0 AND ChatRoomID<>@p1", roomName, chatRoomID)) > 0
        End Function

        Public Function DeleteChatRoomByRoomId(chatRoomID As Long, companyID As Long) As Boolean
            _db.Execute("DELETE FROM ChatRoomUser WHERE ChatRoomID=@p0", chatRoomID)
            Return _db.Execute("DELETE FROM ChatRoom WHERE ChatRoomID=@p0 AND CompanyID=@p1", chatRoomID, companyID) > 0
        End Function

#End Region

#Region "API keys, plug-ins"

        Public Function GetAPIList(companyID As Long) As API()
            Return _db.Query(Of API)("SELECT * FROM API WHERE CompanyID=@p0 ORDER BY Name", companyID).ToArray()
        End Function

        Public Function GetAPIByID(apikeyID As Long) As API
            Return _db.QueryFirst(Of API)("SELECT * FROM API WHERE ApikeyID=@p0", apikeyID)
        End Function

        ''' <summary>Adds the key (ApikeyID 0) or updates it; returns it with its ID.</summary>
        Public Function AddAPI(api As API) As API
            If api.ApikeyID > 0 Then
                _db.Update("API", api, "ApikeyID")
            Else
                _db.Insert("API", api, "ApikeyID")
            End If
            Return api
        End Function

        ''' <summary>True when another key (not apikeyID) already has this name.</summary>
        Public Function CheckAPIExists(apikeyID As Long, name As String) As Boolean
            Return Convert.ToInt64(_db.Scalar("SELECT COUNT(*) FROM API WHERE Name=@p0 AND ApikeyID<>@p1", name, apikeyID)) > 0
        End Function

        Public Function DeleteAPI(apikeyID As Long) As Boolean
            Return _db.Execute("DELETE FROM API WHERE ApikeyID=@p0", apikeyID) > 0
        End Function

        ''' <summary>Moves every API key to this company (the server runs for one).</summary>
        Public Sub ChangeAPIToCompany(companyID As Long)
            _db.Execute("UPDATE API SET CompanyID=@p0 WHERE CompanyID<>@p0 OR CompanyID IS NULL", companyID)
        End Sub

        ''' <summary>The enabled server plug-ins (the server runs for one company), in the order they were enabled.</summary>
        Public Function GetPlugins() As Plugins()
            Return _db.Query(Of Plugins)("SELECT * FROM Plugins ORDER BY PluginID").ToArray()
        End Function

        Public Sub AddPlugin(plugin As Plugins)
            _db.Insert("Plugins", plugin, "PluginID")
        End Sub

        Public Sub DeletePlugin(pluginID As Long)
            _db.Execute("DELETE FROM Plugins WHERE PluginID=@p0", pluginID)
        End Sub

#End Region

#Region "Company and settings"

        ''' <summary>The company with this ID, else the first one (Nothing when there is none); companyID becomes its ID.</summary>
        Public Function GetDefaultCompany(ByRef companyID As Long) As Company
            Dim c = If(_db.QueryFirst(Of Company)("SELECT * FROM Company WHERE CompanyID=@p0", companyID),
                       _db.QueryFirst(Of Company)("SELECT * FROM Company ORDER BY CompanyID"))
            If c IsNot Nothing Then companyID = c.CompanyID
            Return c
        End Function

        ''' <summary>Saves the company (new when its ID is not stored yet); returns its ID.</summary>
        Public Function AddCompany(c As Company) As Long
            If c.CompanyID > 0 AndAlso _db.Update("Company", c, "CompanyID") > 0 Then Return c.CompanyID
            Return _db.Insert("Company", c, "CompanyID")
        End Function

        Public Function GetSettings(companyID As Long, type As String) As Settings
            Return _db.QueryFirst(Of Settings)("SELECT * FROM Settings WHERE CompanyID=@p0 AND Type=@p1", companyID, type)
        End Function

        Public Function GetSettings(type As String) As Settings
            Return _db.QueryFirst(Of Settings)("SELECT * FROM Settings WHERE Type=@p0", type)
        End Function

        Public Sub SaveSettings(s As Settings)
            If _db.Execute("UPDATE Settings SET Value=@p2 WHERE CompanyID=@p0 AND Type=@p1", s.CompanyID, s.Type, s.Value) = 0 Then
                _db.Insert("Settings", s)
            End If
        End Sub

        Public Function GetClientSettings(companyID As Long) As ClientSettings
            Return _db.QueryFirst(Of ClientSettings)("SELECT * FROM ClientSettings WHERE CompanyID=@p0", companyID)
        End Function

        Public Sub SaveClientSettings(cs As ClientSettings)
            _db.Execute("DELETE FROM ClientSettings WHERE CompanyID=@p0", cs.CompanyID)
            _db.Insert("ClientSettings", cs)
        End Sub

#End Region

    End Class

End Namespace
