' Runs the plugin side of the main window: it passes staged start-up calls to every loaded module,
' re-initializes single modules by type, and reacts to clicks on the plugin icons in pnlTools. The
' plugin icons are PluginImage controls whose Tag holds a PluginInfo. A click either sends an
' open-window message or shows the plugin's listing in the center or right-side panel. Highlight
' state is kept by clearing every icon before selecting one, so at most one icon is selected at a
' time. Shared fields such as PLUGIN_MODULES, _plugins, _pluginList, _searchPluginName and
' _activePluginName tie the handlers together.
Imports System.Threading.Tasks
Imports OM
Imports OM.Common
Imports OM.Common.Extensions
Imports OM.Plugin
Imports OM.RD
Imports PrivoRio.My.Resources

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "Fields"

#Region "plugin"
#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' Re-initializes the one module whose runtime type name pairs with the given server plugin
    ''' name, using freshly read paths, then returns at the first match so later modules are
    ''' untouched. For example, "Output Mail" reaches Init only on an OM.Mail.MailModule. Any other
    ''' name walks the whole list and changes nothing.
    ''' </summary>
    Public Sub ReSetDBPathToPlugins(serverPluginName As String)
        Try
            ' Both paths are read once before the loop and shared by whichever module gets
            ' re-initialized.
            Dim ompath As String = GetOMPath()

            Dim omlogpath As String = GetOMLogPath()

            For Each modItem As IModule In PLUGIN_MODULES
                ' The per-module Try means an exception from one module's Init is logged and the
                ' loop moves on to the next module.
                Try
                    ' Matching is on the full namespace-qualified type name, so a module class in
                    ' another namespace would match no case.
                    Select Case modItem.[GetType]().ToString()
                        Case "OM.Task.TaskModule"
                            If serverPluginName = "Output Task" Then
                                modItem.Init(FILE_PATH, ompath, omlogpath, EMOJIIMGPATH, CHATLOG_SAVE, True, TEMP_APPDATA_PATH, ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL)
                                Exit Sub
                            End If
                        Case "OM.Drive.DriveFilesModule"
                            If serverPluginName = "Output Drive" Then
                                modItem.Init(FILE_PATH, ompath, omlogpath, EMOJIIMGPATH, CHATLOG_SAVE, True, TEMP_APPDATA_PATH, ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL)
                                Exit Sub
                            End If
                        Case "OM.Mail.MailModule"
                            If serverPluginName = "Output Mail" Then
                                modItem.Init(FILE_PATH, ompath, omlogpath, EMOJIIMGPATH, CHATLOG_SAVE, True, TEMP_APPDATA_PATH, ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL)
                                Exit Sub
                            End If
                    End Select
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' First of three staged hooks (DelayExecute, MoreDelayExecute, LongDelayExecute) that fan out
    ''' to every loaded module. Each call has its own Try, so one failing module does not stop the
    ''' rest.
    ''' </summary>
    Private Sub PluginsDelayExecute()
        Try
            If PLUGIN_MODULES Is Nothing OrElse PLUGIN_MODULES.Count = 0 Then Exit Sub

            For Each modItem As IModule In PLUGIN_MODULES
                Try
                    modItem.DelayExecute()
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Second stage. It skips the workflow module while workflow is disabled, then always asks for
    ''' client settings and the pinned message.
    ''' </summary>
    Private Sub PluginsMoreDelayExecute()
        Try
            If PLUGIN_MODULES IsNot Nothing AndAlso PLUGIN_MODULES.Count > 0 Then
                For Each modItem In PLUGIN_MODULES
                    Try
                        ' Comparing by type name string lets the workflow module be skipped
                        ' without referencing its type.
                        If modItem.[GetType]().ToString() = "BELREDOR.Workflow.WorkflowModule" AndAlso Not IS_WORKFLOW_ENABLED Then
                            Continue For
                        End If
                        modItem.MoreDelayExecute()
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                Next
            End If

            ' These two requests sit outside the module check, so they run even when
            ' PLUGIN_MODULES is Nothing or empty. An exception in the first one skips the second.
            SyncClientSettings.RequestClientSettings()
            Actions.RequestPinMessage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Plugins"

    ''' <summary>
    ''' Third and last stage, with the same per-module isolation and the same early return on a
    ''' missing or empty module list.
    ''' </summary>
    Private Sub PluginsLongDelayExecute()
        Try
            If PLUGIN_MODULES Is Nothing OrElse PLUGIN_MODULES.Count = 0 Then Exit Sub

            For Each modItem As IModule In PLUGIN_MODULES
                Try
                    modItem.LongDelayExecute()
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a 2-pixel strip docked to the top and tiled with the plugin_sep image. It starts
    ''' hidden, so it shows only once something sets Visible, and the optional name lets it be found
    ''' by name later.
    ''' </summary>
    Private Function GetPluginSepImg(Optional name As String = "") As PictureBox
        Return New PictureBox() With {
            .BackgroundImage = plugin_sep,
            .BackgroundImageLayout = ImageLayout.Tile,
            .Visible = False,
            .Dock = DockStyle.Top,
            .Width = 35,
            .Height = 2,
            .Name = name
        }
    End Function

    ''' <summary>
    ''' For each registered plugin, gets a module instance from its assembly path and class name and
    ''' calls Close on it when it implements IModule. It then empties and drops _plugins.
    ''' MessageGrabber.RemoveAll runs even when _plugins was already Nothing.
    ''' </summary>
    Private Sub UnbindPlugins()
        Try
            If _plugins IsNot Nothing Then
                For Each item As PluginInfo In _plugins
                    Dim _module As IModule = TryCast(PluginServices.CreateInstance(item.AssemblyPath, item.IModuleClassName), IModule)
                    If _module IsNot Nothing Then
                        _module.Close()
                    End If
                Next

                ' Setting the field to Nothing after Clear makes a second call skip the loop
                ' entirely.
                _plugins.Clear()
                _plugins = Nothing
            End If
            MessageGrabber.RemoveAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Click handler for the picture inside a PluginImage: the PluginImage is the picture's Parent,
    ''' and its Tag carries the PluginInfo. A separate-window plugin is dispatched and returns
    ''' before any highlight or panel change. Otherwise the choice is saved as the right-side plugin
    ''' and the listing opens in the full center when the right panel is collapsed, or in the right
    ''' side otherwise.
    ''' </summary>
    Private Sub PictureBox_Click(sender As Object, e As EventArgs)
        Try
            Dim pluginImg As PictureBox = DirectCast(sender, PictureBox)
            Dim _pluginImage As PluginImage = TryCast(pluginImg.Parent, PluginImage)
            Dim pInfo As PluginInfo = TryCast(pluginImg.Parent.Tag, PluginInfo)


            If pInfo IsNot Nothing AndAlso IsSeparateWindowPlugin(pInfo) Then
                LoadPluginAsSeparateWindow(pInfo.ListingClassName)
                Exit Sub
            End If

            HideServerPluginView()
            _searchPluginName = String.Empty
            SetSelectedIcon(sender)

            ' Lets pending UI messages, such as repainting the newly highlighted icon, run before
            ' the listing is loaded.
            Application.DoEvents()

            SaveRightSidePlugin(_pluginImage.PluginName)

            If pInfo IsNot Nothing Then
                If stcCenter.Panel2Collapsed Then
                    ShowListScreen(pInfo, True)
                Else
                    ShowListRightSideScreen(_pluginImage.PluginName, pInfo, True, True)
                End If

                ' Both names are read from _pluginList after the show call, not from pInfo.
                _searchPluginName = _pluginList.PluginName
                _activePluginName = _pluginList.PluginName
                ' Opening the notes listing also closes a pending new-note notification.
                If pInfo.ListingClassName.Equals("OM.Notes.frmNotes") Then
                    CloseNewNoteform()
                End If
            End If

            OM.Plugin.Func.FlushMemory()
        Catch ex As Exception
            LogData("PictureBox_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides by listing class name. The reminder calendar and the task board read stored
    ''' settings, with defaults True and False, so the calendar opens separately until that setting
    ''' is turned off. The three temp lists are always separate, and every other class opens in the
    ''' panel.
    ''' </summary>
    Private Function IsSeparateWindowPlugin(pInfo As PluginInfo) As Boolean
        Select Case pInfo.ListingClassName
            Case "OM.Reminders.frmReminder"
                Return CStrToBoolean(Modcommon.OMDB.GetSettingsValue("SeparateWindowCalendar", CStr(True), False))
            Case "OM.Task.TaskList"
                Return CStrToBoolean(Modcommon.OMDB.GetSettingsValue("SeparateWindowTaskBoard", CStr(False), False))
            Case "BELREDOR.Report.TempList", "BELREDOR.Obo.TempList", "BELREDOR.Workflow.TempList"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A separate-window plug-in opens its own window: its module gets an openseparatewindow
    ''' message (the Report module opens or brings up its report window).
    ''' </summary>
    Private Sub LoadPluginAsSeparateWindow(listingClassName As String)
        Try
            Dim msg As New OM.Packet.protocol.client.Message()
            msg.SetAttribute("openseparatewindow", 1)
            ' Only the three temp-list classes get a message. The reminder and task-board names
            ' match no case here, so nothing is sent for them.
            Select Case listingClassName
                Case "BELREDOR.Report.TempList" : PluginServices.SendMessageToPlugin("Report", msg)
                Case "BELREDOR.Obo.TempList" : PluginServices.SendMessageToPlugin("Obo", msg)
                Case "BELREDOR.Workflow.TempList" : PluginServices.SendMessageToPlugin("Workflow", msg)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the right panel is shown, acts as if the user clicked the topmost visible icon that
    ''' carries a PluginInfo and is not a separate-window plugin. Sorting by Top follows the
    ''' on-screen order, not the Controls order. Example: a Report temp list at Top 0 and Notes at
    ''' Top 40 gives a click on Notes.
    ''' </summary>
    Public Sub ShowFirstRightSidePlugin()
        Try
            If stcCenter.Panel2Collapsed Then Exit Sub

            For Each item As PluginImage In pnlTools.Controls.OfType(Of PluginImage)() _
                                                                .Where(Function(p) p.Visible AndAlso TypeOf p.Tag Is PluginInfo) _
                                                                .OrderBy(Function(p) p.Top)

                If Not IsSeparateWindowPlugin(DirectCast(item.Tag, PluginInfo)) Then
                    ' The inner picPlugin is passed so that PictureBox_Click finds the PluginImage
                    ' as its Parent.
                    PictureBox_Click(item.picPlugin, EventArgs.Empty)
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the first bottom notification that is exactly a MessageNotification (not a subclass)
    ''' and is neither mail nor notes.
    ''' </summary>
    Public Sub CloseNewChatMessageform()
        Try
            If ChatBottomForms.Count > 0 Then
                ' The new-message flag is cleared whenever any bottom form exists, even if none of
                ' them matches.
                IS_NEW_MESSAGE = False
                For Each ChatBottomForm As Object In ChatBottomForms.Keys
                    Dim c = DirectCast(ChatBottomForms(ChatBottomForm), Notification)

                    If Not c.Mmail AndAlso Not c.Notes AndAlso c.GetType().Equals(GetType(MessageNotification)) Then
                        c.Close()
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogData("PictureBox_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of the chat version: it closes the first exact MessageNotification whose Mmail
    ''' and Notes flags are both set.
    ''' </summary>
    Private Sub CloseNewNoteform()
        Try
            If ChatBottomForms.Count > 0 Then
                For Each ChatBottomForm As Object In ChatBottomForms.Keys
                    Dim c = DirectCast(ChatBottomForms(ChatBottomForm), Notification)
                    If c.Mmail AndAlso c.Notes AndAlso c.GetType().Equals(GetType(MessageNotification)) Then
                        c.Close()
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogData("PictureBox_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the user icon. It clears the search target, hides a visible search box and user
    ''' filter, then highlights the icon and loads the user form in the main area.
    ''' </summary>
    Private Sub ShowUsers(sender As Object, e As EventArgs)
        Try
            _searchPluginName = String.Empty

            If (_pluginList IsNot Nothing OrElse Not String.IsNullOrEmpty(_searchPluginName)) AndAlso txtSearch.Visible Then
                Call HideSearch(True, True, False, False)
            End If
            If _pluginList IsNot Nothing Then
                frmUsers.HideFilterUsers()
            End If
            SetSelectedIcon(sender)
            LoadForms(FrmType.User, True, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans pnlTools from the last index down to 0 and returns the first PluginImage name that is
    ''' not User, Information or Settings. Example: controls [Notes, Settings, User] at indexes 0..2
    ''' check User, then Settings, then return "Notes". If every icon is excluded, the excluded name
    ''' found last is returned; with no icons the result is empty.
    ''' </summary>
    Private Function GetFirstPluginName() As String
        Try
            Dim _notPlugin() As String = {"User", "Information", "Settings"}
            Dim pluginName As String = String.Empty
            Dim _control As Control

            For item As Int16 = pnlTools.Controls.Count - 1 To 0 Step -1
                _control = pnlTools.Controls(item)
                If _control.GetType().Equals(GetType(PluginImage)) Then
                    pluginName = DirectCast(_control, PluginImage).PluginName

                    If Not _notPlugin.Contains(pluginName) Then
                        Exit For
                    End If
                End If
            Next

            Return pluginName
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Restores the user list in the center and picks the right-side plugin. The name comes from
    ''' the argument, or from _activePluginName when no list is showing. A name with no icon is
    ''' dropped, and the fallback is the current list's name or the first real plugin. The wall is
    ''' swapped for the first plugin when it runs standalone or as its own window.
    ''' </summary>
    Private Sub ShowUsersList(Optional pluginName As String = "")
        Try

            _searchPluginName = String.Empty

            If (_pluginList IsNot Nothing OrElse Not String.IsNullOrEmpty(_searchPluginName)) AndAlso txtSearch.Visible Then
                Call HideSearch(True, True, False, False)
            End If
            If _pluginList IsNot Nothing Then
                frmUsers.HideFilterUsers()
            ElseIf Not _activePluginName Is Nothing AndAlso Not _activePluginName.Equals("") Then
                pluginName = _activePluginName
            End If

            frmUsers.RemoveColumninGrid(0)
            frmUsers.ShowPresetMsgInMenu()
            SearchControlsVisibleToggle(True)
            lblArrow.Visible = True

            lblPersonalmsg.Visible = True
            If IS_PERSONAL_MESSAGE_DISABLED Then
                lblPMArrow.Visible = False
            Else
                lblPMArrow.Visible = True
            End If

            lblUsername.Visible = True
            lblStatus.Visible = True
            lblImgstatus.Visible = True
            ShowPlugin("User", True)
            frmUsers.FocusUserGrid("")
            pnlRightcenter.Controls.Clear()

            ' A stale or unknown name with no icon in pnlTools is discarded so that the fallback
            ' below applies.
            If Not CheckPluginListed(pluginName) Then
                pluginName = String.Empty
            End If

            If String.IsNullOrEmpty(pluginName) Then
                If _pluginList IsNot Nothing Then
                    pluginName = _pluginList.PluginName
                Else
                    pluginName = GetFirstPluginName()
                End If
            End If

            If pluginName = "OutputWall" Then
                Dim wallPlugin As OutputPlugin = PluginServices.GetPlugin("OutputWall")
                ' AndAlso binds tighter than OrElse: the test is standalone, or else a loaded wall
                ' plugin that is top-level.
                If PluginServices.IsWallStandAlone() OrElse wallPlugin IsNot Nothing AndAlso wallPlugin.TopLevel Then
                    pluginName = GetFirstPluginName()
                End If
            End If

            If Not String.IsNullOrEmpty(pluginName) Then
                For Each con As Control In pnlTools.Controls
                    Dim _pluginImage As PluginImage = TryCast(con, PluginImage)

                    If _pluginImage IsNot Nothing Then
                        ' "Information" selects its own icon and "OutputWall" acts on the first
                        ' PluginImage reached. Other names wait for the icon whose PluginName
                        ' matches. A plugin actually named "Information" is caught by the first case.
                        Select Case pluginName
                            Case "Information"
                                SetDeselectedIcon()
                                Dim infoImage = TryCast(GetControlFromPluginTools("Information"), PluginImage)
                                If infoImage IsNot Nothing Then infoImage.SetSelectedImage(Nothing)

                                LoadForms(FrmType.Information, True, False)
                                Exit For
                            Case "OutputWall"
                                ShowPlugin("OutputWall", False)
                                Exit For
                            Case _pluginImage.PluginName
                                Dim p As PluginInfo = CType(con.Tag, PluginInfo)

                                SetDeselectedIcon()
                                DirectCast(con, PluginImage).SetSelectedImage(Nothing)
                                ShowListRightSideScreen(_pluginImage.PluginName, p, False, False)
                                Exit For
                        End Select
                    End If
                Next
            End If

            ' Set even when no right-side plugin ends up chosen.
            CURRENTMAIN_FORM = frmUsers
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Case-sensitive match of the name against each PluginImage's PluginName. Other control types
    ''' in the panel are ignored.
    ''' </summary>
    Private Function CheckPluginListed(pluginName As String) As Boolean
        Try
            Dim item As PluginImage

            For Each c As Control In pnlTools.Controls
                item = TryCast(c, PluginImage)
                If item IsNot Nothing AndAlso pluginName = item.PluginName Then
                    Return True
                End If
            Next

            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Restores only the icon highlight from the saved "RightSidePluginName" setting, and only
    ''' while the right panel is shown and expanded. The plugin itself is not loaded.
    ''' </summary>
    Public Sub SetSelectedPluginIcon()
        Try
            If stcCenter.Panel2Collapsed OrElse Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then Exit Sub

            Dim pluginName As String = Modcommon.OMDB.GetSettingsValue("RightSidePluginName", "", False)
            If String.IsNullOrEmpty(pluginName) Then Exit Sub

            Dim c As Control = GetControlFromPluginTools(pluginName)
            If c IsNot Nothing Then
                SetSelectedIcon(c)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always clears every highlight first, then resolves the sender to its PluginImage: directly,
    ''' or through the Parent of a PictureBox or Label. Types are compared exactly, so any other
    ''' sender type leaves all icons deselected.
    ''' </summary>
    Private Sub SetSelectedIcon(sender As Object)
        Try
            SetDeselectedIcon()

            Dim _t As Type = sender.GetType()
            Dim _pluginImage As PluginImage = Nothing

            If _t = GetType(PluginImage) Then
                _pluginImage = DirectCast(sender, PluginImage)
            Else
                If _t = GetType(PictureBox) Then
                    _pluginImage = DirectCast(DirectCast(sender, PictureBox).Parent, PluginImage)
                ElseIf _t = GetType(Label) Then
                    _pluginImage = DirectCast(DirectCast(sender, Label).Parent, PluginImage)
                End If
            End If

            If _pluginImage IsNot Nothing Then
                _pluginImage.SetSelectedImage(Nothing)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the user icon by Title rather than PluginName, highlights it, and resets every other
    ''' PluginImage to its normal image.
    ''' </summary>
    Private Sub SetUserAsSelected()
        Try
            Dim item As PluginImage

            For Each c As Control In pnlTools.Controls
                If c.GetType().Equals(GetType(PluginImage)) Then
                    item = DirectCast(c, PluginImage)
                    If Not String.IsNullOrEmpty(item.Title) AndAlso item.Title.Equals("User") Then
                        item.SetSelectedImage(Nothing)
                    Else
                        item.SetNormalImage()
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only exact PluginImage controls are reset. Separators and other controls in pnlTools are
    ''' left alone.
    ''' </summary>
    Private Sub SetDeselectedIcon()
        Try
            For Each c As Control In pnlTools.Controls
                If c.GetType().Equals(GetType(PluginImage)) Then
                    DirectCast(c, PluginImage).SetNormalImage()
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowSettingsPlugin(sender As Object, e As EventArgs)
        Try
            ShowSettingsForm("Display", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After highlighting the icon and loading the information form, hides a visible search box and
    ''' expands a collapsed right side by calling the expand label's click handler directly.
    ''' </summary>
    Private Sub ShowInformation(sender As Object, e As EventArgs)
        Try
            SetSelectedIcon(sender)
            LoadForms(FrmType.Information, True, False)

            If txtSearch.Visible Then
                Call HideSearch(False, True, False, False)
            End If

            If Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then lblExpandRightPlugins_Click(Nothing, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on the right mouse button. The plugin is looked up by the late-bound Name of the
    ''' sender's parent, so the sender must expose a parent with a name at runtime.
    ''' </summary>
    Private Sub RefreshPlugin(sender As Object, e As MouseEventArgs)
        Try
            If e.Button = MouseButtons.Right Then
                Dim _plugin As OutputPlugin = PluginServices.GetPlugin(sender.parent.name)
                If _plugin IsNot Nothing Then
                    _plugin.RefreshUrl()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gets the plugin name from the late-bound name of the sender's parent. If no plugin is loaded
    ''' but a standalone one exists, the standalone opens. A loaded top-level plugin shows its own
    ''' window and the wall-post count is reset to 0. Either case returns before any panel change.
    ''' </summary>
    Public Sub ShowServerPlugin(sender As Object, e As EventArgs)
        Try
            Dim pluginName As String = sender.parent.name
            Dim _plugin As OutputPlugin = PluginServices.GetPlugin(pluginName)

            If _plugin Is Nothing Then
                If PluginServices.CheckExistsStandAlonePlugin(pluginName) Then
                    PluginServices.OpenWallStandAlonePlugin(pluginName, False)
                    Exit Sub
                End If
            ElseIf _plugin.TopLevel Then
                _plugin.ShowOutputWindow()
                AddWallPostNotify(0)
                Exit Sub
            End If

            ' Also reached when no plugin is loaded and no standalone exists; the panel view is
            ' then built from the icon control.
            ShowServerPlugin(CType(sender.parent, Control))

            If Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then lblExpandRightPlugins_Click(Nothing, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This is the public interface for showing plugins in the UI.
    ''' </summary>
    ''' <param name="name">name of the plugin to show(as listed in DB)</param>
    Public Sub ShowPlugin(name As String, Optional rightside As Boolean = False) Implements IPluginHost.ShowPlugin
        Try
            Dim _plugin As Control = GetControlFromPluginTools(name)
            If _plugin Is Nothing Then Exit Sub

            SetSelectedIcon(_plugin)

            ' The highlight changes for any name that has an icon, but only "User" and
            ' "OutputWall" load anything; other names just change the highlight.
            Select Case name
                Case "User"
                    _searchPluginName = String.Empty
                    LoadForms(FrmType.User, True, rightside)
                Case "OutputWall"
                    ShowServerPlugin(_plugin)
                    ShowMainWindow()
            End Select
        Catch ex As Exception
        End Try
    End Sub

#End Region

#End Region

End Class
