' Fills the settings form's pages from stored options and keeps the chat room and custom group
' lists laid out as full-width rows. Each Load method reads one options object from UserSettings,
' copies its values into controls, and mirrors some of them into shared globals such as SIGN_OUT
' or IS_MESSAGE_SOUND. Server-side flags like IDLE_MIN, DISABLE_SIGNOUT and
' IS_SERVER_DONOT_FILE_AUTO_DOWNLOAD then override the user's value and lock the control. Chat
' room rows are sized by LayoutChatRoomItems, which is called from the resize and visibility
' handlers. Custom group rows are rebuilt by LoadCustomGroups and reordered by dragging their
' handle.
Imports System.IO
Imports OM.ChatCommands
Imports OM.Common
Imports OM.Common.Generic
Imports OM.OMDB.DTO
Imports OM.Plugin
Partial Public Class frmSettings
    Inherits frmBorder

    Private Sub ChatRoomItem_EditClicked(ByVal item As ChatRoomItem)
        'Context: user clicked the pencil-edit icon on a chat room row.
        'Guard: stash selection and open the edit form for this chat room.
        Try
            ' The row is stored before the call because EditChatRoom takes no argument and must
            ' read the selection from _selectedChatRoomItem.
            Me._selectedChatRoomItem = item
            Me.EditChatRoom()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub flpChatRooms_Resize(sender As Object, e As EventArgs)
        'Context: flow layout fires resize during adds, removes, and border changes.
        'Guard: re-apply horizontal suppression and reflow the rows.
        Try
            ' Suppression is re-applied on each resize before the rows are reflowed. When
            ' LayoutChatRoomItems changes sizes and raises a nested resize, its busy flag stops
            ' that resize from starting a second pass.
            Me.SuppressChatRoomsHorizontalScroll()
            Me.LayoutChatRoomItems()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub PnlChatRooms_VisibleChanged(sender As Object, e As EventArgs)
        'Context: panel becomes visible when switching to the chat rooms page.
        'Guard: re-run layout so rows span the full width.
        Try
            ' A hidden panel is skipped. PerformLayout runs first so that flpChatRooms has its
            ' visible width before LayoutChatRoomItems reads it.
            If Not Me.PnlChatRooms.Visible Then Exit Sub
            Me.PnlChatRooms.PerformLayout()
            Me.LayoutChatRoomItems()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub PnlChatRooms_Resize(sender As Object, e As EventArgs)
        'Context: user drags settings form edge — parent panel width changes.
        'Guard: keep border panel anchored to right gutter and reflow row widths.
        Try
            If Me.PnlBorderChatRooms Is Nothing OrElse Me.PnlBorderChatRooms.IsDisposed Then Exit Sub
            ' The border panel's left offset is reused as its right gutter, so the width is the
            ' client width minus twice the left offset. For example, a client width of 600 with
            ' Left 12 gives 576. The result is clamped to 0 when the client is narrower than both
            ' gutters.
            Dim leftGutter As Integer = Me.PnlBorderChatRooms.Left
            Dim borderWidth As Integer = Math.Max(0, Me.PnlChatRooms.ClientSize.Width - Me.PnlBorderChatRooms.Left - leftGutter)
            If Me.PnlBorderChatRooms.Width <> borderWidth Then Me.PnlBorderChatRooms.Width = borderWidth
            Me.LayoutChatRoomItems()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the border panel a height that fits all rows, capped at the space left below it. Each
    ''' row is then stretched to the flow panel's width, less a scrollbar width when the rows
    ''' overflow. For example, with a 40 px row height and 4 px of padding, three rows need 124 px;
    ''' under a 100 px cap the border becomes 100 px and each row loses
    ''' SystemInformation.VerticalScrollBarWidth.
    ''' </summary>
    Private Sub LayoutChatRoomItems()
        'Context: chat room rows reflow after add, delete, or resize.
        'Guard: busy flag prevents re-entrant layout from resize handlers.
        Try
            If Me._layoutChatRoomItemsBusy Then Exit Sub
            If Me.flpChatRooms Is Nothing OrElse Me.flpChatRooms.IsDisposed Then Exit Sub
            If Me.PnlBorderChatRooms Is Nothing OrElse Me.PnlBorderChatRooms.IsDisposed Then Exit Sub

            ' Only ChatRoomItem children are counted and sized; any other control in the flow
            ' panel is left alone.
            Dim items As List(Of ChatRoomItem) = Me.flpChatRooms.Controls.OfType(Of ChatRoomItem)().ToList()
            Dim itemCount As Integer = items.Count
            ' With no rows, the border keeps whatever height it had before.
            If itemCount = 0 Then Exit Sub

            Dim maxHeight As Integer = Me.ChatRoomMaxBorderHeight()
            ' The cap is 0 when the border's Top is at or below the panel's bottom edge, so layout
            ' is skipped instead of collapsing the border.
            If maxHeight <= 0 Then Exit Sub

            Dim contentHeight As Integer = Me.PnlBorderChatRooms.Padding.Vertical
            Dim naturalRowsHeight As Integer = itemCount * CHAT_ROOM_ITEM_NATURAL_HEIGHT + contentHeight
            Dim needsScrollbar As Boolean = naturalRowsHeight > maxHeight
            Dim borderHeight As Integer = If(needsScrollbar, maxHeight, naturalRowsHeight)

            Dim rowWidth As Integer = Me.flpChatRooms.Width
            If needsScrollbar Then rowWidth -= SystemInformation.VerticalScrollBarWidth
            rowWidth = Math.Max(0, rowWidth)

            ' The flag is set only after every early exit, so those exits can never leave it
            ' stuck. Both the Finally block and the outer Catch clear it.
            Me._layoutChatRoomItemsBusy = True
            ' Suspending both panels lets the height change and all width changes take effect in
            ' one pass on resume. The inner flow panel is resumed first.
            Me.PnlBorderChatRooms.SuspendLayout()
            Me.flpChatRooms.SuspendLayout()
            Try
                If Me.PnlBorderChatRooms.Height <> borderHeight Then Me.PnlBorderChatRooms.Height = borderHeight
                For Each crItem As ChatRoomItem In items
                    If crItem.Width <> rowWidth Then crItem.Width = rowWidth
                    If crItem.Height <> CHAT_ROOM_ITEM_NATURAL_HEIGHT Then crItem.Height = CHAT_ROOM_ITEM_NATURAL_HEIGHT
                Next
            Finally
                Me.flpChatRooms.ResumeLayout()
                Me.PnlBorderChatRooms.ResumeLayout()
                Me._layoutChatRoomItemsBusy = False
            End Try
        Catch ex As Exception
            ' This matters when the exception happens before the inner Try is entered; otherwise
            ' the flag is already clear.
            Me._layoutChatRoomItemsBusy = False
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The cap is the distance from the border panel's top to the chat rooms panel's bottom. For
    ''' example, a client height of 500 with Top 80 gives 420.
    ''' </summary>
    Private Function ChatRoomMaxBorderHeight() As Integer
        'Context: the border pane may extend down to the bottom of the chat rooms panel.
        Return Math.Max(0, Me.PnlChatRooms.ClientSize.Height - Me.PnlBorderChatRooms.Top)
    End Function

    ''' <summary>
    ''' Uses the same overflow test as LayoutChatRoomItems, so the width GetChatRoomItemWidth
    ''' returns matches what the next layout pass would assign for that many rows.
    ''' </summary>
    Private Function ChatRoomNeedsScrollbar(ByVal count As Integer) As Boolean
        'Context: row area scrolls when content exceeds the capped border height.
        Dim contentHeight As Integer = Me.PnlBorderChatRooms.Padding.Vertical
        Return count * CHAT_ROOM_ITEM_NATURAL_HEIGHT + contentHeight > Me.ChatRoomMaxBorderHeight()
    End Function

    Private Function GetChatRoomItemWidth() As Integer
        'Context: full-width chat room rows inside the fixed-height border pane.
        Dim count As Integer = Me.flpChatRooms.Controls.OfType(Of ChatRoomItem).Count()
        Dim width As Integer = Me.flpChatRooms.Width
        If Me.ChatRoomNeedsScrollbar(count) Then width -= SystemInformation.VerticalScrollBarWidth
        Return Math.Max(0, width)
    End Function

    Private Sub ChatRoomItem_DeleteClicked(ByVal item As ChatRoomItem)
        'Context: user clicked the trash icon on a chat room row.
        'Guard: stash selection and open the delete form for this chat room.
        Try
            Me._selectedChatRoomItem = item
            Me.DeleteChatRoom()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the group list from the database: it drops the old rows, adds one GroupItem per
    ''' group with its member count and drag, edit and delete handlers, then flags the final row.
    ''' </summary>
    Private Sub LoadCustomGroups()
        Dim lstcustomgrpuser As List(Of CustomGroupUser)
        Dim data As List(Of CustomGroup)
        Try
            flpCustomGroup.SuspendLayout()

            ' Old rows are disposed rather than only removed, so their window handles are
            ' released; Clear then empties the collection.
            For Each ctrl As Control In flpCustomGroup.Controls.OfType(Of Control)().ToList()
                ctrl.Dispose()
            Next
            flpCustomGroup.Controls.Clear()
            data = Modcommon.OMDB.GetCustomGroups()
            Dim lstcgusr As List(Of CustomGroupUser) = Modcommon.OMDB.GetCustomGroupUsers()
            ' When the group list is Nothing the panel stays empty, and the Finally block still
            ' resumes layout.
            If data Is Nothing Then Exit Sub
            For Each obj In data
                ' The member count is the number of users whose CustomGroupID matches. For
                ' example, three users carrying ID 7 give the group-7 row a count of 3.
                lstcustomgrpuser = (From usr In lstcgusr Where usr.CustomGroupID = obj.CustomGroupID).ToList
                Dim groupItem As New GroupItem(obj, lstcustomgrpuser.Count)
                groupItem.Width = GetGroupItemWidth()
                AddHandler groupItem.picDragHandle.MouseDown, AddressOf GroupItem_DragHandle_MouseDown
                AddHandler groupItem.picDragHandle.MouseMove, AddressOf GroupItem_DragHandle_MouseMove
                AddHandler groupItem.picDragHandle.MouseUp, AddressOf GroupItem_DragHandle_MouseUp
                AddHandler groupItem.EditClicked, AddressOf GroupItem_EditClicked
                AddHandler groupItem.DeleteClicked, AddressOf GroupItem_DeleteClicked
                flpCustomGroup.Controls.Add(groupItem)
            Next

            ' SetIsLast is true only for the final index. With four rows, indices 0 to 2 get False
            ' and index 3 gets True.
            Dim groupItems As List(Of GroupItem) = (From item In flpCustomGroup.Controls.OfType(Of GroupItem)()).ToList()
            For i As Integer = 0 To groupItems.Count - 1
                groupItems(i).SetIsLast(i = groupItems.Count - 1)
            Next
        Catch ex As Exception
            Call LogData(ex)
        Finally
            ' Runs on success, on the early exit and after a logged exception, so the panel is
            ' never left suspended.
            flpCustomGroup.ResumeLayout()
            SuppressHorizontalScroll()
        End Try
    End Sub
    Private Sub flpCustomGroup_Resize(sender As Object, e As EventArgs)
        ' On every resize, each GroupItem is re-widened inside one suspended layout pass, and
        ' horizontal suppression is applied again afterwards.
        Dim size = flpCustomGroup.ClientSize
        Dim groupItemWidth As Integer = size.Width - 1
        flpCustomGroup.SuspendLayout()

        For Each groupItem As GroupItem In flpCustomGroup.Controls.OfType(Of GroupItem)()
            groupItem.Width = groupItemWidth
        Next

        flpCustomGroup.ResumeLayout()
        SuppressHorizontalScroll()
    End Sub

    Private Function GetGroupItemWidth() As Integer
        'Context: group rows span the client width of the flow panel, less a small
        'margin so that no horizontal scroll appears.
        Try
            Return flpCustomGroup.ClientSize.Width - 2
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function

    Private Sub GroupItem_EditClicked(item As GroupItem)
        ' The row is selected first because AddCustomGroup and the delete label's handler work on
        ' the selected item, not on an argument.
        SetSelectedGroupItem(item)
        AddCustomGroup()
    End Sub

    Private Sub GroupItem_DeleteClicked(item As GroupItem)
        SetSelectedGroupItem(item)
        ' Calls the delete label's click handler with no sender, so deleting from a row follows
        ' the same path as the label.
        lblDelCusGroup_Click(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Pressing the handle only arms a drag; the drag itself starts once the mouse has moved.
    ''' PnlBorderCustomgroup.Tag is set to "1", the same marker TogIdle_CheckedChanged puts on
    ''' pnlGeneral.
    ''' </summary>
    Private Sub GroupItem_DragHandle_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            ' The dragged row is the handle's parent. TryCast yields Nothing if that parent is not
            ' a GroupItem, and MouseMove then exits at once.
            _draggedGroupItem = TryCast(DirectCast(sender, Control).Parent, GroupItem)
            _dragStartPoint = e.Location
            _isDraggingGroup = False
            PnlBorderCustomgroup.Tag = "1"
        End If
    End Sub

    Private Sub GroupItem_DragHandle_MouseMove(sender As Object, e As MouseEventArgs)
        If _draggedGroupItem Is Nothing Then Exit Sub
        If e.Button <> MouseButtons.Left Then Exit Sub

        ' The hit test uses flow-panel coordinates taken from the cursor, while the threshold
        ' below compares handle coordinates from e.
        Dim currentPos As Point = flpCustomGroup.PointToClient(System.Windows.Forms.Control.MousePosition)
        If Not _isDraggingGroup Then
            ' This is a 3-pixel dead zone. Moving from (10,10) to (12,14) gives a dy of 4 and
            ' starts the drag; moving to (12,12) does not.
            If Math.Abs(e.X - _dragStartPoint.X) > 3 OrElse Math.Abs(e.Y - _dragStartPoint.Y) > 3 Then
                _isDraggingGroup = True
                _draggedGroupItem.BringToFront()
            End If
        End If

        If Not _isDraggingGroup Then Exit Sub
        ' The first other row under the cursor wins and the dragged row takes its child index. The
        ' method leaves after one move per mouse event because the collection order has just
        ' changed.
        For Each ctrl As Control In flpCustomGroup.Controls
            If ctrl Is _draggedGroupItem Then Continue For
            If ctrl.Bounds.Contains(currentPos) Then
                Dim oldIndex As Integer = flpCustomGroup.Controls.GetChildIndex(_draggedGroupItem)
                Dim newIndex As Integer = flpCustomGroup.Controls.GetChildIndex(ctrl)
                flpCustomGroup.Controls.SetChildIndex(_draggedGroupItem, newIndex)
                ' Receives the dragged row's child index from before and after the move.
                SwapGroupSortOrder(oldIndex, newIndex)
                RefreshGroupItemIsLast()
                Exit Sub
            End If
        Next
    End Sub

    Private Sub GroupItem_DragHandle_MouseUp(sender As Object, e As MouseEventArgs)
        ' Clearing both fields on release makes the next press start fresh, whether or not a drag
        ' began.
        _draggedGroupItem = Nothing
        _isDraggingGroup = False
    End Sub

    Private Sub SwapGroupSortOrder(ByVal indexA As Integer, ByVal indexB As Integer)
    End Sub

    Private Sub SuppressChatRoomsHorizontalScroll()
        Me.flpChatRooms.HorizontalScroll.Maximum = 0
        Me.flpChatRooms.HorizontalScroll.Enabled = False
        Me.flpChatRooms.HorizontalScroll.Visible = False
        ' The native call runs only once a handle exists, because reading Handle earlier would
        ' create one.
        If Me.flpChatRooms.IsHandleCreated Then
            ShowScrollBar(Me.flpChatRooms.Handle, SB_HORZ, False)
        End If
    End Sub

    Private Sub SuppressPresetHorizontalScroll()
        ' AutoScroll is switched off while the horizontal scroll settings are changed and switched
        ' back on afterwards. While it is on, WinForms manages the scroll bars itself.
        flpPreset.AutoScroll = False
        flpPreset.HorizontalScroll.Maximum = 0
        flpPreset.HorizontalScroll.Enabled = False
        flpPreset.HorizontalScroll.Visible = False
        flpPreset.AutoScroll = True
    End Sub

    Private Sub SuppressHorizontalScroll()
        ' Unlike the preset version, AutoScroll is not turned off first; it is only set to True at
        ' the end.
        flpCustomGroup.HorizontalScroll.Maximum = 0
        flpCustomGroup.HorizontalScroll.Enabled = False
        flpCustomGroup.HorizontalScroll.Visible = False
        flpCustomGroup.AutoScroll = True
    End Sub

    Private Sub FixSoundIconSizes()
        ' Rebuilds each play and browse label's image at that label's size, and the play-sound-on
        ' image at 16x16. Labels without an image are skipped. Each call rescales the image it
        ' already holds.
        Dim speakerLabels() As Label = {lblLoginPlay, lblLogoutPlay, lblMessagePlay, lblRingPlay, lblBuzzPlay}
        Dim browseLabels() As Label = {lblLoginBrowse, lblLogoutBrowse, lblMessageBrowse, lblRingBrowse, lblBuzzBrowse}
        For Each lbl In speakerLabels
            If lbl.Image Is Nothing Then Continue For
            lbl.Image = New Bitmap(lbl.Image, lbl.Width, lbl.Height)
        Next
        For Each lbl In browseLabels
            If lbl.Image Is Nothing Then Continue For
            lbl.Image = New Bitmap(lbl.Image, lbl.Width, lbl.Height)
        Next
        If Me.lblPlaySoundOn.Image IsNot Nothing Then
            Me.lblPlaySoundOn.Image = New Bitmap(Me.lblPlaySoundOn.Image, 16, 16)
        End If
    End Sub

    Private Sub StyleGeneralPanel()
        ' The flag makes sure the handler is attached only once; attaching it again would run
        ' TogIdle_CheckedChanged twice per change.
        If Me._generalPanelStyled Then Exit Sub
        Me._generalPanelStyled = True
        AddHandler Me.togIdle.CheckedChanged, AddressOf Me.TogIdle_CheckedChanged
    End Sub

    Private Sub TogIdle_CheckedChanged(sender As Object, e As EventArgs)
        ' Puts the same "1" marker on pnlGeneral that the group drag puts on PnlBorderCustomgroup.
        pnlGeneral.Tag = "1"
    End Sub

    Private Sub DisableIdleCombo()
        ' Keep the inner DropDownList enabled so it renders with its normal
        ' styling, then subclass it so it receives no keyboard, mouse, or focus messages.
        Me.cboIdle.CBox.Enabled = True
        Me.cboIdle.CBox.TabStop = False
        Me.cboIdle.TabStop = False
        ' The blocker is created once per form; later calls only reset the Enabled and TabStop
        ' settings.
        If Me._idleCbxBlocker Is Nothing Then
            If Not Me.cboIdle.CBox.IsHandleCreated Then
                ' Reading Handle forces the window to be created, so AssignHandle below gets a
                ' live handle.
                Dim h As IntPtr = Me.cboIdle.CBox.Handle
            End If
            Me._idleCbxBlocker = New IdleComboBoxBlocker()
            Me._idleCbxBlocker.AssignHandle(Me.cboIdle.CBox.Handle)
        End If
    End Sub

    Private Sub LoadGeneralOptions()
        ' Tag "Load" makes the page load once per form instance. It is set before the Try, so a
        ' load that fails is not retried.
        If Me.lblGeneral.Tag = "Load" Then Exit Sub
        Me.lblGeneral.Tag = "Load"
        Try
            Dim data As GeneralOptions = UserSettings.GetGeneralOptions()
            Me.chkGenexit.Checked = data.ConfirmationExit
            Me.chkSpellCheck.Checked = data.SpellCheck
            Me.chkClickChat.Checked = data.ClickChat
            Me.chkGenpopup.Checked = data.ShowPopupMessage
            Me.chkStatusPopup.Checked = data.StatusPopup
            Me.chkSlogin.Checked = data.IsLoginSound
            Me.chkSLogout.Checked = data.IsLogoutSound
            Me.chkMessage.Checked = data.IsMessageSound
            Me.chkRing.Checked = data.IsRingSound
            Me.chkBuzz.Checked = data.IsBuzzSound

            ' The Windows startup setting takes priority; the stored LoadStartup value is used
            ' only when that setting comes back empty.
            Dim isStartup As String = GetWindowsStartupSettings()
            If String.IsNullOrEmpty(isStartup) Then
                Me.chkStartup.Checked = data.LoadStartup
            Else
                Me.chkStartup.Checked = isStartup
            End If

            If Me.togIdle IsNot Nothing Then
                Me.togIdle.Checked = data.ShowIdle
            End If
            ' This stored idle minute is replaced further down whenever IDLE_MIN is non-empty.
            If Not String.IsNullOrEmpty(data.IdleMinute) Then Me.cboIdle.CBox.Text = data.IdleMinute

            Me.chkOfflineUser.Checked = data.OfflineUser
            OFFLINEUSER_SEPARATEGROUP = data.OfflineUser

            Me.chkSignOut.Checked = data.SignOut
            SIGN_OUT = data.SignOut

            ' A non-empty IDLE_MIN overrides the user's idle choice. The combo shows it and is
            ' blocked through DisableIdleCombo, and the idle toggle is forced on and disabled.
            If IDLE_MIN.Equals("") = False Then
                Me.cboIdle.CBox.Text = IDLE_MIN
                DisableIdleCombo()
                If togIdle IsNot Nothing Then
                    togIdle.Checked = True
                    togIdle.Enabled = False
                End If
            End If

            ' When DISABLE_SIGNOUT is set, starting with Windows is forced on and written to the
            ' OS at once if it was off, and the checkbox is then disabled.
            If DISABLE_SIGNOUT = True Then
                If Me.chkStartup.Checked = False Then
                    Me.chkStartup.Checked = True
                    Call SetWindowsStartupSettings(Me.chkStartup.Checked)
                End If
                chkStartup.Enabled = False
            End If
            Me.cboLanguage.CBox.Text = data.Language
            ' The globals take the stored values directly, not the checkbox states.
            IS_MESSAGE_SOUND = data.IsMessageSound
            IS_LOGIN_SOUND = data.IsLoginSound
            IS_LOGOUT_SOUND = data.IsLogoutSound
            IS_RING_SOUND = data.IsRingSound
            IS_BUZZ_SOUND = data.IsBuzzSound


            Dim sdata As SoundOptions = UserSettings.GetSoundOptions()
            ' Tag keeps the stored path exactly as saved, while Text may be replaced by a default
            ' below. For example, an empty LoginSound leaves Tag as "" but sets Text to login.wav
            ' in the executable's folder.
            Me.txtLogin.TBox.Tag = sdata.LoginSound
            Me.txtLogout.TBox.Tag = sdata.LogoutSound
            Me.txtMessage.TBox.Tag = sdata.MessageSound
            Me.txtRing.TBox.Tag = sdata.RingSound
            Me.txtBuzz.TBox.Tag = sdata.BuzzSound
            Me.txtLogin.TBox.Text = sdata.LoginSound
            Me.txtLogout.TBox.Text = sdata.LogoutSound
            Me.txtMessage.TBox.Text = sdata.MessageSound
            Me.txtRing.TBox.Text = sdata.RingSound
            Me.txtBuzz.TBox.Text = sdata.BuzzSound
            Dim loginsound As String = Path.GetDirectoryName(Application.ExecutablePath)
            If String.IsNullOrEmpty(txtLogin.TBox.Text) Then txtLogin.TBox.Text = Path.Combine(loginsound, "login.wav")
            If String.IsNullOrEmpty(txtLogout.TBox.Text) Then txtLogout.TBox.Text = Path.Combine(loginsound, "logout.wav")
            If String.IsNullOrEmpty(txtMessage.TBox.Text) Then txtMessage.TBox.Text = Path.Combine(loginsound, "message.wav")
            If String.IsNullOrEmpty(txtRing.TBox.Text) Then txtRing.TBox.Text = Path.Combine(loginsound, "RING.wav")
            If String.IsNullOrEmpty(txtBuzz.TBox.Text) Then txtBuzz.TBox.Text = Path.Combine(loginsound, "Buzz.wav")

            MESSAGE_SOUND_DEVICE = sdata.MessageSoundDevice
            Call LoadRDInit(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub LoadChatOptions()
        If Me.lblChat.Tag = "Load" Then Exit Sub
        Me.lblChat.Tag = "Load"
        Try
            Dim data As ChatOptions = UserSettings.GetChatOptions()
            Me.chkAutocopy.Checked = data.AutoCopy
            Me.chkChatidle.Checked = data.ChatIdle
            Me.chkBottom.Checked = data.Bottom

            EnableChatNotifyBottom()

            ' The notification mode is applied by clicking the matching menu item, so that item's
            ' Click handler updates the state.
            If Not data.MsgNotifyBottom Then
                mnuMessageNotification.PerformClick()
            Else
                mnuAlertNotification.PerformClick()
            End If
            Me.chkPath.Checked = data.NetworkPath
            Me.chkAddOffline.Checked = data.AddOffline
            Me.chkAutoSwitchNewTab.Checked = data.AutoSwitchNewTab
            Me.chkDonotFileAutoDownload.Checked = data.DonotFileAutoDownload
            Me.chkenterchat.Checked = data.AllowEnter
            ALLOW_ENTER = Me.chkenterchat.Checked

            ' The server setting overrides the user's choice: the box is checked and can no longer
            ' be changed.
            If IS_SERVER_DONOT_FILE_AUTO_DOWNLOAD Then
                Me.chkDonotFileAutoDownload.Checked = True
                Me.chkDonotFileAutoDownload.Enabled = False
            End If

            ' The checkbox shows the inverse of SaveLog, so a check means logs are not saved.
            ' Disabling local storage therefore forces it checked and disables it.
            Me.chkSaveLog.Checked = Not data.SaveLog

            If Not ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL Then
                Me.chkSaveLog.Checked = True
                Me.chkSaveLog.Enabled = False
            End If

            Me.chkChatclose.Checked = data.ChatClose
            Me.cboPopup.CBox.Text = ChangeLanguageForText(data.Popup)
            ' The stored minute is used only if it is one of the combo's items; otherwise the
            ' second item (index 1) is selected.
            If Not String.IsNullOrEmpty(data.ChatCloseMinute) _
               AndAlso Me.cbochatclose.CBox.Items.Contains(data.ChatCloseMinute) Then
                Me.cbochatclose.CBox.Text = data.ChatCloseMinute
            Else
                Me.cbochatclose.CBox.SelectedIndex = 1
            End If

            ' This writes the same idle combo as LoadGeneralOptions, so it is only set here while
            ' the general options have not been loaded yet.
            If Me.lblGeneral.Tag <> "Load" Then
                ' The same items check applies here: an unknown or empty value falls back to index
                ' 1.
                If Not String.IsNullOrEmpty(data.ChatIdleMinute) _
                   AndAlso Me.cboIdle.CBox.Items.Contains(data.ChatIdleMinute) Then
                    Me.cboIdle.CBox.Text = data.ChatIdleMinute
                Else
                    Me.cboIdle.CBox.SelectedIndex = 1
                End If
            End If

            ' The received-files folder is read from the registry under "Settings"; an empty
            ' result falls back to FILE_PATH.
            Me.txtReceivedFolderPath.TBox.Text = _
                CStr(RegistryHelper.GetValue("Settings", FOLDER_PATH))
            If Me.txtReceivedFolderPath.TBox.Text.Equals("") Then
                Me.txtReceivedFolderPath.TBox.Text = FILE_PATH
            End If

            ' The comparison is against the translated text, so the four chat-bottom controls
            ' appear only in minimized-popup mode, whatever the interface language.
            If Me.cboPopup.CBox.Text = ChangeLanguageForText("In Minimized State") Then
                Me.chkBottom.Visible = True
                Me.lnkchatbottom.Visible = True
                Me.lblArrowChatBottom.Visible = True
                Me.lblShowNewMessage.Visible = True
            Else
                Me.chkBottom.Visible = False
                Me.lnkchatbottom.Visible = False
                Me.lblArrowChatBottom.Visible = False
                Me.lblShowNewMessage.Visible = False
            End If

            Me.cboChatHistory.CBox.Text = ChangeLanguageForText(data.ChatHistory)
            Call ShowDownloadHistory(CHATLOG_SAVE)

            Me.chkAutoSwitchNewTab.Visible = DEFAULTVIEW

            ' Emoji loading is queued on the thread pool so this method returns without waiting
            ' for it.
            System.Threading.ThreadPool.QueueUserWorkItem(Sub() ThreadLoadReactEmoji())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadRemoteDesktop()

        Try
            ' Unlike the general and chat pages, there is no once-only guard, so every call
            ' reloads the values. colormode is used directly as the combo index, and
            ' controldesktop drives both the checkbox and the toggle.
            Dim datard As RemoteDesktopOptions = UserSettings.GetRemoteDesktopOptions()
            Me.cbocolormode.CBox.SelectedIndex = datard.colormode
            Me.chksharecursor.Checked = datard.sharecursor
            Me.cbointerval.Nbox.Value = datard.updateinterval
            Me.chkcontrol.Checked = datard.controldesktop
            Me.togRemoteControl.Checked = datard.controldesktop

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub LoadVoiceChat()
        Try
            Dim datavc As VoiceChatOptions = UserSettings.GetVoiceChatOptions()
            Me.chkechocancel.Checked = datavc.echocancel
            ' WASAPI is always selected, whatever the stored options contain.
            Me.rbtWASAPI.Checked = True
            Me.trbvolume.Value = datavc.mastervolume
            Me.trbvoiceact.Value = datavc.voiceactivationlevel
            ' Device names are applied only when an input name was saved. Each combo's index is
            ' set only on an exact match, so the typed text stays as it is otherwise.
            If Not datavc.inputdevicename.Equals("") Then
                Me.cboSndinput.Text = datavc.inputdevicename
                Me.cboSndoutput.Text = datavc.outputdevicename
                If Me.cboSndinput.CBox.FindStringExact(cboSndinput.Text) >= 0 Then
                    Me.cboSndinput.CBox.SelectedIndex = Me.cboSndinput.CBox.FindStringExact(cboSndinput.Text)
                End If

                If Me.cboSndoutput.CBox.FindStringExact(cboSndoutput.Text) >= 0 Then
                    Me.cboSndoutput.CBox.SelectedIndex = Me.cboSndoutput.CBox.FindStringExact(cboSndoutput.Text)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadVideoChat()
        Try
            Dim datavc As VideochatOptions = UserSettings.GetVideoChatOptions()
            ' The stored camera value is used as the list index, but only when it is non-empty and
            ' the device combo has items.
            If Not String.IsNullOrEmpty(datavc.camera) AndAlso Me.cbovdev.CBox.Items.Count > 0 Then
                Me.cbovdev.CBox.SelectedIndex = datavc.camera
            End If
            Me.cbovcap.Text = datavc.captureformat
            ' FindStringExact returns -1 when there is no match, and that index clears the
            ' selection.
            If Me.cbovcap.CBox.Items.Count > 0 Then Me.cbovcap.CBox.SelectedIndex = Me.cbovcap.CBox.FindStringExact(cbovcap.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
