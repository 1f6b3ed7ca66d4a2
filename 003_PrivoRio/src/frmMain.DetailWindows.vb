' Hosts detail windows for plugins: it restores and positions plugin windows, reopens an already
' open form instead of a duplicate, and decides after a window is shown whether to raise,
' minimize, flash or only mark it active. Chat windows are looked up through ICHAT_TABS,
' one-to-one chats first and group chats second; CheckTopWindowExists and CheckWindowActive share
' this lookup, and ChangeWindowStateAfterShow calls both. Window geometry comes from the shared
' CHAT_LEFT, CHAT_TOP, CHAT_WIDTH and CHAT_HEIGHT settings, which AdjustFormPosition can also
' write back. The remaining IPluginHost members forward alerts, recent-grid updates and list-tab
' switches to other helpers, and most of them log exceptions through LogData instead of
' rethrowing.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports ICSharpCode.SharpZipLib.Zip
Imports NAudio.Wave

Imports OM
Imports OM.Chat.Search
Imports OM.Client
Imports OM.Client.ClientServices
Imports OM.Common
Imports OM.Common.Auth.Authentication
Imports OM.Common.CustomDialog
Imports OM.Common.DataCache
Imports OM.Common.DbPathServices
Imports OM.Common.FileUpload
Imports OM.Common.HttpClientHelper
Imports OM.Common.Infrastructure
Imports OM.Common.Upload
Imports OM.Desk
Imports OM.File
Imports OM.Mail
Imports OM.Mails
Imports BELREDOR.Obo
Imports OM.OMDB
Imports OM.Packet
Imports OM.Plugin
Imports BELREDOR.Report
Imports OM.User
Imports OM.User.UserServices



Imports File_Upload.FileServices
Imports OM.Task
Imports System.Data.Common
Imports OM.RD
Imports OM.Common.TextTranslation
Imports OM.DragDrop
Imports OM.ChatCommands


Imports OM.ChatHyperLink.FileDownloader
Imports MimeKit
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports OM.Common.ApiServicesHelper
Imports File_Upload
Imports PrivoRio.User
Imports OM.Common.WindowsFormsAsync
Imports OM.Common.Download
Imports OM.Common.WinMessage
Imports PrivoRio.Common
Imports PrivoRio.OMDB
Imports OM.OMCache
Imports OM.Common.RectangleScreen
Imports OM.Room
Imports OM.Common.Upload.UploadDbHelper
Imports System.Net.Http
Imports OM.loc
Imports System.Web
Imports OM.Common.WebCam
Imports System.Data.Entity
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports OM.Outlook


Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

#Region "variables"
    '=====Declarations======='

#End Region

