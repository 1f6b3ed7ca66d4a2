' Runs the user list grids on the users form: hover tooltips, the custom group context menu
' (create, edit, delete), a grid-row recount delay, the recent-tab refresh, a delayed chat open
' and a fading label that covers the grid's scrollbar. Each timer lives in a field with a
' Start/End pair, and End disables the timer and sets the field to Nothing, so a later Start
' builds a fresh one. The scrollbar fade keeps its step in _scrollbarToggleValue, and
' EndScrollbarTimer resets it to -1. GetVisibleGrid picks dgvUsers when it is visible and
' dgvFilterUsers otherwise, and most handlers act on that grid. AddHandlers and RemoveHandlers
' must be called as a pair.
Imports OM.Common
Imports OMCore = OM.Common

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Timers"
    ' Timer used to refresh the recent tab

    ' Timer used to toggle scrollbar visibility

#End Region

#Region "Tooltip"
    ''' <summary>
    ''' Reads the column 0 cell of the given row as a TextAndImageCell. Only rows tagged "OU" or "U"
    ''' whose key does not contain "Conference" get a tooltip built from the user collection; any
    ''' other row just has its tooltip hidden. A bad row index or cast throws, and the exception is
    ''' logged.
    ''' </summary>
    Public Sub ChangeToolTip(ByVal dgv As DataGridView, ByVal rindex As Integer)
        Try
            Dim itemCell As TextAndImageCell = CType(dgv.Item(0, rindex), TextAndImageCell)
            ' Asks for the user's last status only on the all-users tab, in group sort, while the
            ' filter grid is hidden.
            If ALL_USERS_TAB_SELECTED AndAlso SORT_VIEW = SortType.Groups AndAlso Not Me.dgvFilterUsers.Visible Then
                RequestUserLastStatus(UserID(itemCell.Key))
            End If

            If (itemCell.Tag = "OU" OrElse itemCell.Tag = "U") AndAlso Not itemCell.Key.ToString().Contains("Conference") Then
                Dim toolTip = GetToolTipText(UserCollection.GetUser(UserID(itemCell.Key)))
                ' The old tip is hidden before the new text is set, so the new text replaces it.
                HideToolTip(dgv)
                UserToolTip.SetToolTip(dgv, toolTip)
            Else
                HideToolTip(dgv)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub DisableToolTip()
    End Sub

#End Region

    Private Sub dgvUsers_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvUsers.DragLeave
        ' Clears the shared drag path once a drag leaves the grid, so it no longer holds the file
        ' from that drag.
        FILEDRAG_PATH = ""
    End Sub

    Private Sub mnuSendClipboardImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendClipboardImage.Click
        Try
            ' Uses the same visible-grid rule as GetVisibleGrid: the main grid if it is shown,
            ' otherwise the filter grid.
            If dgvUsers.Visible Then
                SendClipBoardImage(dgvUsers)
            Else
                SendClipBoardImage(dgvFilterUsers)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_MouseWheel(sender As Object, e As MouseEventArgs) Handles dgvUsers.MouseWheel
    End Sub

