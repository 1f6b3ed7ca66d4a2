Namespace Plugin
    ''' <summary>
    ''' Client events plug-ins can listen to: a chat entering or leaving the recent list, and a
    ''' click on the plug-in panel's title.
    ''' </summary>
    Public NotInheritable Class PluginEventHandlers

        Public Shared Event AddRecentUser(key As String, isGroupchat As Boolean)
        Public Shared Event RemoveRecentUser(key As String, isGroupchat As Boolean)
        Public Shared Event PluginTitleClicked(title As String)

        Private Sub New()
        End Sub

        Public Shared Sub RaiseAddRecentUser(key As String, isGroupchat As Boolean)
            RaiseEvent AddRecentUser(key, isGroupchat)
        End Sub

        Public Shared Sub RaiseRemoveRecentUser(key As String, isGroupchat As Boolean)
            RaiseEvent RemoveRecentUser(key, isGroupchat)
        End Sub

        Public Shared Sub RaisePluginTitleClicked(title As String)
            RaiseEvent PluginTitleClicked(title)
        End Sub
    End Class
End Namespace
