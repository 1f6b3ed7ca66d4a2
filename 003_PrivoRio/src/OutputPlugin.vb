''' <summary>
''' Base form of the server's web plug-ins (the office wall): a page (webOutputPlugin) shown
''' either inside the main window, without its own title bar and task-bar button, or as a window
''' of its own.
''' </summary>
Public MustInherit Class OutputPlugin
    Inherits OM.Plugin.frmBorder

    Protected webOutputPlugin As OM.Common.WebBrowserEx

    Public Sub New()
        webOutputPlugin = New OM.Common.WebBrowserEx With {.Dock = DockStyle.Fill, .Name = "webOutputPlugin"}
        Controls.Add(webOutputPlugin)
        webOutputPlugin.BringToFront()
    End Sub

    ''' <summary>The plug-in's name: its icon in the tools panel and its key in PluginServices.</summary>
    Public Property PluginName As String
    ''' <summary>The padding the form has as a window of its own.</summary>
    Public Property WindowPadding As Padding

    ''' <summary>Loads the plug-in's page again.</summary>
    Public MustOverride Sub RefreshUrl()

    ''' <summary>Shows or hides the plug-in's own title bar.</summary>
    Public Sub ShowBorder(show As Boolean)
        pnlTitlebar.Visible = show
    End Sub

    Public Sub ToggleSystemTrayIcon(show As Boolean)
        ShowInTaskbar = show
    End Sub

    ''' <summary>Brings the plug-in's own window to the front.</summary>
    Public Sub OpenPlugin()
        Try
            If Not Visible Then Show()
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Activate()
        Catch ex As Exception
            LogData("OutputPlugin-OpenPlugin", ex)
        End Try
    End Sub

    ''' <summary>Makes the plug-in a window of its own, shown or kept hidden until its icon is clicked.</summary>
    Public Sub StandAloneOpenAndHidden(needHidden As Boolean)
        Try
            Parent?.Controls.Remove(Me)
            Dock = DockStyle.None
            TopLevel = True
            Padding = WindowPadding
            ShowBorder(True)
            ToggleSystemTrayIcon(True)
            If needHidden Then Hide() Else OpenPlugin()
        Catch ex As Exception
            LogData("OutputPlugin-StandAloneOpenAndHidden", ex)
        End Try
    End Sub

    ''' <summary>Moves the plug-in out of the main window into its own window, or back.</summary>
    Public Sub ToggleWindow()
        Try
            If TopLevel Then
                PluginServices.RemoveStandAlonePlugin(PluginName)
                Hide()
                Dim icon As Control = frmMain.GetControlFromPluginTools(PluginName)
                If icon IsNot Nothing Then frmMain.ShowServerPlugin(icon)
            Else
                PluginServices.AddStandAlonePlugin(PluginName)
                StandAloneOpenAndHidden(False)
            End If
        Catch ex As Exception
            LogData("OutputPlugin-ToggleWindow", ex)
        End Try
    End Sub

    Public Sub ShowOutputWindow()
        OpenPlugin()
    End Sub

End Class
