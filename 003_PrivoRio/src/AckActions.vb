''' <summary>The acknowledgements the user still owes: received messages that ask to be acknowledged.</summary>
Friend NotInheritable Class AckActions

    ''' <summary>
    ''' Reloads them from the log into AckUnreadMessageCollection (per chat: the user's key, or the
    ''' group chat's / room's key), where the chat tabs and views look for them.
    ''' </summary>
    Public Shared Sub LoadAcknowledgementMessages()
        Try
            If Modcommon.OMLOGDB Is Nothing Then Exit Sub
            For Each log In Modcommon.OMLOGDB.GetUnacknowledgedMessages()
                Dim key As String
                If log.IsGroupChat.GetValueOrDefault() OrElse log.IsChatRoom.GetValueOrDefault() Then
                    key = log.GroupChatKey
                Else
                    Dim u = UserCollection.GetUser(log.UserID.GetValueOrDefault())
                    key = If(u Is Nothing, String.Empty, u.Key)
                End If
                If Not String.IsNullOrEmpty(key) AndAlso Not AckUnreadMessageCollection.CheckMessageExists(key, log.MessageID) Then
                    AckUnreadMessageCollection.Add(key, log.MessageID, log.TableName, False)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
