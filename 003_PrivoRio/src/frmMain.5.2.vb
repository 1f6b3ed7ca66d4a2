' Hosts plugin forms inside the main window and decides how each one appears. Listing forms are
' created by class name from the plugin assembly and placed in pnlRightfrm or in the right-side
' pnlRightcenter panel. Detail forms either become chat tabs in the main window (default view) or
' become separate top-level windows. ChangeWindowState and the chat-popup setting decide whether
' the main window or the popup shows normally or minimized without focus, based on CHAT_POPUP,
' CHAT_IDLE, the user's status and IDLECOUNT. The fields _pluginList, CURRENTRIGHT_FORM,
' IsCalMonthView and IsTaskBoard_View are shared between these methods, and a form's Init is
' always called before it is shown.
Imports OM.File
Imports OM.User
Imports OM.Client
Imports System.Threading
Imports OM.Packet
Imports OM.OMDB
Imports OM.Common
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports OM.Plugin
Imports System.Collections.Concurrent
Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost


#Region "Detail Screen"

#Region "Plugin Detail Screen"

#Region "Save Dock From"

    ''' <summary>
    ''' Stores the flag as text through CStr, so True is saved as "True". A failed save is logged
    ''' and not rethrown.
    ''' </summary>
    Private Sub SaveIsDockRight(ByVal val As Boolean)
        Try
            OMDB.SaveSettingstoDB("IsDockRight", CStr(val))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#End Region

