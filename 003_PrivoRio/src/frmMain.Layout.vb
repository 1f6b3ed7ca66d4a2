Imports OM.Common
Imports OM.Plugin

''' <summary>
''' The main window's layout: search box, tool rail, splitters, sizes and the kind of window a
''' plug-in detail form is.
''' </summary>
Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "Search box"

    ''' <summary>Shows the search box with text in it and gives it the focus.</summary>
    Public Sub ShowSearch(text As String)
        Try
            SearchControlsVisibleToggle(True)
            txtSearch.Text = text
            txtSearch.SelectionStart = txtSearch.TextLength
            txtSearch.Focus()
        Catch ex As Exception
            LogData("ShowSearch", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the search box: clearText empties it, showList shows the contact list again, the
    ''' last two keep the filter grid and the focus where they are.
    ''' </summary>
    Public Sub HideSearch(clearText As Boolean, showList As Boolean, keepFilter As Boolean, keepFocus As Boolean)
        Try
            If clearText Then txtSearch.Text = String.Empty
            SearchControlsVisibleToggle(False)
            If showList AndAlso Not keepFilter AndAlso IsUserForm() Then frmUsers.HideFilterUsers()
            If Not keepFocus AndAlso IsUserForm() Then frmUsers.FocusUserGrid("")
        Catch ex As Exception
            LogData("HideSearch", ex)
        End Try
    End Sub

    ''' <summary>The text box while searching, the "Search People or Message" label otherwise.</summary>
    Private Sub SearchControlsVisibleToggle(isSearching As Boolean)
        txtSearch.Visible = isSearching
        lblCloseSearch.Visible = isSearching
        lblSearch.Visible = Not isSearching
    End Sub

    Public Function GetSearchText() As String
        Return If(txtSearch.Visible, txtSearch.Text, String.Empty)
    End Function

    Public Function HasSearchFocus() As Boolean
        Return txtSearch.Focused
    End Function

    Public Function SearchFocusExists() As Boolean
        Return txtSearch.Visible AndAlso txtSearch.Focused
    End Function

    Private Sub lblSearch_MouseClick(sender As Object, e As MouseEventArgs) Handles lblSearch.MouseClick
        ShowSearch(String.Empty)
    End Sub

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        HideSearch(True, True, False, False)
    End Sub

    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub

    ''' <summary>Back to the theme's image (SetTemplateColor).</summary>
    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = If(Template.IS_DARK_THEME, My.Resources.closegc2, My.Resources.closegc)
    End Sub

    ''' <summary>Enter and Escape are handled on KeyDown (no beep); with a Korean layout the IME composes without TextChanged, so the search runs on a short timer.</summary>
    Private Sub txtSearch_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtSearch.KeyPress
        Try
            If e.KeyChar = ControlChars.Cr OrElse e.KeyChar = ChrW(Keys.Escape) Then
                e.Handled = True
            ElseIf _isKoreanLanguage Then
                StartKoreanSearchUserTimer()
            End If
        Catch ex As Exception
            LogData("txtSearch_KeyPress", ex)
        End Try
    End Sub

    Private Sub txtSearch_GotFocus(sender As Object, e As EventArgs) Handles txtSearch.GotFocus
        _isLostSearchBoxFocus = False
    End Sub

    Private Sub txtSearch_LostFocus(sender As Object, e As EventArgs) Handles txtSearch.LostFocus
        _isLostSearchBoxFocus = True
        _lastSearchUserCursorPosition = CShort(Math.Min(txtSearch.SelectionStart, Short.MaxValue))
        If String.IsNullOrEmpty(txtSearch.Text) Then SearchControlsVisibleToggle(False)
    End Sub

    ''' <summary>
    ''' Escape closes the search. Enter, Up and Down go to the contact list's key handler (the
    ''' filter grid while it is shown), which completes an @-command, searches the log for the
    ''' text or opens the chat of the current row. AssignAndDoSearch (plug-ins) ends here too.
    ''' </summary>
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    HideSearch(True, True, False, False)
                    e.SuppressKeyPress = True
                Case Keys.Enter, Keys.Up, Keys.Down
                    If Not IsUserForm() Then Exit Sub
                    frmUsers.dgvUsers_KeyDown(If(frmUsers.dgvFilterUsers.Visible, frmUsers.dgvFilterUsers, frmUsers.dgvUsers), e)
                    e.SuppressKeyPress = True
            End Select
        Catch ex As Exception
            LogData("txtSearch_KeyDown", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Typing in the box: the contacts whose names start with the text are listed in the filter
    ''' grid over the contact list (Enter searches the log for the text). An empty box shows the
    ''' whole list again.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        Try
            If Not IsUserForm() Then Exit Sub
            Dim text = txtSearch.Text.Trim().ToLower()
            If String.IsNullOrEmpty(text) Then
                frmUsers.HideFilterUsers()
                Exit Sub
            End If
            ' a new text lists contacts: an earlier message search (its rows and paging) ends
            frmUsers.ResetLogSearch()
            For Each u In UserCollection.GetUsers().OfType(Of LUser)().Where(Function(x) x.Name IsNot Nothing AndAlso x.Name.ToLower().StartsWith(text)).OrderBy(Function(x) x.Name)
                frmUsers.AddFilterUsersToGrid(u)
            Next
            frmUsers.dgvUsers.Visible = False
            frmUsers.dgvFilterUsers.Visible = True
        Catch ex As Exception
            LogData("txtSearch_TextChanged", ex)
        End Try
    End Sub

#End Region

    ''' <summary>The box's text is handled again after the current message (Korean input waits for the IME).</summary>
    Private Sub BeginInvokeSearchBoxTextChanged()
        Try
            BeginInvoke(New MethodInvoker(Sub() txtSearch_TextChanged(txtSearch, EventArgs.Empty)))
        Catch ex As Exception
            LogData("BeginInvokeSearchBoxTextChanged", ex)
        End Try
    End Sub

