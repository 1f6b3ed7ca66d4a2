' Holds a shared list of chat keys. AddChat inserts a key only when CheckChatExists reports it
' absent, so each key appears at most once, and errors are logged rather than thrown.
Imports OM.Common

Public Class OrangeChatHelper
    Private Shared _chats As New List(Of String)


    Public Shared Function CheckChatExists(key As String) As Boolean
        Try
            ' On an exception the error is logged and the function falls through to return False.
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

        Return _chats.ToArray
    End Function

    Public Shared Function ChatCount() As Int16
        ' The conversion to Int16 throws OverflowException once more than 32767 keys are held.
        Return CType(_chats.Count, Int16)
    End Function

End Class