#Region "Popup Plugin Screen"
    ''' <summary>
    ''' Returns the first loaded plugin whose DetailClassName matches exactly, or Nothing when none
    ''' matches.
    ''' </summary>
    Public Function GetPluginInfo(ByVal detailClassName As String) As PluginInfo
        Return _plugins.Where(Function(p) p.DetailClassName = detailClassName).FirstOrDefault
    End Function
    ''' <summary>
    ''' Same lookup as GetPluginInfo, matched on ModuleClassName instead.
    ''' </summary>
    Public Function GetPluginInfoByModuleName(ByVal moduleClassName As String) As PluginInfo
        Return _plugins.Where(Function(p) p.ModuleClassName = moduleClassName).FirstOrDefault
    End Function
    ''' <summary>
    ''' Replaces whatever is in pnlRightfrm with the plugin's listing form. Nothing happens when the
    ''' plugin has no listing class.
    ''' </summary>
    Private Sub ShowListScreen(ByVal pInfo As PluginInfo, Optional ByVal focusList As Boolean = True)
        Try
            If pInfo.ListingClassName Is Nothing Then Exit Sub
            ' The full type name of the open list is compared with ListingClassName, so choosing
            ' the same plugin again keeps the existing instance.
            If _pluginList IsNot Nothing AndAlso _pluginList.GetType.ToString = pInfo.ListingClassName Then Exit Sub

            ' TryCast gives Nothing when the created object is not a List. In that case the call
            ' exits and the old list stays open.
            Dim plistForm As OM.Plugin.List = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), OM.Plugin.List)
            If plistForm Is Nothing Then Exit Sub
            ' The old list is closed only after the new one was created, so a failed creation
            ' leaves the panel as it was.
            ClosePluginForm()
            _pluginList = plistForm

            plistForm.Dock = DockStyle.Fill
            ' A Form must have TopLevel set to False before it can be added to a panel as a child
            ' control.
            plistForm.TopLevel = False
            ' Init runs before Show, so the list already knows its host, view mode and file path
            ' when it first appears.
            plistForm.Init(Me, DEFAULTVIEW, FILE_PATH)
            plistForm.Show()
            Me.pnlRightfrm.Controls.Clear()
            Me.pnlRightfrm.Controls.Add(plistForm)
            If focusList Then _pluginList.RaiseEvent_FocusList()
            If Me.txtSearch.Visible Then HideSearch(True, True, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes and disposes the current list, then clears the field so later type checks see no
    ''' list. Does nothing when no list is open.
    ''' </summary>
    Private Sub ClosePluginForm()
        Try
            If _pluginList IsNot Nothing Then
                _pluginList.Close()
                _pluginList.Dispose()
                _pluginList = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a plugin list in the right-side panel with its title in lblPluginTitle, and records it
    ''' as the current right-side form.
    ''' </summary>
    Private Sub ShowListRightSideScreen(ByVal pluginName As String, ByVal pInfo As PluginInfo, Optional ByVal focusList As Boolean = True, Optional ByVal isManual As Boolean = False)
        Try
            ' When the user opens it by hand and the right side is collapsed, the panel is first
            ' expanded by calling its click handler with no sender or arguments.
            If isManual AndAlso Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then lblExpandRightPlugins_Click(Nothing, Nothing)
            If pInfo.ListingClassName Is Nothing Then Exit Sub
            ' The plugin name is saved even when the same list is already shown and the method
            ' exits just below.
            SaveRightSidePlugin(pluginName)
            Dim arrName() As String = pInfo.ListingClassName.Split(".")
            Dim currentPlugName As String = String.Empty
            ' A disposed right-side form counts as none. Example: if that panel already holds a
            ' live form of type ListingClassName, nothing changes.
            If CURRENTRIGHT_FORM IsNot Nothing AndAlso Not CURRENTRIGHT_FORM.IsDisposed Then currentPlugName = CURRENTRIGHT_FORM.GetType.ToString()
            If currentPlugName = pInfo.ListingClassName Then
                Exit Sub
            End If

            ' An open _pluginList of the same type is reused. Adding it to pnlRightcenter moves it
            ' out of its previous parent, because a control has only one parent. Any other type
            ' gets a new instance and the old list is closed.
            Dim plistForm As OM.Plugin.List = _pluginList
            If _pluginList Is Nothing OrElse pInfo.ListingClassName <> _pluginList.GetType.ToString() Then
                plistForm = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), OM.Plugin.List)
                If plistForm Is Nothing Then Exit Sub
                ClosePluginForm()
            End If
            ' Both fields now refer to the same form, so a later ClosePluginForm also closes the
            ' right-side list.
            _pluginList = plistForm
            CURRENTRIGHT_FORM = plistForm
            plistForm.Dock = DockStyle.Fill
            plistForm.TopLevel = False
            plistForm.Init(Me, DEFAULTVIEW, FILE_PATH)
            plistForm.Show()
            Me.pnlRightcenter.Controls.Clear()
            Dim titleName As String = plistForm.PluginName
            ' The Reminder plugin is titled "Calendar", and the title is translated through
            ' ChangeLanguageForText.
            If titleName = "Reminder" Then
                titleName = "Calendar"
            End If
            Me.lblPluginTitle.Text = ChangeLanguageForText(titleName)
            ' The list hides its own title because lblPluginTitle now shows it.
            plistForm.RaiseEvent_HideTitle()
            Me.pnlRightcenter.Controls.Add(plistForm)
            If focusList Then _pluginList.RaiseEvent_FocusList()
            If Me.txtSearch.Visible Then HideSearch(True, True, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub RemovePluginDetailHandler()
    End Sub


    ''' <summary>
    ''' IPluginHost entry point: creates the plugin's detail form and passes it to the main overload
    ''' with no chat attempt and no blinking.
    ''' </summary>
    Public Sub ShowDetailScreen(ByVal pInfo As PluginInfo, ByVal userKey As String, ByVal tag As String) Implements IPluginHost.ShowDetailScreen
        Try
            If pInfo.DetailClassName Is Nothing Then Exit Sub

            RemovePluginDetailHandler()
            Dim detailForm As OM.Plugin.Details = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.DetailClassName), OM.Plugin.Details)
            ShowDetailScreen(detailForm, userKey, tag, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Like the overload above, but arg1 and arg2 are handed to the form's creation through
    ''' CreateInstance.
    ''' </summary>
    Public Sub ShowDetailScreen(ByVal pInfo As PluginInfo, ByVal userKey As String, ByVal tag As String, ByVal arg1 As String, Optional ByVal arg2 As String = "") Implements IPluginHost.ShowDetailScreen
        Try
            If pInfo.DetailClassName Is Nothing Then Exit Sub

            RemovePluginDetailHandler()
            Dim detailForm As OM.Plugin.Details = TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.DetailClassName, arg1, arg2), OM.Plugin.Details)
            ShowDetailScreen(detailForm, userKey, tag, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Embedded mode applies only when DEFAULTVIEW is on and the form is not a calendar month view,
    ''' task board view or popup; the form then becomes a chat tab. In every other case it becomes
    ''' its own top-level window, with border, size and position set here. IsCalMonthView and
    ''' IsTaskBoard_View are fields, so they keep the values of the last form shown.
    ''' </summary>
    Public Sub ShowDetailScreen(ByVal frm As OM.Plugin.Details, Optional ByVal userKey As String = "", Optional ByVal tag As String = "", Optional ByVal isTryToChat As Boolean = False, Optional ByVal isBlink As Boolean = False)
        Dim oldWindowsHandle As Integer
        Dim frmDetails As OM.Plugin.Details
        Try
            ' Calendar forms are recognised by their title containing the translated word
            ' "Calendar".
            If Me.IsCalendarMonthView AndAlso frm.Text.Contains(ChangeLanguageForText("Calendar")) Then
                IsCalMonthView = True
            Else
                IsCalMonthView = False
            End If

            ' In task board view, both Calendar and Task forms count as task board windows.
            If Me.IsTaskBoardView Then
                If frm.Text.Contains(ChangeLanguageForText("Calendar")) OrElse frm.Text.Contains(ChangeLanguageForText("Task")) Then
                    IsTaskBoard_View = True
                Else
                    IsTaskBoard_View = False
                End If
            Else
                IsTaskBoard_View = False
            End If
            ' For separate windows, CheckFormExists returning True for this form and tag ends the
            ' call, so no duplicate window opens.
            If Not DEFAULTVIEW OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView Then
                If CheckFormExists(frm, tag) Then Exit Sub 'Check Detail form already exist
            End If
            Dim isWinActive As Boolean = IsActiveMainWindow()
            ' When the main window is inactive and its chat panel is collapsed in embedded mode, a
            ' minimized window gets its minimum size restored and the chat panel is shown before
            ' the tab is added.
            If DEFAULTVIEW AndAlso Not isWinActive AndAlso Not IsCalMonthView AndAlso Not IsTaskBoard_View AndAlso Not frm.IsPopupView AndAlso stcMain.Panel2Collapsed Then
                If Me.WindowState = FormWindowState.Minimized Then SetMinSize(False)
                HideChatPanel(False)
            End If
            RemovePluginDetailHandler()
            frmDetails = frm
            frmDetails.Text = frm.Text

            If frmDetails Is Nothing Then Exit Sub
            frmDetails.Dock = DockStyle.Fill
            ' A Tag of "A" is never overwritten. Any other Tag is replaced by a non-empty tag
            ' argument, e.g. Tag "B" with tag "x" becomes "x".
            If Not String.IsNullOrEmpty(tag) AndAlso frmDetails.Tag <> "A" Then frmDetails.Tag = tag
            ' The foreground window is captured before anything is shown, so
            ' ChangeWindowStateAfterShow can compare against the window that had focus.
            oldWindowsHandle = GetForegroundwindowHandle()
            If DEFAULTVIEW AndAlso Not IsCalMonthView AndAlso Not IsTaskBoard_View AndAlso Not frmDetails.IsPopupView Then
                ' The splitter is positioned only when the first tab is added.
                If ICHAT_TABS.GetTabPagesCount = 0 Then SetSplitterDistance()
                frmDetails.Init(Me, _pluginList, DEFAULTVIEW, FILE_PATH, userKey)
                frmDetails.TopLevel = False
                ICHAT_TABS.AddNewTab(frmDetails, isTryToChat, isBlink)
            Else
                ' Setting TopLevel is guarded on its own so that a failure is logged and the rest
                ' of the window setup still runs.
                Try
                    frmDetails.TopLevel = True
                Catch ex As Exception
                    LogData("ShowDetailScreen1", ex)
                End Try
                ' Reaching this Else means DEFAULTVIEW is off or one of the three flags is set.
                ' Both ShowBorder calls, and both Init calls below, therefore pass False.
                If IsCalMonthView OrElse IsTaskBoard_View OrElse frmDetails.IsPopupView Then
                    frmDetails.ShowBorder(False, ChangeLanguageForText(frmDetails.Text))
                Else
                    frmDetails.ShowBorder(DEFAULTVIEW, ChangeLanguageForText(frmDetails.Text))
                End If

                ' Reminder windows get 450x300 with the same minimum size; all others get 450x500
                ' with a 450x400 minimum. "Reminder" is matched untranslated, unlike Poll and
                ' Votes.
                If frmDetails.Text.Contains("Reminder") Then
                    frmDetails.MinimumSize = New Size(450, 300)
                    frmDetails.Size = New Size(450, 300)
                Else
                    frmDetails.MinimumSize = New Size(450, 400)
                    frmDetails.Size = New Size(450, 500)
                End If

                ' Poll and Votes windows keep their default start position. Every other window
                ' opens at the main window's location before AdjustFormPosition runs.
                If New String() {ChangeLanguageForText("Poll"), ChangeLanguageForText("Votes")}.Where(Function(s) frmDetails.Text.Contains(s)).Count = 0 Then
                    frmDetails.StartPosition = FormStartPosition.Manual
                    frmDetails.Location = Me.Location
                End If
                AdjustFormPosition(frmDetails) 'Adjust Maximized Form when screen change
                If IsCalMonthView OrElse IsTaskBoard_View OrElse frmDetails.IsPopupView Then
                    frmDetails.Init(Me, _pluginList, False, FILE_PATH, userKey)
                Else
                    frmDetails.Init(Me, _pluginList, DEFAULTVIEW, FILE_PATH, userKey)
                End If


            End If

            ' For chat and taskbar-notification forms, the "- Chat" suffix in the title is
            ' replaced with its translation.
            If IsChatWindow(frmDetails) OrElse frmDetails.TaskbarNotification Then
                Dim tempText As String = frmDetails.lblTitle.Text.Replace("- Chat", "- " & ChangeLanguageForText("Chat"))
                frmDetails.lblTitle.Text = tempText
                Dim xArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(frmDetails, frmDetails.Key)
                ' A form is shown directly only when it is not blinking, not a taskbar
                ' notification, has no default message, and is either a one-to-one frmChat or has
                ' Open set. Every other case goes through ChangeWindowState's popup rules.
                If Not isBlink AndAlso Not frmDetails.TaskbarNotification AndAlso xArgs.DefaultMessage Is Nothing AndAlso ((frmDetails.GetType.Equals(GetType(frmChat)) AndAlso Not CType(xArgs, ExtendsChatArgs).IsGroupChat AndAlso Not CType(xArgs, ExtendsChatArgs).IsChatRoom) OrElse CType(xArgs, ExtendsChatArgs).Open) Then
                    ' A hidden main window in embedded mode is revealed according to CHAT_POPUP.
                    ' "In Minimized State" shows it minimized without focus. "Non-Disturb Display"
                    ' shows it normal only when the status is Do Not Disturb and IDLECOUNT lies
                    ' within the minimum and maximum inclusive (e.g. IDLECOUNT equal to the
                    ' minimum), otherwise minimized. Any other setting shows it normal without
                    ' focus.
                    If DEFAULTVIEW AndAlso Not IsCalMonthView AndAlso Not IsTaskBoard_View AndAlso Not frmDetails.IsPopupView AndAlso Not Me.Visible Then
                        ' A main window with a negative X or Y position is resized and placed back
                        ' by SetWindowSize before it is shown.
                        If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then SetWindowSize()
                        If CHAT_POPUP.ToUpper.Equals("In Minimized State".ToUpper) Then
                            ExShowWindow(CType(Me.Handle, Int64), AppWinStyle.MinimizedNoFocus)
                        ElseIf CHAT_POPUP.ToUpper.Equals("Non-Disturb Display".ToUpper) Then
                            If OM.User.UserServices.GetCurrentUser.UserStatus <> OM.User.UserStatus.DoNotDisturb Then
                                ExShowWindow(CType(Me.Handle, Int64), AppWinStyle.MinimizedNoFocus)
                            Else
                                If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME Then
                                    ExShowWindow(CType(Me.Handle, Int64), AppWinStyle.NormalNoFocus)
                                Else
                                    ExShowWindow(CType(Me.Handle, Int64), AppWinStyle.MinimizedNoFocus)
                                End If
                            End If
                        Else
                            ExShowWindow(CType(Me.Handle, Int64), AppWinStyle.NormalNoFocus)
                        End If
                        Me.Visible = True
                    End If
                    ' Show is skipped for a disposed form, since calling Show on it would throw
                    ' ObjectDisposedException.
                    If Not frmDetails.IsDisposed Then
                        frmDetails.Show()
                        frmDetails.BringToFront()
                    End If
                Else
                    ChangeWindowState(frmDetails)
                    ' Separate windows are kept at opacity 0 while their state is adjusted and are
                    ' set back to 1 afterwards, so the in-between state is not visible.
                    If Not DEFAULTVIEW OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frmDetails.IsPopupView Then frmDetails.Opacity = 0
                    frmDetails.Show()
                    If _xClient.IsActive Then
                        ChangeWindowStateAfterShow(frmDetails, oldWindowsHandle)
                        If Not DEFAULTVIEW OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frmDetails.IsPopupView Then
                            ' A minimized popup is briefly restored without focus, messages are
                            ' pumped, and the UI thread waits 100 ms before minimizing it again.
                            If frmDetails.WindowState = FormWindowState.Minimized Then
                                SetNormalNoFocusWindow(CType(frmDetails.Handle, Int64))
                                Application.DoEvents()
                                Thread.Sleep(100)
                                frmDetails.WindowState = FormWindowState.Minimized
                            End If
                        End If
                    End If

                    If Not DEFAULTVIEW OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frmDetails.IsPopupView Then frmDetails.Opacity = 1
                End If
            ElseIf (Not DEFAULTVIEW OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frmDetails.IsPopupView) AndAlso (isBlink AndAlso IsDeskWindow(frmDetails)) OrElse IsNewMailWindow(frmDetails) Then
                ChangeWindowState(frmDetails)

                frmDetails.Show()
                If _xClient.IsActive Then
                    ChangeWindowStateAfterShow(frmDetails, oldWindowsHandle)
                End If
            Else
                frmDetails.Show()
            End If
            ' RaiseAfterShown is reached on every path that did not exit early, always after Show.
            frmDetails.RaiseAfterShown()
            ' The chat panel is expanded only for embedded forms, and only if the main window was
            ' active when the call began.
            If DEFAULTVIEW AndAlso Not IsCalMonthView AndAlso Not IsTaskBoard_View AndAlso Not frmDetails.IsPopupView Then If isWinActive Then ExpandChatPanel()
            Exit Sub
        Catch ex As Exception
            LogData("ShowDetailScreen", ex)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing outside the default view. Otherwise it shows a collapsed Panel2 and reapplies
    ''' the minimum size.
    ''' </summary>
    Public Sub ExpandChatPanel()
        Try
            If Not DEFAULTVIEW Then Exit Sub
            If stcMain.Panel2Collapsed Then
                HideChatPanel(False)
                SetMinSize()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetSplitterDistance()
        Try

            ' Panel1's minimum width is 350 less the horizontal padding, e.g. 350 - (5 + 5) = 340.
            stcMain.Panel1MinSize = 350 - (Padding.Left + Padding.Right)
            SetMainSplitterDistance()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveSplitterDistance()
        Try
            ' The saved width adds the padding back, the inverse of SetSplitterDistance: a
            ' splitter at 340 with padding 5 + 5 saves 350. Errors here are ignored without
            ' logging.
            SaveWindowWidth(stcMain.SplitterDistance + (Padding.Left + Padding.Right))
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Applies the center splitter position first, then stores the position that results.
    ''' </summary>
    Private Sub SetAndSaveCenterSplitterDistance()
        Try
            SetCenterSplitterDistance()
            SaveCenterSplitterDistance()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SaveCenterSplitterDistance()
        Try
            ' The stored value is the distance from the form's right edge, e.g. width 1000 with
            ' the splitter at 700 saves 300.
            SaveCenterSplitterWidth(Me.Width - stcCenter.SplitterDistance)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For ChatMaster forms, the key and seal flag come from the extended chat arguments; a pending
    ''' auto-reply is handled and ends the call. In the default view the main window is adjusted,
    ''' otherwise the popup itself. For other forms xArgs stays Nothing, so the buzz-guarded
    ''' minimize calls are skipped for them.
    ''' </summary>
    Private Sub ChangeWindowState(ByVal fchat As OM.Plugin.Details)
        Dim cm As ChatMaster
        Dim isSeal As Boolean
        Dim ccKey As String
        Dim xArgs As ExtendsChatArgs
        Try
            ccKey = fchat.Key
            cm = TryCast(fchat, ChatMaster)
            If cm IsNot Nothing Then
                xArgs = ICHAT_TABS.GetExtendsArg(fchat.Key)
                ccKey = xArgs.Key
                isSeal = xArgs.IsSeal
                If cm.CheckAutoReplyMsg(xArgs) Then
                    cm.CheckForAutoReply(False, xArgs)
                    Exit Sub
                End If
            End If
            If DEFAULTVIEW Then
                ' Visibility is recorded on entry, so the active tab changes only when the main
                ' window started hidden.
                Dim amVisible As Boolean = Me.Visible

                If Not Me.Visible Then
                    If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then SetWindowSize()
                Else
                    ' When the window is visible but not active, the chat key is marked through
                    ' SetActiveKey.
                    If Not IsActiveMainWindow() Then SetActiveKey(ccKey, True)
                End If
                ' When idle while Available, the main window is sent back and minimized, made
                ' visible, and the call exits without switching tabs.
                If CHAT_IDLE AndAlso OM.User.UserServices.GetCurrentUser.UserStatus = OM.User.UserStatus.Available Then
                    If Me.WindowState <> FormWindowState.Minimized Then
                        Me.SendToBack()
                        Me.WindowState = FormWindowState.Minimized
                    End If
                    Me.Visible = True
                    Exit Sub
                Else
                    ' For a sealed chat, a hidden main window is always shown minimized without
                    ' focus, whatever CHAT_POPUP says.
                    If Not isSeal Then
                        Select Case CHAT_POPUP.ToUpper
                            Case "In Minimized State".ToUpper
                                If Not Me.Visible Then
                                    ' A received buzz stops the no-focus minimize, but the window
                                    ' is still made visible.
                                    If xArgs IsNot Nothing AndAlso Not xArgs.IsReceivedBuzz Then
                                        SetMinimizedNoFocusWindow(CType(Me.Handle, Int64))
                                    End If
                                    Me.Visible = True
                                End If
                            Case "Non-Disturb Display".ToUpper
                                If Not Me.Visible Then
                                    ' While IDLECOUNT is inside the range, the window state is
                                    ' left unchanged here.
                                    If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME Then
                                    Else
                                        If xArgs IsNot Nothing AndAlso Not xArgs.IsReceivedBuzz Then
                                            SetMinimizedNoFocusWindow(CType(Me.Handle, Int64))
                                        End If

                                    End If
                                    Me.Visible = True
                                End If
                                ' This check runs whether or not the window was hidden: any status
                                ' other than Do Not Disturb minimizes the window without focus.
                                If OM.User.UserServices.GetCurrentUser.UserStatus <> OM.User.UserStatus.DoNotDisturb Then
                                    SetMinimizedNoFocusWindow(CType(Me.Handle, Int64))
                                End If

                            Case Else
                                If Not Me.Visible Then
                                    Me.Visible = True
                                End If
                        End Select
                    Else
                        If Not Me.Visible Then
                            SetMinimizedNoFocusWindow(CType(Me.Handle, Int64))
                            Me.Visible = True
                        End If
                    End If
                End If
                If Not amVisible Then
                    ICHAT_TABS.ChangeActiveTab(ccKey, True, False)
                End If
            Else
                ' In popup mode a buzzed chat only loses its maximized state; nothing else is
                ' changed.
                If xArgs IsNot Nothing AndAlso xArgs.IsReceivedBuzz Then
                    ResetWindowSize(fchat)
                    Exit Sub
                Else

                    ' Being idle while Available, or a sealed chat, always ends with the popup
                    ' minimized without focus.
                    If (CHAT_IDLE AndAlso OM.User.UserServices.GetCurrentUser.UserStatus = OM.User.UserStatus.Available) OrElse isSeal Then
                        ResetWindowSize(fchat)
                        SetMinimizedNoFocusWindow(CType(fchat.Handle, Int64))
                        If fchat.WindowState <> FormWindowState.Minimized Then
                            fchat.WindowState = FormWindowState.Minimized
                        End If
                    Else
                        Select Case CHAT_POPUP.ToUpper
                            Case "Always on Top".ToUpper
                                ' If CheckTopWindowExists finds an existing chat for the key, it
                                ' flashes that chat and the call ends. Otherwise the popup is
                                ' shown normal without focus.
                                If CheckTopWindowExists(fchat.Key) Then Exit Sub
                                SetNormalNoFocusWindow(CType(fchat.Handle, Int64))

                            Case "In Minimized State".ToUpper
                                ResetWindowSize(fchat)
                                If xArgs IsNot Nothing AndAlso Not xArgs.IsReceivedBuzz Then

                                    SetMinimizedNoFocusWindow(CType(fchat.Handle, Int64))
                                    If fchat.WindowState <> FormWindowState.Minimized Then
                                        fchat.WindowState = FormWindowState.Minimized
                                    End If
                                End If
                            Case "Non-Disturb Display".ToUpper
                                ' Outside the idle range the popup is minimized. Inside it, the
                                ' popup is minimized unless the user is Do Not Disturb; e.g.
                                ' IDLECOUNT below the minimum always minimizes.
                                If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then
                                    ResetWindowSize(fchat)
                                    SetMinimizedNoFocusWindow(CType(fchat.Handle, Int64))
                                    If fchat.WindowState <> FormWindowState.Minimized Then
                                        fchat.WindowState = FormWindowState.Minimized
                                    End If
                                Else
                                    If OM.User.UserServices.GetCurrentUser.UserStatus <> OM.User.UserStatus.DoNotDisturb Then
                                        ResetWindowSize(fchat)
                                        SetMinimizedNoFocusWindow(CType(fchat.Handle, Int64))
                                        If fchat.WindowState <> FormWindowState.Minimized Then
                                            fchat.WindowState = FormWindowState.Minimized
                                        End If
                                    End If
                                End If
                            Case Else
                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            LogData("ChangeWindowState", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only on maximized forms: restores them to the CHAT_ width, height and position and sets
    ''' the max button image and Tag to "Restore". If the right edge passes the virtual screen
    ''' width, the form is moved left to leave 20 px: width 400, left 1700 and screen 1920 give left
    ''' 1500.
    ''' </summary>
    Private Sub ResetWindowSize(ByVal pluginDetail As OM.Plugin.Details)
        Try
            If pluginDetail Is Nothing Then Exit Sub
            If pluginDetail.WindowState = FormWindowState.Maximized Then
                pluginDetail.WindowState = FormWindowState.Normal
                CType(pluginDetail, frmBorder).lblMax.Image = GetMaxImg()
                CType(pluginDetail, frmBorder).lblMax.Tag = "Restore"
                pluginDetail.Width = CHAT_WIDTH
                pluginDetail.Height = CHAT_HEIGHT
                pluginDetail.Left = CHAT_LEFT
                pluginDetail.Top = CHAT_TOP
                If pluginDetail.Left + pluginDetail.Width > SystemVirtualScreenWidth() Then pluginDetail.Left = SystemVirtualScreenWidth() - pluginDetail.Width - 20
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a one-to-one chat for the key, then a group chat. Returns False when none exists or
    ''' the chat is new; otherwise it flashes that chat and returns True.
    ''' </summary>
    Public Function CheckTopWindowExists(Optional ByVal cckey As String = "") As Boolean
        Dim cm As ChatMaster
        Try
            If ICHAT_TABS.IsChatFormExsits(cckey) Then cm = ICHAT_TABS.GetChatForm(cckey)
            If cm Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(cckey) Then cm = ICHAT_TABS.GetGroupChatForm(cckey)
            If cm Is Nothing Then
                Return False
            End If
            If cm.ExtendsArgs.NewChat Then
                Return False
            End If
            cm.FlashBeginChat(CType(cm.Handle, Int64))
            Return True
        Catch ex As Exception
            LogData("CheckWindowActive", ex)
        End Try
    End Function

    ''' <summary>
    ''' In popup view the key is the argument, or CHAT_KEY when the argument is empty; otherwise it
    ''' is the active tab's key, if any tab exists. Returns True when the chat is the active window,
    ''' its send box has focus, or its handle as text equals the argument.
    ''' </summary>
    Public Function CheckWindowActive(Optional ByVal cckey As String = "") As Boolean
        Dim cm As ChatMaster
        Dim ckey As String
        Try
            If WINDOW_VIEW = WindowViewType.Popup Then
                If Not String.IsNullOrEmpty(cckey) Then
                    ckey = cckey
                Else
                    ckey = CHAT_KEY
                End If
            ElseIf ICHAT_TABS.IsTabExists() Then
                ckey = ICHAT_TABS.GetActiveChatKey
            End If
            ' A missing key becomes an empty string before the lookups.
            If String.IsNullOrEmpty(ckey) Then ckey = String.Empty
            If ICHAT_TABS.IsChatFormExsits(ckey) Then cm = ICHAT_TABS.GetChatForm(ckey)
            If cm Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(ckey) Then cm = ICHAT_TABS.GetGroupChatForm(ckey)
            If cm Is Nothing Then
                Return False
            End If
            If GetActiveWindowHandle().ToString.Equals(cm.Handle.ToString) OrElse cm.txtSend.Focused OrElse cm.Handle.ToString.Equals(cckey) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData("CheckWindowActive", ex)
        End Try
    End Function


#End Region

#End Region
End Class
