' Handles the main window's sign-out and manual reconnect, saves its size according to which split
' panes are open, and keeps the server status label in step with the client connection state. It
' also implements the plugin host: icons live as named controls in pnlTools, and every lookup,
' count update or removal finds them again through Controls.Find on that name. Methods named
' Add…Notify post their work to the UI thread with BeginInvoke, while the Increase… methods run on
' the caller's thread and return the new count. ToggleServerPluginIcon always removes a plugin's
' controls before re-adding them, so an icon is never added twice.
Imports OM.ClientApp
Imports NHunspell
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Drawing.Drawing2D
Imports OM.Common.Func
Imports OM.Common
Imports OM.Plugin

Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

#Region "Common"

    Public Sub ApplicationSignout()
        Try
            Actions.SignoutOtherDevice(String.Empty)

            ' AndAlso short-circuits, so Authenticated and the timer are never read when _xClient
            ' is Nothing.
            If _xClient IsNot Nothing AndAlso _xClient.Authenticated AndAlso SystemIdleTimer.IsTimerRunning Then
                ToDoIntervalTask.Add("DELAYAPPLICATIONSIGNOUT", AddressOf DelayApplicationSignout, 1)
            Else
                DelayApplicationSignout()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The teardown is posted with BeginInvoke so it runs on the form's thread whichever thread
    ''' calls it. The call returns at once, so an exception raised inside the lambda is not caught
    ''' by this Try.
    ''' </summary>
    Public Sub DelayApplicationSignout()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ' Order matters: the timer stops and the label is
                                                 ' tagged before the client closes, and Signoff runs
                                                 ' last.
                                                 EndTimer()
                                                 lblServer.Tag = "S"
                                                 If _xClient IsNot Nothing Then _xClient.Close()
                                                 Signoff()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always returns an empty string; no tab text is read here.
    ''' </summary>
    Public Function GetActiveTabText() As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Public Function IsActiveTabIsNotChat() As Boolean
        Return False
    End Function
#End Region

