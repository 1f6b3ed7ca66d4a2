Imports OM.Plugin

Namespace Common
    ''' <summary>
    ''' Base of a server plug-in's output window (for example the office wall): a page in
    ''' webOutputPlugin, shown either docked in the client's right-hand panel without a border or
    ''' as its own window with the title bar and WindowPadding.
    ''' </summary>
    Public Class OutputPlugin
        Inherits frmBorder

        Public WithEvents webOutputPlugin As WebBrowserEx

        Public Property PluginName As String
        ''' <summary>The frame the window gets while it shows its border.</summary>
        Public Property WindowPadding As Padding = New Padding(1)

        Public Sub New()
            webOutputPlugin = New WebBrowserEx() With {.Dock = DockStyle.Fill, .ScriptErrorsSuppressed = True, .IsWebBrowserContextMenuEnabled = False, .AllowWebBrowserDrop = False, .Name = "webOutputPlugin"}
            Controls.Add(webOutputPlugin)
            webOutputPlugin.BringToFront()
        End Sub

        ''' <summary>Shows or hides the title bar and the frame around the page.</summary>
        Public Sub ShowBorder(show As Boolean)
            pnlTitlebar.Visible = show
            Padding = If(show, WindowPadding, New Padding(0))
        End Sub

        ''' <summary>Loads the page again.</summary>
        Public Overridable Sub RefreshUrl()
            Try
                webOutputPlugin.Refresh()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>Brings the separate window forward, restoring it when minimized.</summary>
        Public Sub ShowOutputWindow()
            Try
                If Not TopLevel Then Return
                Show()
                If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
                BringToFront()
                Activate()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>Opens the plug-in as its own window with its border.</summary>
        Public Sub OpenPlugin()
            Try
                If Not TopLevel Then
                    If Parent IsNot Nothing Then Parent.Controls.Remove(Me)
                    TopLevel = True
                End If
                ShowBorder(True)
                ShowOutputWindow()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
