Namespace Plugin
    ''' <summary>
    ''' Base of a plug-in's list screen, which the host docks into its left panel. The icons are
    ''' the plug-in's button images in the host's tool bar.
    ''' </summary>
    Public Class List
        Inherits Form

        Public Event FocusList()
        Public Event EnableToolTip()
        Public Event DisableToolTip()
        Public Event HideTitle()

        Protected _pluginHost As IPluginHost
        Protected _defaultView As Boolean

        Public Property PluginName As String
        Public Shadows Property Icon As Image
        Public Property DarkIcon As Image
        Public Property SelectedIcon As Image
        Public Property AlertIcon As Image
        Public Property AlertDarkIcon As Image
        Public Property SelectedAlertIcon As Image
        Public Property ToolTipText As String

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
        End Sub

        Public Sub Init(pluginHost As IPluginHost, defaultView As Boolean, filePath As String)
            _pluginHost = pluginHost
            _defaultView = defaultView
        End Sub

        Public Sub RaiseEvent_FocusList()
            RaiseEvent FocusList()
        End Sub

        Public Sub RaiseEvent_EnableToolTip()
            RaiseEvent EnableToolTip()
        End Sub

        Public Sub RaiseEvent_DisableToolTip()
            RaiseEvent DisableToolTip()
        End Sub

        Public Sub RaiseEvent_HideTitle()
            RaiseEvent HideTitle()
        End Sub
    End Class
End Namespace
