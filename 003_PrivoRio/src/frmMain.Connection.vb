Imports OM.Client
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin

''' <summary>
''' The chat client's events, sign-in and sign-out, the reconnect watchdog and the screens shown in
''' the main window (LoadForms).
''' </summary>
Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

    ''' <summary>When the connection state last changed; read by the reconnect watchdog.</summary>
    Private _lastConnectionStateTime As Date = Now
    Private _lastConnectionState As ConnectionState = ConnectionState.Closed

#Region "Client events"

    ''' <summary>
    ''' Raised on the client's thread; the form is updated on its own thread.
    ''' </summary>
    Private Sub OnServerStatusChange(sender As Object, state As ConnectionState, details As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() ServerStatusChanged(state, details)))
        Catch ex As Exception
            LogData("OnServerStatusChange", ex)
        End Try
    End Sub

    Private Sub ServerStatusChanged(state As ConnectionState, details As String)
        Try
            _lastConnectionState = state
            _lastConnectionStateTime = Now
            ChangeServerImage(state)
            Select Case state
                Case ConnectionState.Connecting, ConnectionState.Initiating
                    If IsLoginForm() Then _frmlogin.ChangeStatus(ChangeLanguageForText("Connecting") & "...")
                Case ConnectionState.Authenticating
                    If IsLoginForm() Then _frmlogin.ChangeStatus(ChangeLanguageForText("Authenticating") & "...")
                Case ConnectionState.Disconnected, ConnectionState.HandShakeFailed, ConnectionState.NoNetworkAccess, ConnectionState.Closed, ConnectionState.SignedOut, ConnectionState.Retry
                    If IsLoginForm() Then
                        _frmlogin.EnableControls(True, details, Not String.IsNullOrEmpty(details))
                    ElseIf Not lblServer.Tag = "S" Then
                        ' Lost while signed in: the contact list stays and the retry icon offers a
                        ' reconnect (the watchdog also retries).
                        ShowRetryIcon(True)
                    End If
            End Select
        Catch ex As Exception
            LogData("ServerStatusChanged", ex)
        End Try
    End Sub

    Private Sub OnStreamStart()
        _lastConnectionStateTime = Now
    End Sub

    Private Sub OnStreamEnd()
        _lastConnectionStateTime = Now
    End Sub

    Private Sub OnStreamElement()
        _lastConnectionStateTime = Now
    End Sub

    Private Sub OnRosterStart()
        Try
            _xClient.IsRosterEnd = False
        Catch ex As Exception
            LogData("OnRosterStart", ex)
        End Try
    End Sub

    ''' <summary>The whole roster (result or push) as one IQ; Actions.ProcessRoster fills the list.</summary>
    Private Sub OnRoster(sender As Object, roster As IQ)
        Try
            BeginInvoke(New MethodInvoker(Sub() Actions.ProcessRoster(_xClient, roster)))
        Catch ex As Exception
            LogData("OnRoster", ex)
        End Try
    End Sub

    ''' <summary>Items arrive inside the roster IQ handled by OnRoster, so one item needs no work here.</summary>
    Private Sub OnRosterItem()
    End Sub

    ''' <summary>The roster is in: the list is sorted and the own presence goes out.</summary>
    Private Sub OnRosterEnd()
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              frmUsers.SortGrid()
                                              Actions.SendPresence()
                                          End Sub))
        Catch ex As Exception
            LogData("OnRosterEnd", ex)
        End Try
    End Sub

    Public Sub OnPresence(sender As Object, pres As Presence)
        Try
            BeginInvoke(New MethodInvoker(Sub() Actions.ProcessPresence(_xClient, pres)))
        Catch ex As Exception
            LogData("OnPresence", ex)
        End Try
    End Sub

    Public Sub OnIq(sender As Object, iq As IQ)
        Try
            BeginInvoke(New MethodInvoker(Sub() Actions.ProcessIQ(_xClient, iq)))
        Catch ex As Exception
            LogData("OnIq", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Messages for plug-ins and helpers go through MessageGrabber; the rest is handled as chat.
    ''' </summary>
    Public Sub OnMessage(sender As Object, msg As Message)
        Try
            BeginInvoke(New MethodInvoker(Sub() ProcessMessage(msg)))
        Catch ex As Exception
            LogData("OnMessage", ex)
        End Try
    End Sub

    Private Sub ProcessMessage(msg As Message)
        Try
            Actions.ProcessMessage(_xClient, msg)
        Catch ex As Exception
            LogData("ProcessMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The server refused the sign-in ("failure": its text goes to the login screen) or asks for the
    ''' code it sent by email ("challenge": the code step of the login screen opens).
    ''' </summary>
    Private Sub OnAuthError(sender As Object, e As Element)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              If Not IsLoginForm() Then LoadForms(FrmType.Login, True, False)
                                              If e IsNot Nothing AndAlso e.TagName = "challenge" Then
                                                  _frmlogin.EnableAuthenticateCode(e.Value, _xClient.Username)
                                              Else
                                                  Dim reason As String = If(e Is Nothing, String.Empty, e.GetTag("text"))
                                                  _frmlogin.EnableControls(True, ChangeLanguageForText(reason), True)
                                              End If
                                          End Sub))
        Catch ex As Exception
            LogData("OnAuthError", ex)
        End Try
    End Sub

    Private Sub OnLogin()
        Try
            BeginInvoke(New MethodInvoker(AddressOf LoginSucceeded))
        Catch ex As Exception
            LogData("OnLogin", ex)
        End Try
    End Sub

    ''' <summary>
    ''' After the server accepted the sign-in: credentials are remembered when asked, the local
    ''' databases are opened, the plug-ins get their paths and the contact list is shown.
    ''' </summary>
    Private Sub LoginSucceeded()
        Try
            ExClient.Signout = False
            ' The authentication code is asked once a sign-in: a reconnect signs in again without it.
            _xClient.NeedTwoWayAuthentication = False
            lblServer.Tag = String.Empty
            ShowRetryIcon(False)
            Dim lastUser = CStr(RegistryHelper.GetValue(RegistrySection.Security, RegistryKeyword.LinkserverUsername))
            RegistryHelper.SetValue(RegistrySection.Security, RegistryKeyword.LinkserverUsername, _xClient.Username)
            RegistryHelper.SaveKeepMeSignedIn(_xClient.IsKeepMeSignedIn)
            If _xClient.IsKeepMeSignedIn AndAlso Not String.IsNullOrEmpty(_xClient.Password) Then
                RegistryHelper.SetValue(RegistrySection.Security, RegistryKeyword.LinkserverPassword, Func.Encrypt(_xClient.Password, "PASSWORD_KEY_PLACEHOLDER"))
            ElseIf Not _xClient.IsKeepMeSignedIn Then
                RegistryHelper.SetValue(RegistrySection.Security, RegistryKeyword.LinkserverPassword, String.Empty)
            End If

            ' A new session: the queues for work that waits on the roster, and the recent list.
            ToDoTask.Init()
            RecentCollection.Init()
            ApplyClientSettings(_xClient.LoginDetails)
            OpenDBConnection()
            ' The saved custom statuses, whose reply and chat-window rule an arriving chat meets.
            CustomStatusHelper.Init()
            ' The local custom groups are the last user's: another user gets his own from the server.
            If Not String.Equals(lastUser, _xClient.Username, StringComparison.OrdinalIgnoreCase) Then
                OMDB.DeleteCustomGroup(OMDB.GetCustomGroups().Select(Function(g) g.ServerCustomGroupID))
                CustomGroupHelper.RequestCustomGroups(String.Empty, True)
            End If
            Actions.LoadDefaultMainOptions()
            ' The login screen leaves the designer's chat pane open: it shows only with chat tabs.
            ChangeDefaultView()
            OpenChatForsmileyLoading()
            SetDBPathToPlugins()
            ' The plug-ins' later start-up work (their syncs; then the preferences sync) runs on the UI thread once the sign-in has settled.
            ToDoIntervalTask.Add("DELAYEXECUTE", Sub() BeginInvoke(New MethodInvoker(AddressOf PluginsDelayExecute)), 5)
            ToDoIntervalTask.Add("MOREDELAYEXECUTE", Sub() BeginInvoke(New MethodInvoker(AddressOf PluginsMoreDelayExecute)), 10)
            ToDoIntervalTask.Add("LONGDELAYEXECUTE", Sub() BeginInvoke(New MethodInvoker(AddressOf PluginsLongDelayExecute)), 60)
            APPLICATION_FIRST_LOAD = False
            LoadForms(FrmType.User, True, False)
            CURRENTMAIN_FORM = frmUsers
            SetCurrentUserName(_xClient.Displayname)
            ChangeStatus(_xClient.UserStatus)
            lblPersonalmsg.Text = If(String.IsNullOrEmpty(_xClient.PersonalMessage), ChangeLanguageForText("Enter Personal Message"), _xClient.PersonalMessage)
            _xClient.RequestRoster(False)
            PluginServices.OpenStandAlonePlugins()
            StatusNotificationHelper.Init()
            SystemIdleTimer.Start()
        Catch ex As Exception
            LogData("LoginSucceeded", ex)
        End Try
    End Sub

