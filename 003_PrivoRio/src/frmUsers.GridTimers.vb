' Handles the user-list grids' context menus (create, edit and delete custom groups, send a
' clipboard image, expand or collapse all, dark mode), row tooltips, scroll-bar display and
' several WinForms timers. Each timer uses the same lifecycle: a Start method creates a Timer only
' when none is held, the Tick handler does the work, and an End method disables the timer and sets
' its field to Nothing so a later Start can create a new one. The scroll-bar fade shares
' _scrollbarToggleValue as a step index between StartScrollbarTimer, ScrollbarTimerElapsed and
' EndScrollbarTimer. When slim scroll bars are attached, the lblHideScrollbar covering logic is
' bypassed and only SyncBar runs. GetVisibleGrid decides whether dgvUsers or dgvFilterUsers
' receives most actions.
Imports OM.Common
Imports OM.Network.Packet
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.PowerPacks
Imports OM.OMDB.DTO
Imports OM.Network

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

    ''' <summary>
    ''' Builds the tooltip for one row from its first cell, which is read as a TextAndImageCell. In
    ''' the All Users tab, with group sorting and the filter grid hidden, it also asks for that
    ''' user's latest status. Only user rows (tag "OU" or "U") whose key does not contain
    ''' "Conference" get text. Every other row just has its tooltip hidden.
    ''' </summary>
    Public Sub ChangeToolTip(ByVal dgv As DataGridView, ByVal rindex As Integer)
        Try
            Dim tc As TextAndImageCell = dgv.Item(0, rindex)
            If ALL_USERS_TAB_SELECTED AndAlso SORT_VIEW = SortType.Groups AndAlso Not dgvFilterUsers.Visible Then
                RequestUserLastStatus(UserID(tc.Key))
            End If
            If (tc.Tag = "OU" OrElse tc.Tag = "U") AndAlso Not tc.Key.ToString.Contains("Conference") Then
                Dim strToolTip As String = GetToolTipText(UserCollection.GetUser(CInt(UserID(tc.Key))))
                ' The previous tooltip is hidden before the new text is set, which is the same
                ' hide step the non-user branch takes.
                HideToolTip(dgv)
                UserToolTip.SetToolTip(dgv, strToolTip)
            Else
                HideToolTip(dgv)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub DisableToolTip()
    End Sub
    Private Sub dgvUsers_DragLeave(sender As Object, e As EventArgs) Handles dgvUsers.DragLeave
        ' Clears the pending drag path once a drag leaves the grid.
        FILEDRAG_PATH = ""
    End Sub
    Private Sub mnuSendClipboardImage_Click(sender As Object, e As EventArgs) Handles mnuSendClipboardImage.Click
        Try
            ' The image goes to whichever grid is on screen; dgvFilterUsers is used whenever
            ' dgvUsers is hidden.
            If dgvUsers.Visible Then
                SendClipBoardImage(dgvUsers)
            Else
                SendClipBoardImage(dgvFilterUsers)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles dgvUsers.MouseWheel
    End Sub
    ''' <summary>
    ''' Shows the custom-group form centred and non-modally. frmCustomGroupsNew is used when
    ''' frmMain.IsMaxUsers is set, otherwise frmCustomGroups. An id above 0 loads that group for
    ''' editing; 0 leaves the form for a new group.
    ''' </summary>
    Public Sub OpenCustomGroupPopup(ByVal customGroupId As Long)
        Try
            If FrmCusgroup Is Nothing Then
                If frmMain.IsMaxUsers Then
                    FrmCusgroup = New frmCustomGroupsNew(True, False, "", "", 0, False, True, False, "")
                Else
                    FrmCusgroup = New frmCustomGroups(True, False, "", "", 0, False, True, False, "")
                End If
            End If
            FrmCusgroup.StartPosition = FormStartPosition.CenterScreen
            FrmCusgroup.Show()
            If customGroupId > 0 Then
                FrmCusgroup.EditCusGroup(customGroupId)
            End If
            ' The field is cleared right after Show, so every call builds a fresh form while the
            ' shown one stays open on its own.
            FrmCusgroup = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub mnuEditGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditGroup.Click
        Try
            Dim dgv = GetDataGridVisible()
            ' Reselects the row stored in SelIndex before the current cell's row is inspected; -1
            ' means no stored row.
            If SelIndex <> -1 Then
                dgv(0, SelIndex).Selected = True
            End If
            If (CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).Tag = "G" OrElse CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).Tag = "CG" OrElse CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).Tag = "CGU") AndAlso Not String.IsNullOrEmpty(CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).CustomGroupId) Then
                Dim customGroupId As Long
                ' TryParse leaves 0 when the text is not a number, so the > 0 check skips it. For
                ' example, "42" opens group 42 for editing, while "abc" gives 0 and nothing opens.
                Long.TryParse(CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).CustomGroupId, customGroupId)
                If customGroupId > 0 Then
                    OpenCustomGroupPopup(customGroupId)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuDeleteGroup_Click(sender As Object, e As EventArgs) Handles mnuDeleteGroup.Click
        Try
            Dim dgv = GetDataGridVisible()
            If SelIndex <> -1 Then
                dgv(0, SelIndex).Selected = True
            End If
            ' Accepts the same three group tags as Edit Group, reading tag and id from the
            ' SelIndex row.
            If (CType(dgv(0, SelIndex), TextAndImageCell).Tag = "G" OrElse CType(dgv(0, SelIndex), TextAndImageCell).Tag = "CG" OrElse CType(dgv(0, SelIndex), TextAndImageCell).Tag = "CGU") AndAlso Not String.IsNullOrEmpty(CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).CustomGroupId) Then
                Dim customGroupId As Long
                Long.TryParse(CType(dgv(0, SelIndex), TextAndImageCell).CustomGroupId, customGroupId)
                If customGroupId > 0 Then
                    Dim customGroup = OMDB.GetCustomGroup(customGroupId)
                    ' A group id with no local record ends the handler without asking anything.
                    If customGroup Is Nothing Then Exit Sub
                    ' The confirmation text is built from two localized fragments with the group
                    ' name quoted between them.
                    Dim strMsg = ChangeLanguageForText("Are you sure to delete the selected") & " '" & customGroup.CustomGroupName & "' " &
                                 ChangeLanguageForText("group") & "?"
                    If MessageBox.Show(strMsg, PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        Dim taskId = Func.GetUniqueAlphaNumericID
                        ToDoDelegateArgTask.Add(taskId, New TaskArgDelegate(AddressOf ShowFavouriteUsers))
                        CustomGroupHelper.AddCustomGroupToServer(taskId, customGroup.ServerCustomGroupID, "", False, "", "", "", 0)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub mnuNewGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewGroup.Click
        Try
            OpenCustomGroupPopup(0)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub lblCreateGroup_Click(sender As Object, e As EventArgs) Handles lblCreateGroup.Click
        ' The Create Group label behaves exactly like the New Group menu item.
        mnuNewGroup_Click(Nothing, Nothing)
    End Sub
    Private Sub AssignCreateGroupLocation()
        Try
            If Not lblCreateGroup.Visible Then Exit Sub
            ' Centres the label horizontally and keeps its Y. For example, a form 300 wide and a
            ' label 100 wide give X = 150 - 50 = 100. Nothing moves while the label is hidden.
            lblCreateGroup.Location = New Point(CInt(Me.Width / 2 - lblCreateGroup.Width / 2), lblCreateGroup.Location.Y)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub frmUsers_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        AssignCreateGroupLocation()
    End Sub
    Private Sub dgvUsers_ClientSizeChanged(sender As Object, e As EventArgs) Handles dgvUsers.ClientSizeChanged
        Try
            ' Re-applies Fill docking every time the grid's client size changes.
            dgvUsers.Dock = DockStyle.Fill
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub StartRecentRefreshTimer()
        Try
            'Last activity status timer
            If _recentRefreshTimer IsNot Nothing AndAlso _recentRefreshTimer.Enabled Then Exit Sub
            Dim dto As Decimal
            ' The setting is in minutes, with "60" as the default. Unparsable text leaves 0, and 0
            ' or negative values disable the refresh.
            Decimal.TryParse(ConfigMaster.ReadByName("RecentRefreshInterval", CStr(60)), dto)
            If dto <= 0 Then Exit Sub
            _recentRefreshTimer = New Timer
            _recentRefreshTimer.Enabled = True
            ' For example, "1.5" gives 90000 ms. A value above about 35791 minutes overflows
            ' Int32, and the exception is logged without creating a timer.
            _recentRefreshTimer.Interval = Convert.ToInt32(60000 * dto)
            AddHandler _recentRefreshTimer.Tick, AddressOf RecentRefreshTimerElapsed
        Catch ex As Exception
            Func.LogData("FullStatusStartTimer", ex)
        End Try
    End Sub
    Public Sub StopRecentRefreshTimer()
        Try
            ' The Tick handler is left attached; disabling the timer and dropping the reference is
            ' what stops it.
            If _recentRefreshTimer Is Nothing Then Exit Sub
            _recentRefreshTimer.Enabled = False
            _recentRefreshTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub RecentRefreshTimerElapsed()
        Try
            ' Once the client is no longer authenticated, the timer stops itself. Refreshing
            ' resumes only after StartRecentRefreshTimer is called again.
            If Not ExClient.Client.Authenticated Then
                StopRecentRefreshTimer()
                Exit Sub
            End If
            AutoRefreshRecentTab()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuCollapseall_Click(sender As Object, e As EventArgs) Handles mnuCollapseall.Click
        Try
            CollapseAllUserInDataTable()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub mnuExpandall_Click(sender As Object, e As EventArgs) Handles mnuExpandall.Click
        Try
            ExpandAllUserInDataTable()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub AddHandlers()
        Try
            ' Subscribes to shared application events and theme changes. RemoveHandlers must
            ' detach the same delegates, or this form keeps receiving them.
            AddHandler EventHandlers.SetUserPhoto, AddressOf ThreadSetUserPhoto
            AddHandler EventHandlers.SetRoomPhoto, AddressOf ThreadSetChatRoomPhoto
            AddHandler EventHandlers.SetUserLeaves, AddressOf OnSetUserLeaves
            AddHandler EventHandlers.SetUserLeave, AddressOf OnSetUserLeave

            AddHandler Template.OnThemeChange, AddressOf SetTemplateColor

            ' Controls(1) is taken as each grid's vertical scroll bar; its visibility changes
            ' drive ShowScrollBars.
            AddHandler dgvUsers.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvFilterUsers.Controls(1).VisibleChanged, AddressOf ShowScrollBars
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub RemoveHandlers()
        Try
            RemoveHandler EventHandlers.SetUserPhoto, AddressOf ThreadSetUserPhoto
            RemoveHandler EventHandlers.SetRoomPhoto, AddressOf ThreadSetChatRoomPhoto
            RemoveHandler EventHandlers.SetUserLeaves, AddressOf OnSetUserLeaves
            RemoveHandler Template.OnThemeChange, AddressOf SetTemplateColor
            RemoveHandler EventHandlers.SetUserLeave, AddressOf OnSetUserLeave

            ' The Count guard avoids indexing a scroll bar that is not present in the grid's
            ' Controls at removal time.
            If dgvUsers.Controls.Count > 1 Then
                RemoveHandler dgvUsers.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            End If
            If dgvFilterUsers.Controls.Count > 1 Then
                RemoveHandler dgvFilterUsers.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub InitSlimScrollBars()
        Try
            ' Both grids get identically configured slim bars. While either field is set,
            ' ToggleHideScrollbarControl and CheckMouseInsideGrid skip the lblHideScrollbar logic.
            _slimScrollUsers = New SlimGridScrollBar()
            _slimScrollUsers.UseTheme = True
            _slimScrollUsers.AutoHide = True
            _slimScrollUsers.ShowTrackRail = True
            _slimScrollUsers.ThumbWidth = 8
            _slimScrollUsers.BarWidth = 16
            _slimScrollUsers.Attach(dgvUsers)

            _slimScrollFilterUsers = New SlimGridScrollBar()
            _slimScrollFilterUsers.UseTheme = True
            _slimScrollFilterUsers.AutoHide = True
            _slimScrollFilterUsers.ShowTrackRail = True
            _slimScrollFilterUsers.ThumbWidth = 8
            _slimScrollFilterUsers.BarWidth = 16
            _slimScrollFilterUsers.Attach(dgvFilterUsers)

            lblHideScrollbar.Visible = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub SyncSlimScrollBars()
        Try
            If _slimScrollUsers IsNot Nothing Then _slimScrollUsers.SyncBar()
            If _slimScrollFilterUsers IsNot Nothing Then _slimScrollFilterUsers.SyncBar()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Display vertical scroll bar
    ''' </summary>
    Private Sub dgvUsers_MouseHover(sender As Object, e As EventArgs) Handles dgvUsers.MouseHover, dgvFilterUsers.MouseHover, lblHideScrollbar.MouseHover
        ' False here means uncover, so hovering the grid or the label reveals the native scroll
        ' bar.
        Try
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hide vertical scroll bar
    ''' </summary>
    Private Sub dgvUsers_MouseLeave(sender As Object, e As EventArgs) Handles dgvUsers.MouseLeave, dgvFilterUsers.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            Dim dgv = GetVisibleGrid()
            ' MouseLeave also fires when the cursor moves onto the grid's own children, such as
            ' the scroll bar or the covering label. The cursor is therefore tested against the
            ' grid's bounds, and the bar is covered only when the cursor is truly outside. Points
            ' exactly on an edge count as outside.
            Dim pt = dgv.PointToClient(Windows.Forms.Cursor.Position)
            Dim offsetX As Integer = dgv.Width
            Dim offsetY As Integer = dgv.Height
            If pt.X > 0 AndAlso pt.X < offsetX AndAlso pt.Y > 0 AndAlso pt.Y < offsetY Then

            Else
                ToggleHideScrollbarControl(True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub StartGridRowTimer()
        Try
            ' This is a one-shot 1500 ms delay. Calls made while it is pending are ignored, so
            ' ModifyGridRowCount runs 1.5 s after the first request, not the last.
            Dim dto As Int16 = 1500
            If _gridrowTimer IsNot Nothing Then Exit Sub
            _gridrowTimer = New Timer
            _gridrowTimer.Enabled = True
            _gridrowTimer.Interval = dto
            AddHandler _gridrowTimer.Tick, AddressOf ThreadGridRowTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub EndGridRowTimer()
        Try
            If _gridrowTimer Is Nothing Then Exit Sub
            _gridrowTimer.Enabled = False
            _gridrowTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ThreadGridRowTimerElapsed()
        Try
            ' Posts the work to the form's message queue, so it runs after the current message has
            ' finished.
            Me.BeginInvoke(New MethodInvoker(AddressOf GridRowTimerElapsed))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub GridRowTimerElapsed()
        Try
            ModifyGridRowCount()
            ' The timer ends itself after a single run.
            EndGridRowTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Start scroll bar timer
    ''' </summary>
    Public Sub StartScrollbarTimer(ByVal isShow As Boolean)
        ' The step is 50 ms. A hide request with no fade in progress (step -1) waits 150 ms before
        ' its first tick, and ScrollbarTimerElapsed then puts the interval back to 50. A show
        ' request while the label is already visible snaps it to the opaque theme colour and
        ' cancels any running fade.
        Try
            Dim dto As Int16 = 50
            If Not isShow AndAlso _scrollbarToggleValue = -1 Then
                dto = 150   ' Delay reduce opacity when moving from control
            Else
                If isShow AndAlso lblHideScrollbar.Visible Then
                    lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
                    EndScrollbarTimer()
                    Exit Sub
                End If
            End If

            ' A running fade keeps its step count and only changes direction. A show fade at alpha
            ' 85 that is reversed continues at alphas(4 - 2 - 1) = 85, with no jump back to opaque.
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Interval = dto
                _scrollbarTimer.Tag = isShow
                Exit Sub
            End If

            _scrollbarTimer = New Timer
            ' Tag carries the fade direction that ScrollbarTimerElapsed reads on every tick.
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = dto
            AddHandler _scrollbarTimer.Tick, AddressOf ScrollbarTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub EndScrollbarTimer()
        Try
            ' Resetting the step to -1 makes the next fade start at index 0, because each tick
            ' increments before indexing.
            _scrollbarToggleValue = -1
            If _scrollbarTimer Is Nothing Then Exit Sub
            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ThreadScrollbarTimerElapsed()
        Try
            Me.BeginInvoke(New MethodInvoker(AddressOf ScrollbarTimerElapsed))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ScrollbarTimerElapsed()
        Try
            ' Restores the normal step after the longer first delay of a hide fade.
            _scrollbarTimer.Interval = 50
            Dim isShow As Boolean = _scrollbarTimer.Tag

            Dim alphas As Short() = {0, 85, 170, 255}
            Dim alphaCount As Int16 = alphas.Length

            'opacity = 0 'transparent, 255 'opaque
            _scrollbarToggleValue += 1

            ' A show fade uses alphas(step): 0, 85, 170, 255. A hide fade uses alphas(3 - step):
            ' 255, 170, 85, 0. For example, the third hide tick (step 2) gives alpha 85. A show
            ' fade makes the label visible at alpha 0 on its first tick.
            If isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(alphas(_scrollbarToggleValue), Template.LEFT_BG_COLOR)
            Else
                lblHideScrollbar.BackColor = Color.FromArgb(
                    alphas(alphaCount - _scrollbarToggleValue - 1), Template.LEFT_BG_COLOR)
            End If

            ' The fade is complete after index 3 (alphaCount - 1). Visibility is set only here, so a hide
            ' fade keeps the label on screen until fully transparent.
            If _scrollbarToggleValue >= alphaCount - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub StartDelayOpenChatTimer(ByVal chatkey As String)
        Try
            ' Only one open is pending at a time; a second key given within the 200 ms is dropped,
            ' so the first clicked chat is the one opened.
            If _delayOpenChatTimer IsNot Nothing Then Exit Sub
            _delayOpenChatTimer = New Timer
            _delayOpenChatTimer.Enabled = True
            _delayOpenChatTimer.Interval = 200
            _delayOpenChatTimer.Tag = chatkey
            AddHandler _delayOpenChatTimer.Tick, AddressOf DelayOpenChatTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub EndDelayOpenChatTimer()
        Try
            If _delayOpenChatTimer Is Nothing Then Exit Sub
            _delayOpenChatTimer.Enabled = False
            _delayOpenChatTimer.Tag = Nothing
            _delayOpenChatTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub DelayOpenChatTimerElapsed()
        Try
            ' Disabled first so the tick cannot repeat while ShowChat runs.
            _delayOpenChatTimer.Enabled = False

            Dim key = CStr(_delayOpenChatTimer.Tag)
            ' The row is found by chat key on whichever grid is visible (the search's rows are not
            ' in userstable).
            Dim drv As DataGridViewRow = If(GetVisibleGrid() Is dgvFilterUsers, dgvFilterUsers.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) key.Equals(GetRowKey(dgvFilterUsers, r.Index))), GetDataGridViewRow(key))
            ' If no row matches the key, drv is Nothing. The resulting exception is logged, and
            ' Finally still clears the timer.
            ShowChat(GetVisibleGrid, GetVisibleGrid.Item(0, drv.Index))

        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' A failed tick ends the timer too, so later clicks can start it again.
            EndDelayOpenChatTimer()
        End Try
    End Sub
    Private Function GetVisibleGrid() As DataGridView
        Dim dgv As DataGridView
        ' Falls back to dgvFilterUsers whenever dgvUsers is hidden, even if the filter grid is
        ' hidden too.
        If dgvUsers.Visible Then
            dgv = dgvUsers
        Else
            dgv = dgvFilterUsers
        End If
        Return dgv
    End Function
    Private Sub ToggleHideScrollbarControl(ByVal val As Boolean, Optional useTimer As Boolean = True)
        Try
            ' With slim scroll bars attached, the covering label is never shown.
            If _slimScrollUsers IsNot Nothing OrElse _slimScrollFilterUsers IsNot Nothing Then
                If lblHideScrollbar.Visible Then lblHideScrollbar.Visible = False
                Exit Sub
            End If

            Dim dgv = GetVisibleGrid()
            ' True asks to cover the scroll bar with lblHideScrollbar. If the scroll bar itself is
            ' not visible, there is nothing to cover, so the label is hidden instead.
            If val AndAlso Not dgv.Controls(1).Visible Then
                lblHideScrollbar.Visible = False
            Else
                ' The change is applied at once when asked, or while the main search box has
                ' focus; otherwise it fades through StartScrollbarTimer.
                If Not useTimer OrElse frmMain.SearchFocusExists Then
                    lblHideScrollbar.Visible = val
                Else
                    StartScrollbarTimer(val)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ShowScrollBars(sender As Object, e As EventArgs)
        Try
            Dim dgv = GetVisibleGrid()
            ' Any change in a scroll bar's visibility re-runs the cursor check.
            CheckMouseInsideGrid()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub CheckMouseInsideGrid()
        Try
            ' Slim bars manage themselves and only need resyncing with their grids.
            If _slimScrollUsers IsNot Nothing OrElse _slimScrollFilterUsers IsNot Nothing Then
                SyncSlimScrollBars()
                Exit Sub
            End If

            Dim dgv = GetVisibleGrid()
            Dim pt = dgv.PointToClient(Windows.Forms.Cursor.Position)
            Dim offsetX As Integer = dgv.Width
            Dim offsetY As Integer = dgv.Height
            ' Uses the same strict bounds as MouseLeave. Every change here passes useTimer False,
            ' so these corrections apply at once without a fade.
            If pt.X <= 0 OrElse pt.X >= offsetX OrElse pt.Y <= 0 OrElse pt.Y >= offsetY Then
                ' Outside grid
                If dgv.Controls(1).Visible AndAlso Not lblHideScrollbar.Visible Then
                    ' ScrollBar thumb is visible -> hide the vertical scroll bar
                    ToggleHideScrollbarControl(True, False)
                ElseIf Not dgv.Controls(1).Visible AndAlso lblHideScrollbar.Visible Then
                    ' ScrollBar thumb is not visible
                    ToggleHideScrollbarControl(False, False)
                End If
            Else
                ' Inside grid
                If lblHideScrollbar.Visible Then
                    ' Show the vertical scroll bar
                    ToggleHideScrollbarControl(False, False)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub frmUsers_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Stops the fade and delayed-open timers before the slim bars are detached and
            ' disposed. Clearing the fields makes later sync calls skip them.
            EndScrollbarTimer()
            EndDelayOpenChatTimer()

            If _slimScrollUsers IsNot Nothing Then
                _slimScrollUsers.Detach()
                _slimScrollUsers.Dispose()
                _slimScrollUsers = Nothing
            End If
            If _slimScrollFilterUsers IsNot Nothing Then
                _slimScrollFilterUsers.Detach()
                _slimScrollFilterUsers.Dispose()
                _slimScrollFilterUsers = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub mnuDarkMode_Click(sender As Object, e As EventArgs) Handles mnuDarkMode.Click
        ' Toggles between dark and light themes from the current flag; SetDarkModeToMenu keeps the
        ' check mark in line with it.
        Actions.ChangeTheme(Not Template.IS_DARK_THEME)
    End Sub
    Public Sub SetDarkModeToMenu()
        mnuDarkMode.Checked = Template.IS_DARK_THEME
    End Sub

    Private Sub dgvFilterUsers_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvFilterUsers.Scroll
        Try
            ' In the user-log view, more entries load once the last row is fully shown. For
            ' example, 20 fully displayed rows starting at index 80 of 100 give 20 + 80 >= 100,
            ' which triggers FilterlogbySearchtext(True).
            If USER_LOG_SELECTED AndAlso dgvFilterUsers.DisplayedRowCount(False) +
                dgvFilterUsers.FirstDisplayedScrollingRowIndex >= dgvFilterUsers.RowCount Then
                FilterlogbySearchtext(True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
