' Partial form class that runs three System.Timers timers (pause-notification, typing indicator,
' delayed previous-message search) and wires up the users grids, menus and localization. Each
' timer's Elapsed handler runs off the UI thread, checks the form still exists, then uses
' BeginInvoke so the real work runs on the UI thread. Each Start method creates its timer only
' when the field is Nothing, and the matching Stop or End method sets the field back to Nothing so
' a later Start can create a new one. Typing state is shared through CollectionHelper's typing
' keys and the RecentInfo entries in RecentCollection. The load and dispose handlers pair up: the
' grid setup, mouse-wheel redirection and handlers attached on load are detached or released on
' dispose.
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.IO
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports OM.IM
Imports OM.Packet
Imports OM.Common
Imports OM.ChatCommand
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.OMDB.DTO
Imports System.Data.Entity.Core.EntityClient
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports OM.Snip
Imports OM.ChatCommands
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Web.UI.WebControls
Imports OM.OMDB.DAO

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Calling this while a pause timer already exists does nothing. Otherwise it sets
    ''' IS_PAUSE_NOTIFY and starts a timer that checks once a minute whether the pause end time has
    ''' passed.
    ''' </summary>
    Public Sub StartPauseNotificationsTimer()
        Try
            If _tmrPauseNotification IsNot Nothing Then
                Exit Sub
            End If

            IS_PAUSE_NOTIFY = True

            _tmrPauseNotification = New System.Timers.Timer()
            ' AutoReset True makes Elapsed fire every 60,000 ms until stopped. The first tick
            ' comes a full minute after Enabled is set, so attaching the handler on the next line
            ' is in time.
            _tmrPauseNotification.AutoReset = True
            _tmrPauseNotification.Enabled = True
            _tmrPauseNotification.Interval = 60000
            AddHandler _tmrPauseNotification.Elapsed, AddressOf ThreadPauseNotificationTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Has no parameters, so Visual Basic's relaxed delegate conversion is what lets it handle
    ''' Elapsed. It runs on a timer thread, so it only posts the check to the UI thread.
    ''' </summary>
    Private Sub ThreadPauseNotificationTimerElapsed()
        Try
            ' BeginInvoke needs a live window handle, so ticks that arrive before the form is
            ' created or after it is disposed are dropped.
            If Not Created OrElse IsDisposed Then Return
            BeginInvoke(New MethodInvoker(Sub() PauseNotificationTimerElapsed()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing if no pause is active. Otherwise it tears down the timer, unchecks and forgets
    ''' the pause menu item, and clears IS_PAUSE_NOTIFY. It restores the tray icon: the mail icon
    ''' when UNREAD_MAIL is above zero and the mail plugin is enabled, otherwise the default icon.
    ''' With savedb True it writes an empty PauseNotify setting so the stored pause is cleared as
    ''' well.
    ''' </summary>
    Public Sub StopPauseNotificationTimer(Optional savedb As Boolean = True)
        Try
            If _tmrPauseNotification Is Nothing Then
                Exit Sub
            End If

            _tmrPauseNotification.Stop()
            RemoveHandler _tmrPauseNotification.Elapsed, AddressOf ThreadPauseNotificationTimerElapsed
            _tmrPauseNotification.Enabled = False
            ' Setting the field to Nothing is what allows StartPauseNotificationsTimer to create a
            ' new timer later.
            _tmrPauseNotification = Nothing
            If _PauseNotifymenu IsNot Nothing Then _PauseNotifymenu.Checked = False
            _PauseNotifymenu = Nothing

            IS_PAUSE_NOTIFY = False
            If UNREAD_MAIL > 0 AndAlso PluginServices.IsMailPluginEnabled = True Then
                frmMain.SetSystemTrayIcon(My.Resources.om_mail)
            Else
                frmMain.SetSystemTrayIcon(My.Resources.om_icon1)
            End If

            If savedb Then Modcommon.OMDB.SaveSettingstoDB("PauseNotify", "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub PauseNotificationTimerElapsed()
        Try

            'Always see whether form is created or not before doing something related to form object
            If Not Created Then Exit Sub

            ' Year >= 1900 skips the default Date value (year 1), so a pause with no end time is
            ' never ended here. Example: end time 14:30 and a tick at 14:31 finds it in the past
            ' and stops the pause, saving to the database.
            If _PauseNotifyTime.Year >= 1900 AndAlso _PauseNotifyTime <= Date.Now Then
                StopPauseNotificationTimer(True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Idempotent like the pause timer. It ticks every 1000 ms, repeating, while any typing key is
    ''' registered.
    ''' </summary>
    Public Sub StartTypingMessageTimer()
        Try
            If _tmrTypingMsg IsNot Nothing Then
                Exit Sub
            End If

            _tmrTypingMsg = New System.Timers.Timer()
            _tmrTypingMsg.AutoReset = True
            _tmrTypingMsg.Enabled = True
            _tmrTypingMsg.Interval = 1000
            AddHandler _tmrTypingMsg.Elapsed, AddressOf ThreadTypingMessageTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a timer thread, so it posts TypingMessageTimerElapsed to the UI thread after the
    ''' same created/disposed guard.
    ''' </summary>
    Private Sub ThreadTypingMessageTimerElapsed()
        Try
            If Not Created OrElse IsDisposed Then Return
            BeginInvoke(New MethodInvoker(Sub() TypingMessageTimerElapsed()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Called from the tick once no typing keys remain. Setting the field to Nothing lets the next
    ''' typing notice start a fresh timer.
    ''' </summary>
    Private Sub StopTypingMessageTimer()
        Try

            If _tmrTypingMsg Is Nothing Then
                Exit Sub
            End If

            _tmrTypingMsg.Stop()
            RemoveHandler _tmrTypingMsg.Elapsed, AddressOf ThreadTypingMessageTimerElapsed
            _tmrTypingMsg.Enabled = False
            _tmrTypingMsg = Nothing

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Ages each typing indicator by one tick. ShowTypingmsginRecentTabOnChatClose resets
    ''' TypingInterval to 0 on every typing notice, so an indicator clears on the second tick
    ''' without a new notice. Example: notice at 0.3 s, ticks at 1.0 s (interval 1) and 2.0 s
    ''' (interval 2) clear it, so it shows for between one and two seconds depending on tick phase.
    ''' </summary>
    Private Sub TypingMessageTimerElapsed()
        Try
            'Always see whether form is created or not before doing something related to form object
            If Not Created Then Exit Sub
            Dim rInfo As RecentInfo
            Dim vTypingKeys() As String = CollectionHelper.GetTypingMsgKeys()
            For Each vKey As String In vTypingKeys
                rInfo = RecentCollection.GetRecent(vKey)
                If rInfo IsNot Nothing Then
                    rInfo.TypingInterval += 1
                    ' Clearing means resetting the flag and the counter, removing the key from the
                    ' typing list, emptying typingmsg and redrawing the row.
                    If rInfo.TypingInterval >= 2 Then
                        rInfo.istyping = False
                        rInfo.TypingInterval = 0
                        CollectionHelper.DeleteTypingMsg(vKey)

                        rInfo.typingmsg = ""

                        UpdateCellValue(vKey)
                    End If
                End If
            Next
            ' The key list is read again after the deletions, and the timer stops once it is
            ' empty.
            Dim cnt As Integer = CollectionHelper.GetTypingMsgKeys().Count
            If cnt = 0 Then
                StopTypingMessageTimer()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Show typingmsg in recent tab on chat closed
    ''' </summary>
    Public Sub ShowTypingmsginRecentTabOnChatClose(ByVal key As String, ByVal displayName As String, ByVal mType As MessageType, Optional ByVal isTypingFromMobile As Boolean = False)
        ' Registers the key for the typing timer and marks the recent entry as typing. Keys with
        ' no RecentInfo are still registered but nothing is shown.
        Try
            Dim lastmsg As String = ""
            CollectionHelper.AddTypingMsg(key)
            Dim r As RecentInfo = RecentCollection.GetRecent(key)
            If r IsNot Nothing Then
                ' Conference keys hold a combined "A, B Typing..." text. Other chats just show the
                ' localized "Typing...".
                If key.Contains("conference") Then
                    ' The previous text is reused only while someone is already typing. Otherwise
                    ' the list starts empty.
                    If r IsNot Nothing AndAlso r.istyping = True Then
                        lastmsg = r.lastmsg
                    End If
                    ' Strips the localized " Typing..." suffix so only the comma-separated name
                    ' list remains.
                    Dim tempurl As String = lastmsg.Replace(" " + Modcommon.ChangeLanguageForText("Typing..."), "")

                    ' Wrapping both sides in ", " and "," makes this a whole-name match. Example:
                    ' tempurl "Ann, Bob" becomes ", Ann, Bob,", which contains ", Bob," but not ",
                    ' Bo,". Both flags test the same expression.
                    Dim ivslashchk As Boolean = String.Format(", {0},", tempurl).Contains(String.Format(", {0},", displayName))
                    Dim ajSlashChk As Boolean = String.Format(", {0},", tempurl).Contains(String.Format(", {0},", displayName))

                    ' When the name is already listed, lastmsg keeps the earlier text with its
                    ' suffix unchanged.
                    If Not ivslashChk AndAlso Not ajslashchk Then
                        ' Split always returns at least one element, so this branch is taken
                        ' whenever tempurl is non-empty. Example: "Ann" plus displayName "Bob"
                        ' gives "Ann, Bob Typing...".
                        If Not String.IsNullOrEmpty(tempurl) AndAlso tempurl.Split(","c).Count > 0 Then
                            tempurl = String.Format("{0}, {1} {2}", tempurl, displayName, Modcommon.ChangeLanguageForText("Typing..."))
                        Else
                            tempurl = String.Format("{0} {1}", displayName, Modcommon.ChangeLanguageForText("Typing..."))
                        End If
                        lastmsg = tempurl
                    End If
                Else
                    lastmsg = Modcommon.ChangeLanguageForText("Typing...")
                End If
                r.istyping = True
                r.FromName = displayName
                ' Resetting the counter restarts the two-tick countdown in
                ' TypingMessageTimerElapsed.
                r.TypingInterval = 0
                StartTypingMessageTimer()
                ChangeRecentTabUserGrid(key, True, lastmsg, r.isGroupChat, r.isChatRoom, False, False, "", False, "", False, "", False, False, Nothing, r.FromName, r.isRSSingleChat, True, False, False, False, True, False)
                UpdateCellValue(key)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' One-shot timer (AutoReset False) that runs the previous-message search once, 1000 ms later.
    ''' A request made while one is pending does not reschedule it.
    ''' </summary>
    Public Sub StartPreviousMessageTimer()
        Try
            If _tmrPrevMsg IsNot Nothing Then
                Exit Sub
            End If

            _tmrPrevMsg = New System.Timers.Timer()
            _tmrPrevMsg.AutoReset = False
            _tmrPrevMsg.Enabled = True
            _tmrPrevMsg.Interval = 1000
            AddHandler _tmrPrevMsg.Elapsed, AddressOf ThreadPreviousMessageTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' If posting fails, the field is set to Nothing so a later StartPreviousMessageTimer can
    ''' schedule again.
    ''' </summary>
    Private Sub ThreadPreviousMessageTimerElapsed()
        Try
            If Not Created OrElse IsDisposed Then Return
            BeginInvoke(New MethodInvoker(Sub() PreviousMessageTimerElapsed()))
        Catch ex As Exception
            Func.LogData(ex)
            _tmrPrevMsg = Nothing
        End Try
    End Sub
    Private Sub PreviousMessageTimerElapsed()
        Try
            'Always see whether form is created or not before doing something related to form object
            If Not Created Then Exit Sub
            ' Runs the log search in previous-message mode, then hides the loading label, clears
            ' LoadPrevMsg and releases the timer.
            FilterlogbySearchtext(True)
            EndPreviousMessageTimer()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub EndPreviousMessageTimer()
        Try
            ' The label and LoadPrevMsg are reset even when the timer field is already Nothing.
            lblSearchBottom.Visible = False
            LoadPrevMsg = False
            If _tmrPrevMsg Is Nothing Then
                Exit Sub
            End If
            _tmrPrevMsg.Enabled = False
            _tmrPrevMsg = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Order matters: texts are localized first, then tooltips and the filter grid are set up,
    ''' colors are applied, and AddHandlers runs last after the controls are ready.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()

            dgvUsers.CellBorderStyle = DataGridViewCellBorderStyle.None
            dgvUsers.ShowCellToolTips = False
            dgvFilterUsers.ShowCellToolTips = False
            tip.Active = False 'this is to disable tooltip on first click in recents and all
            UserToolTip.InitialDelay = 100 'added to show the edit icon in users.grid
            InitializeFilterUserGrid()

            ' Wheel redirection is attached only on older operating systems. Detach is called on
            ' dispose regardless.
            If Not UserAndSystemInfo.IsLatestOS() Then
                'Attaches MouseWheelRedirector to DataGridView 
                MouseWheelRedirector.Attach(dgvUsers)
                MouseWheelRedirector.Attach(dgvFilterUsers)
            End If
            SetTemplateColor()
            AddHandlers()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' SuspendLayout is outside the Try and ResumeLayout after it, so layout resumes even if a
    ''' color assignment throws.
    ''' </summary>
    Private Sub SetTemplateColor()
        Me.SuspendLayout()
        Try
            Me.dgvUsers.BackgroundColor = OM.Common.Template.LEFT_BG_COLOR
            Me.dgvFilterUsers.BackgroundColor = OM.Common.Template.LEFT_BG_COLOR

            Me.dgvUsers.DefaultCellStyle.BackColor = OM.Common.Template.LEFT_BG_COLOR
            ' Selection color equals the background, so selected rows show no highlight.
            Me.dgvUsers.DefaultCellStyle.SelectionBackColor = OM.Common.Template.LEFT_BG_COLOR
            Me.dgvFilterUsers.DefaultCellStyle.SelectionBackColor = OM.Common.Template.LEFT_BG_COLOR
            Me.dgvFilterUsers.DefaultCellStyle.BackColor = OM.Common.Template.LEFT_BG_COLOR

            Me.PnlFavouriteTab.BackColor = OM.Common.Template.LEFT_BG_COLOR
            Me.lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
            Me.lblNouser.BackColor = Template.LEFT_BG_COLOR
            Me.lblSearchBottom.BackColor = OM.Common.Template.LEFT_BG_COLOR
            Me.lblMore.BackColor = Template.LEFT_BG_COLOR
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' The AndAlso chain stops early, so CheckMonthExceed, which queries the log tables and hides
    ''' the label, runs only when the grid has no scrollbar.
    ''' </summary>
    Private Sub CheckRowsAndShowMoreLabel()
        Try
            'Show "More.." only when the rows don't fill the grid height
            Dim mDgv As DataGridView = Me.dgvFilterUsers

            If Not CheckScrollbarShowing(mDgv) AndAlso Not CheckMonthExceed(Me.monthCnt) AndAlso mDgv.Rows.Count > 0 Then
                ToggleMoreLabel(True)

            Else
                ToggleMoreLabel(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    Private Sub ToggleMoreLabel(val As Boolean)
        Try
            Me.lblMore.Visible = val
            Me.lblMore.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' A scrollbar is taken to be showing once the visible rows' total height reaches the grid
    ''' height. Example: height 400 with ten 40-pixel rows gives 400 &lt;= 400, which is True.
    ''' </summary>
    Private Function CheckScrollbarShowing(dgv As DataGridView) As Boolean
        Return dgv.Height <= dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible)
    End Function
    ''' <summary>
    ''' Hides the More label as a side effect. If an exception is caught, the function falls through
    ''' and returns False, the default Boolean.
    ''' </summary>
    Private Function CheckMonthExceed(monthCnt As Int16) As Boolean
        Try
            Me.ToggleMoreLabel(False)
            Dim allTables As List(Of TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder()

            'Return True if distinct month count in log table exceeds max fetch month
            If allTables IsNot Nothing Then
                ' With three month tables, monthCnt 0 to 2 are within range and 3 is exceeded.
                Return monthCnt > allTables.Count - 1 'Exceed condition,  return True, Not exceed return False
            End If

            Return True 'Return True if null, i.e. data is not present in OM_Log
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' _ctrlSelectedUsers keys are row indexes. Each is converted to an integer, and the Jid is
    ''' read from column 0 of the visible grid. If an exception is caught, the function returns
    ''' Nothing.
    ''' </summary>
    Public Function GetcontrolSelectionUsers() As ArrayList
        Try

            Dim vUsers As New ArrayList()
            Dim mDgv As DataGridView = GetDataGridVisible()

            For Each k As Object In _ctrlSelectedUsers.Keys
                Dim key As Jid = DirectCast(mDgv.Item(0, CInt(k.ToString())), TextAndImageCell).Key
                vUsers.Add(key)
            Next
            Return vUsers
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Releases the grids and the recent refresh timer and removes handlers. This undoes what the
    ''' load handler set up.
    ''' </summary>
    Private Sub frmUsers_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Try
            'Try catch, in case if any exception occurs during disposing the grid i.e. system tray icon doesn't hinder from dispose
            MouseWheelRedirector.Detach(dgvUsers)
            MouseWheelRedirector.Detach(dgvFilterUsers)
            dgvUsers.Dispose()
            dgvFilterUsers.Dispose()
            StopRecentRefreshTimer()
            RemoveHandlers()
        Catch ex As Exception
            Func.LogData("frmUsers_Disposed", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the custom status menu: one item per stored status, a separator only when there is
    ''' at least one, and always a final "Custom..." entry. The inner Try makes sure ResumeLayout
    ''' still runs if loading fails.
    ''' </summary>
    Public Sub LoadCustomStatus()
        Try
            Me.mnuCustomStatus.SuspendLayout() 'Temporarily suspends the layout logic for the control.
            Me.mnuCustomStatus.Items.Clear()
            Try
                Dim cStatus As List(Of CustomStatus) = Modcommon.OMDB.GetCustomStatus
                If cStatus IsNot Nothing Then
                    For Each Status In cStatus
                        mnuCustomStatus.Items.Add(New GroupToolStripMenuItem(Status.ReplyMessage, Status.Status, False, New EventHandler(AddressOf CustomStatus_click), Status.ChatWindow, ""))
                    Next
                    If cStatus.Count > 0 Then
                        mnuCustomStatus.Items.Add(New ToolStripSeparator())
                    End If
                End If
                mnuCustomStatus.Items.Add(New GroupToolStripMenuItem("", ChangeLanguageForText("Custom..."), False, New EventHandler(AddressOf CustomStatus_click), "", ""))

            Catch ex As Exception
                Func.LogData("LoadCustomStatus", ex)
            End Try
            Me.mnuCustomStatus.ResumeLayout()  'Resumes usual layout logic for the control.
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The choice is made by comparing item text with the localized "Custom..." label.
    ''' </summary>
    Private Sub CustomStatus_click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim mnuclick As GroupToolStripMenuItem = DirectCast(sender, GroupToolStripMenuItem)
            'The PersonalMessage known as The Status
            'The message that shows underneath a user's name is considered their status message.

            If mnuclick.Text.Equals(Modcommon.ChangeLanguageForText("Custom...")) Then
                ' SHOWCUSTOMSTATUS is True only while the settings form call runs, and is reset
                ' right after it.
                SHOWCUSTOMSTATUS = True
                frmMain.ShowSettingsForm("", False)
                SHOWCUSTOMSTATUS = False
            Else
                ' Text and Tag are both set to the chosen status before it is sent through
                ' ChangePersonalMessage.
                frmMain.txtPersonalmsg.Text = mnuclick.Text
                frmMain.txtPersonalmsg.Tag = mnuclick.Text
                frmMain.ChangePersonalMessage(mnuclick.Text)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ChangeLanguage()
        Try
            ' Because of this early return, SetNoUserText below runs only for non-English
            ' languages.
            If Modcommon.OM_LANGUAGE.Equals("English") Then Exit Sub 'No need to change language if ENGLISH is set in OM_Settings TBL

            Me.mnuNewGroup.Text = ChangeLanguageForText("New Group")
            Me.mnuExpandall.Text = ChangeLanguageForText("Expand All")
            Me.mnuCollapseall.Text = ChangeLanguageForText("Collapse All")
            Me.mnuSendClipboardText.Text = ChangeLanguageForText("Send Clipboard Text")

            Me.mnuChat.Text = ChangeLanguageForText("Chat")
            Me.mnuSend.Text = ChangeLanguageForText("Send")
            Me.mnuAnnouncementS.Text = ChangeLanguageForText("Announcement")
            Me.mnuMailS.Text = ChangeLanguageForText("Mail")
            Me.mnuFileS.Text = ChangeLanguageForText("File")

            Me.lblFavouriteUser.Text = ChangeLanguageForText("My")
            SetNoUserText()
            Me.lblAllUser.Text = ChangeLanguageForText("All")
            Me.mnuGroupChat.Text = ChangeLanguageForText("Group Chat")
            Me.mnuGroupAnnouncement.Text = ChangeLanguageForText("Group Announcement")
            Me.mnuGroupMail.Text = ChangeLanguageForText("Group Mail")
            Me.mnuChatGroups.Text = ChangeLanguageForText("Groups")
            Me.mnuEditGroup.Text = ChangeLanguageForText("Edit Group")
            Me.mnuDeleteGroup.Text = ChangeLanguageForText("Delete Group")

            Me.mnuAlertOnStatusChange.Text = ChangeLanguageForText("Alert On Status Change")
            Me.mnuPauseNotifications.Text = ChangeLanguageForText("Pause Notifications")
            Me.mnuFor30minutes.Text = ChangeLanguageForText("For 30 minutes")
            Me.mnuFor1hour.Text = ChangeLanguageForText("For 1 hour")
            Me.mnuFor2hours.Text = ChangeLanguageForText("For 2 hours")
            Me.mnuUntilTomorrow.Text = ChangeLanguageForText("Until Tomorrow")
            Me.mnuFavoriteGroup.Text = ChangeLanguageForText("Favorite Department")
            Me.mnuMyGroup.Text = ChangeLanguageForText("Add to...")
            Me.mnuMyFavoriteRoom.Text = ChangeLanguageForText("Add to...")
            Me.mnuSortBy.Text = ChangeLanguageForText("Sort By")
            Me.mnuShowOnlyOpenedChats.Text = ChangeLanguageForText("Show Only Opened Chats")
            Me.mnuSortGroups.Text = ChangeLanguageForText("Departments")
            Me.mnuSortName.Text = ChangeLanguageForText("Name")
            Me.mnuSortGender.Text = ChangeLanguageForText("Gender")
            Me.mnuView.Text = ChangeLanguageForText("View")
            Me.mnuPopup.Text = ChangeLanguageForText("Popup")
            Me.mnuTabbed.Text = ChangeLanguageForText("Tabbed")
            Me.mnuSingle.Text = ChangeLanguageForText("Single")

            Me.mnuDarkMode.Text = ChangeLanguageForText("Dark Mode")
            Me.mnuShowProfilePicture.Text = ChangeLanguageForText("Show Profile Picture")
            Me.mnuOpenReceivedFolder.Text = ChangeLanguageForText("Open Received Folder")
            Me.mnuSsettings.Text = ChangeLanguageForText("Settings")
            Me.mnuViewLog.Text = ChangeLanguageForText("View Log")
            Me.mnuSendClipboardImage.Text = ChangeLanguageForText("Send Clipboard Image")
            Me.mnuUserProperties.Text = ChangeLanguageForText("View Profile")
            Me.mnuSignout.Text = ChangeLanguageForText("Signout")

            Me.mnuAddChatRooms.Text = ChangeLanguageForText("Create a Chat Room")
            Me.mnuEditChatRoom.Text = ChangeLanguageForText("Edit Chat Room")
            Me.mnuDeleteChatRoom.Text = ChangeLanguageForText("Remove From Chat Room")

            Me.mnuAddAIChat.Text = ChangeLanguageForText("Create Assistant")
            Me.mnuEditAIChat.Text = ChangeLanguageForText("Edit Assistant")
            Me.mnuDeleteAIChat.Text = ChangeLanguageForText("Delete Assistant")
            lblCreateGroup.Text = ChangeLanguageForText("Create Group")

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The preset text is carried in the item's Tag. The single chat form for ActiveChat is tried
    ''' first, then the group chat form.
    ''' </summary>
    Private Sub PresetMsg_click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Dim mnuclick As DynamicToolStripMenuItem = DirectCast(sender, DynamicToolStripMenuItem)
            Dim chatform As ChatMaster = Nothing
            If ICHAT_TABS.IsChatFormExsits(ActiveChat) Then
                chatform = ICHAT_TABS.GetChatForm(ActiveChat)
            End If
            If chatform Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(ActiveChat) Then
                chatform = ICHAT_TABS.GetGroupChatForm(ActiveChat)
            End If
            chatform.SendPresetMessage(CStr(mnuclick.Tag))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens settings on the "Display" section. It is used by the "Preset Settings" entry.
    ''' </summary>
    Private Sub Settings_click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            frmMain.ShowSettingsForm("Display", True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the "cellgrid" column when present and does nothing otherwise.
    ''' </summary>
    Public Sub RemoveColumninGrid(Optional ByVal rindex As Integer = 0)
        Try
            If dgvUsers.Columns.Contains("cellgrid") Then
                dgvUsers.Columns.Remove("cellgrid")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Selects the row for _selectionRowKey and scrolls it to the top if it is not already the
    ''' first row shown. Returns True only when a row in the range 1 to RowCount-1 was selected. An
    ''' empty key, an index out of range, or a caught exception returns False.
    ''' </summary>
    Private Function SelectRowByValue() As Boolean
        Try
            If Not String.IsNullOrEmpty(_selectionRowKey) Then
                Dim rindex As Int16 = GetRowIndex(_selectionRowKey)

                'If rindex = 0 then there wont be any row selection
                If rindex > 0 AndAlso rindex < dgvUsers.RowCount Then
                    dgvUsers.Rows(rindex).Selected = True
                    If rindex > 0 AndAlso rindex < dgvUsers.Rows.Count AndAlso rindex <> dgvUsers.FirstDisplayedScrollingRowIndex Then
                        dgvUsers.FirstDisplayedScrollingRowIndex = rindex
                    End If
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the preset menu: one item per preset, a separator only when at least one was added,
    ''' and always a final "Preset Settings" entry. ResumeLayout sits outside the Try so it runs
    ''' even on failure.
    ''' </summary>
    Public Sub ShowPresetMsgInMenu()
        Me.mnuPresetMsg.SuspendLayout() 'Temporarily suspends the layout logic for the control.
        Try

            Me.mnuPresetMsg.Items.Clear()
            Dim presetmsgs As List(Of PresetMessage) = Actions.GetPresetMessages
            For Each msg In presetmsgs
                mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem(msg.ShortcutKey, msg.PresetMsg, msg.InstantSend, New EventHandler(AddressOf PresetMsg_click)))
            Next
            If mnuPresetMsg.Items.Count > 0 Then
                mnuPresetMsg.Items.Add(New ToolStripSeparator())
            End If
            mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem("", ChangeLanguageForText("Preset Settings"), "", New EventHandler(AddressOf Settings_click)))

        Catch ex As Exception
            Func.LogData("ShowPresetMsgInMenu", ex)
        End Try
        Me.mnuPresetMsg.ResumeLayout()  'Resumes usual layout logic for the control.
    End Sub

End Class
