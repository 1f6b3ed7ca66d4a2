Imports OM.Packet.protocol

Namespace Plugin
    ''' <summary>
    ''' A plug-in module that the client loads from its plug-in folder and drives through the
    ''' sign-in life cycle.
    ''' </summary>
    Public Interface IModule
        Sub Init(pluginHost As IPluginHost, pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "")
        Sub Init(appDataPath As String, omDBPath As String, omLogDBPath As String, emojipath As String, savechatlog As Boolean, savelogclient As Boolean, tempAppdataPath As String, isEnableLogAndFileStorage As Boolean)
        Sub Enabled(appDataPath As String, Optional arg1 As String = "", Optional arg2 As String = "")
        Sub Disabled()
        Sub OnReceived(e As Element)
        Sub SignIn()
        Sub SignOff()
        Sub Disconnect()
        Sub Close()
        Sub DelayExecute()
        Sub LongDelayExecute()
        Sub MoreDelayExecute()
        Function GetNotificationCount(key As String, arg As String, ByRef css As String) As Object
        Function GetTabInfo(key As String, Optional includeUsers As Boolean = False) As PluginTabInfo
        Function GetOtherInfo() As PluginOtherInfo
    End Interface
End Namespace