#Region "Group"

    ''' <summary>
    ''' A customGroupId of 0 opens an empty dialog for a new group. A positive id also calls
    ''' EditCusGroup so that group's data is loaded. frmCustomGroupsNew is used when
    ''' frmMain.IsMaxUsers is true, and frmCustomGroups otherwise.
    ''' </summary>
    Public Sub OpenCustomGroupPopup(ByVal customGroupId As Long)
        Try
            If FrmCusgroup Is Nothing Then
                If My.Forms.frmMain.IsMaxUsers Then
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
            ' Clearing the field after Show means the next call builds a new dialog. The one just
            ' shown stays open on its own.
            FrmCusgroup = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuEditGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditGroup.Click
        Try
            Dim dgv = GetDataGridVisible()
            ' SelIndex holds the row the menu was opened on, with -1 meaning none. That row is
            ' reselected before its cell is read.
            If SelIndex <> -1 Then
                dgv(0, SelIndex).Selected = True
            End If
            ' Group edit option only valid for Custom Group
            If (CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).Tag = "G" OrElse
                CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).Tag = "CG" OrElse
                CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).Tag = "CGU") AndAlso
                    Not String.IsNullOrEmpty(CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).CustomGroupId) Then

                Dim customGroupId As Long
                ' Edit is offered only for rows tagged "G", "CG" or "CGU" that have a
                ' CustomGroupId. TryParse leaves customGroupId at 0 when the text is not a number,
                ' so "12" opens group 12 and "abc" does nothing.
                Long.TryParse(CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).CustomGroupId, customGroupId)

                If customGroupId > 0 Then
                    OpenCustomGroupPopup(customGroupId)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuDeleteGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteGroup.Click
        Try
            Dim dgv = GetDataGridVisible()
            If SelIndex <> -1 Then
                dgv(0, SelIndex).Selected = True
            End If
            ' The tag and the id are read from the SelIndex row, while the empty check uses the
            ' current cell's row. A SelIndex of -1 makes the indexer throw, and the exception is
            ' logged.
            If (CType(dgv(0, SelIndex), TextAndImageCell).Tag = "G" OrElse
                CType(dgv(0, SelIndex), TextAndImageCell).Tag = "CG" OrElse
                CType(dgv(0, SelIndex), TextAndImageCell).Tag = "CGU") AndAlso
                    Not String.IsNullOrEmpty(CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).CustomGroupId) Then
                Dim customGroupId As Long
                Long.TryParse(CType(dgv(0, SelIndex), TextAndImageCell).CustomGroupId, customGroupId)
                If customGroupId > 0 Then
                    ' The local group record supplies the display name and the server id. If no
                    ' record is found, the method returns without asking.
                    Dim cusGroup = Modcommon.OMDB.GetCustomGroup(customGroupId)
                    If cusGroup Is Nothing Then Return
                    ' The question joins localized text with the group name in quotes. Only a Yes
                    ' answer goes on to the delete.
                    If MessageBox.Show(Modcommon.ChangeLanguageForText("Are you sure to delete the selected") + " '" + cusGroup.CustomGroupName + "' " + Modcommon.ChangeLanguageForText("group") + "?", Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        Dim uniqueId = Func.GetUniqueAlphaNumericID
                        ToDoDelegateArgTask.Add(uniqueId, AddressOf ShowFavouriteUsers)
                        ' The delete is sent through AddCustomGroupToServer with the group's
                        ' server id, empty strings, False and 0.
                        CustomGroupHelper.AddCustomGroupToServer(uniqueId, cusGroup.ServerCustomGroupID, "", False, "", "", "", 0)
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
        ' Reuses the new-group menu handler, which ignores its sender and event arguments.
        mnuNewGroup_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Centres the create-group label across the form's width and keeps its Y. For a form 300 wide
    ''' and a label 100 wide, X = 150 - 50 = 100. A hidden label is not moved.
    ''' </summary>
    Private Sub AssignCreateGroupLocation()
        Try
            If Not lblCreateGroup.Visible Then Return
            lblCreateGroup.Location = New System.Drawing.Point(CInt((Me.Width / 2) - (lblCreateGroup.Width / 2)), lblCreateGroup.Location.Y)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Events Handler"

    Private Sub frmUsers_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Re-centres the create-group label each time the form is resized.
        AssignCreateGroupLocation()
    End Sub

    Private Sub dgvUsers_ClientSizeChanged(sender As Object, e As EventArgs) Handles dgvUsers.ClientSizeChanged
        Try
            ' Sets Fill docking again on every client-size change of the grid.
            dgvUsers.Dock = DockStyle.Fill
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Status Auto Refresh"

    ''' <summary>
    ''' Starts the recent tab refresh timer
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartRecentRefreshTimer()
        ' Does nothing if a refresh timer is already running, so repeated calls never stack
        ' timers.
        Try
            If _recentRefreshTimer IsNot Nothing AndAlso _recentRefreshTimer.Enabled Then
                Return
            End If

            Dim timerInterval As Decimal
            ' RecentRefreshInterval is in minutes, with 60 as the default. A value that fails to
            ' parse leaves 0, and 0 or a negative value turns the refresh off.
            Decimal.TryParse(ConfigMaster.ReadByName("RecentRefreshInterval", 60), timerInterval)
            If timerInterval <= 0 Then Return

            _recentRefreshTimer = New Timer()
            _recentRefreshTimer.Enabled = True
            ' Converts minutes to milliseconds: 2 gives 120000 and 0.5 gives 30000. Above 35791
            ' minutes the product passes Int32's range, and the exception is logged with no timer
            ' started.
            _recentRefreshTimer.Interval = 60000 * timerInterval
            ' The Tick handler takes no parameters, which VB's relaxed delegate conversion allows.
            AddHandler _recentRefreshTimer.Tick, AddressOf RecentRefreshTimerElapsed
        Catch ex As Exception
            Func.LogData("FullStatusStartTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the recent tab refresh timer
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StopRecentRefreshTimer()
        Try
            ' Disables the timer and drops the reference, so the next Start creates a new timer.
            If _recentRefreshTimer Is Nothing Then Return
            _recentRefreshTimer.Enabled = False
            _recentRefreshTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RecentRefreshTimerElapsed()
        Try
            ' The timer stops itself once the client is no longer authenticated. Otherwise each
            ' tick refreshes the recent tab.
            If Not ExClient.Client().Authenticated Then
                StopRecentRefreshTimer()
                Return
            End If

            AutoRefreshRecentTab()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Expand/Collapse Actions"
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
#End Region

    Private Sub AddHandlers()
        Try
            ' Every subscription here is undone in RemoveHandlers. Calling this twice without
            ' removing first attaches each handler twice.
            AddHandler EventHandlers.SetUserPhoto, AddressOf ThreadSetUserPhoto
            AddHandler EventHandlers.SetRoomPhoto, AddressOf ThreadSetChatRoomPhoto
            AddHandler EventHandlers.SetUserLeaves, AddressOf OnSetUserLeaves
            AddHandler EventHandlers.SetUserLeave, AddressOf OnSetUserLeave
            AddHandler OMCore.Template.OnThemeChange, AddressOf SetTemplateColor
            ' Controls(1) is the grid child whose Visible flag the scrollbar code uses as
            ' "scrollbar shown". If that child is missing, the indexer throws, the exception is
            ' logged and the subscription below it is skipped.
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
            RemoveHandler OMCore.Template.OnThemeChange, AddressOf SetTemplateColor
            RemoveHandler EventHandlers.SetUserLeave, AddressOf OnSetUserLeave
            ' Counts are checked before indexing Controls(1), so a grid with fewer than two child
            ' controls skips only that removal.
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

    Private Sub dgvUsers_MouseHover(sender As Object, e As EventArgs) Handles dgvUsers.MouseHover, dgvFilterUsers.MouseHover, lblHideScrollbar.MouseHover
        Try
            ' Hovering a grid or the cover label hides the label, which shows the scrollbar.
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_MouseLeave(sender As Object, e As EventArgs) Handles dgvUsers.MouseLeave, dgvFilterUsers.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            ' MouseLeave also fires when the cursor moves onto a child control or the cover label.
            ' The label is shown again only if the cursor is really outside the visible grid.
            Dim dg = GetVisibleGrid()
            Dim currentPos As Point = dg.PointToClient(Cursor.Position)
            Dim Width As Integer = dg.Width, Height As Integer = dg.Height
            ' Edges count as outside: X = 0 or X = Width both pass the test.
            If currentPos.X <= 0 OrElse currentPos.X >= Width OrElse currentPos.Y <= 0 OrElse currentPos.Y >= Height Then
                ToggleHideScrollbarControl(True)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Gridview Start Timer"
    ''' <summary>
    ''' Acts as a 1.5 second one-shot delay. A call while one is pending returns early, so several
    ''' calls in that window lead to a single ModifyGridRowCount.
    ''' </summary>
    Public Sub StartGridRowTimer()
        Try
            Dim timerInterval As Int16 = 1500
            If _gridrowTimer IsNot Nothing Then Return
            _gridrowTimer = New Timer()
            _gridrowTimer.Enabled = True
            _gridrowTimer.Interval = timerInterval
            ' The tick goes through ThreadGridRowTimerElapsed, which posts the work with
            ' BeginInvoke.
            AddHandler _gridrowTimer.Tick, AddressOf ThreadGridRowTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub EndGridRowTimer()
        Try
            If _gridrowTimer Is Nothing Then Return
            _gridrowTimer.Enabled = False
            _gridrowTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadGridRowTimerElapsed()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 GridRowTimerElapsed()
                                             End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub GridRowTimerElapsed()
        Try
            ModifyGridRowCount()
            ' Ending the timer after the work makes it one-shot, and the next Start begins a new
            ' delay.
            EndGridRowTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Scrollbar Timer"

    ''' <summary>
    ''' Plans the fade of the cover label, with each step 50 ms apart. A hide that starts from rest
    ''' (step -1) waits 150 ms for its first step, which stops flashing when the cursor leaves the
    ''' grid.
    ''' </summary>
    Public Sub StartScrollbarTimer(ByVal isShow As Boolean)
        Try
            Dim timerInterval As Int16 = 50
            If Not isShow AndAlso _scrollbarToggleValue = -1 Then
                'Delay a bit when hide scrollbar, to avoid flashing effect when cursor leaves the grid
                timerInterval = 150
            ElseIf isShow AndAlso lblHideScrollbar.Visible Then
                'Change the color back to default so next scroll will run the timer again
                lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
                EndScrollbarTimer()
                Return
            End If

            ' If a fade is already running, only its direction and interval change. The step count
            ' is kept, so the fade carries on from its current step.
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Interval = timerInterval
                _scrollbarTimer.Tag = isShow
                Return
            End If

            _scrollbarTimer = New Timer()
            ' The Boolean direction goes in Tag: True fades the label in, False fades it out.
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = timerInterval
            AddHandler _scrollbarTimer.Tick, AddressOf ScrollbarTimerElapsed

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub EndScrollbarTimer()
        Try
            ' Resets the fade step to -1 even when no timer exists, so the next fade starts from
            ' its first alpha.
            _scrollbarToggleValue = -1
            If _scrollbarTimer Is Nothing Then Return
            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadScrollbarTimerElapsed()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ScrollbarTimerElapsed()
                                             End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each tick moves one step through the alpha table. A full fade takes four ticks, after which
    ''' the label's final visibility is set to the direction and the timer ends.
    ''' </summary>
    Private Sub ScrollbarTimerElapsed()
        Try
            ' Sets the interval back to 50 ms after a possible 150 ms first delay.
            _scrollbarTimer.Interval = 50
            Dim isShow As Boolean = _scrollbarTimer.Tag

            Dim i() As Int16 = {0, 85, 170, 255}
            Dim iLen As Int16 = i.Length
            ' The step goes from -1 to 0 on the first tick, then up to 3.
            _scrollbarToggleValue += 1

            ' Showing uses alphas 0, 85, 170, 255. Hiding indexes from the end (3 - step), so its
            ' alphas run 255, 170, 85, 0 before the label is hidden.
            If isShow Then   'show scrollbar
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(i(_scrollbarToggleValue), Template.LEFT_BG_COLOR)
            Else    'Hide scrollbar
                lblHideScrollbar.BackColor = Color.FromArgb(i(iLen - _scrollbarToggleValue - 1), Template.LEFT_BG_COLOR)
            End If

            If _scrollbarToggleValue >= iLen - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Open Chat Timer"

    ''' <summary>
    ''' Opens the chat for chatkey after 200 ms. A call while one is pending is ignored, so the
    ''' first key in that window wins.
    ''' </summary>
    Public Sub StartDelayOpenChatTimer(ByVal chatkey As String)
        Try
            If _delayOpenChatTimer IsNot Nothing Then Return
            _delayOpenChatTimer = New Timer()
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
            If _delayOpenChatTimer Is Nothing Then Return
            _delayOpenChatTimer.Enabled = False
            _delayOpenChatTimer.Tag = Nothing
            _delayOpenChatTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub DelayOpenChatTimerElapsed()
        Try
            ' The timer is disabled first so no second tick runs while the chat opens.
            _delayOpenChatTimer.Enabled = False
            ' Finds the row by the key in Tag and opens the chat from column 0 of the visible
            ' grid. If no row matches, the exception is logged and Finally still clears the timer.
            Dim dgRow = GetDataGridViewRow(_delayOpenChatTimer.Tag)
            ShowChat(GetVisibleGrid(), GetVisibleGrid()(0, dgRow.Index))
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            EndDelayOpenChatTimer()
        End Try
    End Sub
