' Code for the users panel form: background timers for paused notifications, typing indicators and
' delayed log loading, plus form load, theming, context-menu building and cleanup. Each timer is a
' System.Timers.Timer that fires on a worker thread, so its Elapsed handler only checks that the
' form still exists and then uses BeginInvoke to run the real work on the GUI thread. Each timer's
' field doubles as its "running" flag: the Start methods do nothing while the field is set, and
' the Stop and End methods set it back to Nothing so a later Start can build a fresh timer.
' Form1_Load applies the language, grid setup, scroll bars, theme colours and handlers, and
' frmUsers_Disposed undoes the handlers and detaches the grids.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Drawing.Drawing2D
Imports System.Management
Imports System.Text.RegularExpressions
Imports System.Threading
Imports OM.Common
Imports OM.Common.Func
Imports OM.Common.Imports.Microsoft.Win32
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.array_of_unsignedByte
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.client.Event
Imports OM.Packet.protocol.client.multimedia

Imports OM.Plugin

Imports DWORD = System.UInt32

#End Region

Partial Public Class frmUsers
    Inherits Form

#Region "Pause Notification Timer"

    ''' <summary>
    ''' Sets IS_PAUSE_NOTIFY and starts a repeating one-minute check that ends the pause once
    ''' _PauseNotifyTime has passed; a second call while the timer exists changes nothing.
    ''' </summary>
    Public Sub StartPauseNotificationsTimer()
        Try

            If _tmrPauseNotification IsNot Nothing Then Exit Sub

            IS_PAUSE_NOTIFY = True

            _tmrPauseNotification = New Timers.Timer()
            _tmrPauseNotification.AutoReset = True
            _tmrPauseNotification.Enabled = True
            ' Because the check runs once a minute, the pause can end up to about 60 seconds after
            ' _PauseNotifyTime.
            _tmrPauseNotification.Interval = 60000
            AddHandler _tmrPauseNotification.Elapsed, AddressOf ThreadPauseNotificationTimerElapsed

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadPauseNotificationTimerElapsed()
        Try
            'Exit if the form is not yet created, or if it is already disposed
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            'Execute in the current GUI thread
            Me.BeginInvoke(New MethodInvoker(Sub() PauseNotificationTimerElapsed()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends a notification pause: tears down the timer, unchecks and forgets the pause menu item,
    ''' clears IS_PAUSE_NOTIFY and puts back the normal tray icon.
    ''' </summary>
    Public Sub StopPauseNotificationTimer(Optional savedb As Boolean = True)
        Try

            If _tmrPauseNotification Is Nothing Then Exit Sub

            _tmrPauseNotification.Stop()
            ' The handler is removed before the field is cleared so that a tick already queued
            ' cannot reach a timer this form no longer tracks.
            RemoveHandler _tmrPauseNotification.Elapsed, AddressOf ThreadPauseNotificationTimerElapsed
            _tmrPauseNotification.Enabled = False
            _tmrPauseNotification = Nothing
            If _PauseNotifymenu IsNot Nothing Then
                _PauseNotifymenu.Checked = False
            End If
            _PauseNotifymenu = Nothing
            IS_PAUSE_NOTIFY = False

            ' The mail icon is used only when there is unread mail and the mail plugin is on;
            ' otherwise the standard icon is shown.
            If UNREAD_MAIL > 0 AndAlso PluginServices.IsMailPluginEnabled() Then
                frmMain.SetSystemTrayIcon(My.Resources.om_mail)
            Else
                frmMain.SetSystemTrayIcon(My.Resources.om_icon1)
            End If

            ' Callers pass savedb = False to end the pause without clearing the stored
            ' "PauseNotify" setting. By default the setting is saved as an empty value.
            If savedb Then
                OMDB.SaveSettingstoDB("PauseNotify", "")
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub PauseNotificationTimerElapsed()
        Try
            If Not Me.Created Then Exit Sub
            ' A DateTime that was never set has year 1, so the year check skips the expiry test
            ' until a real end time exists.
            If _PauseNotifyTime.Year >= 1900 Then
                If _PauseNotifyTime <= DateTime.Now Then
                    StopPauseNotificationTimer()
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Typing Message timer"
    ''' <summary>
    ''' Starts the one-second tick that expires typing indicators. The typing ticks call
    ''' StopTypingMessageTimer themselves once no keys are left.
    ''' </summary>
    Public Sub StartTypingMessageTimer()
        Try
            If _tmrTypingMsg IsNot Nothing Then Exit Sub

            _tmrTypingMsg = New Timers.Timer()
            _tmrTypingMsg.AutoReset = True
            _tmrTypingMsg.Enabled = True
            _tmrTypingMsg.Interval = 1000
            AddHandler _tmrTypingMsg.Elapsed, AddressOf ThreadTypingMessageTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadTypingMessageTimerElapsed()
        Try
            'Exit if the form is not yet created, or if it is already disposed
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            'Execute in the current GUI thread
            Me.BeginInvoke(New MethodInvoker(Sub() TypingMessageTimerElapsed()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub StopTypingMessageTimer()
        Try
            If _tmrTypingMsg Is Nothing Then Exit Sub
            _tmrTypingMsg.Stop()
            RemoveHandler _tmrTypingMsg.Elapsed, AddressOf ThreadTypingMessageTimerElapsed
            _tmrTypingMsg.Enabled = False
            _tmrTypingMsg = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each tick adds one to TypingInterval for every key still marked as typing. A key whose count
    ''' reaches 2 has its indicator cleared and its grid cell redrawn. For example, a key reset to 0
    ''' goes to 1 on the next tick and is cleared on the tick after, about two seconds later, unless
    ''' a new typing event resets it first.
    ''' </summary>
    Private Sub TypingMessageTimerElapsed()

        Try
            If Not Me.Created Then Exit Sub

            Dim rInfo As RecentInfo
            ' The loop only changes the RecentInfo objects and calls DeleteTypingMsg on the shared
            ' collection; it never adds keys to it.
            For Each key As String In CollectionHelper.GetTypingMsgKeys
                rInfo = RecentCollection.GetRecent(key)
                If rInfo IsNot Nothing Then
                    rInfo.TypingInterval += 1

                    If rInfo.TypingInterval >= 2 Then
                        rInfo.istyping = False
                        rInfo.TypingInterval = 0
                        CollectionHelper.DeleteTypingMsg(key)
                        rInfo.typingmsg = ""
                        Me.UpdateCellValue(key)
                    End If
                End If
            Next

            ' Once no key is typing, the timer is shut down. The next
            ' ShowTypingmsginRecentTabOnChatClose call starts it again.
            If CollectionHelper.GetTypingMsgKeys.Count() = 0 Then
                StopTypingMessageTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Shows a "Typing..." line in the recent tab for a chat whose window is closed. The key is
    ''' registered with CollectionHelper and TypingInterval is reset to 0, so the typing tick keeps
    ''' the line alive while events keep arriving. Nothing is shown when the key has no RecentInfo
    ''' entry.
    ''' </summary>
    Public Sub ShowTypingmsginRecentTabOnChatClose(key As String, displayName As String, mType As MessageType, Optional isTypingFromMobile As Boolean = False)
        Try
            Dim omsg As String = ""

            ' The key is added to the typing collection even when no RecentInfo exists for it.
            CollectionHelper.AddTypingMsg(key)
            Dim obj As RecentInfo = RecentCollection.GetRecent(key)
            Dim changeText As String
            If obj IsNot Nothing Then
                ' Conference keys collect a comma-separated list of the people typing. Other chats
                ' just show the translated "Typing...".
                If key.Contains("conference") Then
                    If obj IsNot Nothing AndAlso obj.istyping Then
                        omsg = obj.lastmsg
                    End If
                    ' The translated " Typing..." suffix is removed so the list can be extended.
                    ' For example, a lastmsg of "Ann Typing..." becomes "Ann".
                    changeText = omsg.Replace(" " + ChangeLanguageForText("Typing..."), "")
                    ' Both sides are wrapped as ", name," so a name is only matched as a whole
                    ' entry. With changeText "Ann" and displayName "Bob", ", Ann," does not
                    ' contain ", Bob,", so the result becomes "Ann, Bob Typing...". If the name is
                    ' already listed, omsg stays as the existing lastmsg.
                    If String.Format(", {0},", changeText).Contains(String.Format(", {0},", displayName)) = False AndAlso _
                        String.Format(", {0},", changeText).Contains(String.Format(", {0},", displayName)) = False Then
                        If Not String.IsNullOrEmpty(changeText) AndAlso changeText.Split(",").Count() > 0 Then
                            changeText = String.Format("{0}, {1} {2}", changeText, displayName, ChangeLanguageForText("Typing..."))
                        Else
                            ' No one was typing yet (the chat was not marked as typing, or the
                            ' list was empty), so the line starts with just this person, for
                            ' example "Bob Typing...".
                            changeText = String.Format("{0} {1}", displayName, ChangeLanguageForText("Typing..."))
                        End If
                        omsg = changeText
                    End If
                Else
                    omsg = ChangeLanguageForText("Typing...")
                End If


                ' TypingInterval is reset before the timer is started so the first tick cannot
                ' clear an indicator that has just been refreshed.
                obj.istyping = True
                obj.FromName = displayName
                obj.TypingInterval = 0
                StartTypingMessageTimer()

                ChangeRecentTabUserGrid(key, True, omsg, obj.isGroupChat, obj.isChatRoom, False, False, "", False, "", False, "", False, False, Nothing, obj.FromName, obj.isRSSingleChat, True, False, False, False, True, False)
                UpdateCellValue(key)

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Previous Message Timer"
    ''' <summary>
    ''' Starts a one-shot, one-second delay (AutoReset is False) before older log messages are
    ''' loaded. Calls made while the delay is pending are ignored.
    ''' </summary>
    Public Sub StartPreviousMessageTimer()
        Try
            If _tmrPrevMsg IsNot Nothing Then Exit Sub

            _tmrPrevMsg = New Timers.Timer()
            _tmrPrevMsg.AutoReset = False
            _tmrPrevMsg.Enabled = True
            _tmrPrevMsg.Interval = 1000
            AddHandler _tmrPrevMsg.Elapsed, AddressOf ThreadPreviousMessageTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadPreviousMessageTimerElapsed()
        Try
            'Exit if the form is not yet created, or if it is already disposed
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            'Execute in the current GUI thread
            Me.BeginInvoke(New MethodInvoker(Sub() PreviousMessageTimerElapsed()))
        Catch ex As Exception
            LogData(ex)
            ' If scheduling the load fails, the field is cleared so that a later
            ' StartPreviousMessageTimer can create a new timer.
            _tmrPrevMsg = Nothing
        End Try
    End Sub

    Private Sub PreviousMessageTimerElapsed()
        Try

            If Not Me.Created Then Exit Sub

            ' FilterlogbySearchtext is called with True and then the load state is cleared.
            ' Because the timer fires only once, EndPreviousMessageTimer is what allows the next
            ' load to be scheduled.
            FilterlogbySearchtext(True)

            EndPreviousMessageTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the bottom search label and clears LoadPrevMsg even when no timer exists, so the label
    ''' state is reset on every path.
    ''' </summary>
    Private Sub EndPreviousMessageTimer()
        Try
            lblSearchBottom.Visible = False
            LoadPrevMsg = False

            If _tmrPrevMsg Is Nothing Then Exit Sub

            _tmrPrevMsg.Enabled = False
            _tmrPrevMsg = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Applies the language, grid look and theme before AddHandlers, so handlers attached there see
    ''' fully set-up grids.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            'Change Language
            ChangeLanguage()

            dgvUsers.CellBorderStyle = DataGridViewCellBorderStyle.None
            dgvUsers.ShowCellToolTips = False
            dgvFilterUsers.ShowCellToolTips = False
            tip.Active = False

            UserToolTip.InitialDelay = 100

            ' The filter grid's columns are built only once. They are skipped if the grid already
            ' has columns.
            If dgvFilterUsers.ColumnCount = 0 Then InitializeFilterUserGrid()

            ' Mouse-wheel redirection is attached only when UserAndSystemInfo says the OS is not
            ' the latest one.
            If Not UserAndSystemInfo.IsLatestOS Then

                MouseWheelRedirector.Attach(dgvUsers)
                MouseWheelRedirector.Attach(dgvFilterUsers)
            End If
            InitSlimScrollBars()

            SetTemplateColor()

            'Add Handlers
            AddHandlers()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paints both grids, their cell styles and the side labels with the template's left background
    ''' colour. The selection colour is set to the same value, so selected cells keep the background
    ''' colour. The slim scroll bars are re-themed and re-synced only if they exist.
    ''' </summary>
    Private Sub SetTemplateColor()

        SuspendLayout()
        Try

            dgvUsers.BackgroundColor = Template.LEFT_BG_COLOR
            dgvFilterUsers.BackgroundColor = Template.LEFT_BG_COLOR

            dgvUsers.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvUsers.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvFilterUsers.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvFilterUsers.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR

            PnlFavouriteTab.BackColor = Template.LEFT_BG_COLOR
            lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
            lblNouser.BackColor = Template.LEFT_BG_COLOR
            lblSearchBottom.BackColor = Template.LEFT_BG_COLOR
            lblMore.BackColor = Template.LEFT_BG_COLOR

            If _slimScrollUsers IsNot Nothing Then
                _slimScrollUsers.ApplyTheme()
                _slimScrollUsers.SyncBar()
            End If
            If _slimScrollFilterUsers IsNot Nothing Then
                _slimScrollFilterUsers.ApplyTheme()
                _slimScrollFilterUsers.SyncBar()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
        ' ResumeLayout is outside the Try so layout resumes even if a colour assignment throws.
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' The "more" label is shown only when the filter grid has rows, its rows do not fill its
    ''' height, and there are still older month tables to load.
    ''' </summary>
    Private Sub CheckRowsAndShowMoreLabel()
        Try
            Dim dgv As DataGridView = dgvFilterUsers

            If Not CheckScrollbarShowing(dgv) AndAlso Not CheckMonthExceed(monthCnt) AndAlso dgv.Rows.Count > 0 Then
                ToggleMoreLabel(True)
            Else
                ToggleMoreLabel(False)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleMoreLabel(ByVal val As Boolean)
        Try
            lblMore.Visible = val
            lblMore.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function CheckScrollbarShowing(ByVal dgv As DataGridView) As Boolean
        ' True when the total height of the visible rows is at least the grid's height, that is,
        ' the rows fill the grid and a scroll bar would be needed.
        Return dgv.Height <= dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible)
    End Function

    ''' <summary>
    ''' Hides the "more" label as a side effect, then compares monthCnt with the month log tables.
    ''' For example, with 3 tables, a monthCnt of 3 gives 3 &gt; 2, so the months are treated as
    ''' used up. If no table list comes back, it also returns True.
    ''' </summary>
    Private Function CheckMonthExceed(ByVal monthCnt As Short) As Boolean
        Try
            'Disable the more LAbel
            ToggleMoreLabel(False)
            Dim tables As List(Of TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder

            If tables IsNot Nothing Then
                Return monthCnt > tables.Count - 1
            Else
                Return True
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Turns the keys of _ctrlSelectedUsers, which are read as row indexes, into the Jid keys
    ''' stored in column 0 of whichever grid is visible now. The row indexes must therefore still
    ''' refer to that grid's current rows.
    ''' </summary>
    Public Function GetcontrolSelectionUsers() As ArrayList
        Dim records As ArrayList
        Try
            records = New ArrayList()
            Dim dgv As DataGridView = GetDataGridVisible()
            For Each obj In _ctrlSelectedUsers.Keys
                Dim oid As Jid = DirectCast(dgv(0, CInt(obj.ToString())), TextAndImageCell).Key
                records.Add(oid)
            Next

            Return records

        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Undoes what loading set up: detaches the wheel redirector, disposes both grids, stops the
    ''' recent refresh timer and removes the handlers. Failures are logged under the method name.
    ''' </summary>
    Private Sub frmUsers_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Try
            MouseWheelRedirector.Detach(dgvUsers)
            MouseWheelRedirector.Detach(dgvFilterUsers)
            dgvUsers.Dispose()
            dgvFilterUsers.Dispose()
            StopRecentRefreshTimer()
            RemoveHandlers()

        Catch ex As Exception
            LogData("frmUsers_Disposed", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the custom status menu from the database. It holds one item per stored status, then
    ''' a separator only if at least one exists, and always a final "Custom..." item.
    ''' </summary>
    Public Sub LoadCustomStatus()
        Try

            mnuCustomStatus.SuspendLayout()
            mnuCustomStatus.Items.Clear()

            ' The inner Try keeps a database failure from skipping ResumeLayout; the menu is then
            ' left with whatever items were added before the error.
            Try


                Dim customs As List(Of CustomStatus) = OMDB.GetCustomStatus()
                If customs IsNot Nothing Then
                    For Each cs As CustomStatus In customs
                        mnuCustomStatus.Items.Add(New GroupToolStripMenuItem(cs.ReplyMessage, cs.Status, False, AddressOf CustomStatus_click, cs.ChatWindow, ""))
                    Next
                    If customs.Count > 0 Then
                        mnuCustomStatus.Items.Add(New ToolStripSeparator())
                    End If
                End If
                mnuCustomStatus.Items.Add(New GroupToolStripMenuItem("", ChangeLanguageForText("Custom..."), False, AddressOf CustomStatus_click, "", ""))


            Catch ex As Exception
                LogData("LoadCustomStatus", ex)

            End Try

            mnuCustomStatus.ResumeLayout()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Items are told apart by their text. The translated "Custom..." opens settings with
    ''' SHOWCUSTOMSTATUS set only for that call. Any other item becomes the personal message, and
    ''' its text is stored in both Text and Tag of the personal message box before the change is
    ''' sent.
    ''' </summary>
    Private Sub CustomStatus_click(sender As Object, e As EventArgs)
        Try
            Dim clickedItem As GroupToolStripMenuItem = CType(sender, GroupToolStripMenuItem)

            If clickedItem.Text.Equals(ChangeLanguageForText("Custom...")) Then

                SHOWCUSTOMSTATUS = True
                frmMain.ShowSettingsForm("", False)
                SHOWCUSTOMSTATUS = False

            Else
                frmMain.txtPersonalmsg.Text = clickedItem.Text
                frmMain.txtPersonalmsg.Tag = clickedItem.Text
                frmMain.ChangePersonalMessage(clickedItem.Text)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early for English, leaving the menu and label texts as they are. Any other language
    ''' replaces each text with ChangeLanguageForText's translation of its English form.
    ''' </summary>
    Private Sub ChangeLanguage()

        Try
            If OM_LANGUAGE.Equals("English") Then Exit Sub
            mnuNewGroup.Text = ChangeLanguageForText("New Group")
            mnuExpandall.Text = ChangeLanguageForText("Expand All")
            mnuCollapseall.Text = ChangeLanguageForText("Collapse All")
            mnuSendClipboardText.Text = ChangeLanguageForText("Send Clipboard Text")
            'Chat
            mnuChat.Text = ChangeLanguageForText("Chat")
            mnuSend.Text = ChangeLanguageForText("Send")
            mnuAnnouncementS.Text = ChangeLanguageForText("Announcement")
            mnuMailS.Text = ChangeLanguageForText("Mail")
            mnuFileS.Text = ChangeLanguageForText("File")

            'Favorite
            lblFavouriteUser.Text = ChangeLanguageForText("My")

            SetNoUserText()

            'Recent
            lblAllUser.Text = ChangeLanguageForText("All")

            'Groups
            mnuGroupChat.Text = ChangeLanguageForText("Group Chat")
            mnuGroupAnnouncement.Text = ChangeLanguageForText("Group Announcement")
            mnuGroupMail.Text = ChangeLanguageForText("Group Mail")
            mnuChatGroups.Text = ChangeLanguageForText("Groups")
            mnuEditGroup.Text = ChangeLanguageForText("Edit Group")
            mnuDeleteGroup.Text = ChangeLanguageForText("Delete Group")
            mnuAlertOnStatusChange.Text = ChangeLanguageForText("Alert On Status Change")
            mnuPauseNotifications.Text = ChangeLanguageForText("Pause Notifications")
            mnuFor30minutes.Text = ChangeLanguageForText("For 30 minutes")
            mnuFor1hour.Text = ChangeLanguageForText("For 1 hour")
            mnuFor2hours.Text = ChangeLanguageForText("For 2 hours")
            mnuUntilTomorrow.Text = ChangeLanguageForText("Until Tomorrow")
            mnuFavoriteGroup.Text = ChangeLanguageForText("Favorite Department")
            mnuMyGroup.Text = ChangeLanguageForText("Add to...")
            mnuMyFavoriteRoom.Text = ChangeLanguageForText("Add to...")
            mnuSortBy.Text = ChangeLanguageForText("Sort By")
            mnuShowOnlyOpenedChats.Text = ChangeLanguageForText("Show Only Opened Chats")
            mnuSortGroups.Text = ChangeLanguageForText("Departments")
            mnuSortName.Text = ChangeLanguageForText("Name")

            mnuSortGender.Text = ChangeLanguageForText("Gender")
            mnuView.Text = ChangeLanguageForText("View")
            mnuPopup.Text = ChangeLanguageForText("Popup")
            mnuTabbed.Text = ChangeLanguageForText("Tabbed")
            mnuSingle.Text = ChangeLanguageForText("Single")
            mnuDarkMode.Text = ChangeLanguageForText("Dark Mode")
            mnuShowProfilePicture.Text = ChangeLanguageForText("Show Profile Picture")
            mnuOpenReceivedFolder.Text = ChangeLanguageForText("Open Received Folder")
            mnuSsettings.Text = ChangeLanguageForText("Settings")
            mnuViewLog.Text = ChangeLanguageForText("View Log")

            'Common
            mnuSendClipboardImage.Text = ChangeLanguageForText("Send Clipboard Image")
            mnuUserProperties.Text = ChangeLanguageForText("View Profile")
            mnuSignout.Text = ChangeLanguageForText("Signout")
            mnuAddChatRooms.Text = ChangeLanguageForText("Create a Chat Room")
            mnuEditChatRoom.Text = ChangeLanguageForText("Edit Chat Room")
            mnuDeleteChatRoom.Text = ChangeLanguageForText("Remove From Chat Room")
            mnuAddAIChat.Text = ChangeLanguageForText("Create Assistant")
            mnuEditAIChat.Text = ChangeLanguageForText("Edit Assistant")
            mnuDeleteAIChat.Text = ChangeLanguageForText("Delete Assistant")
            lblCreateGroup.Text = ChangeLanguageForText("Create Group")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the "cellgrid" column only if it exists, so calling this again does not throw.
    ''' </summary>
    Public Sub RemoveColumninGrid(Optional rindex As Integer = 0)
        Try
            If dgvUsers.Columns.Contains("cellgrid") Then
                dgvUsers.Columns.Remove("cellgrid")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the dgvUsers row whose key is _selectionRowKey and returns True only when that row
    ''' index is inside the grid. It scrolls to the form's rindex only when that row is valid and
    ''' not already the first shown row.
    ''' </summary>
    Private Function SelectRowByValue() As Boolean
        Try
            If Not String.IsNullOrEmpty(_selectionRowKey) Then

                Dim index As Short = GetRowIndex(_selectionRowKey)
                If index >= 0 AndAlso index < dgvUsers.RowCount Then
                    dgvUsers.Rows(index).Selected = True
                    If rindex > 0 AndAlso rindex < dgvUsers.Rows.Count AndAlso rindex <> dgvUsers.FirstDisplayedScrollingRowIndex Then
                        dgvUsers.FirstDisplayedScrollingRowIndex = rindex
                    End If
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sends the clicked preset text, held in the item's Tag, to the window for ActiveChat. It
    ''' looks for a one-to-one chat window first and for a group chat window only if none is found.
    ''' </summary>
    Private Sub PresetMsg_click(ByVal sender As Object, ByVal e As EventArgs)

        Try
            Dim clickedItem As DynamicToolStripMenuItem = CType(sender, DynamicToolStripMenuItem)

            Dim chatform As ChatMaster
            If ICHAT_TABS.IsChatFormExsits(ActiveChat) Then
                chatform = ICHAT_TABS.GetChatForm(ActiveChat)

            End If

            If chatform Is Nothing Then
                If ICHAT_TABS.IsGroupChatFormExsits(ActiveChat) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(ActiveChat)
                End If
            End If

            chatform.SendPresetMessage(CType(clickedItem.Tag, String))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the settings form on its "Display" page. It is used by the "Preset Settings" menu
    ''' entry.
    ''' </summary>
    Private Sub Settings_click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            frmMain.ShowSettingsForm("Display", True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the preset message menu in the same shape as the custom status menu: one item per
    ''' preset, a separator only when presets exist, then a closing "Preset Settings" entry that
    ''' leads to Settings_click.
    ''' </summary>
    Public Sub ShowPresetMsgInMenu()
        mnuPresetMsg.SuspendLayout()

        Try
            mnuPresetMsg.Items.Clear()

            Dim msgs As List(Of PresetMessage) = Actions.GetPresetMessages()
            For Each msg As PresetMessage In msgs

                mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem(msg.ShortcutKey, msg.PresetMsg, msg.InstantSend, AddressOf PresetMsg_click))
            Next

            If mnuPresetMsg.Items.Count > 0 Then
                mnuPresetMsg.Items.Add(New ToolStripSeparator())
            End If


            mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem("", ChangeLanguageForText("Preset Settings"), "", AddressOf Settings_click))

        Catch ex As Exception
            LogData("ShowPresetMsgInMenu", ex)
        End Try
        ' ResumeLayout runs after the Try, so the menu layout resumes even when loading the
        ' presets fails.
        mnuPresetMsg.ResumeLayout()
    End Sub

End Class
