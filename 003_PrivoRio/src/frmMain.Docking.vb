' Lays out the main window's tools panel either docked on the left inside stcMain or in a
' right-hand column inside stcCenter, and keeps minimum window sizes and splitter limits in step
' with that layout. DockToRight and the Dock Right/Left menu pick a side: MoveRightSide reparents
' pnlTools into stcCenter.Panel2 and applies the saved expanded or collapsed right-plugin state,
' while MoveLeftSide moves it back and closes the current right plugin form. The expand and
' collapse arrow labels persist "IsExpandRightSidePlugin" and give the right column a 300 or 45
' pixel minimum through a clamp that never exceeds the space stcCenter has. Two one-shot WinForms
' timers, _fullStatusTimer and _dragFileTimer, stop themselves on their first tick. Every handler
' catches its exceptions and passes them to LogData.
Option Explicit On

Imports OM.Common.Func
Imports OM.Common.Template
Imports OM.CustomControl
Imports OM.Model

Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

#Region "Variables/Objects and Flags"

#End Region

#Region "Wall Notifications"

    ''' <summary>
    ''' Handles the wall post notification counts
    ''' </summary>
    ''' <param name="wallArg">the wall arguments</param>
    Private Sub OnWallNotificationCount(wallArg As WallNotificationCountArgs)
        Try
            BeginInvoke(New MethodInvoker(
                            Sub()

                            End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Sends a finished file download through the same OnMessage path used for incoming messages,
    ''' with a Nothing sender.
    ''' </summary>
    Private Sub OnFinishedDownloadFile(m As OM.Packet.protocol.client.Message)
        Try
            OnMessage(Nothing, m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-fits the username label each time its text changes.
    ''' </summary>
    Private Sub lblUsername_TextChanged(sender As Object, e As EventArgs) Handles lblUsername.TextChanged
        AdjustUsernameSize()
    End Sub

    ''' <summary>
    ''' Handles the number of notifications on 
    ''' plugins
    ''' </summary>
    ''' <param name="message">plugin message notification count</param>
    Private Sub OnServerPluginMessageNotification(message As String, key As String, pluginName As String)
        Try
            BeginInvoke(
                New MethodInvoker(
                Sub()

                End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills all but a one-pixel edge with LEFT_HEADER_COLOR: for a 400x630 form the rectangle
    ''' starts at (1,1) and is 398x628.
    ''' </summary>
    Private Sub frmMain_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            Dim r = New Rectangle()
            r = New Rectangle(1, 1, Width - 2, Height - 2)
            Using br = New SolidBrush(LEFT_HEADER_COLOR)
                e.Graphics.FillRectangle(br, r)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblUsername_Click(sender As Object, e As EventArgs) Handles lblUsername.Click
        Try
            ' Looks up the signed-in user's own record by the client's UserId; if the collection
            ' has no entry, no properties window opens.
            Dim userinfo As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            If userinfo Is Nothing Then Exit Sub
            Actions.OpenUserProperties(userinfo)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the text direction from the current text with CheckRTL and touches the box only
    ''' when that direction differs from the one it has now.
    ''' </summary>
    Private Sub ChecktextboxRTL(txtbox As TextBox, Optional isFullRTL As Boolean = False)
        Try
            Dim prevRTL As RightToLeft = RightToLeft.No
            Dim newRTL As RightToLeft
            ' Held as a Short, so a selection longer than 32767 characters raises an overflow that
            ' the Catch logs, and the direction stays unchanged.
            Dim selectionlength As Short
            prevRTL = txtbox.RightToLeft
            newRTL = CheckRTL(txtbox.Text, isFullRTL)
            If Not prevRTL = newRTL Then
                selectionlength = txtbox.SelectionLength
                ' Matched by Name, so only txtSearch and txtPersonalmsg have their LostFocus
                ' handlers detached while RightToLeft changes and reattached afterwards; any other
                ' box is switched with its handlers left as they are.
                Select Case txtbox.Name
                    Case txtSearch.Name
                        RemoveHandler txtbox.LostFocus, AddressOf txtSearch_LostFocus
                    Case txtPersonalmsg.Name
                        RemoveHandler txtbox.LostFocus, AddressOf txtPersonalmsg_LostFocus
                End Select
                txtbox.RightToLeft = newRTL
                Select Case txtbox.Name
                    Case txtSearch.Name
                        AddHandler txtbox.LostFocus, AddressOf txtSearch_LostFocus
                    Case txtPersonalmsg.Name
                        AddHandler txtbox.LostFocus, AddressOf txtPersonalmsg_LostFocus
                End Select
                ' Changing RightToLeft can leave text selected; when nothing was selected before
                ' the switch, any selection that appears is cleared, and an existing selection is
                ' kept.
                If selectionlength = 0 Then
                    If txtbox.SelectionLength > 0 Then
                        txtbox.SelectionLength = 0
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtPersonalmsg_TextChanged(sender As Object, e As EventArgs) Handles txtPersonalmsg.TextChanged
        Try
            ' Runs on every edit, so the direction follows the text as the user types.
            ChecktextboxRTL(txtPersonalmsg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Starts a one-shot 300000 ms (five minute) timer; while one is already running a second call
    ''' returns without restarting it.
    ''' </summary>
    Public Sub FullStatusStartTimer()
        Try
            If _fullStatusTimer IsNot Nothing AndAlso _
                _fullStatusTimer.Enabled Then Return
            _fullStatusTimer = New System.Windows.Forms.Timer
            _fullStatusTimer.Enabled = True
            _fullStatusTimer.Interval = 300000
            AddHandler _fullStatusTimer.Tick, _
                New EventHandler(Sub() FullStatusTimerElapsed())
        Catch ex As Exception
            LogData("FullStatusStartTimer", ex)
        End Try
    End Sub

    Public Sub EndFullStatusTimer()
        Try
            ' Calling this when no timer exists does nothing; disabling before dropping the
            ' reference stops further ticks.
            If _fullStatusTimer Is Nothing Then Return
            _fullStatusTimer.Enabled = False
            _fullStatusTimer = Nothing
        Catch ex As Exception
            LogData("EndFullStatusTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer first so it fires once, then closes the client only if it exists and has
    ''' still not authenticated; an authenticated session stays open.
    ''' </summary>
    Private Sub FullStatusTimerElapsed()
        Try
            EndFullStatusTimer()
            If _xClient IsNot Nothing AndAlso Not _xClient.Authenticated Then
                _xClient.Close()
            End If
        Catch ex As Exception
            LogData("FullStatusTimerElapsed", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps one settings window: if it is already open it is restored from minimized and brought
    ''' to the front, and the arguments are ignored.
    ''' </summary>
    Public Sub ShowSettingsForm(Optional flagType As String = "", Optional openPresetMessage As Boolean = False)
        Try
            If _settingsFrm Is Nothing Then
                _settingsFrm = New frmSettings
            Else
                If _settingsFrm.WindowState = FormWindowState.Minimized Then
                    _settingsFrm.WindowState = FormWindowState.Normal
                End If
                _settingsFrm.BringToFront()
                Exit Sub
            End If
            If Not String.IsNullOrEmpty(flagType) Then
                ' Only "Display" is recognised; any other value opens the form without setting
                ' flag.
                Select Case flagType
                    Case "Display"
                        _settingsFrm.flag = _settingsFrm.lblDisplay
                End Select
            End If

            If openPresetMessage Then
                _settingsFrm.ShowPresetMessagePanel()
                SHOWPRESET = True
            End If
            ' ShowDialog blocks until the form closes, after which it is disposed and the field
            ' cleared, so a later call creates a fresh form.
            _settingsFrm.ShowDialog()
            _settingsFrm.Dispose()
            _settingsFrm = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives plugins the custom group form held by frmUsers as their add-chatroom screen.
    ''' </summary>
    Public Function GetAddChatroomScreen() As Form Implements OM.Plugin.IPluginHost.GetAddChatroomScreen
        Return frmUsers.FrmCusgroup
    End Function

    Public Function GetSettingsScreen() As Form Implements OM.Plugin.IPluginHost.GetSettingsScreen
        ' Returns Nothing whenever the settings dialog is not showing, because ShowSettingsForm
        ' clears the field after the dialog closes.
        Return _settingsFrm
    End Function

    Private Function GetMinSizeForCollapsed() As Size
        Dim height As Short = 500
        ' The height is always 630; the 500 above is overwritten. The width is 350 with the right
        ' column hidden, 700 with the right plugin expanded, and 400 with it collapsed to its icon
        ' strip.
        height = 630

        If stcCenter.Panel2Collapsed Then
            Return New Size(350, height)
        ElseIf IS_EXPAND_RIGHT_SIDE_PLUGIN Then
            Return New Size(700, height)
        Else
            Return New Size(400, height)
        End If
    End Function

    Private Function GetMinSizeForExpand() As Size
        ' The four branches cover every combination of the two collapsed flags, so a Size is
        ' always returned, each 500 high. Both hidden gives 350; only the right column hidden
        ' gives 850; both shown gives 1100 expanded or 800 collapsed; only stcMain.Panel2 hidden
        ' gives 700 or 400.
        If stcCenter.Panel2Collapsed AndAlso _
            stcMain.Panel2Collapsed Then
            Return New Size(350, 500)
        ElseIf stcCenter.Panel2Collapsed AndAlso _
            Not stcMain.Panel2Collapsed Then
            Return New Size(850, 500)
        ElseIf Not stcCenter.Panel2Collapsed AndAlso _
            Not stcMain.Panel2Collapsed Then
            If IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                Return New Size(1100, 500)
            Else
                Return New Size(800, 500)
            End If
        ElseIf Not stcCenter.Panel2Collapsed AndAlso _
            stcMain.Panel2Collapsed Then
            If IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                Return New Size(700, 500)
            Else
                Return New Size(400, 500)
            End If
        End If
    End Function


    Private Sub mnuMyProfile_Click(sender As Object, e As EventArgs) Handles mnuMyProfile.Click
        Try
            ' Opens the same properties window as clicking the username label.
            Dim userinfo As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            If userinfo Is Nothing Then Exit Sub
            Actions.OpenUserProperties(userinfo)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DockToRight()
        Try
            'Check if user is on the login form
            'It is only possible not to see the right side of user is on the chat ui
            If IsLoginForm() Then Exit Sub
            If Not CBoolean(Modcommon.OMDB.GetSettingsValue("IsDockRight", "", True)) Then
                'If the parent of tools panel is the main we must move it to right side.
                If pnlTools.Parent.Parent.Name = stcCenter.Name Then
                    MoveToolsPanelToLeftSide()
                End If
            Else
                'Check if tools panel is visible
                'If yes we don't have to change anything. If it's not visible we have to 
                'move the panel because parent column has changed to center.
                If Not pnlTools.Visible Then ShowToolsBox(True)
                'Check if the parent is already center
                If pnlTools.Parent.Parent.Name <> stcCenter.Name Then
                    MoveRightSide()
                Else
                    If stcCenter.Panel2Collapsed Then MoveRightSide()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub MoveRightSide()
        'Get the current Plugin name
        Try
            Dim PluginName As String
            PluginName = Modcommon.OMDB.GetSettingsValue("RightSidePluginName", "", False)

            ' Applies the saved expand or collapse state first, so the arrow labels and
            ' Panel2MinSize are set before the panel is reparented.
            IS_EXPAND_RIGHT_SIDE_PLUGIN = GetExpandRightSidePlugin()
            If IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                ExpandRightSidePlugin()
            Else
                CollapseRightSidePlugin()
            End If

            pnlTools.Controls.Add(lblExpandRightPlugins)
            pnlTools.Controls.Add(lblCollapseRightPlugins)
            'Hide the lblUsers
            For Each c As Control In pnlTools.Controls
                ' Hides only the first control named "User" in the tools panel.
                If c.Name = "User" Then
                    c.Visible = False
                    Exit For
                End If
            Next

            pnlSearchContainer.Controls.Remove(lblArrow)
            ' Reparents pnlTools from stcMain's right panel into stcCenter's right panel, docked
            ' right.
            stcMain.Panel2.Controls.Remove(pnlTools)
            stcCenter.Panel2.Controls.Add(pnlTools)
            pnlTools.Dock = DockStyle.Right
            stcMain.Panel1.Dock = DockStyle.None
            If stcMain.Panel2Collapsed Then
                ' While stcMain.Panel2 is collapsed, stcCenter.Panel1 is set to Fill while the
                ' right column is uncollapsed and MinimumSize is applied, then set back to None on
                ' the line after; otherwise it stays None.
                stcCenter.Panel1.Dock = DockStyle.Fill
            Else
                stcCenter.Panel1.Dock = DockStyle.None
            End If
            stcCenter.Panel2Collapsed = False
            MinimumSize = GetMinSizeForExpand()
            If stcMain.Panel2Collapsed Then stcCenter.Panel1.Dock = DockStyle.None
            SetCenterPanel1MinSize()
            CURRENTRIGHT_FORM = Nothing
            ' Shows the plugin named in the saved "RightSidePluginName" setting.
            ShowUsersList(PluginName)
            AdjustUsernameSize()
            frmUsers.RemoveColumninGrid(0)
            SetWindowSize()
            If Not IS_EXPAND_RIGHT_SIDE_PLUGIN Then SetDeselectedIcon()
            ' Panel2MinSize is applied again after SetWindowSize, because the clamp in
            ' SetCenterPanel2MinSize uses stcCenter's width at the time of the call and the window
            ' may have grown since.
            If IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                SetCenterPanel2MinSize(300)
            Else 'Collapse right plugin
                SetCenterPanel2MinSize(45)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function CheckCenterPanel2Collapsed(w As Integer) As Integer
        Try
            If stcCenter.Panel2Collapsed = False Then
                ' Returns the width left after the right column; for example w = 1000 with a 300
                ' wide Panel2 gives 700. If an exception is logged, the function returns 0.
                Return w - stcCenter.Panel2.Width
            Else
                Return w
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub MoveToolsPanelToLeftSide()
        Try
            ' Reverses the right-side setup: the arrow labels are removed, the "User" control is
            ' shown again and lblArrow goes back into the search container.
            pnlTools.Controls.Remove(lblExpandRightPlugins)
            pnlTools.Controls.Remove(lblCollapseRightPlugins)
            'Show the lblUsers
            For Each c As Control In pnlTools.Controls
                If c.Name = "User" Then
                    c.Visible = True
                    Exit For
                End If
            Next
            'Move tools panel
            stcMain.Panel1.SuspendLayout()
            stcCenter.Panel2.Controls.Remove(pnlTools)
            ' pnlSearchContainer and pnlcmptop are taken out and added back after pnlTools, which
            ' fixes their order in the panel's control collection; WinForms uses that order to
            ' resolve docking. SuspendLayout and ResumeLayout make the moves take effect in one
            ' layout pass.
            stcMain.Panel1.Controls.Remove(pnlSearchContainer)
            stcMain.Panel1.Controls.Remove(pnlcmptop)
            pnlSearchContainer.Controls.Add(lblArrow)
            pnlTools.Dock = DockStyle.Left
            stcMain.Panel1.Controls.Add(pnlTools)
            stcMain.Panel1.Controls.Add(pnlSearchContainer)
            stcMain.Panel1.Controls.Add(pnlcmptop)
            stcMain.Panel1.ResumeLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub MoveLeftSide()
        Try

            ' Collapses the right column and then uses the collapsed minimum; for example a 900
            ' wide form with stcCenter.Panel2 collapsed gets a 350x630 minimum and is narrowed to
            ' 350.
            MoveToolsPanelToLeftSide()

            stcCenter.Panel2Collapsed = True
            MinimumSize = GetMinSizeForCollapsed()
            stcCenter.Panel1.Dock = DockStyle.None
            If Width > MinimumSize.Width Then
                Width = MinimumSize.Width
                ' Fill is set here only when the form was narrowed and stcMain.Panel2 is open; the
                ' collapsed case gets Fill after SetWindowSize below.
                If Not stcMain.Panel2Collapsed Then
                    stcCenter.Panel1.Dock = DockStyle.Fill
                End If
            End If

            ' Empties both right-side containers, closes the plugin form, clears the search plugin
            ' name and switches back to the "User" plugin.
            pnlRightcenter.Controls.Clear()
            pnlRightfrm.Controls.Clear()
            CloseRightPlugin()
            _searchPluginName = String.Empty
            ShowPlugin("User", False)
            frmUsers.FocusUserGrid("")
            SetMinSize()
            SetWindowSize()
            If stcMain.Panel2Collapsed Then
                stcCenter.Panel1.Dock = DockStyle.Fill
            End If
            AdjustCompanyNameSize(False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes, disposes and clears the current right plugin form; with no form open it does
    ''' nothing.
    ''' </summary>
    Private Sub CloseRightPlugin()
        Try
            If CURRENTRIGHT_FORM Is Nothing Then Exit Sub
            CURRENTRIGHT_FORM.Close()
            CURRENTRIGHT_FORM.Dispose()
            CURRENTRIGHT_FORM = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetPluginRightSide(st As String) As Boolean
        Try
            ' True only while a right plugin form is open and _pluginList's PluginName equals st,
            ' ignoring case; it returns False after logging an exception.
            If CURRENTRIGHT_FORM IsNot Nothing AndAlso _
                _pluginList IsNot Nothing AndAlso _
                _pluginList.PluginName.ToLower.Equals(st.ToLower) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub pnlTools_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlTools.MouseDown
        Try
            ' The menu text shows the action available now: Dock Left when a right plugin form is
            ' open, Dock Right otherwise.
            If e.Button = MouseButtons.Right Then
                If CURRENTRIGHT_FORM IsNot Nothing Then
                    mnuDockRight.Text = ChangeLanguageForText("Dock Left")
                Else
                    mnuDockRight.Text = ChangeLanguageForText("Dock Right")
                End If
                mnuPluginsDock.Show(pnlTools, New Point(e.X, e.Y))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuDockRight_Click(sender As Object, e As EventArgs) Handles mnuDockRight.Click
        Try
            ' mnuDockRight_Click decides the direction from that same text, so both sides pass it
            ' through ChangeLanguageForText and the comparison works in the current language.
            If mnuDockRight.Text.Contains(ChangeLanguageForText("Dock Right")) Then
                SaveIsDockRight(True)
                MoveRightSide()
            Else
                SaveIsDockRight(False)
                MoveLeftSide()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub stcCenter_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles stcCenter.SplitterMoved
        Try
            ' Acts only while the form is visible and a drag has set _iscenterSplitterMoving.
            ' Setting SplitterDistance in code raises SplitterMoved but not SplitterMoving, so
            ' such changes are ignored.
            If [Visible] AndAlso _iscenterSplitterMoving Then
                ' A smaller distance than before means the right column grew. stcMain's Panel1 is
                ' then fixed and the main splitter is reset to match.
                If _prevCenterSplitterDistance > e.SplitX Then
                    If stcMain.FixedPanel <> FixedPanel.Panel1 Then stcMain.FixedPanel = FixedPanel.Panel1
                    SetMainSplitterDistance()
                End If

                _prevCenterSplitterDistance = stcCenter.SplitterDistance()

                SaveCenterSplitterDistance()
                AdjustCompanyNameSize(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Cleared outside the Try, so even after an error the next move that is not a drag is
        ' ignored.
        _iscenterSplitterMoving = False
    End Sub

    Private Sub stcCenter_SplitterMoving(sender As Object, e As SplitterCancelEventArgs) Handles stcCenter.SplitterMoving
        Try
            ' Marks that a user drag is in progress; SplitterMoved uses and clears this flag.
            _iscenterSplitterMoving = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a one-shot 50 ms timer that defers AfterActivate until after the current event
    ''' finishes; a call while it is pending does not restart it.
    ''' </summary>
    Public Sub StartDragFileTimer()
        Try
            If _dragFileTimer IsNot Nothing AndAlso _
                _dragFileTimer.Enabled Then Return
            _dragFileTimer = New System.Windows.Forms.Timer
            _dragFileTimer.Enabled = True
            _dragFileTimer.Interval = 50
            AddHandler _dragFileTimer.Tick, _
                New EventHandler(Sub() DragFileTimerElapsed())
        Catch ex As Exception
            LogData("FullStatusStartTimer", ex)
        End Try
    End Sub

    Public Sub StopDragFileTimer()
        Try
            If _dragFileTimer Is Nothing Then Return
            _dragFileTimer.Enabled = False
            _dragFileTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DragFileTimerElapsed()
        Try
            StopDragFileTimer()
            ' AfterActivate runs only when FCHAT_KEY has a value.
            If Not String.IsNullOrEmpty(FCHAT_KEY) Then AfterActivate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The width check keeps the reset possible. For example, with minimums of 300 and 400 and a 4
    ''' pixel splitter, stcMain must be wider than 704 before the distance is pushed back up to 300.
    ''' </summary>
    Private Sub stcMain_SizeChanged(sender As Object, e As EventArgs) Handles stcMain.SizeChanged
        Try
            AdjustUsernameSize()
            ' A chat pane opened before the window grew left the list below its minimum (Panel1 stays fixed).
            If Not stcMain.Panel2Collapsed AndAlso stcMain.SplitterDistance < stcMain.Panel1MinSize AndAlso stcMain.Width > stcMain.Panel1MinSize + stcMain.Panel2MinSize + stcMain.SplitterWidth Then stcMain.SplitterDistance = stcMain.Panel1MinSize
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub stcCenter_SizeChanged(sender As Object, e As EventArgs) Handles stcCenter.SizeChanged
        Try
            AdjustUsernameSize()
            ' Resets the baseline that stcCenter_SplitterMoved compares against, so a later drag
            ' is measured from the resized layout.
            _prevCenterSplitterDistance = stcCenter.SplitterDistance()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub lblCollapseRightPlugins_Click(sender As Object, e As EventArgs) Handles lblCollapseRightPlugins.Click
        Try
            ' When collapsing, the strip is shrunk first, then the splitter distance, minimum
            ' window size and window size are recomputed for it.
            SaveExpandRightSidePlugin(False)
            CollapseRightSidePlugin()
            SetCenterSplitterDistance()
            SetWindowMinimumSize()
            SetWindowSize()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblExpandRightPlugins_Click(sender As Object, e As EventArgs) Handles lblExpandRightPlugins.Click
        Try
            SaveExpandRightSidePlugin(True)
            ' When expanding, the order is reversed: the window is resized before
            ' ExpandRightSidePlugin, so the clamp in SetCenterPanel2MinSize measures the wider
            ' stcCenter and can apply the full 300.
            SetWindowMinimumSize()
            SetWindowSize()
            SetCenterSplitterDistance()
            ExpandRightSidePlugin()
            ' Callers that pass a Nothing sender skip selecting an icon; a real click selects one.
            If sender IsNot Nothing Then
                SelectRightSidePluginIcon()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveExpandRightSidePlugin(val As Boolean)
        Try
            IS_EXPAND_RIGHT_SIDE_PLUGIN = val
            ' Stores the flag in memory and in the settings database as "True" or "False", which
            ' GetExpandRightSidePlugin reads back with CBoolean.
            OMDB.SaveSettingstoDB("IsExpandRightSidePlugin", CStr(val))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetExpandRightSidePlugin() As Boolean
        Try
            ' Returns False if reading the setting fails and the exception is logged.
            Return CBoolean(OMDB.GetSettingsValue("IsExpandRightSidePlugin", CStr(True), False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub ResetExpandArrows()
        ' Hides both arrows so each caller can show exactly one.
        lblExpandRightPlugins.Visible = False
        lblCollapseRightPlugins.Visible = False
    End Sub

    Private Sub SelectRightSidePluginIcon()
        Try
            Dim pname As String
            ' Uses the open right form's name, or the first plugin's name when there is no form or
            ' its name is empty; if no matching control is found, no icon is selected.
            If CURRENTRIGHT_FORM IsNot Nothing Then _
                pname = CURRENTRIGHT_FORM.Name
            If String.IsNullOrEmpty(pname) Then _
                pname = GetFirstPluginName()
            Dim ctrl As Control = GetControlFromPluginTools(pname)
            If ctrl IsNot Nothing Then _
                SetSelectedIcon(ctrl)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ExpandRightSidePlugin()
        Try
            ResetExpandArrows()
            lblCollapseRightPlugins.Visible = True
            SetCenterPanel2MinSize(300)
            stcCenter.IsSplitterFixed = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetCenterPanel2MinSize(desired As Integer)
        Try
            ' Shrinks the requested minimum to the space left beside Panel1's minimum and the
            ' splitter. For example, width 500, Panel1MinSize 250 and SplitterWidth 4 leave 246,
            ' so a request of 300 becomes 246; at width 200 the result is -54 and is raised to 0.
            Dim avail As Integer = stcCenter.Width - stcCenter.Panel1MinSize - stcCenter.SplitterWidth
            Dim minSize As Integer = desired
            If avail < minSize Then minSize = avail
            If minSize < 0 Then minSize = 0
            stcCenter.Panel2MinSize = minSize
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reduces the right column to a 45 pixel icon strip, locks the splitter so it cannot be
    ''' dragged wider and clears the selected icon.
    ''' </summary>
    Private Sub CollapseRightSidePlugin()
        Try
            ResetExpandArrows()
            lblExpandRightPlugins.Visible = True
            SetCenterPanel2MinSize(45)
            stcCenter.IsSplitterFixed = True
            SetDeselectedIcon()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the current theme to the template colours, the search background and the plugin
    ''' icons.
    ''' </summary>
    Private Sub SetThemeColor()
        Try
            SetTemplateColor()
            SetSearchBGColor()
            ChangeThemePluginIcons()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
