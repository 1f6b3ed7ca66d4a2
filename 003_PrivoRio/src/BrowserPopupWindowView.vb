Imports OM.Common

''' <summary>
''' The pop-up view (DEFAULTVIEW off): every chat has its own window, registered under its key in
''' Util.ChatForms, where the windows of one-to-one chats, groups and rooms register themselves
''' (GetGroupChatForm is the base view's GetChatForm); the page of each window holds that one chat.
''' </summary>
Public Class BrowserPopupWindowView
    Inherits BrowserTabbedWindowView

    Public Overrides ReadOnly Property GroupChatAddUserMenuExtraHeight As Short
        Get
            Return 0
        End Get
    End Property

    Public Overrides Function IsWebChatFormExsits(cKey As String) As Boolean
        Return GetChatForm(cKey) IsNot Nothing
    End Function

    Public Overrides Function IsChatFormExsits(cKey As String) As Boolean
        Return GetChatForm(cKey) IsNot Nothing
    End Function

    Public Overrides Function IsWebGroupChatFormExsits(cKey As String) As Boolean
        Return GetGroupChatForm(cKey) IsNot Nothing
    End Function

    Public Overrides Function GetChatForm(cKey As String) As ChatMaster
        Try
            If String.IsNullOrEmpty(cKey) Then Return Nothing
            Dim f As ChatMaster = TryCast(OM.File.Util.ChatForms(cKey), ChatMaster)
            If f Is Nothing Then f = TryCast(OM.File.Util.GroupChatForms(cKey), ChatMaster)
            If f Is Nothing OrElse f.IsDisposed Then Return Nothing
            Return f
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Overrides Sub RemoveFormFromCollection(cMaster As ChatMaster, xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            BrowserChatCollection.Remove(xArg.Key)
            OM.File.Util.ChatForms.Remove(xArg.Key)
            OM.File.Util.GroupChatForms.Remove(xArg.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overrides Sub ClearWebChat()
        Try
            For Each f As ChatMaster In OM.File.Util.ChatForms.Values.OfType(Of ChatMaster)().Concat(OM.File.Util.GroupChatForms.Values.OfType(Of ChatMaster)()).ToList()
                If Not f.IsDisposed Then f.Close()
            Next
            OM.File.Util.ChatForms.Clear()
            OM.File.Util.GroupChatForms.Clear()
            BrowserChatCollection.ClearAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Each window shows its own chat, so its key is always the active one.</summary>
    Public Overrides Function IsActiveChatKey(cForm As ChatMaster, key As String) As Boolean
        Return cForm IsNot Nothing AndAlso cForm.Key = key
    End Function

    Public Overrides Sub AlertNewMessage(cForm As ChatMaster, xArg As ExtendsChatArgs, msg As OM.Packet.protocol.client.Message, key As String, Optional isFile As Boolean = False)
        Try
            If cForm Is Nothing OrElse xArg Is Nothing Then Exit Sub
            If Not WinMod.IsActiveWindow(cForm.Handle) Then cForm.ChangeChatWindowState(xArg, msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
