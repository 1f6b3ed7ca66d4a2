' Maintains a shared list of chat keys with no duplicates, since AddChat consults CheckChatExists
' before adding. RemoveChat, AddChat and ClearAll log failures instead of propagating them.
Imports OM.Common

Public Class VoiceRequestChatHelper
    Private Shared _chats As New List(Of String)


    Public Shared Function CheckChatExists(key As String) As Boolean
        Try
            ' When Contains fails, the error is logged and False is returned by default.
            Return _chats.Contains(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Public Shared Sub RemoveChat(key As String)
        Try
            _chats.Remove(key)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Shared Sub AddChat(key As String)
        Try
            If CheckChatExists(key) = False Then
                _chats.Add(key)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Shared Sub ClearAll()
        Try
            If _chats IsNot Nothing Then
                _chats.Clear()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Shared Function GetChats() As String()

        ' ToArray copies the keys, so the returned array does not change when keys are later added
        ' or removed.
        Return _chats.ToArray
    End Function

    Public Shared Function ChatCount() As Int16
        ' More than 32767 keys makes this Int16 conversion throw OverflowException.
        Return CType(_chats.Count, Int16)
    End Function

End Class
