' Keeps a shared dictionary of BrowserChat objects keyed by chat key, which Init creates and
' Dispose discards. Add replaces any existing entry for a key. Readers such as GetChat and
' GetExtendsChatArg return Nothing rather than throwing when a key is missing or the dictionary
' has not been set up.
Imports OM.Common
Imports OM.Client
Imports OM.Packet

Public Class BrowserChatCollection

    Protected Shared _browserChats As SafeDictionary(Of String, BrowserChat)

    ''' <summary>
    ''' Calling Init again clears the old dictionary and replaces it with an empty one.
    ''' </summary>
    Public Shared Sub Init()
        If _browserChats IsNot Nothing Then
            _browserChats.Clear()
            _browserChats = Nothing
        End If
        _browserChats = New SafeDictionary(Of String, BrowserChat)
    End Sub
    Public Shared Sub Add(key As String, chat As BrowserChat)
        Try
            If _browserChats Is Nothing Then
                Return
            End If
            ' The existing entry is removed first so Add overwrites it: adding key "a" twice
            ' leaves the second BrowserChat.
            If _browserChats.ContainsKey(key) Then
                _browserChats.Remove(key)
            End If
            _browserChats.Add(key, chat)
        Catch ex As Exception
            LogData("BrowserChatCollection-Add-" & key, ex)
        End Try
    End Sub

    Public Shared Sub Remove(key As String)
        ' Needs Init to have run first, because unlike Add there is no Nothing check.
        _browserChats.Remove(key)
    End Sub

    Public Shared Function CheckChatExists(key As String) As Boolean
        Try
            ' Any exception, such as the dictionary being Nothing, is swallowed and the default
            ' False is returned.
            Return _browserChats.ContainsKey(key)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function GetChat(key As String) As BrowserChat
        Dim result As BrowserChat = Nothing
        Try
            If CheckChatExists(key) Then
                result = _browserChats(key)
            End If
        Catch ex As Exception
        End Try
        Return result

    End Function
    Public Shared Function GetExtendsChatArg(jKey As Jid) As ExtendsChatArgs
        ' The lookup uses the bare form of the Jid as the key.
        Return GetExtendsChatArg(jKey.Bare)
    End Function

    Public Shared Function GetExtendsChatArg(key As String) As ExtendsChatArgs
        Dim result As ExtendsChatArgs = Nothing
        Try
            If CheckChatExists(key) Then
                result = _browserChats(key).ExtendsArgs
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Shared Function GetNextChat() As BrowserChat
        Dim result As BrowserChat = Nothing
        Try
            ' With no chats the index fails and Nothing is returned; the same happens when the
            ' dictionary is Nothing.
            result = GetChats(0)
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Shared Function GetChats() As BrowserChat()
        If _browserChats Is Nothing Then
            Return Nothing
        Else
            Return _browserChats.Copy.ToArray
        End If
    End Function

    Public Shared Function GetChatKesys() As String()
        If _browserChats Is Nothing Then
            Return Nothing
        Else
            Return _browserChats.Keys.ToArray
        End If
    End Function

    Public Shared Function GetChatsCount() As Integer
        If _browserChats Is Nothing Then
            Return 0
        Else
            Return _browserChats.Count
        End If
    End Function
    Public Shared Sub ClearAll()
        If _browserChats IsNot Nothing Then
            _browserChats.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Unlike ClearAll, this drops the dictionary, so Add does nothing until Init is called again.
    ''' </summary>
    Public Shared Sub Dispose()
        If _browserChats IsNot Nothing Then
            _browserChats.Clear()
        End If
        _browserChats = Nothing
    End Sub
End Class
