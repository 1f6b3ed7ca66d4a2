' Implements the plug-in host side of the main window, so that loaded plug-ins can reach the
' client's state and user interface through IPluginHost. Most calls resolve a target in one of
' three ways: they scan the tool-bar icons in pnlTools (PluginImage controls whose Tag holds a
' PluginInfo), they read connection details from ExClient.Client(), or they hand work to
' ICHAT_TABS, Util or Modcommon. Flags such as IsCalendarMonthView, IsTaskBoardView, DEFAULTVIEW
' and UNREAD_MAIL are shared by several members here; for example, the setters for the calendar
' and task-board views decide whether ActivateMain and ShowMainformstate act at all. Some calls
' are queued with BeginInvoke so they run on the UI thread, and others run on the caller's thread.
Imports System.Linq
Imports System.Text
Imports OM.User
Imports OM.Common
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.OMDB
Imports OM.Plugin
Imports System.Globalization
Imports System.ComponentModel
Imports System.Timers

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

    Public Sub ChangeWallListTab() Implements IPluginHost.ChangeWallListTab
        Try
            ' The wall tool must be present in the tool bar; if it is not, the call does nothing.
            Dim ctrl As Control = GetControlFromPluginTools("OutputWall")
            'written in case where this plugin is not loaded.
            If ctrl Is Nothing Then Return
            Dim p = PluginServices.GetPlugin("OutputWall")
            ' A TopLevel plug-in opens in its own window. Otherwise its control is shown in the
            ' server plug-in area, and the main window is brought up so the user can see it.
            If p IsNot Nothing AndAlso p.TopLevel Then
                p.OpenPlugin()
            Else
                ShowServerPlugin(ctrl)
                ShowMainWindow()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeUnreadMailCount() Implements IPluginHost.ChangeUnreadMailCount
        ' Each call accounts for one mail read. The count is clamped so it never goes below zero:
        ' from 0 it drops to -1 and is reset to 0 before the notification count is refreshed.
        UNREAD_MAIL = UNREAD_MAIL - 1
        If UNREAD_MAIL < 0 Then
            UNREAD_MAIL = 0
        End If
        ChangeUnreadMailcountInNotification()
    End Sub

    Public Sub SetAlertIcon(controlName As String, img As Image) Implements IPluginHost.SetAlertIcon
        Try
            ' This matches by exact type, so subclasses of PluginImage are skipped, and by a
            ' case-sensitive Name. Only the first match is changed. FindPluginIcon matches more
            ' loosely than this.
            For Each c As Control In pnlTools.Controls
                If c.GetType().Equals(GetType(PluginImage)) Then
                    If c.Name = controlName Then
                        CType(c, PluginImage).SetImage(img)
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the alert dot on the plug-in's icon in the tool bar (pnlTools): the filled dot, the
    ''' hollow one (isWithoutAttention), red or green. The work is queued on the UI thread and the
    ''' caller does not wait. saveNotificationCount is accepted for the callers; the dot itself is
    ''' not stored, a plug-in sets it again when it loads.
    ''' </summary>
    Public Sub SetAlertIcon(pluginName As String, Optional saveNotificationCount As Boolean = True, Optional isWithoutAttention As Boolean = False, Optional isRedNotification As Boolean = False, Optional isGreenNotification As Boolean = False) Implements IPluginHost.SetAlertIcon
        Try
            ' BeginInvoke needs the form's window handle. If the handle is missing, the throw is
            ' logged here. Exceptions raised later inside the queued lambda happen on the UI
            ' thread, outside this Try.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim icon = FindPluginIcon(pluginName)
                                                 If icon Is Nothing Then Exit Sub
                                                 ' Only one style is applied, in a fixed order: red,
                                                 ' then green, then hollow, then the plain dot. If
                                                 ' both red and green are passed, red wins.
                                                 If isRedNotification Then
                                                     icon.ShowRedNotification()
                                                 ElseIf isGreenNotification Then
                                                     icon.ShowGreenNotification()
                                                 ElseIf isWithoutAttention Then
                                                     icon.ShowNotificationWithoutAttention()
                                                 Else
                                                     icon.ShowNotification()
                                                 End If
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the alert dot off the plug-in's icon. The removal is queued on the UI thread and the
    ''' caller does not wait for it.
    ''' </summary>
    Public Sub RemoveAlertIcon(pluginName As String, Optional saveNotificationCount As Boolean = True) Implements IPluginHost.RemoveAlertIcon
        Try
            ' A name that matches no icon makes the queued work a no-op, so callers may remove a
            ' dot that was never set.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim icon = FindPluginIcon(pluginName)
                                                 If icon IsNot Nothing Then icon.HideNotification()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The tool-bar icon of the plug-in, matched by PluginName or control name; Nothing when there is none.</summary>
    Private Function FindPluginIcon(pluginName As String) As PluginImage
        ' A null or empty name returns Nothing before the scan, so it can never match an icon
        ' whose name is empty.
        If String.IsNullOrEmpty(pluginName) Then Return Nothing
        For Each c As Control In pnlTools.Controls
            ' TryCast accepts PluginImage subclasses too. The comparison ignores case and tries
            ' PluginName first, then the control Name, and the first icon that matches either one
            ' is returned.
            Dim icon = TryCast(c, PluginImage)
            If icon Is Nothing Then Continue For
            If String.Equals(icon.PluginName, pluginName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(icon.Name, pluginName, StringComparison.OrdinalIgnoreCase) Then Return icon
        Next
        Return Nothing
    End Function

    Public Function GetCurrentUserRole() As String Implements IPluginHost.GetCurrentUserRole
        Return ExClient.Client().Role
    End Function

    Public Function GetServerIpPort() As String Implements IPluginHost.GetServerIpPort
        ' Returns whatever GetWebApiUrl builds, not a bare address; GetServerIpOnly gives the
        ' address alone.
        Return GetWebApiUrl()
    End Function

    Public Function GetServerIpOnly() As String Implements IPluginHost.GetServerIpOnly
        Return ExClient.Client().ServerIP
    End Function

    Public Function GetFilePort() As Integer Implements IPluginHost.GetFilePort
        Return ExClient.Client().StreamPort
    End Function

    Public Function IsLatestServer(major As Integer, minor As Integer, build As Integer) As Boolean Implements IPluginHost.IsLatestServer
        ' Only major, minor and build are compared; the Version built here carries no revision
        ' part.
        Return Modcommon.IsLatestServer(New Version(major, minor, build))
    End Function

    Public Function GetSpellCheck() As Boolean Implements IPluginHost.GetSpellCheck
        Return SPELL_CHECK
    End Function

    Public Function SetCloseTab(ByVal st As Boolean) Implements IPluginHost.SetCloseTab
        ' Stores the plug-in's wish into the shared CLOSE_CANCEL flag, which the main form's
        ' tab-closing code reads.
        CLOSE_CANCEL = st
    End Function

    ''' <summary>
    ''' If the client check throws, the host reports itself as disconnected.
    ''' </summary>
    Public Function GetServerDisconnect() As Boolean Implements IPluginHost.GetServerDisconnect
        Dim rslt As Boolean
        Try
            rslt = Not ExClient.Client().Authenticated
        Catch ex As Exception
            LogData(ex)
            rslt = True
        End Try
        Return rslt
    End Function

    Public Function GetFilterUsersList() As String Implements IPluginHost.GetFilterUsersList
        Try
            Dim sb As StringBuilder = New StringBuilder()
            ' ReSharper disable once LoopCanBeConvertedToQuery
            For Each luserr As OM.User.UserInfo In UserCollection.GetUsers()
                If CheckHideUser(luserr.UserId, luserr.Groupname) = True Then
                    sb.AppendFormat("{0};", luserr.UserId)
                End If
            Next
            ' Drops the trailing separator. Users 5 and 9 give "5;9;", which becomes "5;9". With
            ' no hidden users the result is an empty string. If an exception occurs, the empty
            ' Catch lets the function return Nothing.
            If sb.Length > 0 Then
                sb.Remove(sb.Length - 1, 1)
            End If
            Return sb.ToString()
        Catch
        End Try
    End Function

    Public Function CheckFreeVersion() As Boolean Implements IPluginHost.CheckFreeVersion
    End Function

    Public Function GetSortType() As Integer Implements IPluginHost.GetSortType
        ' Maps the sort setting to the plug-in's numeric code: Groups becomes 2 and Name becomes
        ' 0. Any other SORT_VIEW value falls through to the Integer default of 0.
        Select Case SORT_VIEW
            Case SortType.Groups
                Return 2
            Case SortType.Name
                Return 0
        End Select
    End Function


    Public Sub FlashWindowHandle() Implements IPluginHost.FlashWindowHandle
        ' This acts only when the default view is on and the form is hidden. It shows the form,
        ' raises it, and flashes the taskbar entry FlashWin.FLASH_COUNT times.
        If DEFAULTVIEW = True AndAlso Me.Visible = False Then
            Me.Visible = True
            Me.Activate()
            Me.BringToFront()
            FlashWin.Flash(Me.Handle, FlashWin.FLASH_COUNT)
        End If
    End Sub


    Public Sub SetActiveWindowKey(ByVal kkey As String) Implements IPluginHost.SetActiveWindowKey
        Try
            ' Strips the first character of the key, so "Xabc" becomes "abc", and then selects
            ' that user in the user list. An empty or null key makes the expression throw, and the
            ' empty Catch swallows it.
            CHAT_KEY = Strings.Right(kkey, kkey.Length - 1)
            frmUsers.ChangeUserSelection(CHAT_KEY, False)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' returns active tab user key
    ''' </summary>

    Public Function GetActiveWindowKey() As String Implements IPluginHost.GetActiveWindowKey
        Try
            ' PluginKey converts the active tab's chat key into the form plug-ins expect. On
            ' failure the function returns Nothing.
            Return PluginKey(ICHAT_TABS.GetActiveChatKey())
        Catch
        End Try
    End Function

    Public Sub ActivateMain() Implements IPluginHost.ActivateMain

        Try

            ' While a calendar month view or task board view is flagged, the call clears those
            ' flags instead of activating the form. Activation happens only when none of the flags
            ' is set.
            If IsCalendarMonthView = True Or IsCalMonthView = True Or IsTaskBoardView = True Then
                IsCalMonthView = False
                IsTaskBoard_View = False
                Me.IsCalendarMonthView = False
                Me.IsTaskBoardView = False
            Else
                Me.Activate()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub SetSystemTrayIcon(img As Icon) Implements IPluginHost.SetSystemTrayIcon
        ' Replaces the tray icon with the plug-in's image. RemoveSystemTrayIcon restores the
        ' default.
        Me.NotifyIcon1.Icon = img
    End Sub

    Public Sub ShowMainformstate(Optional ByVal isShow As Boolean = False) Implements IPluginHost.ShowMainformstate
        Try
            ' While a calendar month view or task board is shown, restoring the main form is
            ' skipped entirely, even when isShow is True.
            If (IsCalendarMonthView = True OrElse IsTaskBoardView = True) Then
                Exit Sub
            End If
            If (DEFAULTVIEW = True OrElse isShow = True) Then
                If (Me.Visible = False) Then
                    Me.Visible = True
                End If
                If Me.WindowState = FormWindowState.Minimized Then
                    ' The tag on lblMax records whether the form was maximized before it was
                    ' minimized, and that decides whether the form is restored maximized or
                    ' normal.
                    If lblMax.Tag = "Max" Then
                        Me.TopMost = True
                        ' OnWindowStateChanged is called with the target state before WindowState
                        ' is assigned. TopMost is held on during the change so the restored form
                        ' comes up above other windows.
                        Me.OnWindowStateChanged(FormWindowState.Maximized)
                        Me.WindowState = FormWindowState.Maximized
                        Me.TopMost = False
                    Else
                        Me.TopMost = True
                        Me.OnWindowStateChanged(FormWindowState.Normal)
                        Me.WindowState = FormWindowState.Normal
                        Me.TopMost = False
                    End If
                Else
                    ' When the form is not minimized, turning TopMost on and then off raises it
                    ' above other windows without leaving it pinned on top.
                    Me.TopMost = True
                    Me.TopMost = False
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowPluginInformation() Implements IPluginHost.ShowPluginInformation
        Try
            For Each c As Control In pnlTools.Controls
                ' Looks for the tool named "Information". It marks that icon selected and loads
                ' its form. It hides the search box if that box is visible. If the right side is
                ' not expanded, it expands it by running the same handler the label click uses. If
                ' no tool has that name, nothing happens.
                If c.Name = "Information" Then
                    SetSelectedIcon(c)
                    LoadForms(FrmType.Information, True, False)
                    If txtSearch.Visible = True Then HideSearch(False, True, False, False)
                    If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then lblExpandRightPlugins_Click(Nothing, Nothing)
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub ShowUserList() Implements IPluginHost.ShowUserList
        Try
            For Each c As Control In pnlTools.Controls
                ' Follows the same steps as ShowPluginInformation, but for the tool named "User"
                ' and the user form.
                If c.Name = "User" Then
                    SetSelectedIcon(c)
                    LoadForms(FrmType.User, True, False)
                    If txtSearch.Visible = True Then HideSearch(False, True, False, False)
                    If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then lblExpandRightPlugins_Click(Nothing, Nothing)
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowSettings() Implements IPluginHost.ShowSettings
        Try
            ' Always opens the settings form on its "Display" page.
            ShowSettingsForm("Display", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveSystemTrayIcon(Optional img As Icon = Nothing) Implements IPluginHost.RemoveSystemTrayIcon
        ' With no image, the default tray icon comes back. IS_PAUSE_NOTIFY chooses which of the
        ' two resource icons is used, so the icon matches the notification pause state.
        If img Is Nothing Then
            If IS_PAUSE_NOTIFY Then
                Me.NotifyIcon1.Icon = My.Resources.om_p1
            Else
                Me.NotifyIcon1.Icon = My.Resources.om_icon1
            End If
        Else
            Me.NotifyIcon1.Icon = img
        End If
    End Sub

    Public Sub SetTaskBoardView(show As Boolean) Implements IPluginHost.SetTaskBoardView
        ' Only records the flag. ShowMainformstate and ActivateMain read it later to decide
        ' whether to restore or activate the main form.
        IsTaskBoardView = show
    End Sub


    ''' <summary>
    ''' Sets calendar form state to check whether user clicked calender month view
    ''' </summary>

    Public Sub SetCalendarMonthView(show As Boolean) Implements IPluginHost.SetCalendarMonthView
        IsCalendarMonthView = show
    End Sub

    Public Function GetListForm() As List Implements IPluginHost.GetListForm
        ' Returns the list form that the main form currently holds in _pluginList. OpenListForm
        ' reassigns this value.
        Return _pluginList
    End Function

    Public Function GetUsersPhoto(userID As Long, Optional displayName As String = "") As Image Implements IPluginHost.GetUsersPhoto
        Try
            Dim photoStatus As OM.User.UserStatus
            ' For an unknown user, photoStatus keeps its default value, and a photo is still
            ' requested with that status and the display name given.
            Dim foundUser As LUser = UserCollection.GetUser(userID)
            If foundUser IsNot Nothing Then
                photoStatus = foundUser.UserStatus
            End If
            Dim photo As String = ""
            Return Modcommon.GetUserPhoto(userID, photoStatus, True, False, True, True, 1, False, displayName, photo)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function IsDisallowPaste() As Boolean Implements IPluginHost.IsDisallowPaste
        Return DISALLOW_PASTE
    End Function

    Public Function DisallowPasteAlertMessage() As String Implements IPluginHost.DisallowPasteAlertMessage
        ' Gives plug-ins the same alert text that the main client shows when pasting is blocked.
        Return GetDisallowPasteAlertMessage()
    End Function

    Public Function IsFileBlock() As Boolean Implements IPluginHost.IsFileBlock
        Return FILE_BLOCK
    End Function

    Public Function SearchText() As String Implements IPluginHost.SearchText
        ' Returns the live text of the main search box, so plug-ins can filter with the user's
        ' current query.
        Return txtSearch.Text
    End Function

    Public Function AnnouncementCollection() As System.Collections.Generic.Dictionary(Of String, Details) Implements OM.Plugin.IPluginHost.AnnouncementCollection
        ' These members pass through the per-type form registries held in Util, so plug-ins and
        ' the host read from the same registry.
        Return Util.AnnouncementForms
    End Function

    Public Function MailCollection() As System.Collections.Hashtable Implements OM.Plugin.IPluginHost.MailCollection
        Return Util.MailForms
    End Function

    Public Function ReminderCollection() As System.Collections.Hashtable Implements OM.Plugin.IPluginHost.ReminderCollection
        Return Util.ReminderForms
    End Function

    Public Function NotesCollection() As System.Collections.Hashtable Implements OM.Plugin.IPluginHost.NotesCollection
        Return Util.NotesForms
    End Function

    Public Function DeskCollection() As Hashtable Implements OM.Plugin.IPluginHost.DeskCollection
        Return Util.DeskForms
    End Function

    Public Function TaskCollection() As Hashtable Implements OM.Plugin.IPluginHost.TaskCollection
        Return Util.TaskForms
    End Function
    Public Function MeetingCollection() As System.Collections.Hashtable Implements OM.Plugin.IPluginHost.MeetingCollection
        Return Util.MeetingForms
    End Function

    Public Function AiChatCollection() As Hashtable Implements OM.Plugin.IPluginHost.AiChatCollection
        Return Util.AiChatForms
    End Function


    ''' <summary>
    ''' Reads and writes the form kept in Util.OboForm, so a value set through this property is what
    ''' the host sees there.
    ''' </summary>
    Public Property OboForm As Details Implements OM.Plugin.IPluginHost.OboForm
        Set(value As OM.Plugin.Details)
            Util.OboForm = value
        End Set
        Get
            Return Util.OboForm
        End Get
    End Property


    Public Function GetDetailForm() As Details Implements OM.Plugin.IPluginHost.GetDetailForm

    End Function

    Public Sub ShowReminderNotification(keyy As String, msgg As String) Implements IPluginHost.ShowReminderNotification
        Try
            Dim chatform As ChatMaster
            ' Looks for a one-to-one chat form first, then a group chat form with the same key. If
            ' neither exists, the notification is dropped.
            If ICHAT_TABS.IsChatFormExsits(keyy) Then
                chatform = ICHAT_TABS.GetChatForm(keyy)
            End If
            If chatform Is Nothing Then
                If ICHAT_TABS.IsGroupChatFormExsits(keyy) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(keyy)
                End If
            End If
            If chatform IsNot Nothing Then
                chatform.ShowUserNotify(msgg)
            End If
        Catch ex As Exception
            LogData("CloseTab", ex)
        End Try
    End Sub


    Public Function GetMobileStatusImagePlugin() As Image Implements IPluginHost.GetMobileStatusImagePlugin
        Try
            Return Modcommon.GetMobileStatusImage()
        Catch ex As Exception
            LogData("CloseTab", ex)
        End Try
    End Function


    Public Sub CloseTab(key As String, Optional isDirectClose As Boolean = False) Implements IPluginHost.CloseTab
        Try
            ' A direct close runs at once on the caller's thread. Otherwise the close is queued on
            ' the UI thread as a non-direct close, and the caller does not wait for it.
            If isDirectClose Then
                ICHAT_TABS.CloseTab(key, isDirectClose)
            Else
                Me.BeginInvoke(New MethodInvoker(Sub() ICHAT_TABS.CloseTab(key, False)))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub DirectCloseTab(key As String) Implements OM.Plugin.IPluginHost.DirectCloseTab

        Try
            ' Always closes at once on the caller's thread, the same as CloseTab called with
            ' isDirectClose set to True.
            ICHAT_TABS.CloseTab(key, True)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    Public Sub ChangeTabTitle(key As String, title As String, newkey As String, frm As Details) Implements IPluginHost.ChangeTabTitle
        Try
            ' Passes the old key, the new title, the new key and the plug-in's form to the tab
            ' control, which renames the tab in place.
            ICHAT_TABS.ChangePluginTabTitle(key, title, newkey, frm)
        Catch ex As Exception
            LogData("CloseTab", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the list window matching he listformFullClassName else Nothing.
    ''' </summary>
    ''' <param name="listformFullClassName"></param>

    Public Function GetListForm(listformFullClassName As String) As Object Implements IPluginHost.GetListForm
        Try
            ' Despite the name, this returns the PluginInfo stored in the Tag of the first tool
            ' whose ListingClassName equals the argument exactly (case-sensitive), not a form
            ' instance. If there is no match, or a Tag whose ListingClassName is null causes a
            ' throw, the result is Nothing.
            For Each c As Control In pnlTools.Controls
                If c.GetType().Equals(GetType(PluginImage)) Then
                    Dim pInfo As PluginInfo = CType(c.Tag, PluginInfo)
                    If pInfo IsNot Nothing AndAlso pInfo.ListingClassName.Equals(listformFullClassName) Then
                        Return pInfo
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the list window referenced by listformFullClassName.
    ''' </summary>
    ''' <param name="listformFullClassName"></param>

    Public Sub OpenListForm(listformFullClassName As String) Implements IPluginHost.OpenListForm
        ' Focuses the list by default.
        OpenListForm(listformFullClassName, True)
    End Sub

    ''' <summary>
    ''' Opens the list window referenced by listformFullClassName.
    ''' </summary>
    ''' <param name="listformFullClassName"></param>

    Public Sub OpenListForm(listformFullClassName As String, focusList As Boolean) Implements IPluginHost.OpenListForm
        ' Shows the main window first if it is not active, then acts on the first tool whose
        ' PluginInfo has this ListingClassName. When the centre's right panel is collapsed, the
        ' list opens in the centre; BELREDOR.Report.TempList opens in its own window instead. When the
        ' panel is open, the list opens on the right side. Exceptions are logged.
        Dim p As PluginInfo
        Try
            ' The main window is shown first, so the list is opened into a visible form.
            If Not WinMod.IsActiveMainWindow Then
                ShowMainWindow()
            End If
            For Each c As Control In pnlTools.Controls
                If c.GetType().Equals(GetType(PluginImage)) Then
                    p = CType(c.Tag, PluginInfo)
                    If p IsNot Nothing AndAlso p.ListingClassName.Equals(listformFullClassName) Then
                        ' _isShortcutReport is consumed once. When it is set, the icon selection
                        ' is left as it is and the flag is reset, so the next call selects the
                        ' icon again.
                        If Not _isShortcutReport Then
                            SetDeselectedIcon()
                            CType(c, PluginImage).SetSelectedImage(Nothing)
                        Else
                            _isShortcutReport = False
                        End If
                        If stcCenter.Panel2Collapsed Then
                            If p.ListingClassName = "BELREDOR.Report.TempList" Then
                                LoadPluginAsSeparateWindow(p.ListingClassName)
                            Else
                                ' Both plug-in names are read from _pluginList after
                                ' ShowListScreen, so they follow whichever list that call leaves
                                ' there.
                                ShowListScreen(p, focusList)
                                _searchPluginName = _pluginList.PluginName
                                _activePluginName = _pluginList.PluginName
                            End If
                            ' Runs only on the centre-panel path, after a list has been opened in
                            ' the centre or in its own window.
                            OM.Plugin.Func.FlushMemory()
                        Else

                            ' The right-side panel is keyed by plug-in name, so the name is looked
                            ' up from the listing class before the list is shown there.
                            Dim plgName As String = ServerPluginServices.GetPluginNameFromPluginListName(listformFullClassName)

                            ShowListRightSideScreen(plgName, p, True, True)

                        End If
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetNotesListForm(listformFullClassName As String) As List Implements IPluginHost.GetNotesListForm
        Try
            For Each c As Control In pnlTools.Controls
                If c.GetType().Equals(GetType(PluginImage)) Then
                    Dim pInfo As PluginInfo = CType(c.Tag, PluginInfo)
                    If pInfo IsNot Nothing AndAlso pInfo.ListingClassName.Equals(listformFullClassName) Then
                        ' Builds a new instance from the plug-in's assembly on every call rather
                        ' than reusing an open list. If the created object is not a List, TryCast
                        ' gives Nothing.
                        Return TryCast(PluginServices.CreateInstance(pInfo.AssemblyPath, pInfo.ListingClassName), List)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Sub OpenChatForm(chatKey As String, filename As String, send As Boolean, Optional replyMessageID As String = "", Optional ByVal displayName As String = "", Optional ByVal messageDate As DateTime = #1/1/1900#) Implements IPluginHost.OpenChatForm
        Try
            ' When no reply ID is given, the value "101" is passed on instead.
            If String.IsNullOrEmpty(replyMessageID) Then replyMessageID = "101"
            ' A key containing "conference" goes down the group path. Every branch ends the same
            ' way: an empty filename starts the screen clipper, and a filename sends that image.
            If chatKey.Contains("conference") Then
                Dim chatform As ChatMaster = Nothing
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
                If chatform IsNot Nothing Then
                    If String.IsNullOrEmpty(filename) Then
                        chatform.OnNewScreenClipper(chatKey)
                    Else
                        chatform.OnSendImageFromSnip(filename, chatKey, send, replyMessageID, displayName, messageDate)
                    End If
                Else
                    ' When no group form is open: if the database has no chat room for the key, a
                    ' group chat is opened straight from the JID with sending disabled. If a room
                    ' exists, the room form is created and then fetched from the tabs by key.
                    Dim room = OMDB.GetChatRoom(chatKey)
                    If room Is Nothing Then
                        Dim groupJid As OM.Packet.Jid = New OM.Packet.Jid(chatKey)
                        chatform = ICHAT_TABS.OpenGroupChat(groupJid, Nothing, True, True, True, True, "", False, "", "", "", "", "", "", False, 0)
                        ICHAT_TABS.GroupChatDisableSend(chatform, ICHAT_TABS.GetExtendsArg(chatform, groupJid.Bare))
                        If String.IsNullOrEmpty(filename) Then
                            chatform.OnNewScreenClipper(chatKey)
                        Else
                            chatform.OnSendImageFromSnip(filename, chatKey, send, replyMessageID, displayName, messageDate)
                        End If
                    Else
                        ChatRoom.CreateChatRoomForm(_xClient, room.ChatRoomID, "", "", "", False)
                        Dim mainChatForm As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)
                        ' The fetch can come back empty, and then no action follows.
                        If mainChatForm IsNot Nothing Then
                            If String.IsNullOrEmpty(filename) Then
                                mainChatForm.OnNewScreenClipper(chatKey)
                            Else
                                mainChatForm.OnSendImageFromSnip(filename, chatKey, send, replyMessageID, displayName, messageDate)
                            End If
                        End If
                    End If
                End If
            Else
                Dim chatform As ChatMaster = Nothing
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetChatForm(chatKey)
                End If
                If chatform IsNot Nothing Then
                    If String.IsNullOrEmpty(filename) Then
                        chatform.OnNewScreenClipper(chatKey)
                    Else
                        ' One-to-one sends always use an empty reply ID, an empty display name and
                        ' the 1/1/1900 date, whatever the caller passed.
                        chatform.OnSendImageFromSnip(filename, chatKey, send, "", "", #1/1/1900#)
                    End If
                Else
                    ' An unknown user gets no window and no action. The second existence check is
                    ' made with the user's own key, which can differ from chatKey.
                    Dim chatUser = UserCollection.GetUser(Modcommon.UserID(chatKey))
                    If chatUser IsNot Nothing AndAlso Not ICHAT_TABS.IsChatFormExsits(chatUser.Key) Then
                        chatform = ICHAT_TABS.OpenChatWindow(chatUser, Nothing, True, False, False, True, False, False, False)
                        If String.IsNullOrEmpty(filename) Then
                            chatform.OnNewScreenClipper(chatKey)
                        Else
                            chatform.OnSendImageFromSnip(filename, chatKey, send, "", "", #1/1/1900#)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowChatForm(ByVal toUserKey As String, ByVal message As String) Implements IPluginHost.ShowChatForm
        Try
            Dim toUser = UserCollection.GetUser(Modcommon.UserID(toUserKey))
            ' The message is built before the branch, but it is used only when a new chat window
            ' has to be opened with it.
            Dim msg As New OM.Packet.protocol.client.Message
            msg.Type = OM.Packet.protocol.client.MessageType.chat
            msg.To = toUser.JKey
            msg.From = ExClient.Client().MyJid
            msg.Body = message
            msg.Id = OM.Common.Func.GetUniqueAlphaNumericID()
            If ICHAT_TABS.IsChatFormExsits(toUser.Key) = False Then
                ICHAT_TABS.OpenChatWindow(toUser, msg, True, False, True, False, True, False, False)
            Else
                Dim f As frmChat = ICHAT_TABS.GetChatForm(toUser.Key)
                If f IsNot Nothing Then
                    SetActiveChatWindow(toUser.Key, False)
                    ' For an open chat, the user's draft is saved, the message is sent through the
                    ' normal send box, and then the draft is put back, so the draft survives the
                    ' send.
                    Dim txtt As String = f.txtSend.Text
                    f.txtSend.Text = String.Empty
                    f.txtSend.AppendText(message)
                    f.Send("", "", False)
                    f.txtSend.Text = txtt

                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ResponseOBOChatReply(chatKey As String, message As String, Optional isStream As Boolean = False, Optional isDone As Boolean = True) Implements IPluginHost.ResponseOBOChatReply
        Try
            Dim user As LUser
            ' The user is looked up before the branch. On the one-to-one path an unknown user
            ' makes user.Key throw, and the exception is logged.
            user = UserCollection.GetUser(Modcommon.UserID(chatKey))
            Dim msg As New OM.Packet.protocol.client.Message
            Dim chatform As frmChat = Nothing
            If chatKey.Contains("conference") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatform = CType(ICHAT_TABS.GetGroupChatForm(chatKey), frmChat)
                End If
            Else
                chatform = CType(ICHAT_TABS.GetChatForm(user.Key), frmChat)
            End If
            If chatform IsNot Nothing Then
                ' isStream and isDone are passed through, so a streamed reply can arrive in
                ' several calls before the final one.
                chatform.OnOboReplyCompleted(chatKey, message, isStream, isDone)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ResponseOBOChatError(chatKey As String, Optional errorMessage As String = "") Implements IPluginHost.ResponseOBOChatError
        Try
            Dim chatform As frmChat = Nothing
            If chatKey.Contains("conference") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatform = CType(ICHAT_TABS.GetGroupChatForm(chatKey), frmChat)
                End If
            Else
                Dim user As LUser = UserCollection.GetUser(Modcommon.UserID(chatKey))
                ' Unlike the reply handler, an unknown user here ends the call quietly.
                If user Is Nothing Then
                    Exit Sub
                End If
                chatform = CType(ICHAT_TABS.GetChatForm(user.Key), frmChat)
            End If

            If chatform IsNot Nothing Then
                chatform.OnOboReplyFailed(chatKey, errorMessage)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsGroupChatFormExsits(gKey As String) As Boolean Implements IPluginHost.IsGroupChatFormExsits
        Try
            ' If the check throws, the error is logged and the function returns the Boolean
            ' default of False.
            Return ICHAT_TABS.IsGroupChatFormExsits(gKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetGroupChatForm(gKey As String) As Details Implements IPluginHost.GetGroupChatForm
        Try
            ' If the lookup throws, the error is logged and the function returns Nothing.
            Return ICHAT_TABS.GetGroupChatForm(gKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub OpenGroupchatForm(pluginName As String, groupKey As String, groupTabName As String, groupTitle As String, inviteUsers As String, Optional remoteServerID As Long = 0) Implements IPluginHost.OpenGroupchatForm
        Try
            ' The group JID is built from groupKey and the current user's display name. The host's
            ' own JID is passed as the inviter, together with the plug-in name, the invite list
            ' and the remote server ID.
            ICHAT_TABS.OpenGroupChat(CreateJID(groupKey, ExClient.Client().Displayname), ExClient.Client().MyJid, True, False, True, False, groupTabName, True, groupTitle, pluginName, inviteUsers, "", "", "", False, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class
