' Hosts plugin screens inside the main form. Server plugins such as the office wall come from a
' PluginServices cache and are created and registered on first use. Listing forms and detail forms
' are built at run time from an assembly path and class name held in PluginInfo. Detail forms
' either become chat tabs (default docked view) or stand-alone top-level windows, and
' ChangeWindowState decides how they appear from the chat pop-up setting, idle state and seal
' flag. _pluginList, CURRENTRIGHT_FORM and the view flags IsCalMonthView and IsTaskBoard_View are
' shared between these methods; the flags are recomputed at the start of each ShowDetailScreen
' call and read by everything after it.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Drawing.Imaging
Imports OM.Plugin
Imports OM.User
Imports PrivoRio.Actions
Imports OM
Imports OM.Common
Imports OM.Client
Imports OM.Packet
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports PrivoRio.APIHelper

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region " Windows Form Designer generated code "

#End Region

#Region "Open Plugins"

    ''' <summary>
    ''' Set by OpenServerPlugin to the same key it uses to fetch the server plugin from
    ''' PluginServices; _searchPluginName gets the same value.
    ''' </summary>
    Public Property _activePluginName As String
#Region "Open Office Wall Plugin"

#End Region

    ''' <summary>
    ''' Maps the frame type to a plugin key and takes the cached plugin if there is one; otherwise
    ''' it creates one (only the office wall has a creator here) and registers it. The plugin is
    ''' placed in the main area when the center splitter's right pane is collapsed, else in the
    ''' right pane. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub OpenServerPlugin(ByVal fType As FrmType, Optional ByVal focusList As Boolean = True)
        Try
            Dim wallPlugin As OutputPlugin
            Dim strDataKy As String
            ' For example FrmType.Desk gives "OutputDesk", while FrmType.OutputTask gives "Task",
            ' without the "Output" prefix.
            Select Case fType
                Case FrmType.OfficeWall
                    strDataKy = "OutputWall"
                Case FrmType.Desk
                    strDataKy = "OutputDesk"
                Case FrmType.OutputTask
                    strDataKy = "Task"
                Case FrmType.OutputTime
                    strDataKy = "OutputTime"
            End Select
            _activePluginName = strDataKy
            _searchPluginName = strDataKy
            wallPlugin = PluginServices.GetPlugin(strDataKy)
            If wallPlugin Is Nothing Then
                Select Case fType
                    Case FrmType.OfficeWall
                        wallPlugin = PluginServices.CreateWallPlugin()
                End Select
                ' Registering under the key means the next call finds the same instance in
                ' GetPlugin and takes the Else branch.
                PluginServices.AddPlugin(strDataKy, wallPlugin)
            Else
                ' The bottom notification is only updated when an existing plugin is reused, with
                ' a count of 0.
                AddSeverPluginBottomNotify(strDataKy, 0)
            End If
            If stcCenter.Panel2Collapsed Then
                ChangeMainForm(wallPlugin, False)
            Else
                ChangeRightForm(wallPlugin)
            End If

            ' Border and tray icon are switched off after placement, because the plugin now sits
            ' inside the main form.
            wallPlugin.ShowBorder(False)
            wallPlugin.ToggleSystemTrayIcon(False)
            Select Case fType
                Case FrmType.OfficeWall
                    ' Only the wall plugin is cast to IWallPlugin and told to load its content.
                    DirectCast(wallPlugin, IWallPlugin).LoadWall(True, "")
            End Select
            If focusList Then
                wallPlugin.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Needs the "OutputWall" tool control to exist. If the wall plugin is currently its own
    ''' top-level window, it is asked to open itself. Otherwise it is shown embedded through
    ''' ShowServerPlugin, and the main window is brought up.
    ''' </summary>
    Public Sub ShowWall(ByVal chatKey As String)
        Try
            Dim wallControl As Control = GetControlFromPluginTools("OutputWall")
            If wallControl Is Nothing Then Exit Sub

            Dim wallPlugin As OutputPlugin
            wallPlugin = PluginServices.GetPlugin("OutputWall")
            If wallPlugin IsNot Nothing AndAlso wallPlugin.TopLevel Then
                wallPlugin.OpenPlugin()
            Else
                ShowServerPlugin(wallControl)
                ShowMainWindow()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Layout is suspended for the whole switch. ResumeLayout sits after the Try block, so it still
    ''' runs when a step throws and the exception is only logged.
    ''' </summary>
    Public Sub ShowServerPlugin(ByVal wallControl As Control)
        SuspendLayout()
        Try
            ShowToolsBox(True)

            SetSelectedIcon(wallControl)
            ' Only the "OutputWall" control is handled; any other control name just gets the tool
            ' box and the selected icon.
            Select Case wallControl.Name
                Case "OutputWall"
                    ' With the right pane open, the wall is saved as the right-side plugin before
                    ' the forms are loaded.
                    If Not stcCenter.Panel2Collapsed Then
                        SaveRightSidePlugin("OutputWall")
                    End If
                    LoadForms(FrmType.OfficeWall, True, False)
                    lblPluginTitle.Text = ChangeLanguageForText("Office Wall")
            End Select
            If txtSearch.Visible Then HideSearch(False, True, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ResumeLayout()
    End Sub
    ''' <summary>
    ''' Persists the name under the "RightSidePluginName" setting. A database failure is logged and
    ''' swallowed, so callers carry on.
    ''' </summary>
    Private Sub SaveRightSidePlugin(ByVal pluginName As String)
        Try
            Modcommon.OMDB.SaveSettingstoDB("RightSidePluginName", pluginName)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Persists the flag under the "IsDockRight" setting, logging any failure instead of throwing
    ''' it.
    ''' </summary>
    Private Sub SaveIsDockRight(ByVal val As Boolean)
        Try
            Modcommon.OMDB.SaveSettingstoDB("IsDockRight", val)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns the first registered plugin whose detail class name matches exactly, or Nothing when
    ''' none does.
    ''' </summary>
    Public Function GetPluginInfo(ByVal detailClassName As String) As PluginInfo
        Return _plugins.Where(Function(plugin As PluginInfo) plugin.DetailClassName = detailClassName).FirstOrDefault()
    End Function
    ''' <summary>
    ''' Same lookup as GetPluginInfo, but matched on the module class name.
    ''' </summary>
    Public Function GetPluginInfoByModuleName(ByVal moduleClassName As String) As PluginInfo
        Return _plugins.Where(Function(plugin As PluginInfo) plugin.IModuleClassName = moduleClassName).FirstOrDefault()
    End Function
#Region "Show listing screen"

    ''' <summary>
    ''' Loads a plugin's listing form into pnlRightfrm. It returns early when the plugin has no
    ''' listing class, or when the current list already has that type. The comparison uses the full
    ''' type name, so ListingClassName must be fully qualified.
    ''' </summary>
    Private Sub ShowListScreen(ByVal pInfo As PluginInfo, Optional ByVal focusList As Boolean = True)
        Try
            If pInfo.ListingClassName Is Nothing Then Exit Sub
            If _pluginList IsNot Nothing AndAlso _pluginList.GetType().ToString = pInfo.ListingClassName Then Exit Sub

            Dim frm As List = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), List)
            ' If creation fails or the result is not a List, the old list stays untouched.
            If frm Is Nothing Then Exit Sub
            ' The old list is closed only after the new one was created, then replaced in
            ' _pluginList.
            Me.ClosePluginForm()
            _pluginList = frm

            'Set Look.
            frm.Dock = DockStyle.Fill
            ' A Form must have TopLevel off before it can be added as a child control of a panel.
            frm.TopLevel = False
            ' Init runs before Show so the form already knows its host, view mode and file path
            ' when it appears.
            frm.Init(Me, DEFAULTVIEW, FILE_PATH)
            frm.Show()
            pnlRightfrm.Controls.Clear()
            pnlRightfrm.Controls.Add(frm)

            If focusList Then
                ' The focus request comes after the list is in the panel.
                _pluginList.RaiseEvent_FocusList()
            End If

            If txtSearch.Visible Then HideSearch(True, True, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Closes and disposes the current listing form and clears the field; it does nothing when no
    ''' list is open.
    ''' </summary>
    Private Sub ClosePluginForm()

        Try
            If _pluginList IsNot Nothing Then
                _pluginList.Close()
                _pluginList.Dispose()
                _pluginList = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Right-pane counterpart of ShowListScreen. It targets pnlRightcenter, records the form in
    ''' CURRENTRIGHT_FORM, and reuses _pluginList when it already has the requested type instead of
    ''' creating a new one. A manual call first expands the right side if it is collapsed, by
    ''' calling the expand label's click handler.
    ''' </summary>
    Private Sub ShowListRightSideScreen(ByVal pluginName As String, ByVal pInfo As PluginInfo, Optional ByVal focusList As Boolean = True, Optional ByVal isManual As Boolean = False)
        Try
            If isManual AndAlso IS_EXPAND_RIGHT_SIDE_PLUGIN = False Then
                lblExpandRightPlugins_Click(Nothing, Nothing)
            End If
            ' Plugins without a listing class return here, before their name is saved.
            If pInfo.ListingClassName Is Nothing Then Exit Sub

            SaveRightSidePlugin(pluginName)

            Dim arrClass As String() = pInfo.ListingClassName.Split(".")
            Dim tempstr As String = String.Empty
            ' tempstr stays empty when there is no right form or it was disposed, so the next
            ' check then never matches.
            If CURRENTRIGHT_FORM IsNot Nothing AndAlso Not CURRENTRIGHT_FORM.IsDisposed Then
                tempstr = CURRENTRIGHT_FORM.GetType().ToString
            End If
            ' For example, if the right form's type is "X.Contacts" and ListingClassName is
            ' "X.Contacts", nothing is rebuilt; the plugin name has still been saved.
            If tempstr = pInfo.ListingClassName Then Exit Sub

            Dim tempList As List = _pluginList
            ' A new instance is only built when the current list is missing or of another type;
            ' otherwise the existing list is moved into the right pane and initialised again.
            If _pluginList Is Nothing OrElse pInfo.ListingClassName <> _pluginList.GetType.ToString Then

                Dim frm As List = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), List)
                If frm Is Nothing Then Exit Sub
                Me.ClosePluginForm()
                tempList = frm

            End If
            ' From here _pluginList and CURRENTRIGHT_FORM refer to the same instance.
            _pluginList = tempList

            CURRENTRIGHT_FORM = tempList
            'Set Look.
            tempList.Dock = DockStyle.Fill
            tempList.TopLevel = False
            tempList.Init(Me, DEFAULTVIEW, FILE_PATH)
            tempList.Show()
            pnlRightcenter.Controls.Clear()
            Dim strPluginName As String = tempList.PluginName
            ' The Reminder plugin is titled as Calendar.
            If strPluginName = "Reminder" Then strPluginName = "Calendar"
            lblPluginTitle.Text = ChangeLanguageForText(strPluginName)
            ' The list's own title is hidden because lblPluginTitle now shows the name.
            tempList.RaiseEvent_HideTitle()
            pnlRightcenter.Controls.Add(tempList)

            If focusList Then
                _pluginList.RaiseEvent_FocusList()
            End If

            If txtSearch.Visible Then HideSearch(True, True, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Show Detail Screen"
    Private Sub RemovePluginDetailHandler()
    End Sub

    ''' <summary>
    ''' Builds the detail form from the plugin's assembly and class, then hands it to the main
    ''' overload with isTryToChat and isBlink both False.
    ''' </summary>
    Public Sub ShowDetailScreen(ByVal pInfo As PluginInfo, ByVal userKey As String, ByVal tag As String)
        Try
            If pInfo.DetailClassName Is Nothing Then Exit Sub
            RemovePluginDetailHandler()

            Dim tempForm As OM.Plugin.Details = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.DetailClassName), OM.Plugin.Details)
            ShowDetailScreen(tempForm, userKey, tag, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same as the overload above, but passes arg1 and arg2 to the detail form's creation.
    ''' </summary>
    Public Sub ShowDetailScreen(ByVal pInfo As PluginInfo, ByVal userKey As String, ByVal tag As String, ByVal arg1 As String, Optional ByVal arg2 As String = "")
        Try
            If pInfo.DetailClassName Is Nothing Then Exit Sub
            RemovePluginDetailHandler()
            'Show Detail form.
            Dim tempForm As OM.Plugin.Details = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.DetailClassName, arg1, arg2), OM.Plugin.Details)
            ShowDetailScreen(tempForm, userKey, tag, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the detail form becomes a chat tab or a top-level window, then shows it. It
    ''' is a tab only in the default view, for non-popup forms, and outside the calendar month view
    ''' and task board view modes. Chat and taskbar-notification forms then go through the
    ''' window-state rules driven by CHAT_POPUP.
    ''' </summary>
    Public Sub ShowDetailScreen(ByVal frm As OM.Plugin.Details, Optional ByVal userKey As String = "", Optional ByVal tag As String = "", Optional ByVal isTryToChat As Boolean = False, Optional ByVal isBlink As Boolean = False) Implements IPluginHost.ShowDetailScreen
        Try
            ' IsCalMonthView holds only when the month view setting is on and the form title
            ' contains the translated word "Calendar".
            If IsCalendarMonthView AndAlso frm.Text.Contains(ChangeLanguageForText("Calendar")) Then IsCalMonthView = True Else IsCalMonthView = False
            ' With task board view on, forms titled Calendar or Task are treated as task board
            ' views.
            If IsTaskBoardView Then
                If frm.Text.Contains(ChangeLanguageForText("Calendar")) OrElse frm.Text.Contains(ChangeLanguageForText("Task")) Then
                    IsTaskBoard_View = True
                Else
                    IsTaskBoard_View = False
                End If
            Else
                IsTaskBoard_View = False
            End If
            ' In any popup-style mode, a True result from CheckFormExists ends the call and
            ' nothing new is shown.
            If DEFAULTVIEW = False OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                If CheckFormExists(frm, tag) Then Exit Sub
            End If
            ' IsActiveMainWindow is read before the chat panel changes; a True value makes the end
            ' of this method expand the chat panel for embedded forms.
            Dim isHidden As Boolean = WinMod.IsActiveMainWindow
            ' For an embedded form while that value is False and the chat panel is collapsed, a
            ' minimized window gets its size reset and the chat panel is shown.
            If DEFAULTVIEW AndAlso isHidden = False AndAlso IsCalMonthView = False AndAlso IsTaskBoard_View = False AndAlso frm.IsPopupView = False AndAlso stcMain.Panel2Collapsed Then
                If WindowState = FormWindowState.Minimized Then
                    SetMinSize(False)
                End If
                HideChatPanel(False)
            End If
            RemovePluginDetailHandler()
            Dim fchat As OM.Plugin.Details = frm
            fchat.Text = frm.Text
            If fchat Is Nothing Then Exit Sub

            'Set Look.
            fchat.Dock = DockStyle.Fill
            If Not String.IsNullOrEmpty(tag) Then
                ' A form already tagged "A" keeps that tag; otherwise a non-empty tag argument
                ' replaces the form's tag.
                If fchat.Tag <> "A" Then
                    fchat.Tag = tag
                End If
            End If
            ' The foreground window handle is captured before anything is shown and later passed
            ' to ChangeWindowStateAfterShow.
            Dim selfID As Integer = WinMod.GetForegroundwindowHandle

            If DEFAULTVIEW AndAlso frm.IsPopupView = False AndAlso IsCalMonthView = False AndAlso IsTaskBoard_View = False Then
                ' The splitter is only set up when the first tab is added.
                If ICHAT_TABS.GetTabPagesCount() = 0 Then
                    SetSplitterDistance()
                End If
                frm.Init(Me, _pluginList, DEFAULTVIEW, FILE_PATH, userKey)
                fchat.TopLevel = False
                ICHAT_TABS.AddNewTab(frm, isTryToChat, isBlink)
            Else
                Try
                    ' Setting TopLevel has its own Try, so a failure is logged and the form is
                    ' still sized and shown.
                    fchat.TopLevel = True
                Catch ex As Exception
                    Func.LogData("ShowDetailScreen1", ex)
                End Try
                If IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                    DirectCast(fchat, frmBorder).ShowBorder(False, ChangeLanguageForText(fchat.Text))
                Else
                    DirectCast(fchat, frmBorder).ShowBorder(DEFAULTVIEW, ChangeLanguageForText(fchat.Text))
                End If
                ' Reminder windows get a fixed 450x300. Other windows get a 450x400 minimum and
                ' start at 450x500.
                If fchat.Text.Contains("Reminder") Then
                    fchat.MinimumSize = New Size(450, 300)
                    fchat.Size = New Size(450, 300)
                Else
                    fchat.MinimumSize = New Size(450, 400)
                    fchat.Size = New Size(450, 500)
                End If
                ' Forms whose title contains the translated Poll or Votes keep their own start
                ' position. All others start at the main window's top-left corner before
                ' AdjustFormPosition runs.
                Dim pollWords = {ChangeLanguageForText("Poll"), ChangeLanguageForText("Votes")}.Where(Function(word) fchat.Text.Contains(word))
                If pollWords.Count = 0 Then
                    fchat.StartPosition = FormStartPosition.Manual
                    fchat.Location = Me.Location
                End If
                AdjustFormPosition(frm)
                If IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                    ' Popup-style forms are always initialised as not in the default view.
                    frm.Init(Me, _pluginList, False, FILE_PATH, userKey)
                Else
                    frm.Init(Me, _pluginList, DEFAULTVIEW, FILE_PATH, userKey)
                End If
            End If
            If IsChatWindow(frm) OrElse frm.TaskbarNotification Then
                Dim wc As frmBorder = DirectCast(frm, frmBorder)
                ' The "- Chat" suffix in the title is replaced with its translated form.
                wc.lblTitle.Text = wc.lblTitle.Text.Replace("- Chat", "- " & ChangeLanguageForText("Chat"))
                Dim p = ICHAT_TABS.GetExtendsArg(frm, frm.Key)
                ' AndAlso binds tighter than OrElse, so the inner test reads (one-to-one frmChat,
                ' not group, not room) OrElse p.Open. For example, a group chat with Open True
                ' still takes the direct path.
                If isBlink = False AndAlso frm.TaskbarNotification = False AndAlso p.DefaultMessage Is Nothing Then
                    If frm.GetType.Equals(GetType(frmChat)) AndAlso p.IsGroupChat = False AndAlso p.IsChatRoom = False OrElse p.Open Then
                        If DEFAULTVIEW AndAlso IsCalMonthView = False AndAlso IsTaskBoard_View = False AndAlso frm.IsPopupView = False Then
                            ' The hidden main window is shown according to CHAT_POPUP. "In
                            ' Minimized State" shows it minimized without focus. "Non-Disturb
                            ' Display" shows it minimized unless the user is online and IDLECOUNT
                            ' lies within the minimum and maximum limits. Any other setting shows
                            ' it normal without focus.
                            If Me.Visible = False Then
                                ' A negative X or Y position triggers SetWindowSize before the
                                ' window is shown.
                                If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then
                                    SetWindowSize()
                                End If
                                ' Both sides are upper-cased, so the setting is matched regardless
                                ' of case.
                                If (CHAT_POPUP.ToUpper.Equals("In Minimized State".ToUpper)) Then
                                    WinMod.ExShowWindow(Me.Handle, AppWinStyle.MinimizedNoFocus)
                                ElseIf (CHAT_POPUP.ToUpper.Equals("Non-Disturb Display".ToUpper)) Then
                                    If UserServices.GetCurrentUser.UserStatus <> UserStatus.Online Then
                                        WinMod.ExShowWindow(Me.Handle, AppWinStyle.MinimizedNoFocus)
                                    Else
                                        If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then
                                            WinMod.ExShowWindow(Me.Handle, AppWinStyle.MinimizedNoFocus)
                                        Else
                                            WinMod.ExShowWindow(Me.Handle, AppWinStyle.NormalNoFocus)
                                        End If
                                    End If
                                Else
                                    WinMod.ExShowWindow(Me.Handle, AppWinStyle.NormalNoFocus)
                                End If
                                Me.Visible = True
                            End If
                        End If
                        If fchat.IsDisposed = False Then
                            fchat.Show()
                            fchat.BringToFront()
                        End If
                    Else
                        ' ChangeWindowState sets the window state first. Popup-style forms are
                        ' shown at opacity 0 while their state is adjusted, then set back to 1.
                        ChangeWindowState(fchat)
                        If DEFAULTVIEW = False OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                            fchat.Opacity = 0
                        End If
                        fchat.Show()
                        If _xClient.IsActive Then
                            ChangeWindowStateAfterShow(fchat, selfID)
                            If DEFAULTVIEW = False OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                                ' A minimized popup is restored without focus, pending messages
                                ' are processed, then after a 100 ms blocking sleep it is
                                ' minimized again.
                                If fchat.WindowState = FormWindowState.Minimized Then
                                    WinMod.SetNormalNoFocusWindow(fchat.Handle)

                                    System.Windows.Forms.Application.DoEvents()
                                    System.Threading.Thread.Sleep(100)
                                    fchat.WindowState = FormWindowState.Minimized
                                End If
                            End If
                        End If
                        If DEFAULTVIEW = False OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                            fchat.Opacity = 1
                        End If
                    End If
                Else
                    ' Same show sequence as above, used for blinking, taskbar-notification and
                    ' default-message chat forms.
                    ChangeWindowState(fchat)
                    If DEFAULTVIEW = False OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                        fchat.Opacity = 0
                    End If
                    fchat.Show()
                    If _xClient.IsActive Then
                        ChangeWindowStateAfterShow(fchat, selfID)
                        If DEFAULTVIEW = False OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                            If fchat.WindowState = FormWindowState.Minimized Then
                                WinMod.SetNormalNoFocusWindow(fchat.Handle)

                                System.Windows.Forms.Application.DoEvents()
                                System.Threading.Thread.Sleep(100)
                                fchat.WindowState = FormWindowState.Minimized
                            End If
                        End If
                    End If
                    If DEFAULTVIEW = False OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                        fchat.Opacity = 1
                    End If
                End If
            ElseIf ((DEFAULTVIEW = False OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView) AndAlso (isBlink AndAlso IsDeskWindow(frm))) OrElse IsNewMailWindow(frm) Then
                ChangeWindowState(fchat)
                fchat.Show()
                If _xClient.IsActive Then
                    ChangeWindowStateAfterShow(fchat, selfID)
                End If
            Else
                fchat.Show()
            End If
            ' Every path that reaches a show call ends here; the CheckFormExists exit skips it.
            frm.RaiseAfterShown()
            If DEFAULTVIEW AndAlso IsCalMonthView = False AndAlso IsTaskBoard_View = False AndAlso frm.IsPopupView = False Then
                If isHidden Then
                    ExpandChatPanel()
                End If
            End If

        Catch ex As Exception
            Func.LogData("ShowDetailScreen", ex)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only acts in the default view: it opens a collapsed chat panel and then sets the minimum
    ''' size.
    ''' </summary>
    Public Sub ExpandChatPanel() Implements IPluginHost.ExpandChatPanel
        Try
            If DEFAULTVIEW = False Then Exit Sub
            If stcMain.Panel2Collapsed Then
                HideChatPanel(False)
                SetMinSize()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetSplitterDistance()
        Try
            ' The minimum left width is 350 less the horizontal padding; for example, padding 5
            ' and 5 gives 340.
            stcMain.Panel1MinSize = 350 - (Me.Padding.Left + Me.Padding.Right)
            ' The pane was opened at the designer's 240: a raised minimum doesn't move the splitter by itself.
            If stcMain.SplitterDistance < stcMain.Panel1MinSize Then stcMain.SplitterDistance = stcMain.Panel1MinSize
            SetMainSplitterDistance()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SaveSplitterDistance()
        Try
            ' Adds the padding back, the inverse of SetSplitterDistance: distance 340 with padding
            ' 10 is saved as 350. Any error here is swallowed without logging.
            Actions.SaveWindowWidth(stcMain.SplitterDistance + (Me.Padding.Left + Me.Padding.Right))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies the center splitter first and then saves it, so the saved width matches what is
    ''' shown.
    ''' </summary>
    Private Sub SetAndSaveCenterSplitterDistance()
        Try
            Me.SetCenterSplitterDistance()
            Me.SaveCenterSplitterDistance()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SaveCenterSplitterDistance()
        Try
            ' Saves the width right of the splitter, for example 1200 - 900 = 300.
            Actions.SaveCenterSplitterWidth(Me.Width - stcCenter.SplitterDistance)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Decides how a newly shown detail form appears. In the default view it acts on the main
    ''' window; otherwise it acts on the form itself. The deciding inputs are idle state, seal flag,
    ''' buzz and the CHAT_POPUP setting.
    ''' </summary>
    Private Sub ChangeWindowState(ByVal fchat As OM.Plugin.Details)
        Try
            Dim sKey = fchat.Key
            Dim chatformPlugin = TryCast(fchat, ChatMaster)
            Dim sIsSeal As Boolean
            Dim extArg As ExtendsChatArgs = Nothing
            If chatformPlugin IsNot Nothing Then
                ' For chat forms the key and seal flag come from the tab's extended arguments, not
                ' from the form.
                extArg = ICHAT_TABS.GetExtendsArg(fchat.Key)
                sKey = extArg.Key
                sIsSeal = extArg.IsSeal
                ' When an auto-reply applies, its window rule is applied (the reply is sent as the message comes) and the window state is left unchanged.
                If (chatformPlugin.CheckAutoReplyMsg(extArg)) Then
                    chatformPlugin.CheckForAutoReply(False, extArg)
                    Exit Sub
                End If
            End If
            If DEFAULTVIEW Then
                ' Visibility is saved before any change; if the window was hidden, the chat's tab
                ' is made active at the end.
                Dim val = Me.Visible
                If Me.Visible = False Then
                    If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then
                        SetWindowSize()
                    End If
                Else
                    If WinMod.IsActiveMainWindow = False Then
                        ' If the main window is visible but not active, the chat key is marked
                        ' active through ActiveChatHelper.
                        ActiveChatHelper.SetActiveKey(sKey, True)
                    End If
                End If
                ' When idle and CHAT_IDLE is set, the main window is minimized behind others, made
                ' visible, and the method returns without changing the tab.
                If CHAT_IDLE AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Idle Then
                    If (WindowState <> FormWindowState.Minimized) Then
                        Me.SendToBack()
                        WindowState = FormWindowState.Minimized
                    End If
                    Me.Visible = True
                    Exit Sub
                Else
                    If sIsSeal = False Then
                        Dim val1 As String = CHAT_POPUP.ToUpper
                        If val1 = "In Minimized State".ToUpper Then
                            If Not Me.Visible Then
                                ' A received buzz skips the minimizing, so the window is shown as
                                ' it is.
                                If extArg IsNot Nothing AndAlso extArg.IsReceivedBuzz = False Then
                                    WinMod.SetMinimizedNoFocusWindow(Me.Handle)
                                End If
                                Me.Visible = True
                            End If
                        ElseIf val1 = "Non-Disturb Display".ToUpper Then
                            If Not Me.Visible Then
                                If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then
                                    If extArg IsNot Nothing AndAlso extArg.IsReceivedBuzz = False Then
                                        WinMod.SetMinimizedNoFocusWindow(Me.Handle)
                                    End If
                                End If
                                Me.Visible = True
                            End If
                            ' Runs whether or not the window was hidden: any status other than
                            ' Online minimizes it.
                            If UserServices.GetCurrentUser.UserStatus <> UserStatus.Online Then
                                WinMod.SetMinimizedNoFocusWindow(Me.Handle)
                            End If
                        Else
                            If (Not Me.Visible) Then
                                Me.Visible = True
                            End If
                        End If
                    Else
                        ' Sealed chats show a hidden main window minimized without focus.
                        If Not Me.Visible Then
                            WinMod.SetMinimizedNoFocusWindow(Me.Handle)
                            Me.Visible = True
                        End If
                    End If
                End If
                If val = False Then
                    ICHAT_TABS.ChangeActiveTab(sKey, True, False)
                End If
            Else
                ' Outside the default view, a buzz only resets the form's size and leaves its
                ' state as is.
                If extArg IsNot Nothing AndAlso extArg.IsReceivedBuzz Then
                    ResetWindowSize(fchat)
                    Exit Sub
                End If
                ' Idle with CHAT_IDLE, or a sealed chat, always ends with the form minimized.
                If (CHAT_IDLE AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Idle) OrElse sIsSeal Then
                    ResetWindowSize(fchat)
                    WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                    If (fchat.WindowState <> FormWindowState.Minimized) Then
                        fchat.WindowState = FormWindowState.Minimized
                    End If
                    Exit Sub
                End If
                Select Case CHAT_POPUP.ToUpper
                    Case "Always on Top".ToUpper
                        ' If a top window already exists for this key, nothing changes; otherwise
                        ' the form is shown normal without focus.
                        If CheckTopWindowExists(fchat.Key) Then Exit Sub
                        WinMod.SetNormalNoFocusWindow(fchat.Handle)
                    Case "In Minimized State".ToUpper
                        ResetWindowSize(fchat)
                        If extArg Is Nothing OrElse extArg.IsReceivedBuzz = False Then
                            WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                            If (fchat.WindowState <> FormWindowState.Minimized) Then
                                fchat.WindowState = FormWindowState.Minimized
                            End If
                        End If
                    Case "Non-Disturb Display".ToUpper
                        ' For example, with limits 10 and 60, an IDLECOUNT of 5 minimizes the
                        ' form. An IDLECOUNT of 30 minimizes it only when the user is not Online.
                        If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then
                            ResetWindowSize(fchat)
                            WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                            If (fchat.WindowState <> FormWindowState.Minimized) Then
                                fchat.WindowState = FormWindowState.Minimized
                            End If
                        Else
                            If UserServices.GetCurrentUser.UserStatus <> UserStatus.Online Then
                                ResetWindowSize(fchat)
                                WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                                If (fchat.WindowState <> FormWindowState.Minimized) Then
                                    fchat.WindowState = FormWindowState.Minimized
                                End If
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            Func.LogData("ChangeWindowState", ex)
        End Try
    End Sub

#End Region


End Class
