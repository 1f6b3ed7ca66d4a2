' Arranges the main window's tools panel and the right-side plugin area, and holds a few small
' helpers for text direction, the settings dialog and two one-shot timers. The tools panel can sit
' docked left inside stcMain's first panel or docked right inside stcCenter's second panel.
' DockToRight follows the saved "IsDockRight" setting, and the dock menu saves the user's choice
' before calling MoveRightSide or MoveLeftSide. Each path then sets MinimumSize from which
' SplitContainer panels are collapsed and from Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN. That flag is
' shared with the expand and collapse labels, which switch Panel2MinSize between 300 and 45.
Imports OM.Common
Imports OM.Plugin

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "Variables"

#End Region
#Region "View"

    ''' <summary>
    ''' Asks Modcommon.CheckRTL for the direction the current text needs and changes the box only
    ''' when it differs. For the search and personal-message boxes, the LostFocus handler is
    ''' detached while RightToLeft is set, so it does not run during the switch, and is attached
    ''' again afterwards.
    ''' </summary>
    Private Sub ChecktextboxRTL(ByVal txtbox As TextBox, Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim newDir = Modcommon.CheckRTL(txtbox.Text, isFullRTL)
            If txtbox.RightToLeft <> newDir Then
                Dim len As Int16
                len = txtbox.SelectionLength
                Select Case txtbox.Name
                    Case txtSearch.Name
                        RemoveHandler txtbox.LostFocus, AddressOf txtSearch_LostFocus
                    Case txtPersonalmsg.Name
                        RemoveHandler txtbox.LostFocus, AddressOf txtPersonalmsg_LostFocus
                End Select
                txtbox.RightToLeft = newDir
                Select Case txtbox.Name
                    Case txtSearch.Name
                        AddHandler txtbox.LostFocus, AddressOf txtSearch_LostFocus
                    Case txtPersonalmsg.Name
                        AddHandler txtbox.LostFocus, AddressOf txtPersonalmsg_LostFocus
                End Select
                ' If nothing was selected before the switch but text is selected after it, the
                ' selection is cleared so the user's text is not left highlighted.
                If len = 0 AndAlso txtbox.SelectionLength > 0 Then
                    txtbox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub
    Private Sub txtPersonalmsg_TextChanged(sender As Object, e As EventArgs) Handles txtPersonalmsg.TextChanged
        Try
            ChecktextboxRTL(txtPersonalmsg)
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

#End Region

#Region "Full status timer"

    Public Sub FullStatusStartTimer()
        Try
            ' Returns while a timer is already running, so repeated calls neither stack timers nor
            ' restart the count.
            If _fullStatusTimer IsNot Nothing AndAlso _fullStatusTimer.Enabled Then Return
            _fullStatusTimer = New Timer
            _fullStatusTimer.Enabled = True
            ' 300000 ms is five minutes.
            _fullStatusTimer.Interval = 300000
            AddHandler _fullStatusTimer.Tick, New EventHandler(AddressOf FullStatusTimerElapsed)
        Catch ex As Exception : Func.LogData("FullStatusStartTimer", ex) : End Try
    End Sub

    Public Sub EndFullStatusTimer()
        Try
            If _fullStatusTimer Is Nothing Then Exit Sub
            _fullStatusTimer.Enabled = False
            _fullStatusTimer = Nothing
        Catch ex As Exception : Func.LogData("EndFullStatusTimer", ex) : End Try
    End Sub
    ''' <summary>
    ''' Stops the timer first so it acts only once. The client is closed only if it has still not
    ''' authenticated, and an authenticated client is left open.
    ''' </summary>
    Private Sub FullStatusTimerElapsed()
        Try
            EndFullStatusTimer()
            If Not _xClient Is Nothing Then
                If Not _xClient.Authenticated Then
                    _xClient.Close()
                End If
            End If
        Catch ex As Exception : Func.LogData("FullStatusTimerElapsed", ex) : End Try
    End Sub

#End Region

#Region " Open other forms "
    ''' <summary>
    ''' If the dialog is already open, it is restored and brought to front, and flagType and
    ''' openPresetMessage are ignored. Otherwise a new form is built, shown modally, then disposed
    ''' and cleared, so the next call creates a fresh one.
    ''' </summary>
    Public Sub ShowSettingsForm(Optional ByVal flagType As String = "", Optional ByVal openPresetMessage As Boolean = False)
        Try
            If _settingsFrm Is Nothing Then
                _settingsFrm = New frmSettings
            Else
                If _settingsFrm.WindowState = FormWindowState.Minimized Then _settingsFrm.WindowState = FormWindowState.Normal
                _settingsFrm.BringToFront()
                Exit Sub
            End If
            If Not String.IsNullOrEmpty(flagType) Then
                ' "Display" is the only flagType acted on; any other value opens the dialog with
                ' no flag set.
                Select Case flagType
                    Case "Display"
                        _settingsFrm.flag = _settingsFrm.lblDisplay
                End Select
            End If
            If openPresetMessage Then
                _settingsFrm.ShowPresetMessagePanel()
                Modcommon.SHOWPRESET = True
            End If
            _settingsFrm.ShowDialog()
            _settingsFrm.Dispose()
            _settingsFrm = Nothing

        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    Function GetAddChatroomScreen() As CustomGroupMaster Implements IPluginHost.GetAddChatroomScreen
        Return frmUsers.FrmCusgroup
    End Function

    ''' <summary>
    ''' Gives Nothing whenever the settings dialog is not open, since ShowSettingsForm clears the
    ''' field after the dialog closes.
    ''' </summary>
    Function GetSettingsScreen() As frmSettings Implements IPluginHost.GetSettingsScreen
        Return _settingsFrm
    End Function

#End Region

#Region "Adjust Layout"
    ''' <summary>
    ''' Minimum window size while the right side is collapsed. The height is 630 in every case, and
    ''' the width is 350 with stcCenter's second panel hidden, or 700 or 400 depending on whether
    ''' the right plugin is expanded.
    ''' </summary>
    Private Function GetMinSizeForCollapsed() As Size
        Dim size As Size
        Dim minHeight As Int16 = 500


        minHeight = 630
        If stcCenter.Panel2Collapsed Then
            size = New Size(350, minHeight)
        Else
            If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                size = New Size(700, minHeight)
            Else
                size = New Size(400, minHeight)
            End If
        End If
        GetMinSizeForCollapsed = size
    End Function

    ''' <summary>
    ''' Picks a minimum width from the four combinations of the two second panels' collapsed states,
    ''' with the height always 500. For example, both panels shown with the plugin expanded gives
    ''' 1100 by 500, and both collapsed gives 350 by 500.
    ''' </summary>
    Private Function GetMinSizeForExpand() As Size
        Dim size As Size
        If stcCenter.Panel2Collapsed AndAlso stcMain.Panel2Collapsed Then
            size = New Size(350, 500)
        ElseIf stcCenter.Panel2Collapsed AndAlso Not stcMain.Panel2Collapsed Then
            size = New Size(850, 500)
        ElseIf Not stcCenter.Panel2Collapsed AndAlso Not stcMain.Panel2Collapsed Then
            If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                size = New Size(1100, 500)
            Else
                size = New Size(800, 500)
            End If
        ElseIf Not stcCenter.Panel2Collapsed AndAlso stcMain.Panel2Collapsed Then
            If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                size = New Size(700, 500)
            Else
                size = New Size(400, 500)
            End If
        End If

        GetMinSizeForExpand = size
    End Function

    Private Sub mnuMyProfile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMyProfile.Click
        Try
            ' Looks up the signed-in user by ExClient.Client.UserId and does nothing if that user
            ' is not in the collection.
            Dim user As LUser = UserCollection.GetUser(ExClient.Client.UserId)
            If user Is Nothing Then Return
            Actions.OpenUserProperties(user)

        Catch ex As Exception : Func.LogData(ex)
        End Try
    End Sub

    Public Sub DockToRight()
        Try

            ' When docking right is switched off, the tools panel is moved back only if it
            ' currently sits under stcCenter, found by the name of its parent's parent.
            If Not Func.CBoolean(OMDB.GetSettingsValue("IsDockRight", "", True)) Then
                If pnlTools.Parent.Parent.Name = stcCenter.Name Then
                    MoveToolsPanelToLeftSide()
                End If
                Exit Sub
            End If
            If Not pnlTools.Visible Then ShowToolsBox(True)

            ' Skips the move when the panel is already under stcCenter and that panel is showing,
            ' so repeated calls do not redo the layout.
            If pnlTools.Parent.Parent.Name <> stcCenter.Name OrElse stcCenter.Panel2Collapsed Then
                MoveRightSide()

            End If
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    ''' <summary>
    ''' Reloads the saved expand flag and applies it, then moves the expand and collapse labels into
    ''' the tools panel and hides the "User" control there. It then reparents pnlTools into
    ''' stcCenter's second panel, docked right, and rebuilds the sizes around it.
    ''' </summary>
    Public Sub MoveRightSide()
        Try
            Dim username As String
            username = OMDB.GetSettingsValue("RightSidePluginName", "", False)
            Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN = GetExpandRightSidePlugin()
            If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                ExpandRightSidePlugin()
            Else
                CollapseRightSidePlugin()
            End If
            pnlTools.Controls.Add(lblExpandRightPlugins)
            pnlTools.Controls.Add(lblCollapseRightPlugins)

            For Each obj As Control In pnlTools.Controls
                If obj.Name = "User" Then
                    obj.Visible = False
                    Exit For
                End If
            Next

            pnlSearchContainer.Controls.Remove(lblArrow)

            stcMain.Panel2.Controls.Remove(pnlTools)
            stcCenter.Panel2.Controls.Add(pnlTools)
            pnlTools.Dock = DockStyle.Right

            'Panel1
            stcMain.Panel1.Dock = DockStyle.None
            ' stcCenter.Panel1 is docked Fill only while MinimumSize is applied and stcMain's
            ' second panel is collapsed. The check after it sets it back to None, so it ends
            ' undocked either way.
            If stcMain.Panel2Collapsed Then
                stcCenter.Panel1.Dock = DockStyle.Fill
            Else
                stcCenter.Panel1.Dock = DockStyle.None
            End If
            stcCenter.Panel2Collapsed = False
            MinimumSize = GetMinSizeForExpand()
            If stcMain.Panel2Collapsed Then stcCenter.Panel1.Dock = DockStyle.None
            SetCenterPanel1MinSize()
            ' Clears the shared right-form reference before ShowUsersList loads the saved plugin
            ' by name.
            Modcommon.CURRENTRIGHT_FORM = Nothing
            ShowUsersList(username)
            AdjustUsernameSize()
            frmUsers.RemoveColumninGrid(0)

            SetWindowSize()
            If Not Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then SetDeselectedIcon()

            ' Uses the same minimums as ExpandRightSidePlugin (300) and CollapseRightSidePlugin
            ' (45), so the split matches the label state.
            If Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN Then
                SetCenterPanel2MinSize(300)
            Else
                SetCenterPanel2MinSize(45)
            End If

        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub
    ''' <summary>
    ''' Gives the width left once stcCenter's second panel is taken out. For example, w = 900 with
    ''' that panel 300 wide gives 600, and when the panel is collapsed the result is 900 unchanged.
    ''' </summary>
    Public Function CheckCenterPanel2Collapsed(ByVal w As Integer) As Integer
        Try
            If Not stcCenter.Panel2Collapsed Then
                Return w - stcCenter.Panel2.Width
            End If
            Return w
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Function

    ''' <summary>
    ''' Undoes MoveRightSide's control changes: it removes the expand and collapse labels, shows the
    ''' "User" control again and puts the arrow label back into the search container.
    ''' </summary>
    Private Sub MoveToolsPanelToLeftSide()
        Try

            pnlTools.Controls.Remove(lblExpandRightPlugins)
            pnlTools.Controls.Remove(lblCollapseRightPlugins)

            For Each obj As Control In pnlTools.Controls
                If obj.Name = "User" Then
                    obj.Visible = True
                    Exit For
                End If
            Next

            ' Layout is suspended so the panel lays out once, at ResumeLayout, after all the
            ' reparenting.
            stcMain.Panel1.SuspendLayout()

            stcCenter.Panel2.Controls.Remove(pnlTools)
            stcMain.Panel1.Controls.Remove(pnlSearchContainer)
            stcMain.Panel1.Controls.Remove(pnlcmptop)

            pnlSearchContainer.Controls.Add(lblArrow)
            pnlTools.Dock = Windows.Forms.DockStyle.Left

            ' The search and top panels were removed so they can be added back after pnlTools.
            ' WinForms docking lays out controls by their order in the collection, so that order
            ' matters here.
            stcMain.Panel1.Controls.Add(pnlTools)

            stcMain.Panel1.Controls.Add(pnlSearchContainer)
            stcMain.Panel1.Controls.Add(pnlcmptop)
            stcMain.Panel1.ResumeLayout()
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    Public Sub MoveLeftSide()
        Try
            ' Moves the panel back, collapses the right area and applies the smaller collapsed
            ' minimum size.
            MoveToolsPanelToLeftSide()
            stcCenter.Panel2Collapsed = True
            MinimumSize = GetMinSizeForCollapsed()
            stcCenter.Panel1.Dock = DockStyle.None
            ' Only ever shrinks the window. For example, a width of 1100 with a minimum of 350
            ' becomes 350, while a narrower window keeps its width.
            If Me.Width > MinimumSize.Width Then
                Me.Width = MinimumSize.Width
                If Not stcMain.Panel2Collapsed Then stcCenter.Panel1.Dock = DockStyle.Fill
            End If

            ' Empties the right-side containers and closes the plugin form that lived there, then
            ' shows the "User" plugin on the left again.
            pnlRightcenter.Controls.Clear()
            pnlRightfrm.Controls.Clear()

            CloseRightPlugin()
            _searchPluginName = String.Empty
            ShowPlugin("User", False)
            frmUsers.FocusUserGrid("")
            SetMinSize()
            SetWindowSize()

            If stcMain.Panel2Collapsed Then stcCenter.Panel1.Dock = DockStyle.Fill
            AdjustCompanyNameSize(False)
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    ''' <summary>
    ''' Closes and disposes the shared right-side form, then clears the reference so
    ''' GetPluginRightSide and the dock menu treat the right side as empty.
    ''' </summary>
    Private Sub CloseRightPlugin()
        Try
            If Modcommon.CURRENTRIGHT_FORM Is Nothing Then Exit Sub
            With Modcommon.CURRENTRIGHT_FORM
                .Close()
                .Dispose()
            End With
            Modcommon.CURRENTRIGHT_FORM = Nothing
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    ''' <summary>
    ''' True only when a right-side form is open and _pluginList's name equals st, ignoring case;
    ''' for example, "Chat" matches "chat".
    ''' </summary>
    Public Function GetPluginRightSide(ByVal st As String) As Boolean
        Try
            If Not Modcommon.CURRENTRIGHT_FORM Is Nothing Then
                If Not _pluginList Is Nothing AndAlso _pluginList.PluginName.ToLower.Equals(st.ToLower) Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Function

    Private Sub pnlTools_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlTools.MouseDown
        Try
            ' The menu caption reflects where the panel is now: "Dock Left" while a right-side
            ' form exists, otherwise "Dock Right".
            If e.Button = Windows.Forms.MouseButtons.Right Then
                If Not Modcommon.CURRENTRIGHT_FORM Is Nothing Then
                    mnuDockRight.Text = Modcommon.ChangeLanguageForText("Dock Left")
                Else
                    mnuDockRight.Text = Modcommon.ChangeLanguageForText("Dock Right")
                End If
                mnuPluginsDock.Show(pnlTools, New Point(e.X, e.Y))
            End If
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    Private Sub mnuDockRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDockRight.Click
        Try
            ' Chooses the direction from the caption set in MouseDown. Both sides go through
            ' ChangeLanguageForText, so a translated caption still matches.
            If mnuDockRight.Text.Contains(Modcommon.ChangeLanguageForText("Dock Right")) Then
                SaveIsDockRight(True)
                MoveRightSide()
            Else
                SaveIsDockRight(False)
                MoveLeftSide()
            End If
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    Private Sub stcCenter_SplitterMoved(ByVal sender As Object, ByVal e As SplitterEventArgs) Handles stcCenter.SplitterMoved
        Try
            ' Acts only on moves that SplitterMoving flagged while the form is visible, so
            ' splitter changes that did not come through a drag are ignored.
            If Visible AndAlso _iscenterSplitterMoving Then
                ' A smaller distance means the splitter moved left. stcMain's first panel is then
                ' fixed and the main splitter recalculated.
                If _prevCenterSplitterDistance > e.SplitX Then
                    If stcMain.FixedPanel <> FixedPanel.Panel1 Then stcMain.FixedPanel = FixedPanel.Panel1
                    SetMainSplitterDistance()
                End If
                _prevCenterSplitterDistance = stcCenter.SplitterDistance
                SaveCenterSplitterDistance()
                AdjustCompanyNameSize(False)
            End If
        Catch ex As Exception : Func.LogData(ex) : End Try
        ' Reset outside the Try so the flag clears even if handling failed.
        _iscenterSplitterMoving = False
    End Sub
    Private Sub stcCenter_SplitterMoving(ByVal sender As Object, ByVal e As SplitterCancelEventArgs) Handles stcCenter.SplitterMoving
        Try
            _iscenterSplitterMoving = True
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

#End Region

#Region "DragFile Timer"
    ''' <summary>
    ''' One-shot timer of 50 ms; repeated calls while it runs are ignored.
    ''' </summary>
    Public Sub StartDragFileTimer()
        Try
            If _dragFileTimer IsNot Nothing AndAlso _dragFileTimer.Enabled Then Return
            _dragFileTimer = New Timer
            _dragFileTimer.Enabled = True
            _dragFileTimer.Interval = 50
            AddHandler _dragFileTimer.Tick, New EventHandler(AddressOf DragFileTimerElapsed)
        Catch ex As Exception : Func.LogData("FullStatusStartTimer", ex) : End Try
    End Sub

    Public Sub StopDragFileTimer()
        Try
            If _dragFileTimer Is Nothing Then Exit Sub
            _dragFileTimer.Enabled = False
            _dragFileTimer = Nothing
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub
    Private Sub DragFileTimerElapsed()
        Try
            StopDragFileTimer()
            ' AfterActivate runs only when Modcommon.FCHAT_KEY holds a value.
            If Not String.IsNullOrEmpty(Modcommon.FCHAT_KEY) Then
                AfterActivate()
            End If
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub
#End Region

    Private Sub stcMain_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles stcMain.SizeChanged
        Try
            AdjustUsernameSize()
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    Private Sub stcCenter_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles stcCenter.SizeChanged
        Try
            AdjustUsernameSize()
            ' Keeps the stored distance in step after a resize, so the next drag's left-or-right
            ' check compares against the current position.
            _prevCenterSplitterDistance = stcCenter.SplitterDistance
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    ''' <summary>
    ''' Collapses first, so the splitter distance and window sizes are worked out with the 45-pixel
    ''' minimum already in place.
    ''' </summary>
    Private Sub lblCollapseRightPlugins_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblCollapseRightPlugins.Click
        Try
            SaveExpandRightSidePlugin(False)
            CollapseRightSidePlugin()
            SetCenterSplitterDistance()
            SetWindowMinimumSize()
            SetWindowSize()
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    ''' <summary>
    ''' Sizes the window and splitter before ExpandRightSidePlugin raises Panel2MinSize to 300.
    ''' </summary>
    Private Sub lblExpandRightPlugins_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblExpandRightPlugins.Click
        Try
            SaveExpandRightSidePlugin(True)
            SetWindowMinimumSize()
            SetWindowSize()
            SetCenterSplitterDistance()
            ExpandRightSidePlugin()
            ' The icon is selected only for a real click; calls that pass Nothing as sender skip
            ' it.
            If sender IsNot Nothing Then
                SelectRightSidePluginIcon()
            End If
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    ''' <summary>
    ''' Updates the shared flag and saves it, so MoveRightSide's GetExpandRightSidePlugin reads the
    ''' same value later.
    ''' </summary>
    Private Sub SaveExpandRightSidePlugin(ByVal val As Boolean)
        Try
            Modcommon.IS_EXPAND_RIGHT_SIDE_PLUGIN = val
            OMDB.SaveSettingstoDB("IsExpandRightSidePlugin", val)
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    Private Function GetExpandRightSidePlugin() As Boolean
        Try
            Return Func.CBoolean(OMDB.GetSettingsValue("IsExpandRightSidePlugin", True, False))
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Function
    Private Sub ResetExpandArrows()
        lblExpandRightPlugins.Visible = False
        lblCollapseRightPlugins.Visible = False
    End Sub
    Private Sub SelectRightSidePluginIcon()
        Try
            Dim pluginName As String
            ' Uses the open right-side form's name, falling back to the first plugin's name, and
            ' does nothing if no tool control has that name.
            If Modcommon.CURRENTRIGHT_FORM IsNot Nothing Then pluginName = Modcommon.CURRENTRIGHT_FORM.Name
            If String.IsNullOrEmpty(pluginName) Then
                pluginName = GetFirstPluginName()
            End If
            Dim ctrl As Control = GetControlFromPluginTools(pluginName)
            If ctrl Is Nothing Then Return
            SetSelectedIcon(ctrl)
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub
    ''' <summary>
    ''' Shows only the collapse label, reserves at least 300 pixels for the right side and lets the
    ''' user drag the splitter.
    ''' </summary>
    Private Sub ExpandRightSidePlugin()
        Try
            ResetExpandArrows()
            lblCollapseRightPlugins.Visible = True
            SetCenterPanel2MinSize(300)
            stcCenter.IsSplitterFixed = False
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub

    ''' <summary>
    ''' Keeps the requested minimum within the space stcCenter can give. For example, width 600,
    ''' Panel1MinSize 400 and splitter width 4 leave 196, so 300 becomes 196, and any negative room
    ''' becomes 0.
    ''' </summary>
    Private Sub SetCenterPanel2MinSize(ByVal desired As Integer)
        Try
            Dim rightMax As Integer = stcCenter.Width - stcCenter.Panel1MinSize - stcCenter.SplitterWidth
            Dim minSize As Integer = desired
            If rightMax < minSize Then
                minSize = rightMax
            End If
            If minSize < 0 Then
                minSize = 0
            End If
            stcCenter.Panel2MinSize = minSize
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub
    ''' <summary>
    ''' Shows only the expand label, shrinks the right side's minimum to 45 pixels, locks the
    ''' splitter and clears the selected icon.
    ''' </summary>
    Private Sub CollapseRightSidePlugin()
        Try
            ResetExpandArrows()

            lblExpandRightPlugins.Visible = True
            SetCenterPanel2MinSize(45)
            stcCenter.IsSplitterFixed = True
            SetDeselectedIcon()
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub
    ''' <summary>
    ''' Applies the template color, then the search background, then the plugin icons for the
    ''' current theme.
    ''' </summary>
    Private Sub SetThemeColor()
        Try
            SetTemplateColor()
            SetSearchBGColor()
            ChangeThemePluginIcons()
        Catch ex As Exception : Func.LogData(ex) : End Try
    End Sub


End Class