#End Region

#Region "Sign out, watchdog"

    ''' <summary>
    ''' Back to the login screen after a sign-out; the saved password is forgotten so the login
    ''' screen does not sign in again by itself.
    ''' </summary>
    Public Sub Signoff()
        Try
            ExClient.Signout = True
            lblServer.Tag = "S"
            EndTimer()
            SystemIdleTimer.Stop()
            RegistryHelper.SetValue(RegistrySection.Security, RegistryKeyword.LinkserverPassword, String.Empty)
            UserServices.RaiseEvent_OnSignOff(UserServices.GetCurrentUser())
            If _xClient IsNot Nothing AndAlso _xClient.HasConnection() Then _xClient.Close()
            If _xClient IsNot Nothing Then _xClient.Displayname = String.Empty
            ShowRetryIcon(False)
            lblUsername.Text = String.Empty
            ' The next sign-in's roster fills the list again, and its presences tell who is online.
            frmUsers.ClearUsers()
            For Each u In OM.User.UserCollection.GetAllUsers()
                u.UserStatus = OM.User.UserStatus.Offline
            Next
            ResetToDefault()
            LoadForms(FrmType.Login, True, False)
            ' Cleared once the login screen has the focus: the personal message box, losing it, writes its text back.
            lblPersonalmsg.Text = ChangeLanguageForText(Constants.PERSONAL_MESSAGE)
            ChangeServerImage(ConnectionState.SignedOut)
        Catch ex As Exception
            LogData("Signoff", ex)
        End Try
    End Sub

    ''' <summary>Stops the main window's status timers.</summary>
    Public Sub EndTimer()
        Try
            For Each t In {_timer, _fullStatusTimer}
                If t IsNot Nothing Then t.Enabled = False
            Next
        Catch ex As Exception
            LogData("EndTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every WATCHDOG_INTERVAL_MS: a client that was signed in and has stayed disconnected for
    ''' WATCHDOG_IDLE_SECONDS reconnects; one stuck connecting for WATCHDOG_STALLED_SECONDS is
    ''' aborted and reconnects. A sign-out by the user ("S") is left alone.
    ''' </summary>
    Private Sub StartReconnectWatchdog()
        Try
            If _reconnectWatchdog IsNot Nothing Then Exit Sub
            _reconnectWatchdog = New System.Windows.Forms.Timer With {.Interval = WATCHDOG_INTERVAL_MS}
            AddHandler _reconnectWatchdog.Tick, AddressOf ReconnectWatchdogTick
            _reconnectWatchdog.Start()
        Catch ex As Exception
            LogData("StartReconnectWatchdog", ex)
        End Try
    End Sub

    Private Sub ReconnectWatchdogTick(sender As Object, e As EventArgs)
        Try
            If _xClient Is Nothing OrElse _xClient.Authenticated OrElse lblServer.Tag = "S" OrElse IsLoginForm() Then Exit Sub
            Dim seconds = (Now - _lastConnectionStateTime).TotalSeconds
            Select Case _lastConnectionState
                Case ConnectionState.Disconnected, ConnectionState.Closed, ConnectionState.NoNetworkAccess, ConnectionState.HandShakeFailed
                    If seconds >= WATCHDOG_IDLE_SECONDS Then Reconnect()
                Case ConnectionState.Connecting, ConnectionState.Initiating, ConnectionState.Authenticating
                    If seconds >= WATCHDOG_STALLED_SECONDS Then
                        _xClient.AbortStalledConnect("watchdog")
                        Reconnect()
                    End If
            End Select
        Catch ex As Exception
            LogData("ReconnectWatchdogTick", ex)
        End Try
    End Sub

    Public Sub ShowRetryIcon(isShow As Boolean)
        Try
            PicRetryIcon.Visible = isShow
            lblServer.Visible = Not isShow
        Catch ex As Exception
            LogData("ShowRetryIcon", ex)
        End Try
    End Sub

    Public Sub SetCurrentUserName(name As String)
        Try
            lblUsername.Text = name
            AdjustUsernameSize()
        Catch ex As Exception
            LogData("SetCurrentUserName", ex)
        End Try
    End Sub

    ''' <summary>Shrinks the user name font until the name fits its label.</summary>
    Private Sub AdjustUsernameSize()
        Try
            Dim size As Single = 12
            Using g = lblUsername.CreateGraphics()
                Do While size > 8 AndAlso g.MeasureString(lblUsername.Text, New Font(lblUsername.Font.FontFamily, size, FontStyle.Bold)).Width > lblUsername.Width
                    size -= 0.5F
                Loop
            End Using
            lblUsername.Font = New Font(lblUsername.Font.FontFamily, size, FontStyle.Bold)
        Catch ex As Exception
            LogData("AdjustUsernameSize", ex)
        End Try
    End Sub

    ''' <summary>The main window as before any sign-in: no open chat, no right pane, collapsed size.</summary>
    Private Sub ResetToDefault()
        Try
            stcMain.Panel2Collapsed = True
            stcCenter.Panel2Collapsed = True
            If txtSearch.Visible Then HideSearch(False, True, False, False)
            MinimumSize = GetMinSizeForCollapsed()
            Size = GetMinSizeForCollapsed()
        Catch ex As Exception
            LogData("ResetToDefault", ex)
        End Try
    End Sub

