Imports NAudio.Wave
Imports System.Threading
Imports PrivoRio.Common
Imports OM.Common
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Security.Permissions
Imports System.Net.NetworkInformation
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports OM.RD
Imports OM.Plugin
Imports System.Windows.Forms.VisualStyles
Imports System.Web
Imports System.Diagnostics
Imports System.Reflection
Imports System.Management
Imports OM.DragDrop
Imports NHunspellExtender
Imports Newtonsoft
Imports System.Collections.Concurrent
Imports OM.File
Imports System.Data.SqlClient
Imports OM.User
Imports OM.ChatCommands

Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

    ''' <summary>
    ''' Decides how a newly shown chat or detail window gets the user's attention. When DEFAULTVIEW
    ''' is on, it works on the main form and the active-chat marker; otherwise it works on fchat's
    ''' own window. The choice depends on the CHAT_POPUP setting, the chat's seal, group,
    ''' notification, snooze and buzz flags, and the user's status. Paths that do not return early
    ''' end with a flash of fchat's window. Any exception is logged and swallowed, so callers never
    ''' see a failure.
    ''' </summary>
    Private Sub ChangeWindowStateAfterShow(ByVal fchat As Details, ByVal prevActiveWin As Long)
        Try
            Dim chatformKey As String = fchat.Key
            Dim isSnooze As Boolean = False
            Dim isSeal As Boolean
            Dim isGroupChat As Boolean
            Dim isNotification As Boolean
            Dim isBuzz As Boolean
            Dim previousFontPosition As String = Nothing
            ' Only a ChatMaster carries extended chat arguments. For any other Details form, every
            ' flag stays False, previousFontPosition stays Nothing and the key stays fchat.Key.
            Dim chatform As ChatMaster = TryCast(fchat, ChatMaster)
            If Not chatform Is Nothing Then
                Dim args As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(fchat.Key)
                ' The key used later for ActiveChatHelper is replaced by the bare JID of the send
                ' target. CheckTopWindowExists still receives fchat.Key.
                chatformKey = chatform._sendKey.BareJid.ToString()
                isSeal = args.IsSeal
                isGroupChat = args.IsGroupChat
                isNotification = args.IsNotification
                isSnooze = args.IsSnooze
                Dim isChatRoom As Boolean = args.IsChatRoom
                isBuzz = args.IsReceivedBuzz


                ' A panel Tag of "M" makes the restore steps below bring a minimized chat back as
                ' Maximized. Any other value, including Nothing, restores it to Normal.
                previousFontPosition = chatform.ChatPanel.Tag
            End If

            ' Read once and reused by the Non-Disturb branches. The later checks in the
            ' chat-window branch query the status again.
            Dim isUsercurrentStatusOffline As Boolean = (UserServices.GetCurrentUser().UserStatus = OM.User.UserStatus.Offline)
            ' If user default chat view is NO chat tab
            If DEFAULTVIEW Then
                Dim key As String = chatformKey
                ' If chat is idle then chat window in minimized state otherwise 
                If CHAT_IDLE AndAlso UserServices.GetCurrentUser.UserStatus = OM.User.UserStatus.Available Then
                    HIDE_MIN = True
                    If WindowState <> FormWindowState.Minimized Then
                        Me.SendToBack()
                        WindowState = FormWindowState.Minimized
                    End If
                    ' A hidden main form is made visible, now minimized, before the flash is
                    ' started.
                    If Me.Visible = False Then
                        Me.Visible = True
                    End If

                    If Not chatform Is Nothing Then
                        chatform.FlashBeginChat(fchat.Handle)
                    Else
                        Modcommon.FlashBeginChatAlways(fchat.Handle)
                    End If
                    ' Returning here skips the final FlashBeginChatAlways, because the flash was
                    ' already started just above.
                    Return
                ElseIf isGroupChat AndAlso Not isNotification Then
                    Return
                Else
                    ' Snoozed chats return here, so the snooze checks further down in this branch
                    ' always see False.
                    If (isSnooze) Then
                        Return
                    End If
                    ' IsChatFocus is False when the main form's active tab is not a chat. It is
                    ' passed on to SetActiveKey in the offline Non-Disturb case.
                    Dim IsChatFocus As Boolean = True
                    If Me.IsActiveTabIsNotChat Then IsChatFocus = False
                    ' private chat as a COMMON chat
                    If Not isSeal Then
                        ' Both sides are upper-cased, so the setting matches whatever its letter
                        ' case. A value that matches no case does nothing here and falls through
                        ' to the final flash.
                        Select Case CHAT_POPUP.ToUpper
                            ' For general chat Keep always on top
                            Case "Always on Top".ToUpper
                                ' If the chat form is already opened, don't need to bring it to top
                                If CheckTopWindowExists(fchat.Key) Then
                                    Return
                                Else

                                    ' This records whether the main form was minimized before
                                    ' being restored. The form is then raised even when
                                    ' CheckWindowActive("") reports it as already active.
                                    Dim previousWinState As Boolean
                                    If WindowState = FormWindowState.Minimized Then
                                        previousWinState = True
                                        ChangeMinimizedWindowState()
                                    End If
                                    If (CheckWindowActive("") = False OrElse previousWinState = True) Then
                                        Me.Activate()
                                        Me.BringToFront()
                                        WinMod.MakeWindowTop(Me.Handle)
                                        If Not chatform Is Nothing Then
                                            chatform.SetSendFocus(False)
                                        End If
                                    End If
                                End If
                            Case "Non-Disturb Display".ToUpper
                                ' While the user is not offline, the chat is only marked active
                                ' and nothing is raised. When offline, the main form is raised
                                ' only for a notification and only while IDLECOUNT lies inside the
                                ' inclusive Non-Disturb window. For example, with bounds 3 and 10,
                                ' an IDLECOUNT of 3 or 10 raises it and 11 does not.
                                If isUsercurrentStatusOffline = False Then
                                    If Not WinMod.IsActiveMainWindow Then
                                        ActiveChatHelper.SetActiveKey(key, True)
                                    End If
                                Else
                                    If (IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME) Then
                                        If isNotification AndAlso Not isSnooze Then
                                            ChangeMinimizedWindowState()
                                            Me.Activate()
                                            Me.BringToFront()
                                            WinMod.MakeWindowTop(Me.Handle)
                                            If Not chatform Is Nothing Then
                                                chatform.SetSendFocus(False)
                                            End If
                                        End If
                                    End If
                                    ' The key is marked active only when the main window is not
                                    ' active or a non-chat tab has focus. The focus flag is passed
                                    ' through unchanged.
                                    If Not WinMod.IsActiveMainWindow OrElse IsChatFocus = False Then
                                        ActiveChatHelper.SetActiveKey(key, IsChatFocus)
                                    End If
                                End If
                            ' In this mode the main form is never raised. The chat is marked
                            ' active with focus only when the main window is inactive.
                            Case "In Minimized State".ToUpper
                                If Not WinMod.IsActiveMainWindow Then
                                    ActiveChatHelper.SetActiveKey(key, True)
                                End If
                        End Select
                    Else
                        ' Chat is sealed
                        If Not WinMod.IsActiveMainWindow Then
                            ActiveChatHelper.SetActiveKey(key, True)
                        End If
                    End If
                End If
            Else
                ' A received buzz overrides every popup setting unless the user is in Do Not
                ' Disturb. The chat is restored, forced to the front, flashed, and the method
                ' returns.
                If isBuzz AndAlso UserServices.GetCurrentUser.UserStatus <> OM.User.UserStatus.DoNotDisturb Then
                    If (fchat.WindowState = FormWindowState.Minimized) Then
                        If previousFontPosition = "M" Then
                            fchat.WindowState = FormWindowState.Maximized
                        Else
                            fchat.WindowState = FormWindowState.Normal
                        End If
                    End If
                    ' Setting TopMost to True and then straight back to False lifts the window
                    ' above other applications without leaving it pinned on top.
                    fchat.TopMost = True
                    fchat.Activate()
                    fchat.BringToFront()
                    fchat.TopMost = False
                    WinMod.MakeWindowTop(fchat.Handle)
                    ' FlashWindow and BringWindowToTop is taken care

                    If Not chatform Is Nothing Then
                        chatform.SetSendFocus(False)
                    End If
                    FlashBeginChatAlways(fchat.Handle)
                    Return
                End If

                ' From here on, a user who is not offline only gets a flash. The popup modes below
                ' are evaluated only for an offline user.
                If isUsercurrentStatusOffline = False Then
                    FlashBeginChatAlways(fchat.Handle)
                    Return
                End If
                ' If user default chat view is CHAT TAB
                If Not isSeal Then
                    Select Case CHAT_POPUP.ToUpper
                        ' Private chat as COMMON chat simple text chat or offline text chat

                        Case "Always on Top".ToUpper
                            ' An existing top window for this key ends the method with no flash.
                            If CheckTopWindowExists(fchat.Key) Then
                                Return
                            End If
                            ' For general chat Keep always on top
                            If fchat.WindowState = FormWindowState.Minimized Then
                                If previousFontPosition = "M" Then
                                    fchat.WindowState = FormWindowState.Maximized
                                Else
                                    fchat.WindowState = FormWindowState.Normal
                                End If
                            End If
                            fchat.Activate()
                            fchat.BringToFront()
                            WinMod.MakeWindowTop(fchat.Handle)
                            If Not chatform Is Nothing Then
                                chatform.SetSendFocus(False)
                            End If

                        Case "Non-Disturb Display".ToUpper
                            If (UserServices.GetCurrentUser.UserStatus <> OM.User.UserStatus.Offline) Then
                                ' The window is minimized without taking focus and then flashed,
                                ' instead of being activated.
                                WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                                If fchat.WindowState <> FormWindowState.Minimized Then fchat.WindowState = FormWindowState.Minimized
                                If Not chatform Is Nothing Then
                                    chatform.FlashBeginChat(fchat.Handle)
                                Else
                                    Modcommon.FlashBeginChatAlways(fchat.Handle)
                                End If
                            Else
                                ' The same inclusive idle window and notification rule as in the
                                ' main-form branch decide whether the chat window itself is
                                ' raised.
                                If (IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME) Then
                                    If isNotification AndAlso Not isSnooze Then
                                        fchat.Activate()
                                        fchat.BringToFront()
                                        WinMod.MakeWindowTop(fchat.Handle)
                                        If Not chatform Is Nothing Then
                                            chatform.SetSendFocus(False)
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                End If
            End If
            ' Every path that did not return early ends here, so the chat's taskbar entry flashes
            ' at least once.
            Modcommon.FlashBeginChatAlways(fchat.Handle)
        Catch ex As Exception
            LogData("ChangeWindowStateAfterShow", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Looks for an already open form of the same kind and key as frm. If that form is visible, it
    ''' is restored from minimized, brought to the front, and True is returned. A False result,
    ''' including after any exception, means no such visible form was found.
    ''' </summary>
    Private Function CheckFormExists(ByVal frm As Details, ByVal tag As String) As Boolean
        Try
            Dim Chatform As Details = Nothing
            ' Only an exact frmChat type uses the chat-tab registry; a subclass goes through the
            ' caption checks below. Other forms are classified by their caption text, and the
            ' first matching case wins. For example, a caption containing both "Mail" and
            ' "Announcement" is handled as mail.
            If frm.GetType() Is GetType(frmChat) Then
                If Modcommon.ICHAT_TABS.IsChatFormExsits(frm.Key) Then
                    Chatform = Modcommon.ICHAT_TABS.GetChatForm(frm.Key)
                End If
            Else
                Select Case True
                    Case frm.Text.Contains("Mail")
                        ' For a mail caption, a tag of "M" looks in the mail forms. Any other tag
                        ' looks up an announcement form with the same key.
                        If tag = "M" Then
                            Chatform = DirectCast(Util.MailForms(frm.Key), Details)
                        Else
                            Chatform = Util.GetAnnouncementForm(frm.Key)
                        End If
                    Case frm.Text.Contains("Announcement")
                        Chatform = Util.GetAnnouncementForm(frm.Key)
                    Case frm.Text.Contains("Reminder")
                        Chatform = DirectCast(Util.ReminderForms(frm.Key), Details)
                        If Not Chatform Is Nothing Then
                            ' A found reminder form is reset to a fixed 450 by 300 size, also as
                            ' its minimum, and repainted.
                            Chatform.MinimumSize = New System.Drawing.Size(450, 300)
                            Chatform.Size = New System.Drawing.Size(450, 300)
                            Chatform.Invalidate()
                        End If
                    Case frm.Text.Contains("Note")
                        Chatform = DirectCast(Util.NotesForms(frm.Key), Details)
                    Case frm.Text.Contains("Meeting")
                        Chatform = DirectCast(Util.MeetingForms(frm.Key), Details)
                    ' The Desk and AI chat forms are matched by their full type name, because
                    ' their captions are not checked.
                    Case frm.GetType().ToString().Equals("OM.Desk.TicketDetail")
                        Chatform = DirectCast(Util.DeskForms(frm.Key), Details)
                    Case frm.GetType().ToString().Equals("OM.Obo.OboChat")
                        Chatform = DirectCast(Util.AiChatForms(frm.Key), Details)

                End Select
            End If
            If Not Chatform Is Nothing AndAlso Chatform.Visible = True Then
                If Chatform.WindowState = FormWindowState.Minimized Then
                    Chatform.WindowState = FormWindowState.Normal
                End If
                Chatform.BringToFront()
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    ' Adjust the form position 
    Public Sub AdjustFormPosition(ByVal frm As Details) Implements OM.Plugin.IPluginHost.AdjustFormPosition
        ' Cascades a new detail window from the saved CHAT_LEFT, CHAT_TOP, CHAT_WIDTH and
        ' CHAT_HEIGHT, shifted by the number of open forms.
        Dim newCount As Integer = 1
        Try
            ' Check how many forms are opened
            newCount = Util.AnnouncementForms.Count + Util.ChatForms.Count
            newCount = newCount + Util.GroupChatForms.Count + Util.MailForms.Count
            newCount = newCount + Util.NotesForms.Count + Util.ReminderForms.Count + Util.TaskForms.Count

            ' If form is CHAT form or MAIL form
            If IsChatWindow(frm) OrElse IsMailWindow(frm) OrElse IsDeskWindow(frm) OrElse IsTaskWindow(frm) OrElse IsOboWindow(frm) OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView OrElse IsReminderWindow(frm) Then

                ' With CHAT_MAX set to "M", the form is maximized to the working area and its
                ' maximize button switches to the restore image, tagged "Max". The saved chat
                ' bounds are then assigned as well.
                If CHAT_MAX.Equals("M") Then
                    frm.MaximumSize = SystemScreenWorkingAreaSize(Me)
                    frm.Location = New Point(0, 0)
                    frm.Size = frm.MaximumSize
                    frm.WindowState = FormWindowState.Maximized
                    ' This cast requires frm to derive from frmBorder. Otherwise the exception is
                    ' logged and the rest of the positioning is skipped.
                    DirectCast(frm, frmBorder).lblMax.Image = GetRestoreImg()
                    DirectCast(frm, frmBorder).lblMax.Tag = "Max"
                    frm.Location = New Point(CHAT_LEFT, CHAT_TOP)
                    frm.Left = CHAT_LEFT
                    frm.Top = CHAT_TOP
                    frm.Width = CHAT_WIDTH
                    frm.Height = CHAT_HEIGHT
                Else

                    frm.Left = CHAT_LEFT
                    frm.Top = CHAT_TOP
                    frm.Width = CHAT_WIDTH
                    frm.Height = CHAT_HEIGHT
                End If
            End If
            ' Only non-maximized forms are clamped and cascaded.
            If frm.WindowState <> FormWindowState.Maximized Then
                ' The right-edge clamp leaves a 20 px margin. For example, on a 1920 px wide
                ' virtual screen, a 600 px form at Left 1500 overflows (2100 > 1920) and moves to
                ' 1920 - 600 - 20 = 1300.
                If frm.Left + frm.Width > SystemVirtualScreenWidth() Then
                    frm.Left = SystemVirtualScreenWidth() - frm.Width - 20
                End If
                ' Each counted open form shifts the new one 20 px right and down. For example,
                ' with newCount 3 and CHAT_LEFT 100, the form lands at Left 140.
                Dim l As Integer = frm.Left + (20 * (newCount - 1))
                Dim t As Integer = frm.Top + (20 * (newCount - 1))
                If (Not IsValidWindowPosition(l, t, frm.Width, frm.Height)) Then
                    ' When the position is invalid and too far left, both coordinates restart at
                    ' 20. The restart is stored in CHAT_LEFT and CHAT_TOP so later windows cascade
                    ' from there. A non-positive top alone is corrected only for this form.
                    If l <= 0 Then
                        l = 20
                        CHAT_LEFT = l
                        t = 20
                        CHAT_TOP = t
                    End If
                    If t <= 0 Then
                        t = 20
                    End If
                End If
                ' A top within 200 px of the virtual screen bottom wraps to 20 and is saved. For
                ' example, with a height of 1080, t = 900 is over 880 and becomes 20.
                If t > SystemVirtualScreenHeight() - 200 Then
                    t = 20
                    CHAT_TOP = t
                End If
                frm.Left = l
                frm.Top = t
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Plugins receive this main form instance as their host window.
    ''' </summary>
    Public Function GetMainForm() As Form Implements OM.Plugin.IPluginHost.GetMainForm
        Return Me
    End Function
    Public Sub ShowMainForm(Optional ByVal isShow As Boolean = False, Optional ByVal maketop As Boolean = False) Implements OM.Plugin.IPluginHost.ShowMainForm
        Try
            ' When maketop is set, isShow is ignored and False is passed instead.
            If maketop Then
                ShowMainformstate(False)
            Else
                ShowMainformstate(isShow)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowDetailForm(ByVal frm As Details, Optional ByVal isTryToChat As Boolean = False, Optional isBlink As Boolean = False) Implements OM.Plugin.IPluginHost.ShowDetailForm
        Try
            ' The two middle arguments are always passed as empty strings for plugin callers.
            ShowDetailScreen(frm, "", "", isTryToChat, isBlink)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ShowNewNotesAlert(noteID As String, noteTitle As String, userID As Long)
        ' The alert object is built before the new-user check, but it is never shown for a new
        ' user. BeginInvoke queues ShowNotes on the form's UI thread, so this can be called from
        ' any thread and returns before the alert appears.
        Dim newnote As New NewNotesAlert(noteID, noteTitle, userID)
        Try
            If AM_NEW_USER Then
                Return
            End If
            Me.BeginInvoke(New MethodInvoker(AddressOf newnote.ShowNotes))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ChangeUnreadMailcountInNotification()
        Try
            If Util.ChatBottomForms.Count > 0 Then
                Dim ChatforKey As String()
                ' The keys are copied into an array first, so entries can be added to or removed
                ' from ChatBottomForms during the loop without breaking enumeration.
                ReDim ChatforKey(Util.ChatBottomForms.Count - 1)
                Util.ChatBottomForms.Keys.CopyTo(ChatforKey, 0)
                Dim frm As Notification
                For Each key As String In ChatforKey
                    frm = DirectCast(Util.ChatBottomForms(key), Notification)
                    If Not frm Is Nothing Then
                        ' Only the exact MessageNotification type is handled. A mail notification
                        ' with unread mails refreshes its count. A mail notification without
                        ' unread mails that is not a notes notification is closed.
                        If frm.Mmail AndAlso frm.UnReadmails AndAlso frm.GetType().Equals(GetType(MessageNotification)) Then
                            DirectCast(frm, MessageNotification).ChangeUnreadMailcount()
                        ElseIf frm.Mmail AndAlso Not frm.Notes AndAlso frm.GetType().Equals(GetType(MessageNotification)) Then
                            frm.Close()
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowNewMailAlert(maildate As String)
        Try
            ' Nothing is shown while the mail plugin is disabled. The title text is localized
            ' before it is displayed.
            If Not PluginServices.IsMailPluginEnabled() Then
                Return
            End If
            ShowUnreadMailnotify(ChangeLanguageForText("New Mail Message"), maildate, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ShowTasksAlert(taskcount As String)
        ShowTaskListAlert(ChangeLanguageForText("Tasks Available"), taskcount)
    End Sub

    ' Add the announcement info to recent grid
    Public Sub AddAnnouncementToRecentGrid(ByVal msgid As String, ByVal isUnread As Boolean)

        Try
            ' Announcements share the recent list with users under the key msgid plus "/Announce",
            ' for example "42/Announce". The key is inserted only if it is not already recent.
            Dim keyVal As String = msgid + "/Announce"

            If Not frmUsers.IsRecentUser(keyVal) Then
                RecentUsersHelper.InsertRecentUser(keyVal)
            End If

            ' The grid row is drawn only while the Recent tab is showing. The stored recent entry
            ' is updated either way.
            If RECENT_TAB_SELECTED Then
                frmUsers.lblNouser.Visible = False
                frmUsers.AddAnnoucementToRecentGrid(msgid, True, Nothing)
                frmUsers.dgvUsers.Refresh()
            End If
            ' Unread announcements mark the recent entry, update the Recent tab counter and flash
            ' the main window FLASH_COUNT times.
            If isUnread = True Then
                NewRecentUsersHelper.AddRecentUser(keyVal, False, False)
                frmUsers.SetMessageCountforRecentTab()
                FlashWin.Flash(Me.Handle, FlashWin.FLASH_COUNT)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Change the AI Chat Last Comment Details in RecentTabGrid
    ''' </summary>
    ''' <param name="chatKey">Chat Key</param>
    ''' <param name="lastMessage">Last Comment Message</param>
    ''' <remarks></remarks>
    Public Sub ChangeAIChatRecentGrid(chatKey As String, lastMessage As String, Optional isOutgoing As Boolean = False, Optional replyMessageID As String = "") Implements OM.Plugin.IPluginHost.ChangeAIChatRecentGrid
        Try
            ' A null or empty lastMessage means the draft was cleared. The saved draft, the chat's
            ' send box text and the recent entry's draft are all emptied, and the cell is
            ' repainted if the Recent tab is showing.
            If String.IsNullOrEmpty(lastMessage) Then
                CollectionHelper.DeleteDraftMsg(chatKey)
                Dim extcArgs As ExtendsChatArgs = BrowserChatCollection.GetExtendsChatArg(chatKey)
                If Not extcArgs Is Nothing Then
                    extcArgs.SendBox = ""
                End If
                Dim recentAI As RecentInfo = RecentCollection.GetRecent(chatKey)
                If Not recentAI Is Nothing Then
                    recentAI.draftmsg = ""
                    If RECENT_TAB_SELECTED Then
                        frmUsers.UpdateCellValue(chatKey)
                        frmUsers.dgvUsers.Invalidate()

                    End If
                End If
            Else
                ' A non-empty message updates the recent row only while the Recent tab is
                ' selected. Otherwise nothing changes.
                If Not RECENT_TAB_SELECTED Then Return
                frmUsers.ChangeRecentTabUserGrid(chatKey, True, lastMessage, False, False,
                                                 isOutgoing, False, "", False, replyMessageID,
                                                 False, "", False, False, Nothing, "", False, True,
                                                 False, False, False, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeReportListTab()
        Try
            ' The shortcut flag is set before the report list opens, so it is already True while
            ' that form loads.
            _isShortcutReport = True
            OpenListForm("OM.Report.TempList")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeMailListTab()
        Try
            ' Each list tab is opened by the full type name of its list form.
            OpenListForm("OM.Mail.frmMail")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ' Switch to next tab when closing current chat tab
    Public Sub MoveToNextTab(ByVal key As String)
        Try
            ' Nothing happens when no chat form exists for the key. Otherwise the move is handed
            ' to the "movetonexttab" script in the chat's web page, with the key as its only
            ' argument.
            Dim chatForm As ChatMaster = Modcommon.GetChatForm(key)
            If chatForm Is Nothing Then
                Return
            End If
            chatForm.webChat.Document.InvokeScript("movetonexttab", New String() {key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeNotesListTab()
        Try
            OpenListForm("OM.Notes.frmNotes")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Sub ChangeReminderListTab()
        Try
            OpenListForm("OM.Reminders.frmReminder")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeTaskListTab()
        Try
            OpenListForm("OM.Task.TaskList")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeDriveListTab()
        Try
            OpenListForm("OM.Drive.DriveFilesList")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeDeskListTab()
        Try
            OpenListForm("OM.Desk.Main")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeWallListTab()
        Try

            ' The wall plugin must have a button in the plugin tools, or nothing happens. A
            ' top-level plugin opens itself; otherwise it is shown in the main form's plugin area
            ' and the main window is brought up.
            Dim btn As Control = GetControlFromPluginTools("OutputWall")

            If btn Is Nothing Then
                Return
            Else
                Dim plugin As OutputPlugin = PluginServices.GetPlugin("OutputWall")
                If Not plugin Is Nothing AndAlso plugin.TopLevel Then
                    plugin.OpenPlugin()
                Else
                    ShowServerPlugin(btn)
                    ShowMainWindow()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeUnreadMailCount()
        ' The counter is clamped at zero, so a decrement from 0 leaves it at 0. Open mail
        ' notifications are then refreshed to match.
        UNREAD_MAIL = UNREAD_MAIL - 1
        If UNREAD_MAIL < 0 Then
            UNREAD_MAIL = 0
        End If
        ' If form is mail, need to refresh the unread mail count in bottom notification
        ChangeUnreadMailcountInNotification()
    End Sub
    Public Sub SetAlertIcon(ByVal controlName As String, ByVal img As Image)
        Try
            ' Only the first exact PluginImage control with the given name receives the image;
            ' later matches are not touched.
            For Each cont As Control In pnlTools.Controls
                If cont.GetType.Equals(GetType(PluginImage)) AndAlso cont.Name = controlName Then
                    DirectCast(cont, PluginImage).SetImage(img)
                    Return
                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Sub SetAlertIcon(ByVal pluginName As String, Optional ByVal saveNotificationCount As Boolean = True, Optional ByVal isWithoutAttention As Boolean = False, Optional ByVal isRedNotification As Boolean = False, Optional ByVal isGreenNotification As Boolean = False) Implements OM.Plugin.IPluginHost.SetAlertIcon
        ' The options are copied into a notification object and applied later on the UI thread.
        ' This call returns before the icon changes.
        Dim addnotification As New AddPluginNotification()
        addnotification.pluginFullName = pluginName
        addnotification._saveNotificationCount = saveNotificationCount
        addnotification._isWithoutAttention = isWithoutAttention
        addnotification._isRedNotification = isRedNotification
        addnotification._isGreenNotification = isGreenNotification
        Try
            Me.BeginInvoke(New MethodInvoker(AddressOf addnotification.AddPluginNotification))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub RemoveAlertIcon(ByVal pluginName As String, Optional ByVal saveNotificationCount As Boolean = True) Implements OM.Plugin.IPluginHost.RemoveAlertIcon
        ' Only the plugin name is passed on. The removal runs later on the UI thread.
        Dim removenotification As New RemovePluginNotification()
        removenotification.pluginFullName = pluginName
        Try
            Me.BeginInvoke(New MethodInvoker(AddressOf removenotification.RemovePluginNotification))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetCurrentUserRole() As String Implements OM.Plugin.IPluginHost.GetCurrentUserRole
        Return ExClient.Client.Role
    End Function

    Public Function GetServerIpPort() As String Implements OM.Plugin.IPluginHost.GetServerIpPort
        ' The "IP and port" reported to plugins is the web API URL.
        Return GetWebApiUrl()
    End Function

    Public Function GetServerIpOnly() As String Implements OM.Plugin.IPluginHost.GetServerIpOnly
        Return ExClient.Client.ServerIP
    End Function

    Public Function GetFilePort() As Integer Implements OM.Plugin.IPluginHost.GetFilePort
        Return ExClient.Client.StreamPort
    End Function

    Public Function IsLatestServer(ByVal major As Integer, ByVal minor As Integer, ByVal build As Integer) As Boolean Implements OM.Plugin.IPluginHost.IsLatestServer
        ' The three numbers are combined into a Version and compared by Modcommon.
        Return Modcommon.IsLatestServer(New Version(major, minor, build))
    End Function

    Public Function GetSpellCheck() As Boolean Implements OM.Plugin.IPluginHost.GetSpellCheck
        Return Modcommon.SPELL_CHECK
    End Function

    Public Function SetCloseTab(ByVal st As Boolean) As Object
        ' The flag is stored in the shared CLOSE_CANCEL value.
        CLOSE_CANCEL = st
    End Function

    Public Function GetServerDisconnect() As Boolean Implements OM.Plugin.IPluginHost.GetServerDisconnect
        Try
            ' The connection counts as down whenever the client is not authenticated. If reading
            ' the client throws, the method also reports a disconnect.
            Return ExClient.Client.Authenticated = False
        Catch ex As Exception
            LogData(ex)
            Return True
        End Try
    End Function

End Class
