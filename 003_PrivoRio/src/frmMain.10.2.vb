' Keeps the server connection indicator, window sizing, the plugin icon strip in pnlTools and this
' form's event subscriptions in step with client state. ChangeServerImage turns a connection state
' into the lblServer image, cursor and visibility, and clicking that label while unauthenticated
' runs Reconnect, which flags the client and calls Connect. Server plugins are added, removed and
' toggled by name, and every lookup goes through a non-recursive Controls.Find on pnlTools, so
' each control's Name must match its plugin name. Handlers that AddEventHandlers attaches can
' arrive off the UI thread, so they are posted with BeginInvoke before they touch any controls.
Imports System.Windows.Forms.ListView
Imports OM.Common
Imports OM.Controls
Imports OM.Packet.User
Imports OM.Packet.Protocol
Imports OM.Desk
Imports OM.Drive
Imports BELREDOR.Obo
Imports System.Reflection
Imports System.ServiceModel
Imports OM.Packet.Server
Imports System.Collections.Generic
Imports NAudio
Imports OM.Client
Imports OM.Packet
Imports OM.User
Imports OM.DB
Imports OM.Plugin
Imports OM.RD
Imports System.Linq
Imports OM.Packet.protocol.client
Imports OM.Task
Imports OM.OutputTime
Imports OM.Packet.pObo
Imports OM.P2P
Imports OM.Packet.Task
Imports OM.Packet.OutputTime
Imports OM.Packet.Sip
Imports OM.Packet.pmSip
Imports OM.Sound
Imports OM.DB.Modules
Imports OM.Modules
Imports OM.Packet.TUser
Imports OM.Timeline
Imports OM.File
Imports OM.Snip
Imports OM.Snip.Programs
Imports OM.DragDrop
Imports OM.DB.Tools
Imports OM.ChatCommands
Imports OM.Themes
Imports System.Reflection.Assembly
Imports OM.Desk.Common
Imports OM.P2P.DataChannel.DCMsg
Imports OM.Plugin.Common
Imports OM.ThreadManagers
Imports OM.Common.Imaging
Imports OM.Controls.ImageResizer
Imports OM.Translation

Partial Public Class frmMain
    Inherits PrivoRio.frmResize
    Implements OM.Plugin.IPluginHost

#Region "Chat Control"
#End Region

#Region "Variable"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Name of the plugin view being shown. HideServerPluginView resets it to String.Empty, and the
    ''' check there treats that the same as Nothing.
    ''' </summary>
    Public Property _activePluginName() As String
#End Region