#End Region

#Region "Scrollbar toggle"

    ''' <summary>
    ''' Takes the filter grid whenever dgvUsers is hidden, without checking that the filter grid is
    ''' shown.
    ''' </summary>
    Private Function GetVisibleGrid() As DataGridView
        Dim dgv As DataGridView
        If dgvUsers.Visible Then
            dgv = dgvUsers
        Else
            dgv = dgvFilterUsers
        End If
        Return dgv
    End Function

    ''' <summary>
    ''' Hide/Show the lblHideScrollbar control
    ''' </summary>
    ''' <param name="val"></param>
    ''' <remarks></remarks>
    Private Sub ToggleHideScrollbarControl(ByVal val As Boolean, Optional ByVal useTimer As Boolean = True)
        ' val True asks for the cover label and val False removes it. When the grid shows no
        ' scrollbar, a True request hides the label instead. The label is set at once when
        ' useTimer is False or the main form's search has focus; otherwise it fades through
        ' StartScrollbarTimer.
        Try
            Dim dgv As DataGridView = GetVisibleGrid()

            If val AndAlso Not dgv.Controls(1).Visible Then
                lblHideScrollbar.Visible = False
            Else
                If Not useTimer OrElse My.Forms.frmMain.SearchFocusExists Then
                    lblHideScrollbar.Visible = val
                Else
                    StartScrollbarTimer(val)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Suppose to hide the scrollbar by default, only show the scrollbar when
    ''' a) there's scrollbar and cursor hover the grid,
    ''' b) No scrollbar and cursor leave the grid
    ''' 
    ''' However the scrollbar without auto hide by windows makes cursor leaves the dgv object when hover the scrollbar,
    ''' and this scrollbar visibility changes, this event will raise and causes the flashing effect, AKA, tried unsuccessfully
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ShowScrollBars(sender As Object, e As EventArgs)
        Try
            Dim dg = GetVisibleGrid()
            ' Rechecks the cursor position whenever the scrollbar's visibility changes.
            CheckMouseInsideGrid()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the label at once, without the fade. With the cursor outside the grid, the label
    ''' appears over a visible scrollbar and is removed once the scrollbar disappears. With the
    ''' cursor inside, a visible label is removed.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            Dim dg = GetVisibleGrid()
            Dim currentPos As Point = dg.PointToClient(Cursor.Position)
            Dim Width As Integer = dg.Width, Height As Integer = dg.Height
            If currentPos.X <= 0 OrElse currentPos.X >= Width OrElse currentPos.Y <= 0 OrElse currentPos.Y >= Height Then
                ' The mouse pointer is outside the control's bounds
                If dg.Controls(1).Visible AndAlso Not lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(True, False)
                ElseIf Not dg.Controls(1).Visible AndAlso lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            ElseIf lblHideScrollbar.Visible Then
                ' The mouse pointer is within the control's bounds
                ToggleHideScrollbarControl(False, False)

            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Form closed actions"
    Private Sub frmUsers_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Stops the scrollbar and chat-open timers when the form closes, so neither ticks
            ' afterwards.
            EndScrollbarTimer()
            EndDelayOpenChatTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
    Private Sub mnuDarkMode_Click(sender As Object, e As EventArgs) Handles mnuDarkMode.Click
        ' Switches to the opposite of the current theme.
        Actions.ChangeTheme(Not Template.IS_DARK_THEME)
    End Sub

    Public Sub SetDarkModeToMenu()
        ' Keeps the menu check mark in line with the active theme.
        mnuDarkMode.Checked = Template.IS_DARK_THEME
    End Sub

    Private Sub dgvFilterUsers_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvFilterUsers.Scroll
        Try
            If USER_LOG_SELECTED Then
                ' In user-log mode, more results load once the last row is on screen. For example,
                ' 20 shown rows starting at index 80 with 100 rows gives 100 >= 100, so more rows
                ' load.
                If (dgvFilterUsers.DisplayedRowCount(False) + dgvFilterUsers.FirstDisplayedScrollingRowIndex) >= dgvFilterUsers.RowCount Then
                    FilterlogbySearchtext(True)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Formats a date by its day difference from today. Today gives the time, so 15:45 becomes
    ''' "03:45 PM". One day back gives "Yesterday". Anything else, including future dates, gives
    ''' month and day, with the year added when it differs from the current year. If an exception
    ''' occurs, the function returns Nothing.
    ''' </summary>
    Private Function FormatSearchDate(ByVal dt As DateTime) As String
        Try
            Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
                Case 0
                    Return dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
                Case 1
                    Return "Yesterday"
                Case Else
                    Dim format As String = "MMM/dd/yyyy"
                    If dt.Year = Now.Year Then
                        format = "MMM/dd"
                    End If
                    Return dt.ToString(format)
            End Select

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub dgvFilterUsers_SizeChanged(sender As Object, e As EventArgs) Handles dgvFilterUsers.SizeChanged
        Try
            ' Skipped until the form is created, while older messages are loading, and outside
            ' user-log mode.
            If Not Created OrElse LoadPrevMsg OrElse Not USER_LOG_SELECTED Then Return
            CheckRowsAndShowMoreLabel()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblMore_Click(sender As Object, e As EventArgs) Handles lblMore.Click
        Try
            ' LoadPrevMsg is set before the load, so size changes during it do not re-run the
            ' more-label check.
            LoadPrevMsg = True
            ToggleMoreLabel(False)
            PressEnterLabelSearchLog("B")
            StartPreviousMessageTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Message Notifications"

    Private Sub mnuFor30minutes_Click(sender As Object, e As EventArgs) Handles mnuFor30minutes.Click
        ' Each pause menu item passes itself to the shared PauseNotifications.
        PauseNotifications(mnuFor30minutes)
    End Sub

    Private Sub mnuFor1hour_Click(sender As Object, e As EventArgs) Handles mnuFor1hour.Click
        PauseNotifications(mnuFor1hour)
    End Sub

    Private Sub mnuFor2hours_Click(sender As Object, e As EventArgs) Handles mnuFor2hours.Click
        PauseNotifications(mnuFor2hours)
    End Sub

    Private Sub mnuUntilTomorrow_Click(sender As Object, e As EventArgs) Handles mnuUntilTomorrow.Click
        PauseNotifications(mnuUntilTomorrow)
    End Sub

#End Region

End Class
