' Keeps OboChat entries in the shared PLUGIN_HOST.AiChatCollection, keyed by string, through
' shared wrapper methods. GetAiChat and DeleteAiChat call CheckAiChatExists before touching the
' collection, while AddAiChat and ClearAll do not check first. Every method catches its
' exceptions, logs them through Func.LogData and does not rethrow them.
Imports OM.Common

Public Class CollectionHelper
    Public Shared Function CheckAiChatExists(ByVal key As String) As Boolean
        Try
            ' Returns False without touching the collection when the host is missing or the key is
            ' Nothing or empty.
            If PLUGIN_HOST Is Nothing OrElse String.IsNullOrEmpty(key) Then Return False
            Return PLUGIN_HOST.AiChatCollection.ContainsKey(key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    Public Shared Sub DeleteAiChat(ByVal key As String)
        Try
            If CheckAiChatExists(key) Then PLUGIN_HOST.AiChatCollection.Remove(key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddAiChat(ByVal key As String, ByVal tDetail As OboChat)
        Try
            ' There is no existence check here, so whatever the collection's Add throws, such as
            ' for a key already present, is logged and swallowed.
            PLUGIN_HOST.AiChatCollection.Add(key, tDetail)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function GetAiChat(ByVal key As String) As OboChat
        Dim tDetail As OboChat = Nothing
        Try
            If CheckAiChatExists(key) Then tDetail = CType(PLUGIN_HOST.AiChatCollection.Item(key), OboChat)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' Stays Nothing when the host is missing, the key is absent or the cast fails.
        Return tDetail
    End Function

    Public Shared Sub ClearAll()
        Try
            PLUGIN_HOST.AiChatCollection.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