#Region "FormResize"
    ''' <summary>
    ''' The cases are tried in order, and at most one size is saved. With a chat tab and
    ''' stcMain.Panel2 open, the default view size is saved. With both stcMain and stcCenter Panel2
    ''' collapsed, the plain window size is saved. With only stcMain.Panel2 collapsed, the size with
    ''' right panel is saved. With no tab and stcMain.Panel2 open, nothing is saved.
    ''' </summary>
    Private Sub frmMain_ResizeEnd(sender As System.Object, e As System.EventArgs) Handles Me.ResizeEnd
        Try
            If ICHAT_TABS IsNot Nothing AndAlso ICHAT_TABS.IsTabExists AndAlso Not stcMain.Panel2Collapsed Then
                Actions.SaveDefaultViewSize(Me.Width, Me.Height, Me.Location)
            ElseIf stcMain.Panel2Collapsed AndAlso stcCenter.Panel2Collapsed Then
                Actions.SaveWindowSize(Me.Width, Me.Height, Me.Location)
            ElseIf stcMain.Panel2Collapsed AndAlso Not stcCenter.Panel2Collapsed Then
                Actions.SaveWindowSizewithRightPanel(Me.Width, Me.Height, Me.Location)
            End If

            ' With Panel1 fixed, the SplitContainer keeps Panel1's width on later resizes, and
            ' only Panel2 grows or shrinks.
            If Not stcMain.Panel2Collapsed AndAlso Not stcMain.FixedPanel = FixedPanel.Panel1 Then
                stcMain.FixedPanel = FixedPanel.Panel1
            End If

            ' Marks the resize that just ended as finished.
            _isResizeStarted = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when a main form exists, the user form is active and the client is not
    ''' authenticated. The success IP index is reset before any reconnect. For states other than
    ''' signed out, disconnected or handshake failed, such as Connecting, a live connection is first
    ''' aborted, and Reconnect is posted so it runs after this handler returns.
    ''' </summary>
    Private Sub lblServer_Click(sender As Object, e As EventArgs) Handles lblServer.Click
        Try
            LogData("lblServer_Click-_xClient.Authenticated: " & _xClient.Authenticated & ", _xClient.XmppConnectionState: " & _xClient.XmppConnectionState & ", _xClient.HasConnection: " & _xClient.HasConnection() & ", Server: " & _xClient.ServerIP & ", Port: " & _xClient.ServerPort)

            If CURRENTMAIN_FORM IsNot Nothing AndAlso IsUserForm() AndAlso Not _xClient.Authenticated Then
                If _xClient Is Nothing Then Exit Sub
                _xClient.ResetSuccessIpIndex()

                Select Case _xClient.XmppConnectionState
                    Case OM.Client.ConnectionState.SignedOut, OM.Client.ConnectionState.Disconnected, OM.Client.ConnectionState.HandShakeFailed
                        Reconnect()
                    Case Else
                        LogData("lblServer_Click-XmppConnectionState:" & _xClient.XmppConnectionState & ", _xClient.HasConnection: " & _xClient.HasConnection)

                        If _xClient.HasConnection Then
                            _xClient.AbortStalledConnect("manual reconnect")
                            Me.BeginInvoke(New MethodInvoker(AddressOf Reconnect))
                        Else
                            Reconnect()
                        End If
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The counter, username tag, retry icon and IsReconnection flag are all set before Connect, so
    ''' they are already in place when connecting starts.
    ''' </summary>
    Private Sub Reconnect()
        Try
            ServerReconnecting = 0
            lblUsername.Tag = 10
            ShowRetryIcon(True)
            _xClient.IsReconnection = True
            _xClient.Connect()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmMain_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        Try
            ' The location check is skipped while minimized, because Windows reports a minimized
            ' form at off-screen coordinates.
            If Me.Visible AndAlso Not Me.WindowState = FormWindowState.Minimized Then
                CheckWindowLocation()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Caps the maximum size at the working area of the screen the form is on. The monitor-changed
    ''' event is raised only when that size actually changes, and only in the default view.
    ''' </summary>
    Private Sub SetMaxSize()
        Try
            Dim screenBounds = SystemScreenWorkingAreaSize(Me)
            If Me.MaximumSize <> screenBounds Then
                Me.MaximumSize = screenBounds

                If DEFAULTVIEW Then
                    EventHandlers.RaiseMonitorChanged(screenBounds)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSignoutStatus_Click(sender As Object, e As EventArgs) Handles mnuSignoutStatus.Click
        ApplicationSignout()
    End Sub

    ''' <summary>
    ''' Restores a minimized window to maximized when lblMax.Tag is "Max" and to normal otherwise.
    ''' OnWindowStateChanged runs before the state is applied, and nothing happens unless the form
    ''' is minimized.
    ''' </summary>
    Public Sub ChangeMinimizedWindowState()
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                If lblMax.Tag = "Max" Then
                    OnWindowStateChanged(FormWindowState.Maximized)
                    Me.WindowState = FormWindowState.Maximized
                Else
                    OnWindowStateChanged(FormWindowState.Normal)
                    Me.WindowState = FormWindowState.Normal
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DisposeChatDetailPanel()
        Try
            ' The panel is taken out of stcMain.Panel2 before Dispose, so the container no longer
            ' holds a disposed child.
            If pnlChatDetail IsNot Nothing Then
                stcMain.Panel2.Controls.Remove(pnlChatDetail)
                pnlChatDetail.Dispose()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Connection"
    Private Sub lblServer_MouseHover(sender As Object, e As EventArgs) Handles lblServer.MouseHover
        Try
            ' The server IP is shown as a tooltip only once authenticated.
            If _xClient.Authenticated Then ToolTip1.SetToolTip(lblServer, _xClient.ServerIP)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub PicRetryIcon_MouseHover(sender As Object, e As EventArgs) Handles PicRetryIcon.MouseHover
        Try
            ToolTip1.SetToolTip(PicRetryIcon, _xClient.ServerIP)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On the login form with its server IP panel showing, the label is simply hidden, except for
    ''' HandShakeFailed, which falls through and is drawn. The cursor is reset to Default first, so
    ''' only the disconnected states, outside the login form, get the hand cursor that invites the
    ''' reconnect click. The label is made visible only when neither it nor the retry icon is
    ''' showing.
    ''' </summary>
    Public Sub ChangeServerImage(connState As OM.Client.ConnectionState)
        Try
            If IsLoginForm() AndAlso CType(CURRENTMAIN_FORM, frmLogin).pnlServerIP.Visible AndAlso Not connState = OM.Client.ConnectionState.HandShakeFailed Then
                If lblServer.Visible Then lblServer.Visible = False
                Exit Sub
            End If

            lblServer.Cursor = Cursors.Default : If Not lblServer.Visible AndAlso Not PicRetryIcon.Visible Then lblServer.Visible = True

            Select Case connState
                Case OM.Client.ConnectionState.SignedOut, OM.Client.ConnectionState.Disconnected
                    If Not IsLoginForm() Then lblServer.Cursor = Cursors.Hand
                    lblServer.Image = My.Resources.ls_disconnect_1
                Case OM.Client.ConnectionState.Connected
                    ' A connected peer client gets the peer image instead of the connect image.
                    If Not _xClient.IsPeerClient Then lblServer.Image = My.Resources.ls_connect_1 Else lblServer.Image = My.Resources.peer_server
                Case OM.Client.ConnectionState.Authenticating
                    lblServer.Image = My.Resources.ls_s
                Case OM.Client.ConnectionState.HandShakeFailed
                    ' HandShakeFailed sets the image but then hides the label.
                    lblServer.Image = My.Resources.ls_s : lblServer.Visible = False
                ' Connecting leaves the current image unchanged.
                Case OM.Client.ConnectionState.Connecting
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the horizontal DPI from the form's Graphics. Only 120, 144 and 192 map to their own
    ''' values; 96 and any other reading, such as 168, become DPI_96.
    ''' </summary>
    Private Sub SetCurrentDPI()
        Try
            Dim CurrentDPI As Integer = 0
            Using ImGraphic As Graphics = Me.CreateGraphics
                CurrentDPI = CInt(ImGraphic.DpiX)
            End Using

            Select Case CurrentDPI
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
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Plugins"
    Public Sub AddWallPostNotify(count As Short) Implements IPluginHost.AddWallPostNotify
        Try
            ' A wall notice is a bottom notify for the "OutputWall" icon; exceptions are
            ' swallowed.
            AddSeverPluginBottomNotify("OutputWall", count)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marshalled to the UI thread. The count is set only when the found control's exact type is
    ''' PluginImage, since GetType.Equals excludes subclasses. The tools box is shown even when no
    ''' such control exists.
    ''' </summary>
    Public Sub AddSeverPluginBottomNotify(pluginName As String, count As Short) Implements IPluginHost.AddSeverPluginBottomNotify
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     ''Get Plugin
                                                     Dim returnPlugin As Control = GetControlFromPluginTools(pluginName)
                                                     If returnPlugin IsNot Nothing Then
                                                         If returnPlugin.GetType.Equals(GetType(PluginImage)) Then
                                                             ''Set notification count
                                                             CType(returnPlugin, PluginImage).SetBottomCount(count)
                                                         End If
                                                     End If

                                                     '''Show Plugin Box
                                                     ShowToolsBox(True)
                                                 Catch ex As Exception
                                                 End Try
                                             End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread, unlike the Add…Notify methods. With no "OutputWall" PluginImage
    ''' the input count comes back unchanged. If an exception is swallowed, the function falls
    ''' through and returns 0, the default Short.
    ''' </summary>
    Public Function IncreaseWallPostNotifyCount(count As Short) As Short Implements IPluginHost.IncreaseWallPostNotifyCount
        Try
            Dim outCount As Short = count
            Dim returnPlugin As Control = GetControlFromPluginTools("OutputWall")
            If returnPlugin IsNot Nothing Then
                If returnPlugin.GetType.Equals(GetType(PluginImage)) Then
                    outCount = CType(returnPlugin, PluginImage).IncreaseBottomCount(outCount)
                End If
            End If

            '''Show Plugin Box
            ShowToolsBox(True)

            Return outCount
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as the wall version, but for any plugin name and the top count.
    ''' </summary>
    Public Function IncreaseServerPluginTopNotifyCount(pluginName As String, count As Short) As Short Implements IPluginHost.IncreaseServerPluginTopNotifyCount
        Try
            Dim outCount As Short = count
            ''Get Plugin
            Dim returnPlugin As Control = GetControlFromPluginTools(pluginName)
            If returnPlugin IsNot Nothing Then
                If returnPlugin.GetType.Equals(GetType(PluginImage)) Then
                    outCount = CType(returnPlugin, PluginImage).IncreaseTopCount(outCount)
                End If
            End If

            '''Show Plugin Box
            ShowToolsBox(True)

            Return outCount
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Also wired to ServerPluginServices.OnServerPluginTopNotify in AddEventHandlers, so it may be
    ''' called off the UI thread; BeginInvoke marshals the control access.
    ''' </summary>
    Public Sub AddServerPluginTopNotify(pluginName As String, count As Short) Implements IPluginHost.AddServerPluginTopNotify
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Try
                                                     ''Get Plugin
                                                     Dim returnPlugin As Control = GetControlFromPluginTools(pluginName)
                                                     If returnPlugin IsNot Nothing Then
                                                         If returnPlugin.GetType.Equals(GetType(PluginImage)) Then
                                                             ''Set notification count
                                                             CType(returnPlugin, PluginImage).SetTopCount(count)
                                                         End If
                                                     End If

                                                     '''Show Plugin Box
                                                     ShowToolsBox(True)
                                                 Catch ex As Exception
                                                 End Try
                                             End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Layout is suspended for the whole method and resumed in Finally, so every Exit Sub path
    ''' still resumes it. The plugin is late-bound: LocalName, URL, MoreDetails and IsVisible are
    ''' resolved at run time. Only "OutputWall" creates a control in pnlTools. Each other known name
    ''' looks up its PluginInfo by ListingClassName and, if found, adds it to the left panel and
    ''' enables it. Unknown names exit without change.
    ''' </summary>
    Public Sub AddServerPluginIcon(pluginName As String, plugin As Object) Implements IPluginHost.AddServerPluginIcon
        pnlTools.SuspendLayout()

        Try
            Dim pi As PluginInfo = Nothing
            Dim returnPlugin As PluginImage = Nothing

            Select Case plugin.LocalName
                Case "OutputWall"
                    returnPlugin = New PluginImage(My.Resources.wall_unsel_light, My.Resources.wall_unsel, My.Resources.wall_sel, Nothing, Nothing, Nothing, "OutputWall")
                Case "OutputDesk"
                    pi = _plugins.Where(Function(p) p.ListingClassName = "OM.Desk.Main").FirstOrDefault
                    If pi IsNot Nothing Then
                        ' The desk details string is the appear-offline bit, followed by "||" and
                        ' MoreDetails when present. For bit b and details d the result is "b||d";
                        ' with no details it is just b.
                        Dim isAppearOfflineString As String = CBit(CBoolean(plugin.IsAppearOffline))
                        Dim moreDetailsString As String = isAppearOfflineString
                        If Not String.IsNullOrEmpty(plugin.MoreDetails) Then
                            moreDetailsString = $"{isAppearOfflineString}||{plugin.MoreDetails}"
                        End If

                        ' Desk passes the combined string to both calls. Task, OutputTime and
                        ' Drive pass "" to the left panel but MoreDetails to EnablePlugin.
                        AddPluginToLeftPanel(pi, "OutputDesk", plugin.URL, moreDetailsString, False)
                        ServerPluginServices.EnablePlugin(_plugins, pluginName, plugin.URL, moreDetailsString)
                    End If
                Case "Task"
                    pi = _plugins.Where(Function(p) p.ListingClassName = "OM.Task.TaskList").FirstOrDefault
                    If pi IsNot Nothing Then
                        AddPluginToLeftPanel(pi, "Task", plugin.URL, "", False)
                        ServerPluginServices.EnablePlugin(_plugins, pluginName, plugin.URL, plugin.MoreDetails)
                    End If
                Case "OutputTime"
                    pi = _plugins.Where(Function(p) p.ListingClassName = "OM.OutputTime.Main").FirstOrDefault
                    If pi IsNot Nothing Then
                        AddPluginToLeftPanel(pi, "OutputTime", plugin.URL, "", False)
                        ServerPluginServices.EnablePlugin(_plugins, pluginName, plugin.URL, plugin.MoreDetails)
                    End If
                Case "Drive"
                    pi = _plugins.Where(Function(p) p.ListingClassName = "OM.Drive.DriveFilesList").FirstOrDefault
                    If pi IsNot Nothing Then
                        AddPluginToLeftPanel(pi, "Drive", plugin.URL, "", False)
                        ServerPluginServices.EnablePlugin(_plugins, pluginName, plugin.URL, plugin.MoreDetails)
                    End If
                Case "Mail"
                    pi = _plugins.Where(Function(p) p.ListingClassName = "OM.Mail.frmMail").FirstOrDefault
                    If pi IsNot Nothing Then
                        AddPluginToLeftPanel(pi, "Mail", "", "", False)
                        ServerPluginServices.EnablePlugin(_plugins, pluginName, "", "")
                    End If
                Case "Obo"
                    pi = _plugins.Where(Function(p) p.ListingClassName = "BELREDOR.Obo.TempList").FirstOrDefault
                    If pi IsNot Nothing Then
                        ' Obo passes MoreDetails where the others pass a URL, and is enabled only
                        ' when visible. It is still added to the left panel when hidden, with the
                        ' last argument set to True.
                        AddPluginToLeftPanel(pi, "Obo", plugin.MoreDetails, "", Not plugin.IsVisible)
                        If plugin.IsVisible Then
                            ServerPluginServices.EnablePlugin(_plugins, pluginName, plugin.MoreDetails, "")
                        End If
                    End If
                Case Else
                    Exit Sub
            End Select

            ' Only the "OutputWall" case has created a control, so every other case ends here.
            If returnPlugin Is Nothing Then Exit Sub

            ' Handlers go on each child control, not on the PluginImage itself, so clicks on its
            ' parts reach ShowServerPlugin and RefreshPlugin.
            For Each ctrl As Control In returnPlugin.Controls
                AddHandler ctrl.Click, AddressOf ShowServerPlugin
                AddHandler ctrl.MouseDown, AddressOf RefreshPlugin
            Next

            ' The Name must equal LocalName, because Controls.Find looks controls up by that name.
            returnPlugin.Name = plugin.LocalName
            returnPlugin.Dock = DockStyle.Top
            returnPlugin.Visible = True

            pnlTools.Controls.Add(returnPlugin)
            returnPlugin.BringToFront()
        Catch ex As Exception
            LogData(ex)
        Finally
            pnlTools.ResumeLayout()
        End Try
    End Sub

    Private Sub RemoveServerPlugins()
        Try
            ' Exactly four names are cleared here; Mail, Drive and Obo are left in place.
            Dim pluginNames() = {"OutputWall", "OutputDesk", "Task", "OutputTime"}
            For Each pluginName In pluginNames
                'Remove ServerPlugin
                ServerPluginServices.RemoveServerPlugin(pluginName)

                'Remove control in tool panel
                RemoveServerPluginControls(pluginName)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the icon and its companion separator, for example "OutputWall" and "OutputWallSep".
    ''' Names that are not present are ignored.
    ''' </summary>
    Public Sub RemoveServerPluginControls(pluginName As String) Implements IPluginHost.RemoveServerPluginControls
        Try
            RemoveControlInPluginTools(pluginName)
            RemoveControlInPluginTools(String.Format("{0}Sep", pluginName))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ToggleServerPluginIcon(pluginName As String) Implements IPluginHost.ToggleServerPluginIcon
        Try
            ' Looks up the server plugin by its local name and hands it to the overload, which
            ' also handles a Nothing result.
            Dim serverPlugin = ServerPluginServices.GetServerPluginByLocalPluginName(pluginName)
            ToggleServerPluginIcon(pluginName, serverPlugin)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Existing controls are always removed first, so re-adding cannot duplicate them. The icon is
    ''' re-added when the plugin exists and is visible, or when it is "Obo" at any visibility. A
    ''' missing or hidden plugin is disabled in _plugins.
    ''' </summary>
    Public Sub ToggleServerPluginIcon(pluginName As String, serverPlugin As Object) Implements IPluginHost.ToggleServerPluginIcon
        Try
            ' Remove this control
            RemoveServerPluginControls(pluginName)

            If serverPlugin IsNot Nothing AndAlso (serverPlugin.IsVisible OrElse serverPlugin.LocalName = "Obo") Then
                AddServerPluginIcon(pluginName, serverPlugin)
            Else
                ServerPluginServices.DisablePlugin(_plugins, pluginName)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RemoveControlInPluginTools(name As String)
        Try
            ' With searchAllChildren False, Find matches only direct children of pnlTools; if
            ' several share the name, the first is used.
            Dim ctrl As Control = pnlTools.Controls.Find(name, False).FirstOrDefault
            If ctrl IsNot Nothing Then
                pnlTools.Controls.Remove(ctrl)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub BringToFrontControlInPluginTools(name As String) Implements IPluginHost.BringToFrontControlInPluginTools
        Try
            Dim ctrl As Control = pnlTools.Controls.Find(name, False).FirstOrDefault
            If ctrl IsNot Nothing Then
                ctrl.BringToFront()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetControlFromPluginTools(name As String) As Control Implements IPluginHost.GetControlFromPluginTools
        Try
            ' Returns Nothing when no control matches, or when an exception is swallowed.
            Return pnlTools.Controls.Find(name, False).FirstOrDefault
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Only clears _activePluginName. Layout suspend and resume sit outside the Try, so
    ''' ResumeLayout always runs.
    ''' </summary>
    Private Sub HideServerPluginView()
        Me.SuspendLayout()

        Try
            If Not String.IsNullOrEmpty(_activePluginName) Then _activePluginName = String.Empty
        Catch ex As Exception
        End Try

        Me.ResumeLayout()
    End Sub

#End Region

#Region "EventHandlers"
    ''' <summary>
    ''' AddHandler subscriptions accumulate, so each call of this method adds another handler to
    ''' every one of these events.
    ''' </summary>
    Private Sub AddEventHandlers()
        Try
            AddHandler EventHandlers.SearchBoxFocus, AddressOf SearchBoxFocus
            AddHandler EventHandlers.SetWallNotificationCount, AddressOf OnWallNotificationCount
            AddHandler EventHandlers.FinishedDownloadFile, AddressOf OnFinishedDownloadFile
            AddHandler ServerPluginServices.OnServerPluginTopNotify, AddressOf AddServerPluginTopNotify
            AddHandler ServerPluginServices.OnServerPluginMessageNotification, AddressOf OnServerPluginMessageNotification
            AddHandler Template.OnThemeChange, AddressOf SetThemeColor
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only Ctrl+Shift+S is handled, and isAlt is not checked. Off the user form, the "User" icon
    ''' is selected when present and the user form is loaded. Search opens with empty text in both
    ''' cases.
    ''' </summary>
    Private Sub SearchBoxFocus(isAlt As Boolean, isControl As Boolean, isShift As Boolean, keyCode As Keys)
        Try
            If isControl Then
                If isShift Then
                    Select Case keyCode
                        Case Keys.S
                            'Load User
                            If Not IsUserForm() Then
                                Dim uControl = GetControlFromPluginTools("User")
                                If uControl IsNot Nothing Then SetSelectedIcon(uControl)
                                LoadForms(FrmType.User, True, False)
                            End If

                            ShowSearch("")
                    End Select
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
End Class
