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

    Public Sub ShowOutputWindow()
        OpenPlugin()
    End Sub

End Class