#End Region

#Region "Status"

    ''' <summary>Shows the status the client holds now (the own presence came back, the personal message changed).</summary>
    Public Sub ChangeStatus()
        ChangeStatus(_xClient.UserStatus)
    End Sub

    ''' <summary>Shows the user's own status under the name.</summary>
    Public Sub ChangeStatus(status As ShowType)
        Try
            Select Case status
                Case ShowType.away
                    lblStatus.Text = mnuIdle.Text
                Case ShowType.xa
                    lblStatus.Text = mnuSteppedOut.Text
                Case ShowType.Lunch
                    lblStatus.Text = mnuLunch.Text
                Case ShowType.Meeting
                    lblStatus.Text = mnuMeeting.Text
                Case ShowType.dnd
                    lblStatus.Text = mnuBusy.Text
                Case Else
                    lblStatus.Text = mnuOnline.Text
            End Select
        Catch ex As Exception
            LogData("ChangeStatus", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A status chosen from the status menu or the tray: sent to everyone as presence (Stepped
    ''' Out goes as "extended away", Lunch and Meeting as their own show values).
    ''' </summary>
    Private Sub SetMyStatus(status As ShowType, text As String)
        Try
            lblStatus.Text = text
            _xClient.UserStatus = status
            If _xClient.Authenticated Then Actions.SendPresence()
            ChangeStatus(status)
            If frmPopupStatus IsNot Nothing AndAlso Not frmPopupStatus.IsDisposed Then frmPopupStatus.ChangeStatus(lblUsername.Text, lblStatus.Text)
        Catch ex As Exception
            LogData("SetMyStatus", ex)
        End Try
    End Sub

    Private Sub mnuOnline_Click(sender As Object, e As EventArgs) Handles mnuOnline.Click, mnuOnlineT.Click
        SetMyStatus(ShowType.NONE, mnuOnline.Text)
    End Sub

    Private Sub mnuIdle_Click(sender As Object, e As EventArgs) Handles mnuIdle.Click, mnuIdleT.Click
        SetMyStatus(ShowType.away, mnuIdle.Text)
    End Sub

    Private Sub mnuSteppedOut_Click(sender As Object, e As EventArgs) Handles mnuSteppedOut.Click, mnuSteppedOutT.Click
        SetMyStatus(ShowType.xa, mnuSteppedOut.Text)
    End Sub

    Private Sub mnuLunch_Click(sender As Object, e As EventArgs) Handles mnuLunch.Click, mnuLunchT.Click
        SetMyStatus(ShowType.Lunch, mnuLunch.Text)
    End Sub

    Private Sub mnuMeeting_Click(sender As Object, e As EventArgs) Handles mnuMeeting.Click, mnuMeetingT.Click
        SetMyStatus(ShowType.Meeting, mnuMeeting.Text)
    End Sub

    Private Sub mnuBusy_Click(sender As Object, e As EventArgs) Handles mnuBusy.Click, mnuBusyT.Click
        SetMyStatus(ShowType.dnd, mnuBusy.Text)
    End Sub

    ''' <summary>Shows or closes the own-status pop-up as the SHOW_STATUS_POPUP option says.</summary>
    Public Sub ShowPopupStatus()
        Try
            If SHOW_STATUS_POPUP Then
                If frmPopupStatus Is Nothing OrElse frmPopupStatus.IsDisposed Then frmPopupStatus = New PopupStatus(lblUsername.Text, lblStatus.Text)
                frmPopupStatus.ChangeStatus(lblUsername.Text, lblStatus.Text)
                frmPopupStatus.Notify(True)
            ElseIf frmPopupStatus IsNot Nothing Then
                frmPopupStatus.Close()
                frmPopupStatus = Nothing
            End If
        Catch ex As Exception
            LogData("ShowPopupStatus", ex)
        End Try
    End Sub

    Private Sub lblStatus_Click(sender As Object, e As EventArgs) Handles lblStatus.Click, lblImgstatus.Click
        Try
            mnuStatus.Show(lblStatus, New Point(0, lblStatus.Height))
        Catch ex As Exception
            LogData("lblStatus_Click", ex)
        End Try
    End Sub

#End Region

#Region "Tray"

    Private Sub mnuSignout_Click(sender As Object, e As EventArgs) Handles mnuSignout.Click
        ApplicationSignout()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Try
            _Exit = True
            If _xClient IsNot Nothing AndAlso _xClient.HasConnection() Then _xClient.Close()
            Close()
            Application.Exit()
        Catch ex As Exception
            LogData("mnuExit_Click", ex)
        End Try
    End Sub

    Private Sub mnuSettingsT_Click(sender As Object, e As EventArgs) Handles mnuSettingsT.Click
        ShowSettingsPlugin(sender, e)
    End Sub

    Private Sub mnuViewLog_Click(sender As Object, e As EventArgs) Handles mnuViewLog.Click
        Actions.OpenViewLogForm()
    End Sub

    Private Sub mnuReceivedFiles_Click(sender As Object, e As EventArgs) Handles mnuReceivedFiles.Click
        OpenReceivedFolder()
    End Sub

    ''' <summary>Opens the folder the files received from others are written to (OM.File.FileTransfer); also the contact list's Open Received Folder.</summary>
    Public Sub OpenReceivedFolder()
        Try
            Dim folder = IO.Path.Combine(FILE_PATH, "Received Files")
            CreateDir(folder)
            Process.Start(folder)
        Catch ex As Exception
            LogData("OpenReceivedFolder", ex)
        End Try
    End Sub

    ''' <summary>Kept with the main options (DefaultMainOptions.HideWhenMinimized); Me.Resize reads it.</summary>
    Private Sub mnuHideWhenMinimized_Click(sender As Object, e As EventArgs) Handles mnuHideWhenMinimized.Click
        Try
            HIDE_WHENMINIMIZED = Not HIDE_WHENMINIMIZED
            mnuHideWhenMinimized.Checked = HIDE_WHENMINIMIZED
            OMDB.SaveSettingstoDB("HideWhenMinimized", CStr(HIDE_WHENMINIMIZED))
        Catch ex As Exception
            LogData("mnuHideWhenMinimized_Click", ex)
        End Try
    End Sub

    Private Sub mnuLoadAtWindowsStartup_Click(sender As Object, e As EventArgs) Handles mnuLoadAtWindowsStartup.Click
        Try
            mnuLoadAtWindowsStartup.Checked = Not mnuLoadAtWindowsStartup.Checked
            Actions.SetWindowsStartupSettings(mnuLoadAtWindowsStartup.Checked)
        Catch ex As Exception
            LogData("mnuLoadAtWindowsStartup_Click", ex)
        End Try
    End Sub

    ''' <summary>Minimized with "Hide When Minimized" on, the window leaves the task bar for the tray.</summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            If WindowState = FormWindowState.Minimized AndAlso HIDE_WHENMINIMIZED Then Hide()
        Catch ex As Exception
            LogData("frmMain_Resize", ex)
        End Try
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As EventArgs) Handles mnuOpen.Click
        ShowMainWindow()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        ShowMainWindow()
    End Sub

    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick
        If e.Button = MouseButtons.Left Then ShowMainWindow()
    End Sub

    Public Sub ShowMainWindow()
        Try
            If Not Visible Then Show()
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Activate()
        Catch ex As Exception
            LogData("ShowMainWindow", ex)
        End Try
    End Sub

#End Region

#Region "Main window screens"

    ''' <summary>
    ''' Shows a screen in the main area (or the right pane when rightside and the pane is open):
    ''' FrmType Login, User (the contact list), Information, AutoSignIn (the contact list while the
    ''' saved sign-in runs) or OfficeWall.
    ''' </summary>
    Public Sub LoadForms(formType As Integer, focusForm As Boolean, rightside As Boolean)
        Try
            Dim frm As Form = Nothing
            Select Case CType(formType, FrmType)
                Case FrmType.Login
                    If _frmlogin Is Nothing OrElse _frmlogin.IsDisposed Then _frmlogin = New frmLogin()
                    frm = _frmlogin
                Case FrmType.User, FrmType.AutoSignIn
                    frm = frmUsers
                Case FrmType.Information
                    frm = Information
                Case FrmType.OfficeWall
                    OpenServerPlugin(FrmType.OfficeWall, focusForm)
                    Exit Sub
            End Select
            If frm Is Nothing Then Exit Sub
            If rightside AndAlso Not stcCenter.Panel2Collapsed Then
                ChangeRightForm(frm)
            Else
                ChangeMainForm(frm, focusForm)
            End If
        Catch ex As Exception
            LogData("LoadForms", ex)
        End Try
    End Sub

    Private Sub ChangeMainForm(frm As Form, focusForm As Boolean)
        Try
            If CURRENTMAIN_FORM Is frm AndAlso pnlRightfrm.Controls.Contains(frm) Then Exit Sub
            frm.TopLevel = False
            frm.FormBorderStyle = FormBorderStyle.None
            frm.Dock = DockStyle.Fill
            pnlRightfrm.Controls.Clear()
            pnlRightfrm.Controls.Add(frm)
            frm.Show()
            CURRENTMAIN_FORM = frm
            If focusForm Then frm.Focus()
        Catch ex As Exception
            LogData("ChangeMainForm", ex)
        End Try
    End Sub

    Private Sub ChangeRightForm(frm As Form)
        Try
            frm.TopLevel = False
            frm.FormBorderStyle = FormBorderStyle.None
            frm.Dock = DockStyle.Fill
            pnlRightcenter.Controls.Clear()
            pnlRightcenter.Controls.Add(frm)
            frm.Show()
            CURRENTRIGHT_FORM = frm
        Catch ex As Exception
            LogData("ChangeRightForm", ex)
        End Try
    End Sub

    Public Function IsLoginForm() As Boolean
        Return CURRENTMAIN_FORM IsNot Nothing AndAlso TypeOf CURRENTMAIN_FORM Is frmLogin
    End Function

    Public Function IsUserForm() As Boolean
        Return CURRENTMAIN_FORM IsNot Nothing AndAlso TypeOf CURRENTMAIN_FORM Is frmUsers
    End Function

#End Region

End Class
