Imports Xunit

Public Class PluginTests

    <Fact>
    Public Sub OboChatIsOnlyObosOwnChatNotAnAssistantChat()
        Dim oboKey As String = OM.Plugin.Func.GetPluginGroupChatKey("Obo")
        Dim assistantKey As String = OM.Plugin.Func.GetPluginGroupChatKey("Obo", "12")

        Assert.True(OM.Plugin.Func.IsOboChat(oboKey))
        Assert.False(OM.Plugin.Func.IsOboChat(assistantKey))
        Assert.Equal("12", OM.Plugin.Func.GetKeyFromPluginGroupChatKey("Obo", assistantKey))
        Assert.Equal("", OM.Plugin.Func.GetKeyFromPluginGroupChatKey("Obo", "workflow_7"))
    End Sub

End Class