#Region "Personal message"

    Private Sub lblPersonalmsg_Click(sender As Object, e As EventArgs) Handles lblPersonalmsg.Click
        Try
            txtPersonalmsg.Text = If(lblPersonalmsg.Text = ChangeLanguageForText(Constants.PERSONAL_MESSAGE), String.Empty, lblPersonalmsg.Text)
            txtPersonalmsg.Visible = True
            lblPersonalmsg.Visible = False
            txtPersonalmsg.Focus()
        Catch ex As Exception
            LogData("lblPersonalmsg_Click", ex)
        End Try
    End Sub

    ''' <summary>Leaving the box sends the personal message when it changed.</summary>
    Private Sub txtPersonalmsg_LostFocus(sender As Object, e As EventArgs) Handles txtPersonalmsg.LostFocus
        Try
            txtPersonalmsg.Visible = False
            lblPersonalmsg.Visible = True
            Dim msg = txtPersonalmsg.Text.Trim()
            If msg <> If(_xClient.PersonalMessage, String.Empty) Then Actions.SetAndSendPersonalMessage(msg)
            lblPersonalmsg.Text = If(String.IsNullOrEmpty(msg), ChangeLanguageForText(Constants.PERSONAL_MESSAGE), msg)
        Catch ex As Exception
            LogData("txtPersonalmsg_LostFocus", ex)
        End Try
    End Sub

    ''' <summary>The arrow beside the personal message drops down the saved personal messages ("Custom..." opens the settings).</summary>
    Private Sub lblPMArrow_Click(sender As Object, e As EventArgs) Handles lblPMArrow.Click
        Try
            frmUsers.LoadCustomStatus()
            frmUsers.mnuCustomStatus.Show(lblPMArrow, New Point(0, lblPMArrow.Height))
        Catch ex As Exception
            LogData("lblPMArrow_Click", ex)
        End Try
    End Sub

    ''' <summary>The line under the personal message shows while the mouse is over it (a click edits it).</summary>
    Private Sub lblPersonalmsg_MouseMove(sender As Object, e As MouseEventArgs) Handles lblPersonalmsg.MouseMove
        ShowPersonalMessageBottomBorder(True)
    End Sub

    Private Sub lblPersonalmsg_MouseLeave(sender As Object, e As EventArgs) Handles lblPersonalmsg.MouseLeave, pnltxtPersonalMsg.MouseLeave
        ShowPersonalMessageBottomBorder(False)
    End Sub

    ''' <summary>The line stays while the box is being edited.</summary>
    Private Sub ShowPersonalMessageBottomBorder(show As Boolean)
        Try
            If txtPersonalmsg.Focused AndAlso Not show Then Exit Sub
            lblPersonalMsgBottom.Visible = show
        Catch ex As Exception
            LogData("ShowPersonalMessageBottomBorder", ex)
        End Try
    End Sub

    Private Sub txtPersonalmsg_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPersonalmsg.KeyDown
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then
            If e.KeyCode = Keys.Escape Then txtPersonalmsg.Text = _xClient.PersonalMessage
            e.SuppressKeyPress = True
            ActiveControl = Nothing
            txtPersonalmsg_LostFocus(sender, e)
        End If
    End Sub

    Public Sub ChangePersonalMessage(message As String)
        txtPersonalmsg.Text = message
        txtPersonalmsg_LostFocus(txtPersonalmsg, EventArgs.Empty)
    End Sub