#Region "Resetwindow"
    ''' <summary>
    ''' Only a maximized plugin window is changed: it returns to Normal, its lblMax label gets the
    ''' maximize image and the tag "Restore", and its bounds are reset to the stored chat geometry.
    ''' A window in any other state is left as it is.
    ''' </summary>
    Private Sub ResetWindowSize(pluginDetail As Plugin.Details)

        Try

            If pluginDetail Is Nothing Then Return
            Dim fState As FormWindowState = pluginDetail.WindowState
            If fState = FormWindowState.Maximized Then
                pluginDetail.WindowState = FormWindowState.Normal
                pluginDetail.lblMax.Image = GetMaxImg()
                pluginDetail.lblMax.Tag = "Restore"
                pluginDetail.Width = CHAT_WIDTH
                pluginDetail.Height = CHAT_HEIGHT
                pluginDetail.Left = CHAT_LEFT
                pluginDetail.Top = CHAT_TOP
                ' Pulls the window back inside the virtual screen with a 20 px margin, e.g. screen
                ' width 1920, width 600, left 1500: 2100 > 1920, so left becomes 1920 - 600 - 20 =
                ' 1300.
                If pluginDetail.Left + pluginDetail.Width > SystemVirtualScreenWidth() Then
                    pluginDetail.Left = SystemVirtualScreenWidth() - pluginDetail.Width - 20
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
#End Region

#Region "Tab Manager"
    ''' <summary>
    ''' Returns True and flashes the chat when a one-to-one or group chat form exists for cckey and
    ''' is not flagged NewChat. If no form is found, or if an exception is logged, the function ends
    ''' with the Boolean default False.
    ''' </summary>
    Public Function CheckTopWindowExists(Optional cckey As String = "") As Boolean Implements Plugin.IPluginHost.CheckTopWindowExists
        Try

            Dim chatform As ChatMaster
            If ICHAT_TABS.IsChatFormExsits(cckey) Then
                chatform = ICHAT_TABS.GetChatForm(cckey)
            End If
            ' The group-chat collection is checked only when no one-to-one form matched, so a key
            ' present in both resolves to the one-to-one form.
            If chatform Is Nothing Then
                If ICHAT_TABS.IsGroupChatFormExsits(cckey) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(cckey)
                End If
            End If
            If chatform Is Nothing Then Return False
            ' A window still flagged as a new chat counts as absent, so the caller goes on to
            ' raise windows itself.
            If chatform.ExtendsArgs.NewChat Then Return False
            chatform.FlashBeginChat(chatform.Handle)
            Return True
        Catch ex As Exception
            LogData("CheckWindowActive", ex)
        End Try
    End Function
    ''' <summary>
    ''' Picks the key to test. In Popup view it uses cckey, or CHAT_KEY when cckey is empty. In any
    ''' other view it uses the active tab's key, so cckey matters there only in the final handle
    ''' comparison. Returns True when that form is the OS foreground window, its send box has focus,
    ''' or cckey equals its handle as text.
    ''' </summary>
    Public Function CheckWindowActive(Optional cckey As String = "") As Boolean Implements IPluginHost.CheckWindowActive


        Try
            Dim chatKey As String
            If WINDOW_VIEW = WindowViewType.Popup Then
                If Not String.IsNullOrEmpty(cckey) Then
                    chatKey = cckey
                Else
                    chatKey = CHAT_KEY
                End If
            Else
                If ICHAT_TABS.IsTabExists() Then
                    chatKey = ICHAT_TABS.GetActiveChatKey()
                End If
            End If
            ' A Nothing key is turned into an empty string, so the lookups below always receive a
            ' string.
            If String.IsNullOrEmpty(chatKey) Then chatKey = String.Empty

            Dim chatform As ChatMaster
            If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                chatform = ICHAT_TABS.GetChatForm(chatKey)
            End If
            If chatform Is Nothing Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
            End If
            If chatform Is Nothing Then Return False

            ' Handles are compared through their text forms, so a caller can also pass a window
            ' handle's decimal text as cckey to match this form.
            If WinMod.GetActiveWindowHandle.ToString.Equals(chatform.Handle.ToString) OrElse chatform.txtSend.Focused OrElse chatform.Handle.ToString.Equals(cckey) Then
                Return True
            End If
        Catch ex As Exception
            LogData("CheckWindowActive", ex)
        End Try
        Return False
    End Function
#End Region

