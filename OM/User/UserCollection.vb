Namespace User
    ''' <summary>
    ''' The client's live user list, keyed by user id. Hidden users are kept but left out of GetUsers.
    ''' </summary>
    Public NotInheritable Class UserCollection

        Private Shared ReadOnly _users As New Dictionary(Of Long, UserInfo)
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Adds the user, or replaces the one stored under this id.
        ''' </summary>
        Public Shared Sub Add(userID As Long, user As UserInfo)
            SyncLock _lock
                _users(userID) = user
            End SyncLock
        End Sub

        ''' <summary>
        ''' The user with this id, or Nothing.
        ''' </summary>
        Public Shared Function GetUser(userID As Long) As UserInfo
            SyncLock _lock
                Dim user As UserInfo = Nothing
                _users.TryGetValue(userID, user)
                Return user
            End SyncLock
        End Function

        ''' <summary>
        ''' The user with this display name (any case), or Nothing.
        ''' </summary>
        Public Shared Function GetUserByName(name As String) As UserInfo
            SyncLock _lock
                Return _users.Values.FirstOrDefault(Function(u) String.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        Public Shared Function GetUsersByNames(names() As String) As UserInfo()
            SyncLock _lock
                Return _users.Values.Where(Function(u) names.Contains(u.Name, StringComparer.OrdinalIgnoreCase)).ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' The users the list shows: all but the hidden ones.
        ''' </summary>
        Public Shared Function GetUsers() As UserInfo()
            SyncLock _lock
                Return _users.Values.Where(Function(u) Not u.IsHidden).ToArray()
            End SyncLock
        End Function

        Public Shared Function GetAllUsers() As UserInfo()
            SyncLock _lock
                Return _users.Values.ToArray()
            End SyncLock
        End Function

        Public Shared Function GetOfflineUsers() As UserInfo()
            SyncLock _lock
                Return _users.Values.Where(Function(u) u.UserStatus = UserStatus.Offline).ToArray()
            End SyncLock
        End Function

        Public Shared Function GetUsersCount() As Integer
            SyncLock _lock
                Return _users.Count
            End SyncLock
        End Function
    End Class
End Namespace