#End Region

#Region "Window"

    Private Sub lblMin_Click(sender As Object, e As EventArgs) Handles lblMin.Click
        WindowState = FormWindowState.Minimized
    End Sub

    Private Sub lblMax_Click(sender As Object, e As EventArgs) Handles lblMax.Click, lblTopRest.DoubleClick, lblCmpname.DoubleClick
        WindowState = If(WindowState = FormWindowState.Maximized, FormWindowState.Normal, FormWindowState.Maximized)
        ChangeResizeImage()
    End Sub

    ''' <summary>The close button hides the window to the tray (FormClosing keeps it running).</summary>
    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        Close()
    End Sub

    ''' <summary>The title-bar buttons light up under the mouse (close in red) and go back to the theme's colour (SetTemplateColor).</summary>
    Private Sub TitleButton_MouseEnter(sender As Object, e As EventArgs) Handles lblClose.MouseEnter, lblMax.MouseEnter, lblMin.MouseEnter
        Dim lbl = DirectCast(sender, Label)
        lbl.BackColor = If(lbl Is lblClose, ColorTranslator.FromHtml("#c75050"), Template.ROW_SEL_BG_COLOR)
        If lbl Is lblClose Then lblClose.Image = My.Resources.close1
    End Sub

    Private Sub TitleButton_MouseLeave(sender As Object, e As EventArgs) Handles lblClose.MouseLeave, lblMax.MouseLeave, lblMin.MouseLeave
        Dim lbl = DirectCast(sender, Label)
        lbl.BackColor = Template.LEFT_HEADER_COLOR
        If lbl Is lblClose Then lblClose.Image = If(Template.IS_DARK_THEME, My.Resources.close2, My.Resources.close3)
    End Sub

    ''' <summary>Once the window is on screen: the company name is fitted to its laid-out header and the maximize button follows the window state.</summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            AdjustCompanyNameSize(False)
            ChangeResizeImage()
        Catch ex As Exception
            LogData("frmMain_Shown", ex)
        End Try
    End Sub

    ''' <summary>The maximize button shows "restore" while maximized.</summary>
    Private Sub ChangeResizeImage()
        lblMax.Tag = If(WindowState = FormWindowState.Maximized, "Max", String.Empty)
    End Sub

    Private Sub OnFormResize(wParam As IntPtr)
        ChangeResizeImage()
    End Sub

    ''' <summary>The update has been copied: nothing is left for the updater to clean up.</summary>
    Private Sub AutoUpdateDispose()
        LogData("AutoUpdate disposed")
    End Sub

    ''' <summary>Applies the saved size and place of the window (compact, with right pane, or default view).</summary>
    Public Sub SetWindowSize()
        Try
            Actions.SetWindowSize()
            If Not IsValidWindowPosition(Left, Top, Width, Height, Screen.FromControl(Me).WorkingArea) Then CenterToScreen()
        Catch ex As Exception
            LogData("SetWindowSize", ex)
        End Try
    End Sub

    ''' <summary>True when the rectangle is on a screen (at least its title strip).</summary>
    Private Function IsValidWindowPosition(left As Integer, top As Integer, width As Integer, height As Integer, area As Rectangle) As Boolean
        Dim title As New Rectangle(left, top, width, 30)
        Return Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(title))
    End Function

    Public Sub CheckWindowLocation()
        If Not IsValidWindowPosition(Left, Top, Width, Height, Rectangle.Empty) Then CenterToScreen()
    End Sub

    Private Sub SetWindowMinimumSize()
        MinimumSize = If(stcMain.Panel2Collapsed, GetMinSizeForCollapsed(), GetMinSizeForExpand())
    End Sub

    ''' <summary>The collapsed minimum size; a window smaller than it grows to it unless resizeWindow is False (minimized).</summary>
    Private Sub SetMinSize(Optional resizeWindow As Boolean = True)
        SetWindowMinimumSize()
        If resizeWindow AndAlso (Width < MinimumSize.Width OrElse Height < MinimumSize.Height) Then Size = MinimumSize
    End Sub

    ''' <summary>The pop-up for a note shared with the user (Notes plug-in); a click closes it.</summary>
    Private Sub ShowNewNotesAlert(noteID As String, noteTitle As String)
        Try
            Dim popup As New Notification(String.Format("{0}: {1}", ChangeLanguageForText("New Note"), noteTitle), 100) With {.Key = noteID, .Mmail = True, .Notes = True}
            popup.Notify(False)
        Catch ex As Exception
            LogData("ShowNewNotesAlert", ex)
        End Try
    End Sub

    ''' <summary>The "tasks available" pop-up with the number of tasks.</summary>
    Private Sub ShowTaskListAlert(text As String, taskCount As String)
        Try
            Dim popup As New Notification(String.Format("{0} ({1})", text, taskCount), 100)
            popup.Notify(False)
        Catch ex As Exception
            LogData("ShowTaskListAlert", ex)
        End Try
    End Sub

    Private Sub SetCenterPanel1MinSize()
        stcCenter.Panel1MinSize = Math.Min(300, Math.Max(0, stcCenter.Width - stcCenter.Panel2MinSize - stcCenter.SplitterWidth))
    End Sub

    ''' <summary>The list keeps its saved width (registry DefaultViewWidth) when a chat is open beside it.</summary>
    Public Sub SetMainSplitterDistance()
        Try
            If stcMain.Panel2Collapsed Then Exit Sub
            Dim width As Integer
            Integer.TryParse(CStr(RegistryHelper.GetValue(RegistrySection.Screen, RegistryKeyword.DefaultViewWidth, 0)), width)
            If width >= stcMain.Panel1MinSize AndAlso width < stcMain.Width - stcMain.Panel2MinSize Then stcMain.SplitterDistance = width
        Catch ex As Exception
            LogData("SetMainSplitterDistance", ex)
        End Try
    End Sub

    Public Sub SetCenterSplitterDistance()
        Try
            If stcCenter.Panel2Collapsed Then Exit Sub
            Dim width As Integer
            Integer.TryParse(CStr(RegistryHelper.GetValue(RegistrySection.Screen, RegistryKeyword.MainRightWidth, 0)), width)
            If width > 0 AndAlso width < stcCenter.Width - stcCenter.Panel1MinSize Then stcCenter.SplitterDistance = stcCenter.Width - width
        Catch ex As Exception
            LogData("SetCenterSplitterDistance", ex)
        End Try
    End Sub

    ''' <summary>Only a drag by the user (SplitterMoving) saves the list's width; moves made by the code don't.</summary>
    Private Sub stcMain_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles stcMain.SplitterMoved
        If _isSplitterMoving AndAlso Not stcMain.Panel2Collapsed Then RegistryHelper.SetValue(RegistrySection.Screen, RegistryKeyword.DefaultViewWidth, stcMain.SplitterDistance)
        _isSplitterMoving = False
    End Sub

    Private Sub stcMain_SplitterMoving(sender As Object, e As SplitterCancelEventArgs) Handles stcMain.SplitterMoving
        _isSplitterMoving = True
    End Sub

    ''' <summary>Hides (True) or shows the chat pane beside the list.</summary>
    Public Sub HideChatPanel(hide As Boolean)
        stcMain.Panel2Collapsed = hide
        SetWindowMinimumSize()
        If Not hide Then SetSplitterDistance()
    End Sub

    Public Sub HideChatPanelWithMinSize(hide As Boolean)
        HideChatPanel(hide)
        If hide Then Size = GetMinSizeForCollapsed()
    End Sub

    ''' <summary>Shows or hides the left rail of plug-in icons.</summary>
    Public Sub ShowToolsBox(show As Boolean)
        pnlTools.Visible = show
        RegistryHelper.SetValue(RegistrySection.Settings, RegistryKeyword.ShowTools, show)
    End Sub

    ''' <summary>The menu arrow beside the search box shows or hides the tools panel (the plug-in icons).</summary>
    Private Sub lblArrow_Click(sender As Object, e As EventArgs) Handles lblArrow.Click
        Try
            ShowToolsBox(Not pnlTools.Visible)
            ToggleArrowColor(pnlTools.Visible)
        Catch ex As Exception
            LogData("lblArrow_Click", ex)
        End Try
    End Sub

    Private Sub ToggleArrowColor(isLeft As Boolean)
        lblArrow.Tag = If(isLeft, "LeftArrow", "RightArrow")
        lblArrow.Invalidate()
    End Sub

    ''' <summary>The task-bar title: the product name, with the number of chats with unread messages while there are some.</summary>
    Public Sub ChangeTitleInTaskBar(isActive As Boolean)
        Try
            Dim unread = UnreadMessageCollection.GetUserCount()
            Text = If(unread > 0 AndAlso Not isActive, String.Format("({0}) {1}", unread, PRODUCT_NAME), PRODUCT_NAME)
        Catch ex As Exception
            LogData("ChangeTitleInTaskBar", ex)
        End Try
    End Sub

    Public Sub CheckTaskBarTitle()
        ChangeTitleInTaskBar(ContainsFocus)
    End Sub

    ''' <summary>Shrinks the company name font until it fits (bold when isBold).</summary>
    Private Sub AdjustCompanyNameSize(isBold As Boolean)
        Try
            Dim size As Single = 13
            Dim style = If(isBold, FontStyle.Bold, FontStyle.Regular)
            Using g = lblCmpname.CreateGraphics()
                Do While size > 8 AndAlso g.MeasureString(lblCmpname.Text, New Font(lblCmpname.Font.FontFamily, size, style)).Width > lblCmpname.Width
                    size -= 0.5F
                Loop
            End Using
            lblCmpname.Font = New Font(lblCmpname.Font.FontFamily, size, style)
        Catch ex As Exception
            LogData("AdjustCompanyNameSize", ex)
        End Try
    End Sub

#End Region

#Region "Kind of plug-in window"

    Private Function IsPluginWindow(frm As Details, pluginName As String) As Boolean
        Return frm IsNot Nothing AndAlso String.Equals(frm.PluginName, pluginName, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsChatWindow(frm As Details) As Boolean
        Return TypeOf frm Is ChatMaster
    End Function

    Private Function IsMailWindow(frm As Details) As Boolean
        Return IsPluginWindow(frm, "Mail")
    End Function

    Private Function IsNewMailWindow(frm As Details) As Boolean
        Return IsMailWindow(frm) AndAlso String.IsNullOrEmpty(frm.Key)
    End Function

    Private Function IsDeskWindow(frm As Details) As Boolean
        Return IsPluginWindow(frm, "Desk")
    End Function

    Private Function IsTaskWindow(frm As Details) As Boolean
        Return IsPluginWindow(frm, "Task")
    End Function

    Private Function IsReminderWindow(frm As Details) As Boolean
        Return IsPluginWindow(frm, "Reminder")
    End Function

    Private Function IsOboWindow(frm As Details) As Boolean
        Return IsPluginWindow(frm, "Obo")
    End Function

    ''' <summary>True when something is typed (not yet sent) in the active chat's send box.</summary>
    Private Function CheckActiveChatHaveTypingMessage() As Boolean
        Try
            Dim key As String = ICHAT_TABS.GetActiveChatKey()
            If String.IsNullOrEmpty(key) Then Return False
            Dim xArg = ICHAT_TABS.GetExtendsArg(key)
            Return xArg IsNot Nothing AndAlso Not String.IsNullOrEmpty(xArg.SendBox)
        Catch ex As Exception
            LogData("CheckActiveChatHaveTypingMessage", ex)
        End Try
        Return False
    End Function

    ''' <summary>True when a chat tab is active (focus) in the chat pane.</summary>
    Private Function CheckActiveTab(focus As Boolean) As Boolean
        Try
            If stcMain.Panel2Collapsed OrElse ICHAT_TABS Is Nothing Then Return False
            Dim key As String = ICHAT_TABS.GetActiveChatKey()
            If String.IsNullOrEmpty(key) Then Return False
            If focus Then
                Dim chat = GetChatForm(key)
                If chat IsNot Nothing Then chat.SetSendFocus(True)
            End If
            Return True
        Catch ex As Exception
            LogData("CheckActiveTab", ex)
        End Try
        Return False
    End Function

#End Region

#Region "Called by other screens"

    ''' <summary>Switches between chats in the main window (tabbed, single) and chats in their own windows (popup).</summary>
    Public Sub ChangeDefaultView()
        Try
            ' The chats open in the old view close, as at a restart, and the view that decides
            ' where a chat opens is made anew for the chosen one.
            If ICHAT_TABS IsNot Nothing Then ICHAT_TABS.ClearWebChat()
            DEFAULTVIEW = WINDOW_VIEW <> WindowViewType.Popup
            If ICHAT_TABS IsNot Nothing Then ICHAT_TABS.Init()
            HideChatPanel(Not (DEFAULTVIEW AndAlso ICHAT_TABS IsNot Nothing AndAlso ICHAT_TABS.IsTabExists))
            If Not DEFAULTVIEW Then Size = GetMinSizeForCollapsed()
        Catch ex As Exception
            LogData("ChangeDefaultView", ex)
        End Try
    End Sub

    ''' <summary>
    ''' After the roster and the first own presence are in (Actions.SetReceivedPresense): the contact
    ''' rows gathered while loading are sorted and shown (the grid is virtual, its row count follows
    ''' userstable), then the chat rooms and AI assistants join the list.
    ''' </summary>
    Public Sub UserProcess()
        Try
            frmUsers.SortGrid()
            frmUsers.ChangeGridRowCount()
            frmUsers.AddChatRooms()
            frmUsers.AddAIChats()
            frmUsers.SetMessageCountforRecentTab()
        Catch ex As Exception
            LogData("UserProcess", ex)
        End Try
    End Sub

    ''' <summary>Runs the search in the box again (a contact in the results changed).</summary>
    Public Sub FilterUsersByName()
        BeginInvokeSearchBoxTextChanged()
    End Sub

    ''' <summary>Puts a name in the search box, followed by a space for the rest of the search.</summary>
    Public Sub SetSpaceinSearchbox(name As String)
        ShowSearch(name & " ")
    End Sub

    Public Sub SendOfflineMsgFromDB(userId As Long)
        Actions.SendOfflineMsgFromDB(CInt(userId))
    End Sub

    ''' <summary>Prints a piece of a chat (its HTML) through a page that is not shown.</summary>
    Public Sub PrintMessage(html As String)
        Try
            Dim browser As New WebBrowser With {.ScriptErrorsSuppressed = True}
            AddHandler browser.DocumentCompleted, Sub()
                                                      browser.ShowPrintDialog()
                                                      browser.Dispose()
                                                  End Sub
            browser.DocumentText = "<html><body>" & html & "</body></html>"
        Catch ex As Exception
            LogData("PrintMessage", ex)
        End Try
    End Sub

