' Handles the main window's startup, shutdown and plugin wiring for a chat client built on an XMPP
' client object. On load it applies the theme and stores the window handle in the registry. It
' then creates the XMPP client, hooks its stream, roster, presence, message, IQ and login events,
' and either connects directly or shows the login form. When the user closes the window it is only
' hidden unless _Exit is set, while FormClosed clears the stored handle and unbinds plugins.
' SetDBPathToPlugins drives the plugins: on first load BindPlugins builds the tool panel and fills
' PLUGIN_MODULES through AddPluginToLeftPanel, and each module then gets the database and storage
' paths.
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.DragDrop
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.Provider
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.iq
Imports OM.Plugin
Imports BELREDOR.RDPro
Imports OM.RD
Imports OM.Snip
Imports OM.User

Partial Public Class frmMain
    Inherits frmResize

#Region "Properties"

#End Region

    ''' <summary>
    ''' Leaving the window with a drag hides the drop panel. In the default view it also gives the
    ''' caret back to the active chat form so typing resumes there.
    ''' </summary>
    Private Sub frmMain_DragLeave(sender As Object, e As EventArgs) Handles Me.DragLeave
        Try
            DragDropfilePanel(True, False)
            If DEFAULTVIEW Then
                ' An empty key means no chat tab is active, so no caret is shown.
                If Not String.IsNullOrEmpty(ICHAT_TABS.GetActiveChatKey()) Then
                    Dim chatMaster = GetChatForm(ICHAT_TABS.GetActiveChatKey())
                    If chatMaster IsNot Nothing Then
                        chatMaster.CreateAndShowCaret()
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Plugins reach this through IPluginHost. Errors are logged instead of thrown back into the
    ''' plugin.
    ''' </summary>
    Public Sub DisableActiveTabBrowserControls(isEnable As Boolean) Implements IPluginHost.DisableActiveTabBrowserControls
        Try
            ICHAT_TABS.DisableActiveTabBrowserControls(isEnable)
        Catch ex As Exception
            LogData("DisableActiveTabBrowserControls", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes 0 over the window handle that frmMain_Load stored under Previous_PrivoRio. Exceptions
    ''' are swallowed so the rest of shutdown is not interrupted.
    ''' </summary>
    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            NotifyIcon1.Visible = False
            RegistryHelper.SetValue("Previous", RegistryKeyword.Previous_PrivoRio, 0)
            UnbindPlugins()
            ' SystemEvents is static, so the handler must be detached here or the event would keep
            ' a reference to this form.
            RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
        Catch ex1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Captions are only translated for a language other than English, which keeps the designer
    ''' text. Each English caption is passed to ChangeLanguageForText as the key. The T-suffixed
    ''' status items and their plain counterparts get the same text. One exception stops the
    ''' remaining captions and is swallowed.
    ''' </summary>
    Public Sub ChangeLanguage()
        Try
            If OM_LANGUAGE.Equals("English") Then
                Return
            End If
            ' Plugin icon tooltips are translated before the menu captions.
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
        Catch ex1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only a user close is intercepted; other close reasons pass through. Unless _Exit is set, the
    ''' close is cancelled and the window is hidden, so the application keeps running.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            If Not _Exit Then
                ' Search is collapsed before hiding so the window reopens without it.
                HideSearch(False, True, False, False)
                e.Cancel = True
                Hide()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The dark-theme flag must be set from the registry before Template.Init, or the template
    ''' would be built with the wrong palette.
    ''' </summary>
    Private Sub InitTheme()
        Try
            Template.IS_DARK_THEME = RegistryHelper.GetDarkTheme()
            Template.Init()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Step order matters: the theme comes first so later controls take its colours, and the client
    ''' events are hooked before any connection is made.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            InitTheme()
            Icon = My.Resources.om_icon32
            NotifyIcon1.Text = PRODUCT_NAME
            ' The tray icon (its menu holds Exit) has no icon of its own until one is set.
            RemoveSystemTrayIcon()
            Text = PRODUCT_NAME
            KeyPreview = True
            APPLICATION_FIRST_LOAD = True
            ' The panel's original height is kept in its Tag.
            pnlSearch.Tag = pnlSearch.Height
            stcCenter.Panel2Collapsed = True
            AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
            RdProAudio.Provider = AddressOf RDHelper.GetRdProAudioSettings

            ' Turns off the WinForms cross-thread check, so code on other threads can touch
            ' controls without an exception.
            CheckForIllegalCrossThreadCalls = False
            lblCmpname.Text = PRODUCT_NAME
            ' RegistryHelper must be initialised before the SetValue call below. Reading Me.Handle
            ' returns the native window handle, which is stored as a 64-bit number.
            RegistryHelper.Init()
            RegistryHelper.SetValue("Previous", RegistryKeyword.Previous_PrivoRio, Me.Handle.ToInt64())

            ' The window can never grow past the working area of its screen.
            MaximumSize = SystemScreenWorkingAreaSize(Me)
            SetCurrentDPI()

            AutoUpdateClient.MoveAutoUpdate()
            Modcommon.SetDefaultValues()
            ' Default plugin files are copied next to the executable before FindPlugins runs.
            PluginServices.CopyDefaultPluginFiles(Path.GetDirectoryName(Application.ExecutablePath))
            _plugins = PluginServices.FindPlugins()
            ' Starts empty; AddPluginToLeftPanel fills it later during SetDBPathToPlugins.
            PLUGIN_MODULES = New List(Of IModule)()
            _xClient = New OM.Client.XMPPClient
            ' ExClient keeps this client so other code, such as OnClearSyncMessageID, can read it
            ' back through ExClient.Client().
            ExClient.Init(_xClient)
            _userHost = New UserHost()
            _udpListener = New UDPListener()
            ' All client handlers are attached before DirectConnection below.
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
            _args = Environment.GetCommandLineArgs()
            NetworkSessionChanges.SetTerminalClientConnected()

            ' With a direct connection the state is reset. Otherwise the user name label is
            ' cleared and the login form is shown.
            If DirectConnection() Then
                ResetToDefault()
            Else
                lblUsername.Text = String.Empty
                LoadForms(FrmType.Login, True, False)
            End If
            ' Size and minimum start at the collapsed size, and SetWindowSize then adjusts the
            ' size.
            Size = GetMinSizeForCollapsed()
            MinimumSize = GetMinSizeForCollapsed()
            SetWindowSize()
            AddHandler AutoUpdateClient.DisposeEvent, AddressOf AutoUpdateDispose
            AddHandler FormResize, AddressOf OnFormResize
            AddHandler ChangeRestoreImage, AddressOf ChangeResizeImage
            NetworkSessionChanges.Init()
            StartReconnectWatchdog()
            AddEventHandlers()
            SetTemplateColor()
            CheckKoreanLanguage()
            Actions.SetDefualtStartUpValue()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On resume from sleep a ping goes out through the XMPP client with True as its second
    ''' argument. Suspend has no action.
    ''' </summary>
    Private Sub SystemEvents_PowerModeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
        Try
            Select Case e.Mode
                Case Microsoft.Win32.PowerModes.Resume
                    PingMessage.Send(_xClient, True)
                Case Microsoft.Win32.PowerModes.Suspend
            End Select
        Catch ex As Exception
            LogData("SystemEvents_PowerModeChanged", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaching before attaching keeps a single subscription if this runs more than once.
    ''' InstallService is initialised before either repository opens its file.
    ''' </summary>
    Private Sub OpenDBConnection()
        Try
            RemoveHandler OM.OMDB.OMRepository.OnClearSyncMessageID, AddressOf OnClearSyncMessageID
            AddHandler OM.OMDB.OMRepository.OnClearSyncMessageID, AddressOf OnClearSyncMessageID

            Dim dbInstaller = New InstallService()
            dbInstaller.Initialize()
            Dim omPath = GetOMPath()
            OMDB = New OMRepository(omPath)

            Dim omLogPath = GetOMLogPath()
            OMLOGDB = New OMLogRepository(omLogPath)

            ' The log table is cleared every time the databases are opened.
            OMLOGDB.ClearTable()
            MachineConfigFix.Init()
            UserSettings.InitMemorySettings()
            ' The first query runs on a pool thread so the UI thread does not wait on it.
            ThreadPool.QueueUserWorkItem(AddressOf GetDbValueForCreateDBIfNotExists)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a CLEARSYNCMESSAGEID task with an empty message for the current client.
    ''' </summary>
    Private Sub OnClearSyncMessageID()
        Try
            ToDoTask.Add(ExClient.Client(), "CLEARSYNCMESSAGEID", New OM.Packet.protocol.client.Message(), False, False, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The result of the query is thrown away; only the call itself matters, and its errors are
    ''' logged.
    ''' </summary>
    Private Sub GetDbValueForCreateDBIfNotExists()
        Try
            OMLOGDB.IsExitGroupChat(String.Empty)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The main database is OM.db3 in the folder ToDbPath gives for FILE_PATH. SetDBPathToPlugins
    ''' passes this path to each module.
    ''' </summary>
    Private Function GetOMPath() As String
        Return Path.Combine(ToDbPath(FILE_PATH), "OM.db3")
    End Function

    ''' <summary>
    ''' The log database is OMLog.db3 under LOG_PATH, and it is also passed to each module.
    ''' </summary>
    Private Function GetOMLogPath() As String
        Return Path.Combine(ToDbPath(LOG_PATH), "OMLog.db3")
    End Function

    ''' <summary>
    ''' Clears and rebuilds the tool panel from _plugins. The Desk, Task, Drive and Obo listing
    ''' classes are skipped completely. Mail gets its module but no icon. The Workflow module is
    ''' left for ToggleLocalPlugins. Every other plugin gets an icon and a module.
    ''' </summary>
    Private Sub BindPlugins()
        Try
            pnlTools.SuspendLayout()
            pnlTools.Controls.Clear()
            For Each pInfo As PluginInfo In _plugins
                Select Case pInfo.ListingClassName
                    Case "OM.Desk.Main",
                         "OM.Task.TaskList",
                         "OM.Drive.DriveFilesList",
                         "BELREDOR.Obo.TempList"
                        Continue For
                    Case "OM.Mail.frmMail"
                        AddPluginToLeftPanel(pInfo, noDisplay:=True)
                        Continue For
                End Select
                Select Case pInfo.IModuleClassName
                    Case "BELREDOR.Workflow.WorkflowModule"
                        Continue For
                End Select
                AddPluginToLeftPanel(pInfo)
            Next

            ' The User and Settings icons use built-in images and have no alert images.
            Dim picUser = New PluginImage(My.Resources.user_unsel_light, My.Resources.user_unsel, My.Resources.user_sel, Nothing, Nothing, Nothing, "User")
            picUser.Name = "User"
            picUser.Title = "User"
            picUser.ToolTipText = "User"
            picUser.SetSelectedImage(Nothing)
            ' Click handlers go on each child control of the PluginImage rather than on the
            ' PluginImage itself.
            For Each item As Control In picUser.Controls
                AddHandler item.Click, New EventHandler(AddressOf ShowUsers)
            Next
            picUser.Dock = DockStyle.Top
            pnlTools.Controls.Add(picUser)
            ' The Information icon and then Settings are docked to the bottom, and User to the
            ' top.
            AddInfoPlugin()
            Dim picSettings = New PluginImage(My.Resources.settings_unsel_light, My.Resources.settings_unsel, My.Resources.settings_sel, Nothing, Nothing, Nothing, "Settings")
            picSettings.PluginName = "Settings"
            picSettings.Dock = DockStyle.Bottom
            picSettings.ToolTipText = "Settings"
            pnlTools.Controls.Add(picSettings)
            For Each item As Control In picSettings.Controls
                AddHandler item.Click, New EventHandler(AddressOf ShowSettingsPlugin)
            Next
            pnlTools.ResumeLayout()
            ' Report is registered as a standalone plugin after the panel is rebuilt.
            PluginServices.AddStandAlonePlugin("Report")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Toggle Local Plugins"
    ''' <summary>
    ''' Does nothing if no Workflow plugin was found. When workflows are enabled,
    ''' AddPluginToLeftPanel adds its icon and module. When they are disabled, only the module is
    ''' removed from PLUGIN_MODULES and the icon is left as it is.
    ''' </summary>
    Public Sub ToggleLocalPlugins()
        Try
            Dim plugin = GetPluginInfoByModuleName("BELREDOR.Workflow.WorkflowModule")
            If plugin Is Nothing Then
                Return
            End If

            If IS_WORKFLOW_ENABLED Then
                AddPluginToLeftPanel(plugin)
            Else
                Dim plugin1 = PLUGIN_MODULES.Where(Function(p) p.GetType().ToString() = PluginServices.GetPluginID(plugin.IModuleClassName)).FirstOrDefault()
                If plugin1 IsNot Nothing Then
                    PLUGIN_MODULES.Remove(plugin1)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' The listing class is created only to read its icons, name and tooltip for a panel icon, and
    ''' is then closed and disposed. The module class is looked up by type name in PLUGIN_MODULES
    ''' first, so repeated calls reuse the existing instance. pluginLocalName, when given, replaces
    ''' the icon's Name.
    ''' </summary>
    Private Sub AddPluginToLeftPanel(pInfo As PluginInfo, Optional ByVal pluginLocalName As String = "", Optional arg1 As String = "", Optional arg2 As String = "", Optional ByVal noDisplay As Boolean = False)
        Try
#Region "Add Plugin Image"
            ' TempList is excluded here as well, even when a caller passes it in.
            If Not String.IsNullOrEmpty(pInfo.ListingClassName) AndAlso Not noDisplay AndAlso pInfo.ListingClassName <> "BELREDOR.Obo.TempList" Then
                Dim plugin As List = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), List)
                If plugin IsNot Nothing Then
                    Dim img = New PluginImage(plugin.Icon, plugin.DarkIcon, plugin.SelectedIcon, plugin.AlertIcon, plugin.AlertDarkIcon, plugin.SelectedAlertIcon, plugin.PluginName)
                    img.Name = plugin.PluginName
                    img.Tag = pInfo
                    img.ToolTipText = plugin.ToolTipText
                    If Not String.IsNullOrEmpty(pluginLocalName) Then
                        img.Name = pluginLocalName
                    End If
                    For Each item As Control In img.Controls
                        AddHandler item.Click, New EventHandler(AddressOf PictureBox_Click)
                    Next
                    img.Dock = DockStyle.Top
                    pnlTools.Controls.Add(img)
                    Select Case plugin.PluginName
                        ' These plugins are brought to the front of the z-order, which changes
                        ' where they sit among the top-docked icons.
                        Case "OutputDesk", "Task", "Obo", "Drive", "Mail", "Report", "OutputTime"
                            img.BringToFront()
                    End Select
                    plugin.Close()
                    plugin.Dispose()
                    plugin = Nothing
                End If
            End If