#Region "Sever Image Function"
    ''' <summary>
    ''' Acts only when the current main form is the user form and the client is not authenticated.
    ''' Disconnected, NoNetworkAccess and Initiating reconnect at once. Any other state reconnects
    ''' only when HasConnection is False. For example, Connected with HasConnection False still
    ''' reconnects.
    ''' </summary>
    Private Sub lblServer_Click(sender As Object, e As EventArgs) Handles lblServer.Click
        Try
            ' The log line reads _xClient members first, so if any of them throws, the catch logs
            ' it and nothing else runs.
            Func.LogData("lblServer_Click-_xClient.Authenticated: " & _xClient.Authenticated & ", _xClient.XmppConnectionState: " & _xClient.XmppConnectionState & ", _xClient.HasConnection: " & _xClient.HasConnection() & ", Server: " & _xClient.ServerIP & ", Port: " & _xClient.ServerPort)
            If Not CURRENTMAIN_FORM Is Nothing Then
                If IsUserForm() Then
                    If Not _xClient.Authenticated Then
                        If _xClient IsNot Nothing Then
                            ' Runs on every click that passes the checks above, even when the
                            ' state branch below then decides not to reconnect.
                            _xClient.ResetSuccessIpIndex()

                            Select Case _xClient.XmppConnectionState
                                Case ConnectionState.Disconnected, ConnectionState.NoNetworkAccess, ConnectionState.Initiating
                                    Reconnect()
                                Case Else
                                    Func.LogData("lblServer_Click-XmppConnectionState:" & _xClient.XmppConnectionState & ", _xClient.HasConnection: " & _xClient.HasConnection())
                                    If Not _xClient.HasConnection Then
                                        Reconnect()
                                    End If
                            End Select
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub Reconnect()
        Try
            ' Resets the reconnect state and shows the retry icon before connecting.
            ' IsReconnection is set before Connect so the client already has the flag during that
            ' call.
            ServerReconnecting = Nothing
            lblUsername.Tag = 10
            ShowRetryIcon(True)

            'set flag to reconnect
            _xClient.IsReconnection = True
            _xClient.Connect()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The tooltip is only updated while authenticated, so otherwise whatever tooltip was set last
    ''' stays.
    ''' </summary>
    Private Sub lblServer_MouseHover(sender As Object, e As EventArgs) Handles lblServer.MouseHover
        Try
            If _xClient.Authenticated Then
                ToolTip1.SetToolTip(lblServer, _xClient.ServerIP)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike lblServer, the retry icon shows the server address whatever the authentication state.
    ''' </summary>
    Private Sub PicRetryIcon_MouseHover(sender As Object, e As EventArgs) Handles PicRetryIcon.MouseHover
        Try
            ToolTip1.SetToolTip(PicRetryIcon, _xClient.ServerIP)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On the login form with the server IP panel showing, the indicator is hidden for every state
    ''' except Initiating, and the method returns early. Otherwise it is made visible with a default
    ''' cursor before the state chooses the image.
    ''' </summary>
    Public Sub ChangeServerImage(connState As OM.Client.ConnectionState)
        Try
            If IsLoginForm() AndAlso CType(CURRENTMAIN_FORM, frmLogin).pnlServerIP.Visible AndAlso connState <> ConnectionState.Initiating Then
                If lblServer.Visible Then

                    lblServer.Visible = False
                End If
                Return
            End If
            ' Resetting the cursor first means only the disconnected cases, off the login form,
            ' end up with a hand cursor. That matches lblServer_Click, which only acts on the user
            ' form.
            lblServer.Cursor = Cursors.Default
            If Not lblServer.Visible Then
                lblServer.Visible = True
            End If

            Select Case connState
                Case OM.Client.ConnectionState.NoNetworkAccess, OM.Client.ConnectionState.Disconnected
                    If Not IsLoginForm() Then
                        lblServer.Cursor = Cursors.Hand
                    End If
                    lblServer.Image = My.Resources.ls_disconnect_1
                Case OM.Client.ConnectionState.Connected
                    ' A peer client gets its own connected image instead of the normal one.
                    If Not _xClient.IsPeerClient Then
                        lblServer.Image = My.Resources.ls_connect_1
                    Else
                        lblServer.Image = My.Resources.peer_server
                    End If
                Case OM.Client.ConnectionState.Connecting
                    lblServer.Image = My.Resources.ls_s
                Case OM.Client.ConnectionState.Initiating
                    lblServer.Image = My.Resources.ls_s
                    ' Visibility was set to True just above, so for Initiating the label keeps the
                    ' new image but ends up hidden.
                    lblServer.Visible = False
                ' Disconnecting leaves the image unchanged; only the visibility and cursor reset
                ' above apply.
                Case OM.Client.ConnectionState.Disconnecting
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Application Form Load"
    ''' <summary>
    ''' Maps the form's horizontal DPI to one of four enum values. Any value other than 120, 144 or
    ''' 192 falls back to DPI_96. For example, 175% scaling reports 168 and is stored as DPI_96.
    ''' </summary>
    Private Sub SetCurrentDPI()
        Try
            Dim dpi As Integer
            Using graphics1 As Graphics = CreateGraphics()
                '// Get the library's X DPI value (96 in 100% mode, 120 in 125% 
                '// mode, 144 in 150% mode, 192 in 200% mode).
                dpi = CInt(graphics1.DpiX)
            End Using
            Select Case dpi
                Case 120
                    CURRENT_DPI = DPIType.DPI_120
                Case 144
                    CURRENT_DPI = DPIType.DPI_144
                Case 192
                    CURRENT_DPI = DPIType.DPI_192
                Case Else
                    CURRENT_DPI = DPIType.DPI_96
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub frmMain_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        Try
            ' CheckWindowLocation runs only when the form becomes visible and is not minimized;
            ' hiding the form does nothing.
            If Visible AndAlso Me.WindowState <> FormWindowState.Minimized Then
                CheckWindowLocation()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Caps the form's maximum size at the current screen's working area. Nothing happens when the
    ''' size is unchanged, so repeated calls on the same screen raise no event. The monitor-changed
    ''' event fires only when DEFAULTVIEW is set.
    ''' </summary>
    Private Sub SetMaxSize()
        Try
            Dim newSize As Size = Modcommon.SystemScreenWorkingAreaSize(Me)

            If Not MaximumSize = newSize Then
                MaximumSize = newSize

                If DEFAULTVIEW Then
                    EventHandlers.RaiseMonitorChanged(newSize)
                End If
            End If


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuSignoutStatus_Click(sender As Object, e As EventArgs) Handles mnuSignoutStatus.Click
        ApplicationSignout()
    End Sub

    ''' <summary>
    ''' Restores a minimized form to the state recorded in lblMax.Tag: "Max" means maximized and any
    ''' other value means normal. If the form is not minimized, nothing happens.
    ''' </summary>
    Public Sub ChangeMinimizedWindowState()
        Try
            If WindowState = FormWindowState.Minimized Then
                'When user modified window state when frmMain minimized, we change the window state to fix the right setting
                If lblMax.Tag = "Max" Then
                    ' OnWindowStateChanged is told the target state before WindowState is
                    ' assigned, so it runs before the form actually changes.
                    OnWindowStateChanged(FormWindowState.Maximized)
                    WindowState = FormWindowState.Maximized
                Else
                    OnWindowStateChanged(FormWindowState.Normal)
                    WindowState = FormWindowState.Normal
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Form Control"
    Public Sub DisposeChatDetailPanel()
        Try
            If Not pnlChatDetail Is Nothing Then
                ' The panel is detached from stcMain.Panel2 before it is disposed. The field still
                ' refers to the disposed panel afterward, so a later call passes the Nothing check
                ' again.
                stcMain.Panel2.Controls.Remove(pnlChatDetail)

                pnlChatDetail.Dispose()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a control whose exact type is PluginImage counts, because GetType.Equals rejects
    ''' subclasses. In that case the badge logic returns the new count; otherwise the input comes
    ''' back unchanged. The tool box is shown either way. If an exception is caught, the function
    ''' returns Short's default, 0.
    ''' </summary>
    Public Function IncreaseWallPostNotifyCount(count As Short) As Short
        Try
            Dim newCount As Short = count
            Dim itemMessage As Control = GetControlFromPluginTools("OutputWall")
            If Not itemMessage Is Nothing AndAlso itemMessage.GetType.Equals(GetType(OM.Controls.PluginImage)) Then
                newCount = CType(itemMessage, OM.Controls.PluginImage).IncreaseBottomCount(newCount)
            End If


            ShowToolsBox(True)

            Return newCount

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' IPluginHost entry point that always targets the "OutputWall" icon.
    ''' </summary>
    Public Sub AddWallPostNotify(count As Short) Implements OM.Plugin.IPluginHost.AddWallPostNotify
        Try
            AddSeverPluginBottomNotify("OutputWall", count)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Posts the work to the UI thread, so callers on any thread can use it, and returns before the
    ''' badge changes. A count of 0 or less skips the badge but still shows the tool box. The value
    ''' from IncreaseBottomCount is not returned.
    ''' </summary>
    Public Sub AddSeverPluginBottomNotify(pluginName As String, count As Short)
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     If count > 0 Then
                                                         Dim newCount As Short = count
                                                         Dim itemMessage As Control = GetControlFromPluginTools(pluginName)
                                                         If Not itemMessage Is Nothing AndAlso itemMessage.GetType.Equals(GetType(OM.Controls.PluginImage)) Then
                                                             newCount = CType(itemMessage, OM.Controls.PluginImage).IncreaseBottomCount(newCount)
                                                         End If
                                                     End If

                                                     ShowToolsBox(True)
                                                 Catch ex As Exception
                                                 End Try
                                             End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Synchronous top-badge version of IncreaseWallPostNotifyCount for any named plugin. It
    ''' touches controls directly, so it has to run on the UI thread.
    ''' </summary>
    Public Function IncreaseServerPluginTopNotifyCount(pluginName As String, count As Short) As Short
        Try
            Dim newCount As Short = count
            Dim itemMessage As Control = GetControlFromPluginTools(pluginName)
            If Not itemMessage Is Nothing AndAlso itemMessage.GetType.Equals(GetType(OM.Controls.PluginImage)) Then
                newCount = CType(itemMessage, OM.Controls.PluginImage).IncreaseTopCount(newCount)
            End If


            ShowToolsBox(True)

            Return newCount

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Also attached to ServerPluginServices.OnServerPluginTopNotify in AddEventHandlers.
    ''' Exceptions, both while posting and inside the posted work, are swallowed without logging.
    ''' </summary>
    Public Sub AddServerPluginTopNotify(pluginName As String, count As Short) Implements OM.Plugin.IPluginHost.AddServerPluginTopNotify
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     AddServerPluginTopNotifyAsync(pluginName, count)
                                                 Catch ex As Exception
                                                 End Try
                                             End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Branches on plugin.LocalName, not on pluginName. Only "OutputWall" builds a PluginImage tab
    ''' in pnlTools. The other known names find a loaded plugin by ListingClassName, add it to the
    ''' left panel and enable it, and are skipped quietly when no such plugin is loaded. Unknown
    ''' names do nothing.
    ''' </summary>
    Public Sub AddServerPluginIcon(pluginName As String, plugin As ServerPluginDetails)
        Dim newTabImage As OM.Controls.PluginImage = Nothing

        ' Layout stays suspended for the whole body and is resumed in Finally, so the early Return
        ' and caught exceptions still resume it.
        pnlTools.SuspendLayout()
        Try
            Dim pluginInfo As PluginInfo
            Select Case plugin.LocalName
                Case "OutputWall"
                    newTabImage = New PluginImage(My.Resources.wall_unsel_light, My.Resources.wall_unsel, My.Resources.wall_sel, Nothing, Nothing, Nothing, "OutputWall")
                Case "OutputDesk"
                    pluginInfo = _plugins.Where(Function(p) p.ListingClassName = "OM.Desk.Main").FirstOrDefault
                    If Not pluginInfo Is Nothing Then
                        ' Details start as the bit text of IsAppearOffline. When MoreDetails is
                        ' present it is appended after "||", so bit text b with MoreDetails "abc"
                        ' becomes "b||abc". The same string goes to both the left panel and
                        ' EnablePlugin.
                        Dim replyValue As String = Func.CBit(Func.CBoolean(plugin.IsAppearOffline))

                        Dim details = replyValue
                        If Not String.IsNullOrEmpty(plugin.MoreDetails) Then
                            details = String.Format("{0}||{1}", replyValue, plugin.MoreDetails)
                        End If

                        AddPluginToLeftPanel(pluginInfo, "OutputDesk", plugin.URL, details, False)
                        EnablePlugin(_plugins, pluginName, plugin.URL, details)
                    End If
                Case "Task"
                    pluginInfo = _plugins.Where(Function(p) p.ListingClassName = "OM.Task.TaskList").FirstOrDefault
                    If Not pluginInfo Is Nothing Then
                        ' Task, OutputTime and Drive give the left panel empty details but pass
                        ' MoreDetails on to EnablePlugin.
                        AddPluginToLeftPanel(pluginInfo, "Task", plugin.URL, "", False)
                        EnablePlugin(_plugins, pluginName, plugin.URL, plugin.MoreDetails)
                    End If
                Case "OutputTime"
                    pluginInfo = _plugins.Where(Function(p) p.ListingClassName = "OM.OutputTime.Main").FirstOrDefault
                    If Not pluginInfo Is Nothing Then
                        AddPluginToLeftPanel(pluginInfo, "OutputTime", plugin.URL, "", False)
                        EnablePlugin(_plugins, pluginName, plugin.URL, plugin.MoreDetails)
                    End If
                Case "Drive"
                    pluginInfo = _plugins.Where(Function(p) p.ListingClassName = "OM.Drive.DriveFilesList").FirstOrDefault
                    If Not pluginInfo Is Nothing Then
                        AddPluginToLeftPanel(pluginInfo, "Drive", plugin.URL, "", False)
                        EnablePlugin(_plugins, pluginName, plugin.URL, plugin.MoreDetails)
                    End If
                Case "Mail"
                    pluginInfo = _plugins.Where(Function(p) p.ListingClassName = "OM.Mail.frmMail").FirstOrDefault
                    If Not pluginInfo Is Nothing Then
                        AddPluginToLeftPanel(pluginInfo, "Mail", "", "", False)
                        EnablePlugin(_plugins, pluginName, "", "")
                    End If
                Case "Obo"
                    pluginInfo = _plugins.Where(Function(p) p.ListingClassName = "OM.Obo.TempList").FirstOrDefault
                    If Not pluginInfo Is Nothing Then
                        ' This case passes MoreDetails in the URL position and Not IsVisible as
                        ' the last argument. The plugin is only enabled when it is visible, while
                        ' its left-panel entry is added either way.
                        AddPluginToLeftPanel(pluginInfo, "Obo", plugin.MoreDetails, "", Not plugin.IsVisible)

                        If plugin.IsVisible Then
                            EnablePlugin(_plugins, pluginName, plugin.MoreDetails, "")
                        End If
                    End If
            End Select
            If newTabImage Is Nothing Then
                Return
            End If
            ' Handlers go on each child of the tab image rather than the image itself, so clicks
            ' and mouse-downs are caught where they land.
            For Each childControl As Control In newTabImage.Controls
                AddHandler childControl.Click, AddressOf ShowServerPlugin
                AddHandler childControl.MouseDown, AddressOf RefreshPlugin
            Next

            ' The Name must equal LocalName so the Find-by-name lookups in
            ' RemoveControlInPluginTools and GetControlFromPluginTools can locate the tab again.
            ' Its z-order after BringToFront decides its position among the other top-docked
            ' controls.
            newTabImage.Name = plugin.LocalName
            newTabImage.Dock = DockStyle.Top
            newTabImage.Visible = True
            pnlTools.Controls.Add(newTabImage)
            newTabImage.BringToFront()


        Catch ex As Exception
            Func.LogData(ex)
        Finally
            pnlTools.ResumeLayout()
        End Try
    End Sub

    Private Sub RemoveServerPlugins()
        Try
            ' Clears both the service registration and the panel controls for these four names.
            ' Drive, Mail and Obo are not in the list.
            Dim pluginNames As String() = {"OutputWall", "OutputDesk", "Task", "OutputTime"}
            For Each pluginName As String In pluginNames
                OM.Common.ServerPluginServices.RemoveServerPlugin(pluginName)
                RemoveServerPluginControls(pluginName)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub RemoveServerPluginControls(pluginName As String)
        Try
            ' Removes the plugin's control and its companion separator, named with a "Sep" suffix.
            ' For "Task" that is "Task" and "TaskSep".
            RemoveControlInPluginTools(pluginName)
            RemoveControlInPluginTools(String.Format("{0}Sep", pluginName))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ToggleServerPluginIcon(pluginName As String) Implements IPluginHost.ToggleServerPluginIcon
        Try
            'Get server plugin
            Dim serverPlugin As ServerPluginDetails = GetServerPluginByLocalPluginName(pluginName)
            ToggleServerPluginIcon(pluginName, serverPlugin)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ToggleServerPluginIcon(pluginName As String, serverPlugin As ServerPluginDetails)
        Try
            ' Existing controls are always removed first, so adding the icon again cannot leave
            ' duplicates. A visible plugin, or Obo even when hidden, is added back. Anything else,
            ' including Nothing details, is disabled.
            RemoveServerPluginControls(pluginName)

            If Not serverPlugin Is Nothing AndAlso (serverPlugin.IsVisible OrElse serverPlugin.LocalName = "Obo") Then
                AddServerPluginIcon(pluginName, serverPlugin)
            Else
                DisablePlugin(_plugins, pluginName)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RemoveControlInPluginTools(name As String)
        Try
            ' Find with False searches only the direct children of pnlTools, and if names are
            ' duplicated only the first match is used.
            Dim pbControl As Control = pnlTools.Controls.Find(name, False).FirstOrDefault
            If Not pbControl Is Nothing Then
                pnlTools.Controls.Remove(pbControl)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub BringToFrontControlInPluginTools(name As String) Implements IPluginHost.BringToFrontControlInPluginTools
        Try
            Dim pbControl As Control = pnlTools.Controls.Find(name, False).FirstOrDefault
            If Not pbControl Is Nothing Then
                pbControl.BringToFront()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetControlFromPluginTools(name As String) As Control Implements IPluginHost.GetControlFromPluginTools
        Try
            ' Returns Nothing when no control has the name, and also when an exception is caught.
            Return pnlTools.Controls.Find(name, False).FirstOrDefault
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Only hide the server plugin view.
    ''' </summary>
    Private Sub HideServerPluginView()
        ' SuspendLayout and ResumeLayout sit outside the Try, so layout resumes even after an
        ' exception is caught.
        SuspendLayout()
        Try
            If Not String.IsNullOrEmpty(_activePluginName) Then

                _activePluginName = String.Empty
            End If
        Catch ex As Exception
        End Try
        ResumeLayout()
    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Every call adds another subscription, so calling this twice would run each handler twice per
    ''' event.
    ''' </summary>
    Private Sub AddEventHandlers()
        Try
            AddHandler EventHandlers.SearchBoxFocus, AddressOf SearchBoxFocus
            AddHandler EventHandlers.SetWallNotificationCount, AddressOf OnWallNotificationCount
            AddHandler EventHandlers.FinishedDownloadFile, AddressOf OnFinishedDownloadFile
            AddHandler OM.Common.ServerPluginServices.OnServerPluginTopNotify, AddressOf AddServerPluginTopNotify
            AddHandler OM.Common.ServerPluginServices.OnServerPluginMessageNotification, AddressOf OnServerPluginMessageNotification

            AddHandler Template.OnThemeChange, AddressOf SetThemeColor
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SearchBoxFocus(isAlt As Boolean, isControl As Boolean, isShift As Boolean, keyCode As Keys)
        Try
            ' Only Ctrl+Shift+S is handled, and the Alt state is ignored. Away from the user form,
            ' the User icon is selected and that form is loaded before the search opens.
            If isControl Then
                If isShift Then
                    Select Case keyCode
                        Case Keys.S 'C & S
                            If Not IsUserForm() Then
                                Dim userIcon As Control = GetControlFromPluginTools("User")
                                If Not userIcon Is Nothing Then
                                    SetSelectedIcon(userIcon)
                                End If
                                LoadForms(3, True, False)
                            End If
                            ShowSearch("")
                    End Select
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnWallNotificationCount(wallArg As WallNotificationCountArgs)
        Try
            ' Marshals the wall count to the UI thread. The posted work logs its own failures.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     OnWallNotificationCountAsync(wallArg)
                                                 Catch ex As Exception
                                                     Func.LogData(ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnFinishedDownloadFile(m As OM.Packet.protocol.client.Message)
        Try
            ' A finished download goes through the normal message path with no sender.
            OnMessage(Nothing, m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblUsername_TextChanged(sender As Object, e As EventArgs) Handles lblUsername.TextChanged
        ' Refits the username label each time its text changes.
        AdjustUsernameSize()
    End Sub

    Private Sub OnServerPluginMessageNotification(message As String, key As String, pluginName As String)
        Try
            ' Same UI-thread marshalling as the wall count handler, passing the message, key and
            ' plugin name unchanged.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     OnServerPluginMessageNotificationAsync(message, key, pluginName)
                                                 Catch ex As Exception
                                                     Func.LogData(ex)
                                                 End Try
                                             End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Appearance - Color Change"
    Private Sub frmMain_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            'Draw Tab Color
            Dim backgroundRect = New Rectangle()
            ' The fill is inset one pixel on every side, leaving the edge unpainted. An 800×600
            ' form fills (1,1) with size 798×596.
            backgroundRect = New Rectangle(1, 1, Width - 2, Height - 2)
            Using backgroundBrush As New SolidBrush(LEFT_HEADER_COLOR)
                e.Graphics.FillRectangle(backgroundBrush, backgroundRect)
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Open Profile"
    Private Sub lblUsername_Click(sender As Object, e As EventArgs) Handles lblUsername.Click
        Try
            ' Opens properties for the signed-in user, found by ExClient.Client.UserId. If that
            ' user is not in UserCollection, nothing opens.
            Dim lu As LUser = UserCollection.GetUser(ExClient.Client.UserId)
            If Not lu Is Nothing Then
                Actions.OpenUserProperties(lu)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region


End Class