#Region "ChangeWindowState"
    ''' <summary>
    ''' Runs after a detail window is shown and chooses between flashing, raising, minimizing or
    ''' only marking the chat active. The choice depends on DEFAULTVIEW, the current user status,
    ''' the CHAT_POPUP setting and the seal, group, notification, snooze and buzz flags. With
    ''' DEFAULTVIEW set, it acts on this main form; without it, it acts on the detail window itself.
    ''' </summary>
    Private Sub ChangeWindowStateAfterShow(ByVal fchat As Plugin.Details, ByVal prevActiveWin As Long)
        Try
            Dim key1 As String = fchat.Key
            Dim isSnooze As Boolean = False
            Dim isSeal As Boolean
            Dim isGroupChat As Boolean
            Dim isNotification As Boolean
            Dim isReceivedBuzz As Boolean
            Dim tag As String

            ' Only ChatMaster windows supply these flags. For any other detail window they stay
            ' False, key1 stays fchat.Key and tag stays Nothing.
            Dim chatform As ChatMaster = TryCast(fchat, ChatMaster)
            If chatform IsNot Nothing Then
                Dim chatArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(fchat.Key)
                ' The chat key is replaced with the bare JID of the send key, and
                ' ActiveChatHelper.SetActiveKey receives this value below.
                key1 = chatform._sendKey.BareJid.ToString()
                isSeal = chatArgs.IsSeal
                isGroupChat = chatArgs.IsGroupChat
                isNotification = chatArgs.IsNotification
                isSnooze = chatArgs.IsSnooze
                Dim isChatRoom As Boolean = chatArgs.IsChatRoom
                isReceivedBuzz = chatArgs.IsReceivedBuzz
                tag = CStr(chatform.ChatPanel.Tag)
            End If

            ' idlestatus is True only when the current user's status is exactly UserStatus.Set.
            Dim idlestatus As Boolean = UserServices.GetCurrentUser().UserStatus = OM.User.UserStatus.[Set]

            If DEFAULTVIEW Then

                Dim chatkey As String
                Dim isbring As Boolean
                chatkey = key1
                ' When CHAT_IDLE is on and the user is Away, the main form is sent back and
                ' minimized but kept visible, and the chat is flashed. The early Return skips the
                ' final flash at the end.
                If CHAT_IDLE AndAlso UserServices.GetCurrentUser().UserStatus = OM.User.UserStatus.Away Then
                    HIDE_MIN = True
                    If Me.WindowState <> FormWindowState.Minimized Then
                        Me.SendToBack()
                        Me.WindowState = FormWindowState.Minimized
                    End If
                    If Visible = False Then
                        Me.Visible = True
                    End If
                    If chatform IsNot Nothing Then
                        chatform.FlashBeginChat(fchat.Handle)
                    Else
                        FlashBeginChatAlways(fchat.Handle)
                    End If
                    Return
                Else
                    ' Group chats without the notification flag, and snoozed chats, leave without
                    ' any flash at all.
                    If isGroupChat AndAlso Not isNotification Then
                        Return
                    End If
                    If isSnooze Then
                        Return
                    End If
                    ' isbring is False while the active tab is something other than a chat, and it
                    ' is passed to SetActiveKey in the Non-Disturb branch.
                    isbring = Not IsActiveTabIsNotChat()

                    If Not isSeal Then
                        ' Both sides are upper-cased, so the setting matches regardless of case. A
                        ' value matching no Case falls through to the final flash only.
                        Select Case CHAT_POPUP.ToUpper()
                            Case "Always on Top".ToUpper()
                                ' An existing non-new chat window has already been flashed by
                                ' CheckTopWindowExists, so nothing more is done.
                                If CheckTopWindowExists(fchat.Key) Then Return
                                Dim isMin As Boolean = False
                                If Me.WindowState = FormWindowState.Minimized Then
                                    isMin = True
                                    ChangeMinimizedWindowState()
                                End If
                                ' The main form is raised when no chat is active, or when it was
                                ' minimized a moment ago even if a chat counts as active.
                                If Not CheckWindowActive() OrElse isMin Then

                                    Me.Activate()
                                    Me.BringToFront()
                                    WinMod.MakeWindowTop(Me.Handle)
                                    If chatform IsNot Nothing Then
                                        chatform.SetSendFocus(False)
                                    End If

                                End If
                            Case "Non-Disturb Display".ToUpper()
                                If Not idlestatus Then
                                    If Not WinMod.IsActiveMainWindow() Then
                                        ActiveChatHelper.SetActiveKey(chatkey, True)
                                    End If
                                Else

                                    ' Both bounds are inclusive. With a minimum of 5 and a maximum
                                    ' of 30, an IDLECOUNT of 30 brings a non-snoozed notification
                                    ' forward and 31 does not.
                                    If (IDLECOUNT >= NON_DISTURB_MINIMUM_TIME) AndAlso (IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME) Then
                                        If isNotification AndAlso Not isSnooze Then
                                            ChangeMinimizedWindowState()
                                            Me.Activate()
                                            Me.BringToFront()
                                            WinMod.MakeWindowTop(Me.Handle)
                                            If chatform IsNot Nothing Then
                                                chatform.SetSendFocus(False)
                                            End If
                                        End If
                                    End If
                                    ' When the main window is active and the current tab is a
                                    ' chat, the active key is left unchanged.
                                    If Not WinMod.IsActiveMainWindow OrElse Not isbring Then
                                        ActiveChatHelper.SetActiveKey(chatkey, isbring)
                                    End If
                                End If
                            Case "In Minimized State".ToUpper()
                                If Not WinMod.IsActiveMainWindow Then
                                    ActiveChatHelper.SetActiveKey(chatkey, True)
                                End If
                        End Select
                    Else
                        ' Sealed chats skip the CHAT_POPUP rules and are only marked active when
                        ' the main window is not the active one.
                        If Not WinMod.IsActiveMainWindow() Then
                            ActiveChatHelper.SetActiveKey(chatkey, True)
                        End If
                    End If
                End If

            Else
                ' Outside DEFAULTVIEW a received buzz raises the window unless the user is Busy. A
                ' minimized window returns to Maximized when the chat panel tag is "M", and to
                ' Normal otherwise.
                If isReceivedBuzz AndAlso Not UserServices.GetCurrentUser().UserStatus = OM.User.UserStatus.Busy Then
                    If fchat.WindowState = FormWindowState.Minimized Then
                        If tag = "M" Then
                            fchat.WindowState = FormWindowState.Maximized
                        Else
                            fchat.WindowState = FormWindowState.Normal
                        End If
                    End If
                    ' TopMost is switched on only long enough to push the window above others,
                    ' then cleared so it does not stay pinned.
                    fchat.TopMost = True
                    fchat.Activate()
                    fchat.BringToFront()
                    fchat.TopMost = False
                    WinMod.MakeWindowTop(fchat.Handle)
                    If chatform IsNot Nothing Then
                        chatform.SetSendFocus(False)
                    End If
                    FlashBeginChatAlways(fchat.Handle)

                    ' Returns after the buzz path's own flash, so the window is not flashed a
                    ' second time at the end.
                    Return
                Else
                    ' When idlestatus is False, the window is only flashed and never moved or
                    ' raised.
                    If Not idlestatus Then
                        FlashBeginChatAlways(fchat.Handle)
                        Return
                    Else
                        If Not isSeal Then
                            Select Case CHAT_POPUP.ToUpper()
                                Case "Always on Top".ToUpper()
                                    If CheckTopWindowExists(fchat.Key) Then Return
                                    If fchat.WindowState = FormWindowState.Minimized Then
                                        If tag = "M" Then
                                            fchat.WindowState = FormWindowState.Maximized
                                        Else
                                            fchat.WindowState = FormWindowState.Normal
                                        End If
                                    End If
                                    fchat.Activate()
                                    fchat.BringToFront()
                                    WinMod.MakeWindowTop(fchat.Handle)
                                    If chatform IsNot Nothing Then
                                        chatform.SetSendFocus(False)
                                    End If

                                ' In this branch the window is minimized without focus and flashed
                                ' when the status is not Set. Otherwise it is raised only for a
                                ' non-snoozed notification inside the inclusive idle range.
                                Case "Non-Disturb Display".ToUpper()
                                    If UserServices.GetCurrentUser().UserStatus <> OM.User.UserStatus.[Set] Then
                                        WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                                        If fchat.WindowState <> FormWindowState.Minimized Then
                                            fchat.WindowState = FormWindowState.Minimized
                                        End If
                                        If chatform IsNot Nothing Then
                                            chatform.FlashBeginChat(fchat.Handle)
                                        Else
                                            FlashBeginChatAlways(fchat.Handle)
                                        End If
                                    ElseIf (IDLECOUNT >= NON_DISTURB_MINIMUM_TIME) AndAlso (IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME) Then
                                        If isNotification AndAlso Not isSnooze Then
                                            fchat.Activate()
                                            fchat.BringToFront()
                                            WinMod.MakeWindowTop(fchat.Handle)
                                            If chatform IsNot Nothing Then
                                                chatform.SetSendFocus(False)
                                            End If
                                        End If
                                    End If
                            End Select
                        End If
                    End If
                End If
            End If
            ' Every path that has not already returned ends here with one flash of the detail
            ' window.
            FlashBeginChatAlways(fchat.Handle)

        Catch ex As Exception
            LogData("ChangeWindowStateAfterShow", ex)
        End Try


    End Sub
