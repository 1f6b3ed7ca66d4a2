Imports OM.Common
Imports OM.Plugin
Imports BELREDOR.Obo.Actions
Imports OM.Packet.protocol.client
''' <summary>
'''     This is the main class for Obo AI Assistant plugin.
''' </summary>
Public Class OboModule
    Implements IModule

#Region "Implementations"

    ''' <summary>
    '''     Initializes the plugin.
    ''' </summary>
    ''' <param name="pluginHost">the plugin host.</param>
    Public Sub Init(ByVal pluginHost As IPluginHost, ByVal pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements IModule.Init
        Try
            PLUGIN_HOST = pluginHost
            PLUGIN_ID = pluginID
            ' arg1 carries the port. An empty, non-numeric or non-positive value keeps the current
            ' OBO_PORT.
            SetOboPort(arg1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Initializes the paths.
    ''' </summary>
    ''' <param name="appDataPath">the appdata path.</param>
    ''' <param name="omDBPath">the om.db path.</param>
    ''' <param name="omLogDBPath">the om.log path.</param>
    Public Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String,
                    ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean,
                    ByVal tempAppdataPath As String, ByVal isEnableLogAndFileStorage As Boolean) Implements IModule.Init
        Try
            ' APP_TEMP_PATH must be set before SetupObo, because TEMP_AI_CHAT_PATH is built from
            ' it.
            APP_TEMP_PATH = IO.Path.Combine(appDataPath, "Temp")
            OM_DB_PATH = omDBPath
            OM_LOG_DB_PATH = omLogDBPath
            CHATLOG_SAVE = savechatlog
            ' All three steps share one Try. If an earlier step throws, the later steps never run.
            SetupObo()
            DBHelper.Init()
            SetChatView()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Enables this plugin.
    ''' </summary>
    ''' <param name="appDataPath">the appdata path.</param>
    Public Sub Enabled(ByVal appDataPath As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements IModule.Enabled
        Try
            SetOboPort(arg1)
            ' Connects only when a client exists and is not already authenticated. A repeated
            ' Enabled call then does not open a second connection.
            If Not OBO_CLIENT Is Nothing AndAlso Not OBO_CLIENT.Authenticated Then
                ConnectToOboServer(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Disables this plugin.
    ''' </summary>
    Public Sub Disabled() Implements IModule.Disabled
        Try
            ' CloseOboChat runs even when OBO_CLIENT is Nothing. It does not run if ending the
            ' timer or signing out throws.
            OboReconnectTimer.EndTimer()
            If Not OBO_CLIENT Is Nothing Then
                OBO_CLIENT.Signout()
            End If
            CloseOboChat()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     For calling some functions that run every second.
    ''' </summary>
    Public Sub DelayExecute() Implements IModule.DelayExecute

    End Sub

    ''' <summary>
    '''     For calling some functions that run every 10 seconds.
    ''' </summary>
    Public Sub LongDelayExecute() Implements IModule.LongDelayExecute

    End Sub

    Public Sub MoreDelayExecute() Implements IModule.MoreDelayExecute

    End Sub


    ''' <summary>
    '''     Gets the plugin's tab info.
    ''' </summary>
    ''' <param name="key">the key used to identify aichat.</param>
    ''' <returns>the tab info - name, image path, etc.</returns>
    Public Function GetTabInfo(ByVal key As String, Optional ByVal includeUsers As Boolean = False) As PluginTabInfo Implements IModule.GetTabInfo
        Try
            Dim pti As New PluginTabInfo

            ' The name is always "obo.png", the same name SetupObo writes. The image is embedded
            ' again on every call rather than relying on the earlier copy.
            Dim imgName As String = String.Format("{0}.png", "Obo".ToLower)
            EmbedImageToSourcePath(TEMP_AI_CHAT_PATH, My.Resources.obo_36, imgName)
            pti.PluginImageName = imgName
            ' Only the image name is filled in. When anything throws, the function returns
            ' Nothing.
            Return pti
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Always returns Nothing.
    ''' </summary>
    Public Function GetOtherInfo() As PluginOtherInfo Implements IModule.GetOtherInfo
    End Function

    ''' <summary>
    '''     Gets the notification count.
    ''' </summary>
    ''' <param name="key">the plugin key.</param>
    ''' <returns>the notification count.</returns>
    Public Function GetNotificationCount(ByVal key As String, ByVal arg As String, ByRef css As String) As Object Implements IModule.GetNotificationCount

    End Function

    ''' <summary>
    '''     Processes the received elements.
    ''' </summary>
    ''' <param name="e">the element.</param>
    Public Sub OnReceived(ByVal e As OM.Packet.protocol.Element) Implements IModule.OnReceived
        Try
            ' This is an exact type match, so elements of a type derived from Message are ignored.
            If e.GetType Is GetType(Message) Then
                BELREDOR.Obo.Actions.ProcessMessage(TryCast(e, Message))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Signs in.
    ''' </summary>
    Public Sub SignIn() Implements IModule.SignIn
        Try
            ' Does nothing until OBO_CLIENT has been assigned.
            If Not OBO_CLIENT Is Nothing Then
                ConnectToOboServer(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Signs off.
    ''' </summary>
    Public Sub SignOff() Implements IModule.SignOff
        Try
            If Not OBO_CLIENT Is Nothing Then
                OBO_CLIENT.Signout()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Disconnects from this plugin.
    ''' </summary>
    Public Sub Disconnect() Implements IModule.Disconnect
        Try
            ' Only signs out. Unlike Disabled, it leaves the reconnect timer and the chat as they
            ' are.
            SignOff()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    '''     Closes the plugin.
    ''' </summary>
    Public Sub Close() Implements IModule.Close

    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Set obo port if enabled.
    ''' </summary>
    ''' <param name="port"></param>
    Private Sub SetOboPort(ByVal port As String)
        Try
            If Not String.IsNullOrEmpty(port) Then
                Dim pt As Long
                ' A failed parse leaves pt at 0, which the check below rejects. For example, "abc"
                ' or "-5" keeps the previous port.
                Long.TryParse(port, pt)
                If pt > 0 Then
                    OBO_PORT = pt
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Creates the AIChat temp folder and writes the tab icon into it. It must run after
    ''' APP_TEMP_PATH is set.
    ''' </summary>
    Private Sub SetupObo()
        Try
            TEMP_AI_CHAT_PATH = IO.Path.Combine(APP_TEMP_PATH, "AIChat")
            CreateDir(TEMP_AI_CHAT_PATH)
            Dim imgName As String = String.Format("{0}.png", "Obo".ToLower)
            EmbedImageToSourcePath(TEMP_AI_CHAT_PATH, My.Resources.obo_36, imgName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
