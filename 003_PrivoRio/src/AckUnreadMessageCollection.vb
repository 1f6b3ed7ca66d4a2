''' <summary>
''' Messages sent with "acknowledgement" that the user has not acknowledged yet, per chat key and
''' log table.
''' </summary>
Friend NotInheritable Class AckUnreadMessageCollection

    Private Shared ReadOnly _users As New Dictionary(Of String, AckUnreadUser)
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub Add(key As String, messageID As String, tableName As String, isOTR As Boolean)
        SyncLock _lock
            Dim user As AckUnreadUser = Nothing
            If Not _users.TryGetValue(key, user) Then
                user = New AckUnreadUser With {.Key = key}
                _users.Add(key, user)
            End If
            Dim table = user.GetTable(tableName, True)
            If Not table.MessageList.Any(Function(m) m.MessageID = messageID) Then
                table.MessageList.Add(New UnreadUserMessage With {.MessageID = messageID, .IsOTR = isOTR, .CreatedTime = Now})
            End If
        End SyncLock
    End Sub

    Public Shared Function GetUser(key As String) As AckUnreadUser
        SyncLock _lock
            Dim user As AckUnreadUser = Nothing
            _users.TryGetValue(key, user)
            Return user
        End SyncLock
    End Function

    Public Shared Function CheckUserExists(key As String) As Boolean
        SyncLock _lock
            Return key IsNot Nothing AndAlso _users.ContainsKey(key)
        End SyncLock
    End Function

    ''' <summary>True when the message waits for acknowledgement in any chat.</summary>
    Public Shared Function CheckMessageExists(messageID As String) As Boolean
        SyncLock _lock
            Return _users.Values.Any(Function(u) u.GetTables().Any(Function(t) t.MessageList.Any(Function(m) m.MessageID = messageID)))
        End SyncLock
    End Function

    Public Shared Function CheckMessageExists(key As String, messageID As String) As Boolean
        SyncLock _lock
            Dim user As AckUnreadUser = Nothing
            Return _users.TryGetValue(key, user) AndAlso user.GetTables().Any(Function(t) t.MessageList.Any(Function(m) m.MessageID = messageID))
        End SyncLock
    End Function

    Public Shared Sub Remove(key As String)
        SyncLock _lock
            _users.Remove(key)
        End SyncLock
    End Sub

    ''' <summary>The message was acknowledged; a chat with nothing left is dropped.</summary>
    Public Shared Sub RemoveMessage(key As String, messageID As String, tableName As String)
        SyncLock _lock
            Dim user As AckUnreadUser = Nothing
            If Not _users.TryGetValue(key, user) Then Return
            Dim table = user.GetTable(tableName, False)
            If table IsNot Nothing Then table.MessageList.RemoveAll(Function(m) m.MessageID = messageID)
            user.RemoveEmptyTables()
            If user.GetTables().Length = 0 Then _users.Remove(key)
        End SyncLock
    End Sub

End Class