#End Region

#Region "Chats started from other screens"

    ''' <summary>Keeps a message that could not be sent (no connection) in the offline table until it can (Actions.SaveOfflineMessage).</summary>
    Public Sub Saveofflinemsg(createdTime As DateTime, FromID As Long, ToID As Long, ToName As String, FromName As String, messageId As String, Message As String,
                              Optional format As String = "", Optional subject As String = "", Optional priority As String = "", Optional readusers As String = "", Optional isunread As Boolean = False,
                              Optional isannouncement As Boolean = False, Optional ismail As Boolean = False, Optional isfile As Boolean = False, Optional filesattached As String = "",
                              Optional filename As String = "", Optional filepath As String = "", Optional filesize As String = "", Optional filemode As String = "", Optional pluginid As Long = 0,
                              Optional autoclose As String = "", Optional mtype As Boolean = True, Optional ccusers As String = "",
                              Optional plugin As String = "", Optional serverkey As String = "", Optional ischatroom As Boolean = False, Optional sid As String = "",
                              Optional isRetryFile As Boolean = False, Optional replyId As String = "", Optional isAcknowledgement As Boolean = False, Optional isHtml As Boolean = False, Optional isReactedMessage As Boolean = False, Optional actionType As String = "")
        Actions.SaveOfflineMessage(createdTime, FromID, ToID, ToName, FromName, messageId, Message, format, subject, priority, readusers, isunread, isannouncement, ismail, isfile, filesattached,
                                   filename, filepath, filesize, filemode, pluginid, autoclose, mtype, ccusers, plugin, serverkey, ischatroom, sid, False, isRetryFile, replyId, isAcknowledgement, isHtml, isReactedMessage, actionType)
    End Sub

    ''' <summary>
    ''' Opens (or brings up) the chat window of a group chat: isNew adds the own presence to the room,
    ''' isOpen shows it at once, isBlink only blinks it; tabName (the one the chat is with) names a
    ''' group chat that is really a one-to-one chat across servers (isRSSingleChat).
    ''' </summary>
    Public Function CreatGroupChat(roomJid As OM.Packet.Jid, isNew As Boolean, isOpen As Boolean, Optional chatHeader As String = "",
                                   Optional isBlink As Boolean = False, Optional tabName As String = "", Optional isRSSingleChat As Boolean = False) As ChatMaster
        Try
            Return ICHAT_TABS.OpenGroupChat(roomJid, isNew, True, isBlink, isOpen, chatHeader, False, False, tabName, isRSSingleChat)
        Catch ex As Exception
            LogData("CreatGroupChat", ex)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Chat windows"

    ''' <summary>The chat tabs and the chat design exist before the first chat opens, so its page (and smileys) load at once.</summary>
    Public Sub OpenChatForsmileyLoading()
        Try
            If ICHAT_TABS Is Nothing Then ICHAT_TABS = New BrowserChatTabs()
            If ICHAT_DESIGN Is Nothing Then SetChatView()
        Catch ex As Exception
            LogData("OpenChatForsmileyLoading", ex)
        End Try
    End Sub

    ''' <summary>A plug-in's detail form in a window of its own; index places the n-th such window a little lower and to the right.</summary>
    Public Sub ShowSeparateForm(detail As OM.Plugin.Details, index As Integer, isBlink As Boolean)
        Try
            If detail Is Nothing Then Exit Sub
            detail.IsPopupView = True
            detail.TopLevel = True
            detail.StartPosition = FormStartPosition.Manual
            Dim area = Screen.FromControl(Me).WorkingArea
            detail.Location = New Point(area.Left + 60 + 30 * index, area.Top + 60 + 30 * index)
            If isBlink AndAlso Not detail.Visible Then
                detail.Show()
                FlashBeginChatAlways(detail.Handle)
            Else
                detail.Show()
                detail.Activate()
            End If
        Catch ex As Exception
            LogData("ShowSeparateForm", ex)
        End Try
    End Sub

    ''' <summary>
    ''' "/remind me|all|user text in N mins | at H[:MM] am|pm": at that time the reminder shows in the
    ''' chat (ShowReminderNotification). A time it cannot read is reported in the chat.
    ''' </summary>
    Public Sub AddReminderinchat(chatUser As String, chatText As String, actualText As String, chatKey As String)
        Try
            Dim due As Date
            Dim m = System.Text.RegularExpressions.Regex.Match(chatText, "\bin\s+(\d+)\s*mins?\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then
                due = Now.AddMinutes(CInt(m.Groups(1).Value))
            Else
                m = System.Text.RegularExpressions.Regex.Match(chatText, "\b(?:at|on)\s+(\d{1,2})(?::(\d{2}))?\s*(am|pm)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If Not m.Success Then
                    GetChatForm(chatKey)?.ShowUserNotify(ChangeLanguageForText("Invalid Reminder"))
                    Exit Sub
                End If
                Dim hour = CInt(m.Groups(1).Value) Mod 12 + If(m.Groups(3).Value.ToLower = "pm", 12, 0)
                Dim minute = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0)
                due = Today.AddHours(hour).AddMinutes(minute)
                If due < Now Then due = due.AddDays(1)
            End If
            Dim reminder = String.Format("{0}: {1}", ChangeLanguageForText("Reminder"), actualText)
            Dim t As New System.Windows.Forms.Timer With {.Interval = CInt(Math.Max(1000, (due - Now).TotalMilliseconds))}
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   t.Dispose()
                                   ShowReminderNotification(chatKey, reminder)
                               End Sub
            t.Start()
            GetChatForm(chatKey)?.ShowUserNotify(String.Format("{0} {1:t}", ChangeLanguageForText("Reminder set for"), due))
        Catch ex As Exception
            LogData("AddReminderinchat", ex)
        End Try
    End Sub

#End Region

End Class
