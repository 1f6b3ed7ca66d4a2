' Runs the main window's startup, shutdown, language and theme refresh, and plugin wiring. On load
' it reads theme and registry settings, finds the plugins into _plugins, creates the messaging
' client and subscribes its events, then branches on DirectConnection to either reset or load
' forms. BindPlugins turns _plugins into icons in pnlTools and initialized modules in
' PLUGIN_MODULES; SetDBPathToPlugins binds on its first call and, on every call, passes the
' current database paths to those modules. ToggleLocalPlugins moves the workflow module in and out
' of PLUGIN_MODULES. A user close hides the window unless _Exit is set.
Imports OM
Imports OM.Common
Imports OM.Client
Imports OM.Packet
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports OM.OMDB.Provider
Imports OM.OMDB

Partial Public Class frmMain
    Inherits frmResize
    Implements Plugin.IPluginHost

#Region "Variables"
    ''' <summary>
    ''' Holds the workflow module taken out of PLUGIN_MODULES while workflow is disabled, so
    ''' ToggleLocalPlugins can put the same instance back instead of creating and initializing a new
    ''' one.
    ''' </summary>
    Private _disabledWorkflowModule As Plugin.IModule
#End Region

#Region "Controls"
#End Region

#Region "DRAG AND DROP"
    ''' <summary>
    ''' Resets the drag-and-drop file panel when a drag leaves the window, then gives the caret back
    ''' to the active chat so typing can continue.
    ''' </summary>
    Private Sub frmMain_DragLeave(sender As Object, e As System.EventArgs) Handles Me.DragLeave
        Try
            DragDropfilePanel(True, False)

            ' Only the default view with an active chat key gets its caret restored; an empty key
            ' means no chat is open, so nothing is done.
            If DEFAULTVIEW AndAlso Not String.IsNullOrEmpty(ICHAT_TABS.GetActiveChatKey()) Then
                Dim cForm As ChatMaster = GetChatForm(ICHAT_TABS.GetActiveChatKey())
                If cForm IsNot Nothing Then
                    cForm.CreateAndShowCaret()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "BROWSER CONTROLS DISABLE/ENABLE"
    ''' <summary>
    ''' Host entry point for plugins; any exception from the tab control is logged here instead of
    ''' reaching the calling plugin.
    ''' </summary>
    Public Sub DisableActiveTabBrowserControls(isEnable As Boolean) Implements Plugin.IPluginHost.DisableActiveTabBrowserControls
        Try
            ICHAT_TABS.DisableActiveTabBrowserControls(isEnable)
        Catch ex As Exception
            LogData("DisableActiveTabBrowserControls", ex)
        End Try
    End Sub
#End Region

#Region "FORM EVENTS"

    ''' <summary>
    ''' Hides the tray icon so it does not stay behind after exit, writes 0 over the window handle
    ''' stored at load, unbinds plugins and detaches the static power-mode handler.
    ''' </summary>
    Private Sub frmMain_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            NotifyIcon1.Visible = False
            Call RegistryHelper.SetValue("Previous", RegistryKeyword.Previous_PrivoRio, 0)
            Call UnbindPlugins()
            RemoveHandler SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies translated captions to the labels, tray menu and status menus; when the language is
    ''' English nothing is changed and the controls keep their current text.
    ''' </summary>
    Public Sub ChangeLanguage()
        Try
            If Not OM_LANGUAGE.Equals("English") Then
                SetLanguageToPluginsToolTip()

                lblPersonalmsg.Text = ChangeLanguageForText("Enter Personal Message")
                lblSearch.Text = ChangeLanguageForText("Search People or Message")

                mnuExit.Text = ChangeLanguageForText("Exit")
                mnuHideWhenMinimized.Text = ChangeLanguageForText("Hide When Minimized")
                mnuLoadAtWindowsStartup.Text = ChangeLanguageForText("Load At Windows Startup")
                mnuReceivedFiles.Text = ChangeLanguageForText("Open Received Folder")
                mnuSettingsT.Text = ChangeLanguageForText("Settings")
                mnuViewLog.Text = ChangeLanguageForText("View Log")

                mnuOpen.Text = ChangeLanguageForText("Open")
                mnuSignout.Text = ChangeLanguageForText("Signout")

                ' Status captions are set on both the T-suffixed items and the plain items, so
                ' both status menus show the same wording.
                mnuSignoutStatus.Text = ChangeLanguageForText("Signout")
                mnuExit.Text = ChangeLanguageForText("Exit")
                mnuMyProfile.Text = ChangeLanguageForText("My Profile")
                mnuStatusT.Text = ChangeLanguageForText("My Status")
                mnuOnlineT.Text = ChangeLanguageForText("Online")
                mnuIdleT.Text = ChangeLanguageForText("Idle")
                mnuSteppedOutT.Text = ChangeLanguageForText("Stepped Out")
                mnuLunchT.Text = ChangeLanguageForText("Lunch")
                mnuMeetingT.Text = ChangeLanguageForText("Meeting")
                mnuBusyT.Text = ChangeLanguageForText("Do not Disturb")

                mnuOnline.Text = ChangeLanguageForText("Online")
                mnuIdle.Text = ChangeLanguageForText("Idle")
                mnuSteppedOut.Text = ChangeLanguageForText("Stepped Out")
                mnuLunch.Text = ChangeLanguageForText("Lunch")
                mnuMeeting.Text = ChangeLanguageForText("Meeting")
                mnuBusy.Text = ChangeLanguageForText("Do not Disturb")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A user close without _Exit is turned into a hide: the search is closed, the close is
    ''' cancelled and the window stays alive in the tray. Other close reasons, or _Exit set to True,
    ''' let the form close and reach FormClosed.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing AndAlso Not _Exit Then
            HideSearch(False, True, False, False)

            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Copies the stored dark-theme choice into the shared template flag before calling
    ''' Template.Init; a failure is only logged, so form load goes on.
    ''' </summary>
    Private Sub InitTheme()
        Try
            OM.Common.Template.IS_DARK_THEME = RegistryHelper.GetDarkTheme()
            OM.Common.Template.Init()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            InitTheme()

            Me.Icon = My.Resources.om_icon32
            NotifyIcon1.Text = PRODUCT_NAME
            Me.Text = PRODUCT_NAME

            'SET FORM PROPERTIES
            Me.KeyPreview = True
            ' Marks the first load; SetDBPathToPlugins checks this flag to decide whether to build
            ' the plugin panel.
            APPLICATION_FIRST_LOAD = True

            ' Keeps the search panel's starting height in its Tag so it stays available after the
            ' panel's height changes.
            pnlSearch.Tag = pnlSearch.Height
            stcCenter.Panel2Collapsed = True

            ' Matched by the RemoveHandler in FormClosed; SystemEvents is static and would
            ' otherwise keep a reference to this form.
            AddHandler SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged

            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

            lblCmpname.Text = PRODUCT_NAME

            RegistryHelper.Init()

            ' Stores this window's handle as a 64-bit number under the "Previous" key; FormClosed
            ' writes 0 back.
            Call RegistryHelper.SetValue("Previous", RegistryKeyword.Previous_PrivoRio, Me.Handle.ToInt64)

            'SET MAXIMUM SIZE OF THE FORM
            Me.MaximumSize = OM.Common.Modcommon.SystemScreenWorkingAreaSize(Me)

            SetCurrentDPI()

            AutoUpdateClient.MoveAutoUpdate()

            'SET DEFAULT VALUES
            SetDefaultValues()

            'COPY THE DEFAULT PLUGIN IF NOT IN PLUGIN FOLDER
            PluginServices.CopyDefaultPluginFiles(Path.GetDirectoryName(Application.ExecutablePath))

            ' _plugins is the list BindPlugins walks; PLUGIN_MODULES starts empty and is filled by
            ' AddPluginToLeftPanel.
            _plugins = PluginServices.FindPlugins

            PLUGIN_MODULES = New List(Of OM.Plugin.IModule)

            ' The client is created and registered with ExClient, and all its handlers are
            ' attached, before the DirectConnection branch below runs.
            _xClient = New XMPPClient
            ExClient.Init(_xClient)
            _userHost = New UserHost
            _udpListener = New UDPListener

            AddHandler _xClient.ServerStatusChange, AddressOf OnServerStatusChange
            AddHandler _xClient.StreamElement, AddressOf OnStreamElement
            AddHandler _xClient.StreamStart, AddressOf OnStreamStart
            AddHandler _xClient.StreamEnd, AddressOf OnStreamEnd
            AddHandler _xClient.OnRoster, AddressOf OnRoster
            AddHandler _xClient.OnRosterStart, AddressOf OnRosterStart
            AddHandler _xClient.OnRosterItem, AddressOf OnRosterItem
            AddHandler _xClient.OnRosterEnd, AddressOf OnRosterEnd
            AddHandler _xClient.OnPresence, AddressOf OnPresence
            AddHandler _xClient.OnMessage, AddressOf OnMessage
            AddHandler _xClient.OnIq, AddressOf OnIq
            AddHandler _xClient.OnAuthError, AddressOf OnAuthError
            AddHandler _xClient.OnLogin, AddressOf OnLogin

            _args = System.Environment.GetCommandLineArgs

            Call NetworkSessionChanges.SetTerminalClientConnected()

            ' A direct connection resets to defaults; otherwise the forms are loaded through
            ' LoadForms.
            If DirectConnection() Then
                Call ResetToDefault()
            Else
                LoadForms(0, True, False)
            End If

            ' Size and minimum size both start at the collapsed minimum; SetWindowSize then
            ' applies the final window size.
            Me.Size = GetMinSizeForCollapsed()
            Me.MinimumSize = GetMinSizeForCollapsed()

            SetWindowSize()

            AddHandler AutoUpdateClient.DisposeEvent, AddressOf AutoUpdateDispose

            AddHandler Me.FormResize, AddressOf OnFormResize
            AddHandler Me.ChangeRestoreImage, AddressOf ChangeResizeImage

            'START THE NETWORK CHANGE DETECTION
            Call NetworkSessionChanges.Init()

            Call AddEventHandlers()

            Call SetTemplateColor()

            Call CheckKoreanLanguage()

            Actions.SetDefualtStartUpValue()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On resume, a ping is sent through the client after sleep; Suspend has an empty branch, so it
    ''' does nothing.
    ''' </summary>
    Private Sub SystemEvents_PowerModeChanged(ByVal sender As Object, ByVal e As PowerModeChangedEventArgs)
        Try
            Select Case e.Mode
                Case PowerModes.Resume
                    Call PingMessage.Send(_xClient, True)

                Case PowerModes.Suspend
            End Select
        Catch ex As Exception
            LogData("SystemEvents_PowerModeChanged", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the main and log SQLite files, clears the log table and starts settings. The handler
    ''' is removed before it is added, so calling this method again does not subscribe
    ''' OnClearSyncMessageID twice.
    ''' </summary>
    Private Sub OpenDBConnection()
        Try
            RemoveHandler OMRepository.OnClearSyncMessageID, AddressOf OnClearSyncMessageID
            AddHandler OMRepository.OnClearSyncMessageID, AddressOf OnClearSyncMessageID

            Dim installService As New InstallService()
            installService.Initialize()

            Dim dbPath As String = GetOMPath()

            OMDB = New OMRepository(dbPath)

            Dim dbLogPath As String = GetOMLogPath()

            OMLOGDB = New OMLogRepository(dbLogPath)

            OMLOGDB.ClearTable()

            MachineConfigFix.Init()

            UserSettings.InitMemorySettings()

            ' Runs a log-repository query on a thread-pool thread so the caller is not blocked by
            ' it.
            ThreadPool.QueueUserWorkItem(Sub() Call GetDbValueForCreateDBIfNotExists())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a CLEARSYNCMESSAGEID task carrying an empty message on the shared client.
    ''' </summary>
    Private Sub OnClearSyncMessageID()
        Try
            Call ToDoTask.Add(ExClient.Client, "CLEARSYNCMESSAGEID", New OM.Packet.protocol.client.Message, False, False, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Its result is thrown away and errors are only logged; the call is made just for its effect
    ''' on the log database.
    ''' </summary>
    Private Sub GetDbValueForCreateDBIfNotExists()
        Try
            OMLOGDB.IsExitGroupChat(String.Empty)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SetDBPathToPlugins uses these same two helpers, so the modules get the paths that
    ''' OpenDBConnection opened, for example ToDbPath(FILE_PATH) combined with "OM.db3".
    ''' </summary>
    Private Function GetOMPath() As String
        Return Path.Combine(ToDbPath(FILE_PATH), "OM.db3")
    End Function

    Private Function GetOMLogPath() As String
        Return Path.Combine(ToDbPath(LOG_PATH), "OMLog.db3")
    End Function

    ''' <summary>
    ''' Rebuilds pnlTools from scratch inside SuspendLayout/ResumeLayout. The four listing classes
    ''' in the first case get neither icon nor module, mail gets a module but no icon, the workflow
    ''' module is left for ToggleLocalPlugins, and every other plugin is added in full.
    ''' </summary>
    Private Sub BindPlugins()
        Try
            Dim pImage As PluginImage

            pnlTools.SuspendLayout()

            pnlTools.Controls.Clear()

            For Each plug As PluginInfo In _plugins
                Select Case plug.ListingClassName
                    Case "OM.Desk.Main",
                         "OM.Task.TaskList",
                         "OM.Drive.DriveFilesList",
                         "OM.Obo.TempList"

                    Case "OM.Mail.frmMail"
                        Call AddPluginToLeftPanel(plug, , , , True)

                    Case Else
                        Select Case plug.IModuleClassName
                            Case "OM.Workflow.WorkflowModule"

                            Case Else
                                Call AddPluginToLeftPanel(plug)
                        End Select
                End Select
            Next

            ' The fixed User icon is docked at the top with the plugins, while Information and
            ' Settings are docked at the bottom.
            pImage = New PluginImage(My.Resources.user_unsel_light,
                                     My.Resources.user_unsel,
                                     My.Resources.user_sel, Nothing, Nothing, Nothing, "User")

            pImage.Name = "User"
            pImage.Title = "User"
            pImage.ToolTipText = "User"

            pImage.SetSelectedImage(Nothing)

            ' Click handlers go on each child control of the PluginImage, because clicks land on
            ' the children rather than on the container.
            For Each ctrl As Control In pImage.Controls
                AddHandler ctrl.Click, AddressOf ShowUsers
            Next

            pImage.Dock = DockStyle.Top
            pnlTools.Controls.Add(pImage)

            AddInfoPlugin()

            'SETTINGS PLUGIN
            pImage = New PluginImage(My.Resources.settings_unsel_light,
                                     My.Resources.settings_unsel,
                                     My.Resources.settings_sel, Nothing, Nothing, Nothing, "Settings")

            pImage.PluginName = "Settings"

            pImage.Dock = DockStyle.Bottom
            pImage.ToolTipText = "Settings"
            pnlTools.Controls.Add(pImage)

            For Each ctrl As Control In pImage.Controls
                AddHandler ctrl.Click, AddressOf ShowSettingsPlugin
            Next

            pnlTools.ResumeLayout()

            PluginServices.AddStandAlonePlugin("Report")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or removes the workflow module to match IS_WORKFLOW_ENABLED. If no plugin has that
    ''' module class, nothing happens.
    ''' </summary>
    Public Sub ToggleLocalPlugins()
        Try
            Dim plugInfo As PluginInfo = GetPluginInfoByModuleName("OM.Workflow.WorkflowModule")

            If plugInfo Is Nothing Then Return

            If IS_WORKFLOW_ENABLED Then
                If _disabledWorkflowModule IsNot Nothing Then
                    PLUGIN_MODULES.Add(_disabledWorkflowModule)
                    _disabledWorkflowModule = Nothing
                End If

                ' Passing hasIcon as noDisplay adds the icon only when none is tagged with this
                ' module class yet. Because the restored module is already in PLUGIN_MODULES,
                ' AddPluginToLeftPanel reuses it. For example, enable, then disable, then enable
                ' gives a single Init and MessageGrabber registration.
                Dim hasIcon As Boolean = pnlTools.Controls.OfType(Of PluginImage)().Any(Function(p) TypeOf p.Tag Is PluginInfo AndAlso CType(p.Tag, PluginInfo).IModuleClassName = plugInfo.IModuleClassName)

                AddPluginToLeftPanel(plugInfo, , , , hasIcon)
            Else
                ' The module is found by its runtime type name; its icon is not taken out of
                ' pnlTools here.
                Dim pModule As Plugin.IModule = PLUGIN_MODULES.Where(Function(x) x.GetType.ToString = plugInfo.IModuleClassName).FirstOrDefault()

                If pModule IsNot Nothing Then
                    _disabledWorkflowModule = pModule
                    PLUGIN_MODULES.Remove(pModule)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does three separate steps for one plugin: it adds an icon, creates or reuses the module, and
    ''' records the server plugin. A later step still runs when an earlier one is skipped.
    ''' </summary>
    Private Sub AddPluginToLeftPanel(pInfo As PluginInfo,
                                     Optional pluginLocalName As String = "",
                                     Optional arg1 As String = "",
                                     Optional arg2 As String = "",
                                     Optional noDisplay As Boolean = False)

        Try
            If Not String.IsNullOrEmpty(pInfo.ListingClassName) AndAlso Not noDisplay AndAlso
                Not pInfo.ListingClassName = "OM.Obo.TempList" Then
                ' The listing instance is created only to read its icons, name and tooltip, and it
                ' is closed and disposed right after the icon is built.
                Dim plugList As Plugin.List = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), Plugin.List)

                If plugList IsNot Nothing Then
                    Dim pImage As New PluginImage(plugList.Icon, plugList.DarkIcon, plugList.SelectedIcon, plugList.AlertIcon, plugList.AlertDarkIcon, plugList.SelectedAlertIcon, plugList.PluginName)

                    pImage.Name = plugList.PluginName
                    ' The Tag keeps the PluginInfo; ToggleLocalPlugins reads it to find out
                    ' whether a module already has an icon.
                    pImage.Tag = pInfo
                    pImage.ToolTipText = plugList.ToolTipText

                    If Not String.IsNullOrEmpty(pluginLocalName) Then
                        pImage.Name = pluginLocalName
                    End If

                    For Each ctrl As Control In pImage.Controls
                        AddHandler ctrl.Click, AddressOf PictureBox_Click
                    Next

                    pImage.Dock = DockStyle.Top
                    pnlTools.Controls.Add(pImage)

                    ' BringToFront changes the z-order, and the z-order decides where these named
                    ' plugins sit among the top-docked icons.
                    Select Case plugList.PluginName
                        Case "OutputDesk", "Task", "Drive", "Mail", "Report", "OutputTime", "Obo"
                            pImage.BringToFront()
                    End Select

                    plugList.Close()
                    plugList.Dispose()
                    plugList = Nothing
                End If
            End If

            If Not String.IsNullOrEmpty(pInfo.IModuleClassName) Then
                Dim pModule As Plugin.IModule = Nothing

                ' Modules are unique by type name, so a second call for the same plugin reuses the
                ' existing instance. If CreateInstance returns nothing usable, nothing is
                ' registered or added.
                pModule = PLUGIN_MODULES.Where(Function(x) x.GetType.ToString = pInfo.IModuleClassName).FirstOrDefault()

                If pModule Is Nothing Then
                    pModule = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.IModuleClassName), Plugin.IModule)

                    If pModule IsNot Nothing Then
                        ' The plugin ID comes from the assembly file name; the module's OnReceived
                        ' method is registered with MessageGrabber under that ID before Init.
                        Dim pluginID As String = PluginServices.GetPluginID(Path.GetFileNameWithoutExtension(pInfo.AssemblyPath))

                        Dim key As MessageGrabber.ElementDelegate = PluginServices.GetMethod(pModule, "OnReceived")

                        Call MessageGrabber.Add(pluginID, key)

                        Call pModule.Init(Me, pluginID, arg1, arg2)

                        PLUGIN_MODULES.Add(pModule)
                    End If
                End If

                pModule = Nothing
            End If

            ' Each plugin with a server class overwrites IPLUGIN_SERVER, so the last one bound
            ' wins.
            If Not String.IsNullOrEmpty(pInfo.IServerClassName) Then
                IPLUGIN_SERVER = pInfo
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Docked at the bottom and added before Settings in BindPlugins.
    ''' </summary>
    Private Sub AddInfoPlugin()
        Try
            Dim pImage As New PluginImage(My.Resources.info_unsel_light,
                                          My.Resources.info_unsel,
                                          My.Resources.info_sel, Nothing, Nothing, Nothing, "Information")
            pImage.Name = "Information"
            pImage.Dock = DockStyle.Bottom
            pImage.ToolTipText = "Information"
            pnlTools.Controls.Add(pImage)

            For Each ctrl As Control In pImage.Controls
                AddHandler ctrl.Click, AddressOf ShowInformation
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The exact type check leaves out any subclass of PluginImage. The tooltip goes on each child,
    ''' since those are the controls under the mouse.
    ''' </summary>
    Public Sub SetLanguageToPluginsToolTip()
        Try
            For Each Ctrl As Control In pnlTools.Controls
                If Ctrl.GetType.Equals(GetType(PluginImage)) Then
                    For Each c As Control In Ctrl.Controls
                        ToolTip1.SetToolTip(c, ChangeLanguageForText(CType(Ctrl, PluginImage).ToolTipText))
                    Next
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes each plugin icon reload its images for the current theme, then refreshes the arrow
    ''' images.
    ''' </summary>
    Public Sub ChangeThemePluginIcons()
        Try
            Dim Ctrl As Control

            For Each Ctrl In pnlTools.Controls
                If Ctrl.GetType.Equals(GetType(PluginImage)) Then
                    CType(Ctrl, PluginImage).SetImage()
                End If
            Next

            SetArrowImage()
            SetDoubleArrowExpandRightImage()
            SetDoubleArrowCollapseRightImage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    'WHENEVER CONNECTION SWITCHES - CHANGE THE PATH TO PLUGINS
    Public Sub SetDBPathToPlugins()
        Try
            ' The first call builds the plugin panel; any later call only clears the Reminder
            ' alert icon.
            If APPLICATION_FIRST_LOAD Then
                BindPlugins()
            Else
                RemoveAlertIcon("Reminder", False)
            End If

            ' Server plugins are loaded before the loop, because the desk check below looks them
            ' up.
            If _xClient.Authenticated Then
                ServerPluginServices.LoadPluginsFromDB()
            End If

            Dim dbPath As String = GetOMPath()
            Dim dbLogPath As String = GetOMLogPath()

            ' Each module is initialized in its own Try, so a failing module does not stop the
            ' rest. The desk module is skipped without the "Output Desk" server plugin, and the
            ' workflow module is skipped while workflow is disabled.
            For Each pModule As Plugin.IModule In PLUGIN_MODULES
                Try
                    Select Case pModule.GetType.ToString()
                        Case "OM.Desk.DeskModule"
                            If ServerPluginServices.GetServerPlugin("Output Desk") Is Nothing Then Continue For

                        Case "OM.Workflow.WorkflowModule"
                            If Not IS_WORKFLOW_ENABLED Then Continue For
                    End Select

                    pModule.Init(FILE_PATH, dbPath, dbLogPath, EMOJIIMGPATH, CHATLOG_SAVE, True, TEMP_APPDATA_PATH, ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL)
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next

            ' Runs after all modules have the new paths.
            Actions.CheckNewMailAvailable()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
