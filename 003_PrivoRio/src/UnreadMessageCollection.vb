''' <summary>
''' The messages received but not yet seen, per chat key; the "displayed" report
''' (MessageAcknowledgement.SendDisplayedReport) is sent from here when the chat is read.
''' </summary>
Friend NotInheritable Class UnreadMessageCollection

    Private Shared ReadOnly _users As New Dictionary(Of String, UnreadUser)
    Private Shared ReadOnly _lock As New Object

    ''' <summary>Adds a message under the monthly log table of its date.</summary>
    Public Shared Sub Add(key As String, messageID As String, createdTime As Date, isOTR As Boolean)
        SyncLock _lock
            Dim user As UnreadUser = Nothing
            If Not _users.TryGetValue(key, user) Then
                user = New UnreadUser With {.Key = key}
                _users.Add(key, user)
            End If
            Dim table = user.GetTable(OMLOGDB.CTableName(createdTime), True)
            If Not table.MessageList.Any(Function(m) m.MessageID = messageID) Then
                table.MessageList.Add(New UnreadUserMessage With {.MessageID = messageID, .IsOTR = isOTR, .CreatedTime = createdTime})
            End If
        End SyncLock
    End Sub

    Public Shared Function GetUser(key As String) As UnreadUser
        SyncLock _lock
            Dim user As UnreadUser = Nothing
            _users.TryGetValue(key, user)
            Return user
        End SyncLock
    End Function

    Public Shared Function CheckUserExists(key As String) As Boolean
        SyncLock _lock
            Return key IsNot Nothing AndAlso _users.ContainsKey(key)
        End SyncLock
    End Function

    Public Shared Sub Remove(key As String)
        SyncLock _lock
            _users.Remove(key)
        End SyncLock
    End Sub

    ''' <summary>The number of chats with unread messages.</summary>
    Public Shared Function GetUserCount() As Integer
        SyncLock _lock
            Return _users.Count
        End SyncLock
    End Function

End Class