#End Region

#Region "ShowForm"
    ''' <summary>
    ''' Looks for an already open form of the same kind and key. If that form is visible, it
    ''' restores it from minimized, brings it to front and returns True, so the caller can skip
    ''' creating a new form. A frmChat is matched by type; other forms are matched by caption text
    ''' or type name.
    ''' </summary>
    Private Function CheckFormExists(ByVal frm As Plugin.Details, ByVal tag As String) As Boolean
        Try
            Dim oldform As Plugin.Details
            If frm.GetType() Is GetType(frmChat) Then
                If ICHAT_TABS.IsChatFormExsits(frm.Key) Then
                    oldform = ICHAT_TABS.GetChatForm(frm.Key)
                End If
            Else
                ' Select Case True takes the first matching case, so a caption containing both
                ' "Mail" and "Reminder" is treated as mail. A mail caption looks in MailForms only
                ' when tag is "M"; otherwise it looks in the announcement forms.
                Select Case True
                    Case frm.Text.Contains("Mail")
                        If tag = "M" Then
                            oldform = Util.MailForms(frm.Key)
                        Else
                            oldform = Util.GetAnnouncementForm(frm.Key)
                        End If
                    Case frm.Text.Contains("Announcement")
                        oldform = Util.GetAnnouncementForm(frm.Key)
                    Case frm.Text.Contains("Reminder")
                        oldform = Util.ReminderForms(frm.Key)
                        If oldform IsNot Nothing Then
                            ' An existing reminder form is reset to 450 x 300, both as its minimum
                            ' and as its current size, before it is reused.
                            oldform.MinimumSize = New System.Drawing.Size(450, 300)
                            oldform.Size = New System.Drawing.Size(450, 300)
                            oldform.Invalidate()
                        End If
                    Case frm.Text.Contains("Note")
                        oldform = Util.NotesForms(frm.Key)
                    Case frm.Text.Contains("Meeting")
                        oldform = Util.MeetingForms(frm.Key)
                    Case frm.GetType.ToString.Equals("OM.Desk.TicketDetail")
                        oldform = Util.DeskForms(frm.Key)
                    Case frm.GetType.ToString.Equals("BELREDOR.Obo.OboChat")
                        oldform = Util.AiChatForms(frm.Key)
                End Select
            End If


            ' A form that exists but is hidden counts as absent, and so does any failure in the
            ' lookup.
            If oldform IsNot Nothing AndAlso oldform.Visible Then
                If oldform.WindowState = FormWindowState.Minimized Then oldform.WindowState = FormWindowState.Normal
                oldform.BringToFront()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Places a new detail window in a cascade. It counts the forms in seven collections. Chat,
    ''' mail, desk, task, assistant-chat and reminder windows, popup-view forms, and the
    ''' calendar-month or task-board views start from the stored chat geometry. A window that is not
    ''' maximized is then offset 20 px right and down for each counted form beyond one.
    ''' </summary>
    Public Sub AdjustFormPosition(ByVal frm As Plugin.Details) Implements IPluginHost.AdjustFormPosition

        Dim newLeft As Integer
        Dim newTop As Integer
        Dim count As Integer = 1

        Try
            count = Util.AnnouncementForms.Count + Util.ChatForms.Count
            count += Util.GroupChatForms.Count + Util.MailForms.Count
            count += Util.NotesForms.Count + Util.ReminderForms.Count + Util.TaskForms.Count

            If IsChatWindow(frm) OrElse IsMailWindow(frm) OrElse IsDeskWindow(frm) OrElse IsTaskWindow(frm) OrElse IsOboWindow(frm) OrElse IsCalMonthView OrElse IsTaskBoard_View OrElse frm.IsPopupView OrElse IsReminderWindow(frm) Then
                ' With CHAT_MAX "M", the form first gets the working-area size and maximized state
                ' with the restore image and "Max" tag, and then the stored chat bounds are
                ' assigned.
                If CHAT_MAX.Equals("M") Then
                    frm.MaximumSize = SystemScreenWorkingAreaSize(Me)
                    frm.Location = New Point(0, 0)
                    frm.Size = frm.MaximumSize
                    frm.WindowState = FormWindowState.Maximized
                    frm.lblMax.Image = GetRestoreImg()
                    frm.lblMax.Tag = "Max"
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
            If frm.WindowState <> FormWindowState.Maximized Then
                ' Same right-edge clamp as ResetWindowSize: the form is kept 20 px inside the
                ' virtual screen width.
                If frm.Left + frm.Width > SystemVirtualScreenWidth() Then
                    frm.Left = SystemVirtualScreenWidth() - frm.Width - 20
                End If
                ' Example: CHAT_LEFT 100, CHAT_TOP 80 and a count of 3 give a new position of
                ' (140, 120).
                newLeft = frm.Left + (20 * (count - 1))
                newTop = frm.Top + (20 * (count - 1))
                ' When the cascaded spot is not a valid position and left is at or past zero, both
                ' offsets restart at 20. That is also written to CHAT_LEFT and CHAT_TOP, so later
                ' windows cascade from the corner.
                If Not IsValidWindowPosition(newLeft, newTop, frm.Width, frm.Height, New Rectangle) Then
                    If newLeft <= 0 Then
                        newLeft = 20
                        CHAT_LEFT = CStr(newLeft)
                        newTop = 20
                        CHAT_TOP = CStr(newTop)
                    End If
                    If newTop <= 0 Then
                        newTop = 20
                    End If
                End If
                ' Wraps the cascade back to the top, e.g. with a virtual height of 1080 any top
                ' above 880 becomes 20 and is stored in CHAT_TOP.
                If newTop > SystemVirtualScreenHeight() - 200 Then
                    newTop = 20
                    CHAT_TOP = CStr(newTop)
                End If
                frm.Left = newLeft
                frm.Top = newTop
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Gives plugins this form as their parent and owner window.
    ''' </summary>
    Public Function GetMainForm() As Form Implements IPluginHost.GetMainForm
        Return Me
    End Function

    ''' <summary>
    ''' maketop takes precedence: when it is True, ShowMainformstate is called with False whatever
    ''' isShow holds.
    ''' </summary>
    Public Sub ShowMainForm(Optional ByVal isShow As Boolean = False, Optional ByVal maketop As Boolean = False) Implements IPluginHost.ShowMainForm

        Try
            If maketop Then
                ShowMainformstate(False)
            Else
                ShowMainformstate(isShow)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Forwards to ShowDetailScreen with two empty strings, passing on the chat-attempt and blink
    ''' flags.
    ''' </summary>
    Public Sub ShowDetailForm(frm As Plugin.Details, Optional isTryToChat As Boolean = False, Optional isBlink As Boolean = False) Implements IPluginHost.ShowDetailForm

        Try
            ShowDetailScreen(frm, "", "", isTryToChat, isBlink)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
#Region "Alert"
    ''' <summary>
    ''' Nothing is shown for a new user. Otherwise the alert is queued with BeginInvoke so it runs
    ''' on this form's UI thread, and the call returns before the alert appears.
    ''' </summary>
    Public Sub ShowNewNotesAlert(ByVal noteID As String, ByVal noteTitle As String, ByVal userID As Long) Implements IPluginHost.ShowNewNotesAlert
        Try
            If AM_NEW_USER Then Return
            Me.BeginInvoke(New MethodInvoker(Sub() ShowNewNotesAlert(noteID, noteTitle)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "ChangeNotificationMailUnReadCount"

    ''' <summary>
    ''' Updates or closes mail-related bottom notifications after the unread mail count changes.
    ''' </summary>
    Private Sub ChangeUnreadMailcountInNotification()
        'Notification
        Try
            If Util.ChatBottomForms.Count > 0 Then
                Dim notformpop As Notification
                ' The keys are copied into an array first, so closing a notification, which may
                ' change the collection, does not disturb the loop.
                Dim snoozekeys As String() = New String(Util.ChatBottomForms.Count - 1) {}
                Util.ChatBottomForms.Keys.CopyTo(snoozekeys, 0)
                For Each key As String In snoozekeys
                    notformpop = CType(Util.ChatBottomForms(key), Notification)
                    If notformpop IsNot Nothing Then
                        ' Only exact MessageNotification instances qualify, because GetType is
                        ' compared for equality and subclasses do not match. A mail notification
                        ' with unread mails is updated; a mail notification that is not a notes
                        ' notification and has no unread mails is closed.
                        If notformpop.Mmail AndAlso notformpop.UnReadmails AndAlso notformpop.[GetType]().Equals(GetType(MessageNotification)) Then
                            DirectCast(notformpop, MessageNotification).ChangeUnreadMailcount()
                        ElseIf notformpop.Mmail AndAlso Not notformpop.Notes AndAlso notformpop.[GetType]().Equals(GetType(MessageNotification)) Then
                            notformpop.Close()
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Alert: Mail,Task"
    ''' <summary>
    ''' Does nothing when the mail plugin is disabled. The heading text is passed through
    ''' ChangeLanguageForText before display.
    ''' </summary>
    Public Sub ShowNewMailAlert(ByVal maildate As String) Implements IPluginHost.ShowNewMailAlert

        Try
            If Not PluginServices.IsMailPluginEnabled() Then Return
            ShowUnreadMailnotify(ChangeLanguageForText("New Mail Message"), maildate, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Has no Try block, so exceptions from the task alert reach the caller.
    ''' </summary>
    Public Sub ShowTasksAlert(ByVal taskcount As String) Implements IPluginHost.ShowTasksAlert
        Call ShowTaskListAlert(ChangeLanguageForText("Tasks Available"), taskcount)
    End Sub
#End Region

#Region "Announcement Recent"

    ''' <summary>
    ''' An announcement's recent entry uses the key msgid &amp; "/Announce" and is inserted only
    ''' once. The grid row is added only while the recent tab is selected. An unread announcement
    ''' also updates the recent-tab message count and flashes the main window with
    ''' FlashWin.FLASH_COUNT.
    ''' </summary>
    Public Sub AddAnnouncementToRecentGrid(msgid As String, ByVal isUnread As Boolean) Implements IPluginHost.AddAnnouncementToRecentGrid
        Try
            Dim key As String = msgid & "/Announce"
            If Not frmUsers.IsRecentUser(key) Then
                RecentUsersHelper.InsertRecentUser(key)
            End If

            If Modcommon.RECENT_TAB_SELECTED Then
                frmUsers.lblNouser.Visible = False
                frmUsers.AddAnnoucementToRecentGrid(msgid, True, Nothing)
                frmUsers.dgvUsers.Refresh()
            End If

            If isUnread Then
                NewRecentUsersHelper.AddRecentUser(key, False, False)
                frmUsers.SetMessageCountforRecentTab()
                FlashWin.Flash(Me.Handle, FlashWin.FLASH_COUNT)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An empty or Nothing lastMessage means the draft is cleared: the stored draft, the chat's
    ''' send box and the recent entry's draft are reset, and the cell is repainted if the recent tab
    ''' is shown. Otherwise the row is updated, but only while the recent tab is selected.
    ''' </summary>
    Public Sub ChangeAIChatRecentGrid(chatKey As String, lastMessage As String, Optional isOutgoing As Boolean = False, Optional replyMessageID As String = "") Implements IPluginHost.ChangeAIChatRecentGrid
        Try
            If String.IsNullOrEmpty(lastMessage) Then
                CollectionHelper.DeleteDraftMsg(chatKey)

                Dim chatArgs As ExtendsChatArgs = BrowserChatCollection.GetExtendsChatArg(chatKey)
                If chatArgs IsNot Nothing Then chatArgs.SendBox = ""
                Dim chatRecentinfo As RecentInfo = RecentCollection.GetRecent(chatKey)
                If chatRecentinfo IsNot Nothing Then
                    chatRecentinfo.draftmsg = ""

                    If RECENT_TAB_SELECTED Then
                        frmUsers.UpdateCellValue(chatKey)
                        frmUsers.dgvUsers.Invalidate()
                    End If

                End If
            Else
                If Not RECENT_TAB_SELECTED Then Return

                frmUsers.ChangeRecentTabUserGrid(chatKey, True, lastMessage, False, False, isOutgoing, False, "", False, replyMessageID,
                                                 False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "ListTab"
    Public Sub ChangeReportListTab() Implements IPluginHost.ChangeReportListTab
        Try
            ' The shortcut flag is set before OpenListForm, so it is already in place when the
            ' report list opens.
            _isShortcutReport = True
            OpenListForm("BELREDOR.Report.TempList")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeMailListTab() Implements IPluginHost.ChangeMailListTab
        Try
            ' Each list tab is opened by passing OpenListForm a full type-name string, which must
            ' match the target form's name exactly.
            OpenListForm("OM.Mail.frmMail")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the chat's hosted web page to run its movetonexttab script with the key. If no chat
    ''' form exists for the key, it returns quietly.
    ''' </summary>
    Public Sub MoveToNextTab(ByVal key As String) Implements IPluginHost.MoveToNextTab
        Try
            Dim frm As ChatMaster = Modcommon.GetChatForm(key)
            If frm Is Nothing Then Return
            frm.webChat.Document.InvokeScript("movetonexttab", New String() {key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeNotesListTab() Implements IPluginHost.ChangeNotesListTab
        Try
            OpenListForm("OM.Notes.frmNotes")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeReminderListTab() Implements IPluginHost.ChangeReminderListTab
        Try
            OpenListForm("OM.Reminders.frmReminder")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeTaskListTab() Implements IPluginHost.ChangeTaskListTab
        Try
            OpenListForm("OM.Task.TaskList")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeDriveListTab() Implements IPluginHost.ChangeDriveListTab
        Try
            OpenListForm("OM.Drive.DriveFilesList")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeDeskListTab() Implements IPluginHost.ChangeDeskListTab
        Try
            OpenListForm("OM.Desk.Main")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