#End Region
            If Not String.IsNullOrEmpty(pInfo.IModuleClassName) Then
                Dim plugin As IModule = PLUGIN_MODULES.Where(Function(m) m.GetType().ToString() = pInfo.IModuleClassName).FirstOrDefault()
                If plugin Is Nothing Then
                    plugin = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.IModuleClassName), IModule)
                    If plugin IsNot Nothing Then
                        ' The plugin ID comes from the assembly file name without its extension.
                        ' The plugin's OnReceived method is registered with MessageGrabber under
                        ' that ID before Init is called.
                        Dim pluginID = PluginServices.GetPluginID(System.IO.Path.GetFileNameWithoutExtension(pInfo.AssemblyPath))
                        Dim md = PluginServices.GetMethod(plugin, "OnReceived")
                        MessageGrabber.Add(pluginID, md)
                        plugin.Init(Me, pluginID, arg1, arg2)
                        PLUGIN_MODULES.Add(plugin)
                    End If
                End If
                ' Only the local reference is cleared; the module stays in PLUGIN_MODULES.
                plugin = Nothing
            End If
            ' When several plugins declare a server class, the last one handled becomes
            ' IPLUGIN_SERVER.
            If Not String.IsNullOrEmpty(pInfo.IServerClassName) Then
                IPLUGIN_SERVER = pInfo
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the Information icon to the bottom of the panel and wires its child controls to
    ''' ShowInformation.
    ''' </summary>
    Private Sub AddInfoPlugin()
        Try
            Dim infoPluginImage = New PluginImage(My.Resources.info_unsel_light, My.Resources.info_unsel, My.Resources.info_sel, Nothing, Nothing, Nothing, "Information")
            infoPluginImage.Name = "Information"
            infoPluginImage.Dock = DockStyle.Bottom
            infoPluginImage.ToolTipText = "Information"

            pnlTools.Controls.Add(infoPluginImage)

            For Each item As Control In infoPluginImage.Controls
                AddHandler item.Click, New EventHandler(AddressOf ShowInformation)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The exact type match skips any control that is not exactly a PluginImage. The translated
    ''' tooltip is set on each child, because those children receive the mouse.
    ''' </summary>
    Public Sub SetLanguageToPluginsToolTip()
        Try
            For Each item As Control In pnlTools.Controls
                If item.GetType.Equals(GetType(PluginImage)) Then
                    For Each subItem As Control In item.Controls
                        ToolTip1.SetToolTip(subItem, ChangeLanguageForText(DirectCast(item, PluginImage).ToolTipText))
                    Next
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each plugin icon reloads its images for the current theme, and then the panel's arrow images
    ''' are refreshed.
    ''' </summary>
    Public Sub ChangeThemePluginIcons()
        Try
            For Each item As Control In pnlTools.Controls
                If item.GetType.Equals(GetType(PluginImage)) Then
                    DirectCast(item, PluginImage).SetImage()
                End If
            Next
            SetArrowImage()
            SetDoubleArrowExpandRightImage()
            SetDoubleArrowCollapseRightImage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On later calls the panel is kept and only the Reminder alert is cleared. Server plugins are
    ''' loaded from the database only after authentication.
    ''' </summary>
    Public Sub SetDBPathToPlugins()
        Try
            If APPLICATION_FIRST_LOAD Then
                BindPlugins()
                ' BindPlugins leaves Workflow out; it joins here while workflows are enabled.
                ToggleLocalPlugins()
            Else
                RemoveAlertIcon("Reminder", False)
            End If
            If _xClient.Authenticated Then
                ServerPluginServices.LoadPluginsFromDB()
            End If
            Dim omPath = GetOMPath()
            Dim omLogDBpath = GetOMLogPath()
            ' Desk is initialised only when an "Output Desk" server plugin exists, and Workflow
            ' only while workflows are enabled. Each module has its own try, so one failure does
            ' not stop the rest.
            For Each m In PLUGIN_MODULES
                Try
                    Select Case m.GetType().ToString()
                        Case "OM.Desk.DeskModule"
                            If ServerPluginServices.GetServerPlugin("Output Desk") Is Nothing Then
                                Continue For
                            End If
                        Case "BELREDOR.Workflow.WorkflowModule"
                            If IS_WORKFLOW_ENABLED = False Then
                                Continue For
                            End If
                    End Select
                    ' Each module receives the file path, both database paths, the emoji image
                    ' path, the chat-log setting, the temp folder and the local-storage flag.
                    m.Init(FILE_PATH, omPath, omLogDBpath, EMOJIIMGPATH, CHATLOG_SAVE, True, TEMP_APPDATA_PATH, ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL)
                Catch ex As Exception
                    LogData(ex)
                End Try

            Next
            ' Runs after every module has been initialised.
            Actions.CheckNewMailAvailable()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
