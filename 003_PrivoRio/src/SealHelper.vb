''' <summary>
''' The contacts the user is in a sealed (off-the-record) chat with; the list is sent to another
''' device of the user on request (Actions.ResponseOTRUsers).
''' </summary>
Friend NotInheritable Class SealHelper

    Private Shared ReadOnly _users As New Dictionary(Of Long, OTRUser)
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub AddUser(userID As Long, isStarter As Boolean)
        SyncLock _lock
            _users(userID) = New OTRUser With {.UserID = userID, .IsStarter = isStarter}
        End SyncLock
    End Sub

    Public Shared Sub RemoveUser(userID As Long)
        SyncLock _lock
            _users.Remove(userID)
        End SyncLock
    End Sub

    Public Shared Function CheckUser(userID As Long) As Boolean
        SyncLock _lock
            Return _users.ContainsKey(userID)
        End SyncLock
    End Function

    ''' <summary>True when this side started the sealed chat with the user.</summary>
    Public Shared Function IsOTRUser(userID As Long) As Boolean
        SyncLock _lock
            Dim u As OTRUser = Nothing
            Return _users.TryGetValue(userID, u) AndAlso u.IsStarter
        End SyncLock
    End Function

    Public Shared Function GetUsers() As OTRUser()
        SyncLock _lock
            Return _users.Values.ToArray()
        End SyncLock
    End Function

    Public Shared ReadOnly Property UsersCount As Integer
        Get
            SyncLock _lock
                Return _users.Count
            End SyncLock
        End Get
    End Property

End Class
