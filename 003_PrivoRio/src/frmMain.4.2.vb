' Connects the main window to its loaded plugin modules and to the plugin icon strip in pnlTools.
' Three staged startup hooks (DelayExecute, MoreDelayExecute, LongDelayExecute) run over
' PLUGIN_MODULES, with each module in its own Try so a failing module is logged and the rest still
' run. Icon clicks go through SetSelectedIcon, which resets every PluginImage to normal before
' highlighting one. They then go to ShowListScreen or ShowListRightSideScreen, depending on
' whether the right panel of stcCenter is collapsed. The chosen right-side plugin is saved under
' the "RightSidePluginName" setting for SetSelectedPluginIcon to read back, while
' _searchPluginName and _activePluginName track the current plugin across these handlers.
Imports OM.Plugin
Imports OM.Common.Func
Imports System.Windows.Forms

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "Plugins Modules initializations"

    ''' <summary>
    ''' Re-runs Init only on the module whose runtime type name matches the given server plugin
    ''' label, handing it the current path, log and storage globals. Matching uses the full type
    ''' name string, so a module class with another name is never re-initialised here. Exit For
    ''' stops after the first match; an exception in one module is logged and the loop moves on to
    ''' the next.
    ''' </summary>
    Public Sub ReSetDBPathToPlugins(serverPluginName As String)
        Try
            ' Resolved once before the loop so the matched module receives the same paths
            ' whichever iteration reaches it.
            Dim omPath As String = GetOMPath()
            Dim logPath As String = GetOMLogPath()
            For Each _moduleInfo As IModule In PLUGIN_MODULES
                Try
                    Dim mod_type As String = _moduleInfo.GetType().ToString()
                    If (mod_type = "OM.Task.TaskModule" AndAlso serverPluginName = "Output Task") OrElse _
                       (mod_type = "OM.Drive.DriveFilesModule" AndAlso serverPluginName = "Output Drive") OrElse _
                       (mod_type = "OM.Mail.MailModule" AndAlso serverPluginName = "Output Mail") Then
                        _moduleInfo.Init(FILE_PATH, omPath, logPath, EMOJIIMGPATH, CHATLOG_SAVE, True, TEMP_APPDATA_PATH, ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL)
                        Exit For
                    End If
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' First of three staged hooks: calls DelayExecute on every module in list order, and returns
    ''' at once when the list is Nothing or empty.
    ''' </summary>
    Private Sub PluginsDelayExecute()
        Try
            If PLUGIN_MODULES Is Nothing OrElse PLUGIN_MODULES.Count = 0 Then
                Exit Sub
            End If
            For Each mod_info As IModule In PLUGIN_MODULES
                Try
                    mod_info.DelayExecute()
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Second stage: the workflow module is skipped while IS_WORKFLOW_ENABLED is False. The client
    ''' settings and pin message requests below sit outside the If, so they run even when the module
    ''' list is Nothing or empty.
    ''' </summary>
    Private Sub PluginsMoreDelayExecute()
        Try
            If PLUGIN_MODULES IsNot Nothing AndAlso PLUGIN_MODULES.Count > 0 Then
                For Each mod_info As IModule In PLUGIN_MODULES
                    Try
                        Dim mod_type As String = mod_info.GetType().ToString()
                        If mod_type = "OM.Workflow.WorkflowModule" AndAlso Not IS_WORKFLOW_ENABLED Then
                            Continue For
                        End If
                        mod_info.MoreDelayExecute()
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                Next
            End If
            'to get client settings
            SyncClientSettings.RequestClientSettings()
            'get pin message request
            Actions.RequestPinMessage()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Third stage: same per-module isolation as the first stage, calling LongDelayExecute instead.
    ''' </summary>
    Private Sub PluginsLongDelayExecute()
        Try
            If PLUGIN_MODULES Is Nothing OrElse PLUGIN_MODULES.Count = 0 Then
                Exit Sub
            End If
            For Each mod_info As IModule In PLUGIN_MODULES
                Try
                    mod_info.LongDelayExecute()
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
#End Region

#Region "Plugins Tools"


    ''' <summary>
    ''' Builds a hidden 2-pixel separator docked to the top, with the resource image tiled across
    ''' its width; the caller must add it to a container and make it visible.
    ''' </summary>
    Private Function GetPluginSepImg(Optional sepName As String = "") As PictureBox
        Return New PictureBox With {.BackgroundImage = My.Resources.plugin_sep, .BackgroundImageLayout = ImageLayout.Tile, _
                                    .Visible = False, .Dock = DockStyle.Top, .Width = 35, .Height = 2, .Name = sepName}
    End Function

    ''' <summary>
    ''' For each registered PluginInfo, gets an IModule from PluginServices.CreateInstance using the
    ''' assembly path and class name, and closes it; objects that are not IModule are skipped by
    ''' TryCast. The list is then cleared and set to Nothing, so a later call skips the loop. A
    ''' single outer Try means an exception in one Close stops the rest, and
    ''' MessageGrabber.RemoveAll runs whether or not _plugins was set.
    ''' </summary>
    Private Sub UnbindPlugins()
        Try
            If _plugins IsNot Nothing Then
                For Each plugin As PluginInfo In _plugins
                    Dim module_instance As IModule = TryCast(PluginServices.CreateInstance(plugin.AssemblyPath, plugin.IModuleClassName), IModule)
                    If module_instance IsNot Nothing Then
                        module_instance.Close()
                    End If
                Next
                _plugins.Clear()
                _plugins = Nothing
            End If
            MessageGrabber.RemoveAll()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The sender is the PictureBox inside a PluginImage, and the PluginInfo lives on that parent's
    ''' Tag. Calendar and task board open as separate windows only when their settings say so
    ''' (defaults True and False), and report and Obo templates always do. Exit Try then skips the
    ''' in-panel display; every other case falls through to it.
    ''' </summary>
    Private Sub PictureBox_Click(sender As Object, e As EventArgs)
        Try
            Dim pic As PictureBox = DirectCast(sender, PictureBox)
            Dim plgB As PluginImage = TryCast(pic.Parent, PluginImage)
            Dim plgInfo As PluginInfo = TryCast(pic.Parent.Tag, PluginInfo)

            ' The null-conditional hands Nothing to the Select when the Tag is not a PluginInfo,
            ' so no case matches and the later plgInfo check guards the display.
            Select Case plgInfo?.ListingClassName
                Case "OM.Reminders.frmReminder", "OM.Task.TaskList"
                    Dim key As String
                    If plgInfo.ListingClassName = "OM.Reminders.frmReminder" Then
                        key = OMDB.GetSettingsValue("SeparateWindowCalendar", True)
                    Else
                        key = OMDB.GetSettingsValue("SeparateWindowTaskBoard", False)
                    End If


                    ' The stored setting is a string, so it is converted before deciding on a
                    ' separate window.
                    If (CStrToBoolean(key)) Then
                        LoadPluginAsSeparateWindow(plgInfo.ListingClassName)
                        Exit Try
                    End If
                Case "OM.Report.TempList", "OM.Obo.TempList"
                    LoadPluginAsSeparateWindow(plgInfo.ListingClassName)
                    Exit Try
            End Select

            ' Any embedded server plugin view and the search context are cleared before the new
            ' icon is highlighted and its list is loaded.
            HideServerPluginView()
            _searchPluginName = String.Empty
            SetSelectedIcon(sender)
            ' Lets the highlighted icon repaint before the list is loaded.
            Application.DoEvents()
            ' Saved whether or not the right panel is open, so SetSelectedPluginIcon can restore
            ' the highlight later.
            SaveRightSidePlugin(plgB.PluginName)
            If plgInfo IsNot Nothing Then
                If stcCenter.Panel2Collapsed Then
                    ShowListScreen(plgInfo, True)
                Else
                    ShowListRightSideScreen(plgB.PluginName, plgInfo, True, True)
                End If
                ' Read after the Show call so both names reflect the list that was just displayed.
                _searchPluginName = _pluginList.PluginName
                _activePluginName = _pluginList.PluginName
                If plgInfo.ListingClassName.Equals("OM.Notes.frmNotes") Then
                    CloseNewNoteform()
                End If
            End If

            ' Runs on every path that reaches the end of the Try, including clicks whose Tag held
            ' no PluginInfo.
            OM.Plugin.Func.FlushMemory()
        Catch ex As Exception
            LogData("PictureBox_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes at most one bottom notification: the first exact MessageNotification with both Mmail
    ''' and Notes False. IS_NEW_MESSAGE is reset only when at least one bottom form exists.
    ''' </summary>
    Public Sub CloseNewChatMessageform()
        Try
            If Util.ChatBottomForms.Count > 0 Then
                IS_NEW_MESSAGE = False
                For Each obj In Util.ChatBottomForms.Keys
                    Dim bottomForm As Notification = DirectCast(Util.ChatBottomForms(obj), Notification)
                    ' GetType().Equals requires the exact type, so subclasses of
                    ' MessageNotification are left open.
                    If Not bottomForm.Mmail AndAlso Not bottomForm.Notes AndAlso bottomForm.GetType().Equals(GetType(MessageNotification)) Then
                        bottomForm.Close()
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogData("PictureBox_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of CloseNewChatMessageform: closes the first exact MessageNotification with both
    ''' Mmail and Notes True, and leaves IS_NEW_MESSAGE untouched.
    ''' </summary>
    Private Sub CloseNewNoteform()
        Try
            If Util.ChatBottomForms.Count > 0 Then
                For Each obj In Util.ChatBottomForms.Keys
                    Dim bottomForm As Notification = DirectCast(Util.ChatBottomForms(obj), Notification)
                    If bottomForm.Mmail AndAlso bottomForm.Notes AndAlso bottomForm.GetType().Equals(GetType(MessageNotification)) Then
                        bottomForm.Close()
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogData("PictureBox_Click", ex)
        End Try
    End Sub


    ''' <summary>
    ''' _searchPluginName is emptied first, so the search bar is hidden here only when a plugin list
    ''' is active and the search box is visible.
    ''' </summary>
    Private Sub ShowUsers(sender As Object, e As EventArgs)
        Try
            _searchPluginName = String.Empty
            If _pluginList IsNot Nothing OrElse Not String.IsNullOrEmpty(_searchPluginName) Then
                If txtSearch.Visible Then
                    HideSearch(True, True, False, False)
                End If
            End If
            If _pluginList IsNot Nothing Then

                frmUsers.HideFilterUsers()
            End If
            SetSelectedIcon(sender)
            LoadForms(Modcommon.FrmType.User, True, False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Walks the icons from last to first and stops at the first name not in arr. Example: icons
    ''' [User, Notes, Task, Settings] give Settings (skipped) and then Task, so "Task" is returned.
    ''' If every icon is in arr, the lowest-index one seen is returned; no icons gives an empty
    ''' string, and an exception gives Nothing.
    ''' </summary>
    Private Function GetFirstPluginName() As String
        Try
            Dim arr = {"User", "Information", "Settings"}
            Dim plgName As String = String.Empty
            Dim ctl As Control
            For i As Int16 = pnlTools.Controls.Count - 1 To 0 Step -1
                ctl = pnlTools.Controls(i)
                If ctl.GetType().Equals(GetType(PluginImage)) Then
                    plgName = DirectCast(ctl, PluginImage).PluginName
                    If Not arr.Contains(plgName) Then
                        Exit For
                    End If
                End If
            Next
            Return plgName
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Restores the user list in the main area, then chooses a right-side plugin. An active plugin
    ''' name replaces the argument only when no plugin list is open. A name that is not in the
    ''' toolbar falls back to the open list's plugin, or else to GetFirstPluginName.
    ''' </summary>
    Private Sub ShowUsersList(Optional ByVal pluginName As String = "")
        Try
            _searchPluginName = String.Empty
            If _pluginList IsNot Nothing OrElse Not String.IsNullOrEmpty(_searchPluginName) Then
                If txtSearch.Visible Then
                    HideSearch(True, True, False, False)
                End If
            End If
            If _pluginList IsNot Nothing Then
                frmUsers.HideFilterUsers()
            ElseIf _activePluginName IsNot Nothing AndAlso Not _activePluginName.Equals("") Then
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

            ' This check comes after the _activePluginName substitution, so a stale active name is
            ' discarded here as well.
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
            If Not String.IsNullOrEmpty(pluginName) Then
                ' The "Information" and "OutputWall" cases fire on the first PluginImage met,
                ' whatever its name. Any other name loops until an icon's PluginName equals it,
                ' and if none does, nothing is shown on the right.
                For Each ctl As Control In pnlTools.Controls
                    Dim plugin As PluginImage = TryCast(ctl, PluginImage)
                    If plugin IsNot Nothing Then
                        Select Case pluginName
                            Case "Information"
                                SetDeselectedIcon()
                                Dim infoCtl As Control = GetControlFromPluginTools("Information")
                                If infoCtl IsNot Nothing Then SetSelectedIcon(infoCtl)
                                LoadForms(Modcommon.FrmType.Information, True, False)
                                Exit For
                            Case "OutputWall"
                                ShowPlugin("OutputWall", False)
                                Exit For
                            Case plugin.PluginName
                                Dim plugin_info As PluginInfo = DirectCast(ctl.Tag, PluginInfo)
                                SetDeselectedIcon()
                                DirectCast(ctl, PluginImage).SetSelectedImage(Nothing)
                                ShowListRightSideScreen(plugin.PluginName, plugin_info, False, False)
                                Exit For
                        End Select
                    End If
                Next
            End If
            ' Set on every path that reaches this point, including when no right-side plugin was
            ' shown.
            CURRENTMAIN_FORM = frmUsers
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Case-sensitive exact match against each PluginImage's PluginName; a caught exception returns
    ''' False, the default Boolean value.
    ''' </summary>
    Private Function CheckPluginListed(pluginName As String) As Boolean
        Try
            For Each ctl As Control In pnlTools.Controls
                Dim plugin As PluginImage = TryCast(ctl, PluginImage)
                If plugin IsNot Nothing Then
                    If pluginName = plugin.PluginName Then
                        Return True
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Restores the highlight from the saved setting only while the right panel is visible and
    ''' expanded; an empty saved name, or one with no matching icon, leaves the icons unchanged.
    ''' </summary>
    Public Sub SetSelectedPluginIcon()
        Try
            ' Exit if it is in the expand mode
            If stcCenter.Panel2Collapsed OrElse Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then Exit Try
            Dim pluginName As String = OMDB.GetSettingsValue("RightSidePluginName", "", False)
            If String.IsNullOrEmpty(pluginName) Then Exit Try
            Dim ctl As Control = GetControlFromPluginTools(pluginName)
            If ctl IsNot Nothing Then
                SetSelectedIcon(ctl)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts the PluginImage itself or its PictureBox or Label child. Types are matched exactly,
    ''' so any other sender leaves pluginImg as Nothing and every icon deselected.
    ''' </summary>
    Private Sub SetSelectedIcon(sender As Object)
        Try
            Dim pluginImg As PluginImage

            SetDeselectedIcon()

            Select Case sender.GetType()
                Case GetType(PluginImage)
                    pluginImg = DirectCast(sender, PluginImage)
                Case GetType(PictureBox)
                    pluginImg = DirectCast(DirectCast(sender, PictureBox).Parent, PluginImage)
                Case GetType(Label)
                    pluginImg = DirectCast(DirectCast(sender, Label).Parent, PluginImage)
            End Select


            If pluginImg IsNot Nothing Then pluginImg.SetSelectedImage(Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Matches on Title rather than PluginName, and sets every other icon back to normal in the
    ''' same pass.
    ''' </summary>
    Private Sub SetUserAsSelected()
        Try
            Dim pluginImg As PluginImage

            For Each ctl As Control In pnlTools.Controls
                If ctl.GetType().Equals(GetType(PluginImage)) Then
                    pluginImg = DirectCast(ctl, PluginImage)
                    If Not String.IsNullOrEmpty(pluginImg.Title) AndAlso pluginImg.Title.Equals("User") Then
                        pluginImg.SetSelectedImage(Nothing)
                    Else
                        pluginImg.SetNormalImage()
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets every PluginImage in pnlTools; the other selection helpers call this first so at most
    ''' one icon stays highlighted.
    ''' </summary>
    Private Sub SetDeselectedIcon()
        Try
            For Each ctl As Control In pnlTools.Controls
                If ctl.GetType().Equals(GetType(PluginImage)) Then
                    DirectCast(ctl, PluginImage).SetNormalImage()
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
    ''' If the right side is not expanded, opens it by calling the expand label's click handler with
    ''' Nothing arguments.
    ''' </summary>
    Private Sub ShowInformation(sender As Object, e As EventArgs)
        Try
            SetSelectedIcon(sender)
            LoadForms(Modcommon.FrmType.Information, True, False)
            If txtSearch.Visible Then
                HideSearch(False, True, False, False)
            End If
            If Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                lblExpandRightPlugins_Click(Nothing, Nothing)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reacts only to the right mouse button, and finds the plugin by the Name of the sender's
    ''' parent through late binding. Exceptions are swallowed without logging.
    ''' </summary>
    Private Sub RefreshPlugin(ByVal sender As System.Object, e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = MouseButtons.Right Then
                Dim plugin As OutputPlugin = PluginServices.GetPlugin(sender.parent.name)
                If plugin IsNot Nothing Then
                    plugin.RefreshUrl()
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' An unregistered plugin opens as a standalone wall plugin when one exists; otherwise it falls
    ''' through to the embedded display. A registered top-level plugin is shown in its own window
    ''' and resets the wall post notify count to 0 without embedding.
    ''' </summary>
    Public Sub ShowServerPlugin(sender As Object, e As EventArgs)
        Try
            Dim plugin_name As String = sender.parent.name
            Dim plugin As OutputPlugin = PluginServices.GetPlugin(plugin_name)

            If plugin Is Nothing Then
                If PluginServices.CheckExistsStandAlonePlugin(plugin_name) Then
                    PluginServices.OpenWallStandAlonePlugin(plugin_name, False)
                    Exit Try
                End If
            Else
                If plugin.TopLevel Then

                    plugin.ShowOutputWindow()
                    AddWallPostNotify(0)
                    Exit Try
                End If
            End If


            ' Calls the Control overload with the parent icon, which handles highlighting and
            ' loading the wall into the panel.
            ShowServerPlugin(sender.parent)

            If Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                lblExpandRightPlugins_Click(Nothing, Nothing)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only "User" and "OutputWall" lead to further action after the icon is highlighted; an
    ''' unknown name does nothing, and errors are ignored.
    ''' </summary>
    Public Sub ShowPlugin(ByVal name As String, Optional rightside As Boolean = False)
        Try
            Dim ctl As Control = GetControlFromPluginTools(name)

            If ctl Is Nothing Then
                Exit Try
            End If

            SetSelectedIcon(ctl)
            Select Case name
                Case "User"
                    _searchPluginName = String.Empty
                    LoadForms(Modcommon.FrmType.User, True, rightside)
                Case "OutputWall"
                    ShowServerPlugin(ctl)
                    ShowMainWindow()
            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps the frame type to a plugin name and records it as both active and search name. A
    ''' missing plugin is created only for OfficeWall and then registered; an existing one has its
    ''' bottom notify count reset to 0. The plugin is hosted in the main or right area depending on
    ''' whether the right panel is collapsed, and the wall is loaded only after hosting.
    ''' </summary>
    Private Sub OpenServerPlugin(fType As Modcommon.FrmType, Optional focusList As Boolean = True)
        Try
            Dim plugin_name As String
            Select Case fType
                Case FrmType.OfficeWall
                    plugin_name = "OutputWall"
                Case FrmType.Desk
                    plugin_name = "OutputDesk"
                Case FrmType.OutputTask
                    plugin_name = "Task"
                Case FrmType.OutputTime
                    plugin_name = "OutputTime"
            End Select

            _activePluginName = plugin_name
            _searchPluginName = plugin_name

            Dim plugin As OutputPlugin = PluginServices.GetPlugin(plugin_name)

            If plugin Is Nothing Then
                Select Case fType
                    Case FrmType.OfficeWall
                        plugin = New OfficeWall()
                End Select
                PluginServices.AddPlugin(plugin_name, plugin)
            Else
                AddSeverPluginBottomNotify(plugin_name, 0)
            End If

            If stcCenter.Panel2Collapsed Then
                ChangeMainForm(plugin, False)
            Else
                ChangeRightForm(plugin)
            End If


            Select Case fType
                Case FrmType.OfficeWall
                    DirectCast(plugin, OfficeWall).LoadWall(True, "")
            End Select
            If (focusList) Then
                plugin.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A top-level wall plugin is opened in its own window instead of being embedded; otherwise the
    ''' wall is loaded into the panel and the main window is shown.
    ''' </summary>
    Public Sub ShowWall(chatKey As String)
        Try
            Dim wallControl As Control = GetControlFromPluginTools("OutputWall")

            If wallControl Is Nothing Then

                Exit Try
            End If

            Dim plugin As OutputPlugin = PluginServices.GetPlugin("OutputWall")

            ' To avoid from try to open plugin as seperate window
            If (Not plugin Is Nothing AndAlso plugin.TopLevel) Then

                plugin.OpenPlugin()
            Else
                ShowServerPlugin(wallControl)
                ShowMainWindow()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SuspendLayout and ResumeLayout sit outside the Try, so layout resumes even when the body
    ''' throws. Only a control named "OutputWall" loads a form; other names just show the tool box,
    ''' highlight the icon and hide the search bar.
    ''' </summary>
    Public Sub ShowServerPlugin(wallControl As Control)
        SuspendLayout()
        Try
            ShowToolsBox(True)
            SetSelectedIcon(wallControl)

            Select Case wallControl.Name
                Case "OutputWall"
                    If Not stcCenter.Panel2Collapsed Then
                        SaveRightSidePlugin("OutputWall")
                    End If
                    LoadForms(Modcommon.FrmType.OfficeWall, True, False)
                    lblPluginTitle.Text = ChangeLanguageForText("Office Wall")
            End Select

            If txtSearch.Visible Then
                HideSearch(False, True, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Writes the name that SetSelectedPluginIcon later reads back under the same key.
    ''' </summary>
    Private Sub SaveRightSidePlugin(pluginName As String)
        Try
            OMDB.SaveSettingstoDB("RightSidePluginName", pluginName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
