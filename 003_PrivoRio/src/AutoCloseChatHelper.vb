' Keeps one shared list of chat keys for the whole process, with no duplicates because AddChat
' checks CheckChatExists first; the methods that change the list log errors instead of raising
' them.
Imports OM.Common
Public Class AutoCloseChatHelper
    Private Shared _chats As New List(Of String)


    Public Shared Function CheckChatExists(key As String) As Boolean
        Try
            ' If Contains throws, the error is logged and the function returns its default, False.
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

        ' Returns a snapshot that later adds or removals do not change.
        Return _chats.ToArray
    End Function

    Public Shared Function ChatCount() As Int16
        ' Beyond 32767 keys the Int16 conversion throws OverflowException.
        Return CType(_chats.Count, Int16)
    End Function

End Class
