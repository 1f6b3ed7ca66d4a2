' Drives the chat window's status line and its in-chat text search. ShowChatStatus merges typing
' notices into one label text and hands it to SetChatStatus. SetChatStatus lays out the status
' label and, for calling or processing texts, docks a cancel label or a stop label beside it;
' HideChatStatus takes that layout down again and clears the recent-tab typing entry. Keyboard
' handlers send shortcuts to tab switches, preset messages, closing the chat or closing the search
' box. The search box walks through highlights with FindNext and FindPrevious and falls back to
' loading older log pages, with the shared _nextFind flag choosing the direction of the next
' Enter.
Imports System.IO
Imports System.Threading
Imports OM.Common
Imports System.Timers
Imports OM.Packet
Imports OM.Packet.protocol
Imports TheArtOfDev.HtmlRenderer.WinForms
Imports OM.Common.Modcommon
Imports Eml
Imports System.ComponentModel
Imports PrivoRio.PrivoRio
Imports OM.UI.Theme
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details
#Region "Dock Event Code"
#Region "CHAT STATUS"
    ''' <summary>
    ''' Lays out the status label and shows the given text. It returns at once while a calling or
    ''' spellcheck message is shown, so those messages are never overwritten by a later status. By
    ''' default the label fills the container with 20 px of right padding. A text containing the
    ''' localized "Calling" or "Processing" instead gets a fixed 66x21 label docked left, with a
    ''' companion label next to it.
    ''' </summary>
    Private Sub SetChatStatus(ByVal status As String)
        Try
            If ContainsCallingMessage() Then Exit Sub
            If ContainsSpellcheckMessage() Then Exit Sub
            ' The keywords are localized before the Contains checks, so matching works against
            ' status texts built in the current language.
            Dim calling = ChangeLanguageForText("Calling")
            Dim processing = ChangeLanguageForText("Processing")

            lblChatStatus.Visible = True
            lblChatStatus.AutoSize = False
            lblChatStatus.TextAlign = ContentAlignment.MiddleLeft
            lblChatStatus.Padding = New Padding(0, 0, 20, 0)
            lblChatStatus.Dock = DockStyle.Fill
            lblChatStatus.Font = New Font("Segoe UI", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            lblChatStatus.ForeColor = Color.FromArgb(161, 161, 161)
            lblChatStatus.Text = status
            ToolTip1.SetToolTip(lblChatStatus, status)

            ' Each label is removed before it is added, so repeated calls never add it twice. The
            ' add order, cancel label first and status label last, decides where the two
            ' left-docked labels sit.
            If status.Contains(calling) Then
                lblChatStatus.Padding = New Padding(0, 0, 0, 0)
                pnlChatToolContainer.Controls.Remove(lblChatStatus)
                pnlChatToolContainer.Controls.Remove(lblCallCancel)
                pnlChatToolContainer.Controls.Add(lblCallCancel)
                lblChatStatus.Dock = DockStyle.Left
                lblChatStatus.Size = New Size(66, 21)
                lblCallCancel.Text = ChangeLanguageForText("Cancel")
                lblCallCancel.Visible = True
                lblCallCancel.AutoSize = False
                lblCallCancel.Dock = DockStyle.Left
                lblCallCancel.Size = New Size(60, 21)
                lblCallCancel.Font = New Font("Segoe UI", 8.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                If Template.IS_DARK_THEME Then
                    lblCallCancel.ForeColor = ToColor("#318CE8")
                Else
                    lblCallCancel.ForeColor = Color.Blue
                End If
                ' ShowChatStatus starts this timer after it sets a typing text. Stopping it here
                ' keeps it from running while a calling status is shown.
                StopChatStateTimer(False)
                pnlChatToolContainer.Controls.Add(lblChatStatus)
            End If
            ' The processing layout mirrors the calling one, but uses the stop label and the
            ' spellcheck label in place of the cancel label.
            If status.Contains(processing) Then
                lblChatStatus.Padding = New Padding(0, 0, 0, 0)
                pnlChatToolContainer.Controls.Remove(lblChatStatus)
                pnlChatToolContainer.Controls.Remove(lblspellcheck)
                ' lblOboStop is Nothing until it is first created, so it must exist before the
                ' Remove and Add calls below use it.
                EnsureOboStopLabel()
                pnlChatToolContainer.Controls.Remove(lblOboStop)
                pnlChatToolContainer.Controls.Add(lblOboStop)
                pnlChatToolContainer.Controls.Add(lblspellcheck)
                lblChatStatus.Dock = DockStyle.Left
                lblChatStatus.Size = New Size(66, 21)
                lblspellcheck.Visible = True
                lblspellcheck.AutoSize = False
                lblOboStop.Visible = True
                ' Stopped for the same reason as in the calling branch.
                StopChatStateTimer(False)
                pnlChatToolContainer.Controls.Add(lblChatStatus)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the "is typing" line for the chat. It does nothing while the notification timer is
    ''' enabled or while a calling or spellcheck message is shown. For Composing it strips the
    ''' localized verb from the current label text to get the list of names, then appends the new
    ''' name. For example, with "Ann is typing message" shown and Bob composing, the text becomes
    ''' "Ann", then "Ann, Bob are typing message". Afterwards the recent tab is updated and the chat
    ''' state timer is restarted.
    ''' </summary>
    Private Sub ShowChatStatus(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, mType As client.MessageType, Optional isTypingFromMobile As Boolean = False)
        Try
            If Not _notificationTimer Is Nothing AndAlso _notificationTimer.Enabled Then
                Exit Sub
            End If
            If ContainsCallingMessage() Then Exit Sub
            If ContainsSpellcheckMessage() Then Exit Sub
            ' A Chat or Record message first hides any status that is shown. Because this clears
            ' the label text, the branch further down builds a single-name line for the sender.
            If mType = client.MessageType.Chat OrElse mType = client.MessageType.Record Then
                If lblChatStatus.Visible Then
                    HideChatStatus(True)
                End If
            End If
            Dim _typingStatus As String = lblChatStatus.Text
            Dim mobile As String = String.Empty
            If isTypingFromMobile Then
                mobile = " " + ChangeLanguageForText("(on Mobile)")
            End If
            If mType = client.MessageType.Composing Then
                _typingStatus = _typingStatus.Replace(" " + ChangeLanguageForText("is typing message"), "").Replace(" " + ChangeLanguageForText("are typing message"), "")
                ' Both sides are wrapped as ", name," so only whole names match; "Ann" is not
                ' found inside "Anna". Both the bare name and the name with the mobile suffix are
                ' checked, and a name already listed leaves the label unchanged.
                If Not String.Format(", {0},", _typingStatus).Contains(String.Format(", {0},", displayName)) AndAlso Not String.Format(", {0},", _typingStatus).Contains(String.Format(", {0},", displayName + mobile)) Then
                    ' If names are already listed, the plural verb is used after the appended
                    ' name.
                    If Not String.IsNullOrEmpty(_typingStatus) AndAlso _typingStatus.Split(","c).Count > 0 Then
                        _typingStatus = String.Format("{0}, {1} {2}",
                                          _typingStatus, displayName + mobile, ChangeLanguageForText("are typing message"))
                    Else
                        _typingStatus = String.Format("{0} {1}",
                                        displayName + mobile, ChangeLanguageForText("is typing message"))
                    End If
                Else
                    Exit Sub
                End If
            Else
                ' Any message type other than Composing replaces the whole line with this sender
                ' alone.
                _typingStatus = String.Format("{0} {1}",
                        displayName + mobile, ChangeLanguageForText("is typing message"))
            End If
            ' The interval is reset and the timer started only after the new text is set, so both
            ' start from this update.
            SetChatStatus(_typingStatus)
            _chatStatusShowingInterval = 0
            ShowTypingmsginRecentTab(xArg, displayName, mType, isTypingFromMobile, False)
            StartChatStateTimer()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the typing state on this chat's recent entry: the flag, the interval and the text. It
    ''' also removes the entry's typing record and redraws its grid cell. Nothing happens when no
    ''' typing record exists for CHAT_KEY or when the recent entry is missing.
    ''' </summary>
    Private Sub HideTypingstatus()
        Try
            If CollectionHelper.CheckTypingMsgExists(CHAT_KEY) Then
                Dim rinfo = RecentCollection.GetRecent(CHAT_KEY)
                If Not rinfo Is Nothing Then
                    rinfo.istyping = False
                    rinfo.TypingInterval = 0
                    CollectionHelper.DeleteTypingMsg(CHAT_KEY)
                    rinfo.typingmsg = ""
                    frmUsers.UpdateCellValue(CHAT_KEY)
                End If
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    Private Sub HideChatStatus(Optional ByVal checkCallingMessage As Boolean = False)
        Try
            ' Recent-tab typing entries are touched only while the recent tab is selected, its
            ' filter grid is hidden and at least one typing record exists.
            If RECENT_TAB_SELECTED AndAlso Not frmUsers.dgvFilterUsers.Visible AndAlso CollectionHelper.GetTypingMsgCount() > 0 Then
                HideTypingstatus()
            End If
            Dim xArg As ExtendsChatArgs = GetExtendsArg()

            ' With checkCallingMessage True, a shown calling message survives this call.
            ' StopOboReply passes False, so every status is cleared.
            If checkCallingMessage AndAlso ContainsCallingMessage() Then Exit Sub
            lblChatStatus.Text = String.Empty
            ToolTip1.SetToolTip(lblChatStatus, String.Empty)
            ' The text and tooltip are cleared even when the label is already hidden. The layout
            ' teardown below runs only when the label was visible.
            If Not lblChatStatus.Visible Then Exit Sub
            lblChatStatus.Visible = False
            If Not lblOboStop Is Nothing AndAlso lblOboStop.Visible Then
                lblOboStop.Visible = False
                pnlChatToolContainer.Controls.Remove(lblOboStop)
            End If
            ' The cancel label and the spellcheck label are handled as alternatives: spellcheck is
            ' taken down only when no cancel label is visible. Hiding the cancel label also
            ' empties the chat's CallingMessage.
            If lblCallCancel.Visible Then
                lblCallCancel.Visible = False
                If Not xArg Is Nothing Then
                    xArg.CallingMessage = ""
                End If
                pnlChatToolContainer.Controls.Remove(lblCallCancel)
            Else
                If lblspellcheck.Visible Then
                    lblspellcheck.Visible = False
                    pnlChatToolContainer.Controls.Remove(lblspellcheck)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "AI OBO Reply"

    ''' <summary>
    ''' Creates the stop label once, on first use. Later calls exit early, so the Paint and Click
    ''' handlers are attached only once. The label starts hidden; the processing branch of
    ''' SetChatStatus makes it visible.
    ''' </summary>
    Private Sub EnsureOboStopLabel()
        Try
            If Not lblOboStop Is Nothing Then Exit Sub
            lblOboStop = New Windows.Forms.Label() With {
                .Name = "lblOboStop",
                .Dock = DockStyle.Left,
                .Size = New Size(22, 21),
                .Cursor = Cursors.Hand,
                .BackColor = Color.Transparent,
                .Visible = False
            }
            AddHandler lblOboStop.Paint, AddressOf OboStop_Paint
            AddHandler lblOboStop.Click, AddressOf OboStop_Click
            ToolTip1.SetToolTip(lblOboStop, ChangeLanguageForText("Stop"))
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a filled rounded square centred in the label: an 11 px box with a 3 px corner radius.
    ''' At the label's 22x21 size, x = (22-11)\2 = 5 and y = (21-11)\2 = 5. The four 90-degree arcs
    ''' go clockwise from the top-left corner, and CloseFigure joins them into the straight edges.
    ''' The fill colour follows the theme.
    ''' </summary>
    Private Sub OboStop_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim boxSize = 11
            Dim x = (lblOboStop.Width - boxSize) \ 2
            Dim y = (lblOboStop.Height - boxSize) \ 2
            Dim rect = New Rectangle(x, y, boxSize, boxSize)
            Dim radius = 3
            Using path As New Drawing2D.GraphicsPath()
                path.AddArc(rect.X, rect.Y, radius * 2, radius * 2, 180, 90)
                path.AddArc(rect.Right - radius * 2, rect.Y, radius * 2, radius * 2, 270, 90)
                path.AddArc(rect.Right - radius * 2, rect.Bottom - radius * 2, radius * 2, radius * 2, 0, 90)
                path.AddArc(rect.X, rect.Bottom - radius * 2, radius * 2, radius * 2, 90, 90)
                path.CloseFigure()
                Dim strokeColor = If(Template.IS_DARK_THEME, ToColor("#FF6B6B"), ToColor("#D32F2F"))
                Using brush As New SolidBrush(strokeColor)
                    e.Graphics.FillPath(brush, path)
                End Using
            End Using
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    Private Sub OboStop_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        StopOboReply()
    End Sub
    ''' <summary>
    ''' Clears the chat's processing flag and its send box value. It then sends the "Obo" plugin a
    ''' message carrying the chat key and oboreplystop=1, and finally hides the status without
    ''' sparing a calling message.
    ''' </summary>
    Public Sub StopOboReply()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If Not xArg Is Nothing Then
                xArg.IsOboProcessing = False
                xArg.SendBox = ""
            End If
            Dim Message = New client.Message()
            Message.SetAttribute("chatkey", CHAT_KEY)
            Message.SetAttribute("oboreplystop", "1")
            Message.SetAttribute("plugin_id", "")
            PluginServices.SendMessageToPlugin("Obo", Message)
            HideChatStatus(False)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region
#Region "Show Hide Back and Forward button > Menu Enabled"
    ''' <summary>
    ''' The copy items are always shown. Paste is hidden only when DISALLOW_PASTE is set.
    ''' </summary>
    Private Sub EnableCopyPaste()
        Try
            mnuCopySend.Visible = True
            mnuCopyReceive.Visible = True
            If DISALLOW_PASTE Then
                mnuPasteSend.Visible = False
            Else
                mnuPasteSend.Visible = True
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The menu item is shown, retitled "Improve Reply", only when the Obo plugin is enabled and
    ''' the send box holds non-whitespace text.
    ''' </summary>
    Private Sub EnableAIBOTMenu(Optional ByVal shortcut As Boolean = False)
        Try
            Dim isEnabled As Boolean = False
            If PluginServices.IsOboPluginEnabled Then
                mnuAIBot.Visible = True
                isEnabled = True
                If Not String.IsNullOrWhiteSpace(txtSend.Text) Then
                    mnuAIBot.Text = ChangeLanguageForText("Improve Reply")
                Else
                    mnuAIBot.Visible = False
                End If
            Else
                mnuAIBot.Visible = False
            End If
            ' isEnabled depends only on the plugin check, so the shortcut calls PerformClick even
            ' when a blank send box has just hidden the item.
            If shortcut Then
                If isEnabled Then
                    mnuAIBot.PerformClick()
                End If
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region
#Region "Show Hide Menu 'If textbox empty then disable menu' > Menu Enabled"
    ''' <summary>
    ''' Copy, cut and delete are enabled only when the send box has text; a box with only spaces
    ''' still counts as having text.
    ''' </summary>
    Private Sub ShowHideMenu()
        Try
            If String.IsNullOrEmpty(txtSend.Text) Then
                mnuCopySend.Enabled = False
                mnuCutSend.Enabled = False
                mnuDeleteSend.Enabled = False
            Else
                mnuCopySend.Enabled = True
                mnuCutSend.Enabled = True
                mnuDeleteSend.Enabled = True
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region
#End Region
#Region "Close Chat"
    ''' <summary>
    ''' Maps the Windows key codes for F2 through F12 to their names. For example, Keys.F5 (116)
    ''' gives "F5", which the key handler sends as "Ctrl+F5" when Ctrl is held. Any other code
    ''' returns Nothing, because keyCode is never assigned for it.
    ''' </summary>
    Private Function BuildFunctionKey(ByVal pkeycode As Integer) As String
        Dim keyCode As String
        Select Case pkeycode
            Case 113
                keyCode = "F2"
            Case 114
                keyCode = "F3"
            Case 115
                keyCode = "F4"
            Case 116
                keyCode = "F5"
            Case 117
                keyCode = "F6"
            Case 118
                keyCode = "F7"
            Case 119
                keyCode = "F8"
            Case 120
                keyCode = "F9"
            Case 121
                keyCode = "F10"
            Case 122
                keyCode = "F11"
            Case 123
                keyCode = "F12"
        End Select
        Return keyCode
    End Function
    ''' <summary>
    ''' The chat is removed from the auto-close helper before the tab host closes it. The escape
    ''' flag is passed straight through.
    ''' </summary>
    Public Sub CloseChat(ByVal xArg As ExtendsChatArgs, Optional escape As Boolean = False)
        AutoCloseChatHelper.RemoveChat(xArg.Key)
        Modcommon.ICHAT_TABS.CloseChat(Me, xArg, escape)
    End Sub
#End Region
#Region "Search Text"
    Private Sub pnlSearch_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlSearch.Paint
        Try
            ' The 1 px border is drawn inside the client area. Width and height are reduced by one
            ' because DrawRectangle paints one pixel past the given size, which would clip the
            ' right and bottom edges.
            Using pen As New Pen(ColorTranslator.FromHtml("#e0e0e0"))
                Dim Rectangle As New Rectangle(pnlSearch.ClientRectangle.X, pnlSearch.ClientRectangle.Y, pnlSearch.ClientRectangle.Width - 1, pnlSearch.ClientRectangle.Height - 1)
                e.Graphics.DrawRectangle(pen, Rectangle)
            End Using
        Catch ex As Exception

        End Try
    End Sub
    Private Sub webChat_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webChat.PreviewKeyDown
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.A AndAlso Not e.Alt AndAlso Not xArg Is Nothing AndAlso xArg.IsGroupChat Then
                ChooseUsers()
                Exit Sub
            ElseIf e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.I Then
                EnableAIBOTMenu(True)
                Exit Sub
            End If
            If e.Control AndAlso Not e.Alt Then
                If e.KeyCode = Keys.M Then
                    frmMain.ChangeMailListTab()
                ElseIf e.KeyCode = Keys.P Then
                    frmMain.ChangeReportListTab()
                ElseIf e.KeyCode = Keys.R Then
                    frmMain.ChangeReminderListTab()
                ElseIf e.KeyCode = Keys.D Then
                    frmMain.ChangeDeskListTab()
                ElseIf e.KeyCode = Keys.E Then
                    frmMain.ChangeDriveListTab()
                ElseIf e.KeyCode = Keys.W Then
                    frmMain.ChangeWallListTab()
                ElseIf e.KeyCode = Keys.T Then
                    frmMain.ChangeTaskListTab()
                ElseIf e.KeyCode = Keys.N Then
                    frmMain.ChangeNotesListTab()
                ElseIf e.KeyCode = Keys.F4 Then
                    CloseChat(xArg)
                ElseIf e.KeyCode = Keys.A Then
                    webChat.Document.ExecCommand("SelectAll", False, Nothing)
                ElseIf e.KeyCode = Keys.C Then
                    ' When multi-select is on, Ctrl+C copies the selected messages instead of the
                    ' page selection.
                    If xArg.IsEnabledSelecteMessages Then
                        CopyMultiSelectedMessage(xArg)
                    Else
                        CopyReceive()
                    End If
                ElseIf e.KeyCode = Keys.U Then
                    frmMain.ShowUserList()
                ElseIf e.KeyCode = Keys.F Then
                    SearchChat(True)
                ElseIf e.KeyCode = Keys.S Then
                    ' Screen clipping is skipped when FILE_BLOCK is set.
                    If Not FILE_BLOCK Then
                        If Not e.Alt AndAlso Not e.Shift Then
                            ScreenClipper(Me._sendKey.Bare, False)
                        End If
                    End If
                ElseIf e.KeyCode = Keys.F2 OrElse e.KeyCode = Keys.F3 OrElse e.KeyCode = Keys.F4 OrElse e.KeyCode = Keys.F5 OrElse e.KeyCode = Keys.F6 OrElse e.KeyCode = Keys.F7 OrElse e.KeyCode = Keys.F8 OrElse e.KeyCode = Keys.F9 OrElse e.KeyCode = Keys.F10 OrElse e.KeyCode = Keys.F11 OrElse e.KeyCode = Keys.F12 Then
                    ' Ctrl+F4 is taken by the earlier close branch, so only F2, F3 and F5 to F12
                    ' reach this preset.
                    SendPresetMessage("Ctrl+" & BuildFunctionKey(e.KeyCode))
                ElseIf e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z Then
                    SendPresetMessage("Ctrl+" & Chr(e.KeyCode))
                End If
            ElseIf e.Alt Then
                Select Case e.KeyCode
                    Case Keys.Back
                        SendPresetMessage("Alt+Bksp")
                    ' Both Alt with no key code and Alt+F4 close the chat. Alt+Backspace sends a
                    ' preset instead.
                    Case Keys.None
                        CloseChat(xArg)
                    Case Keys.F4
                        CloseChat(xArg)
                End Select
            ElseIf e.Shift Then
                ' F2 to F12 are consecutive Keys values, so this range always gives
                ' BuildFunctionKey a code it can name.
                If e.KeyCode >= Keys.F2 AndAlso e.KeyCode <= Keys.F12 Then
                    SendPresetMessage("Shift+" + BuildFunctionKey(e.KeyCode))
                End If
            Else
                If e.KeyCode >= Keys.F2 AndAlso e.KeyCode <= Keys.F12 Then
                    SendPresetMessage(BuildFunctionKey(e.KeyCode))
                ElseIf e.KeyCode = Keys.Escape Then
                    CloseSearchPanel()
                End If
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    Private Sub txtSearchLog_GotFocus(sender As Object, e As EventArgs) Handles txtSearchLog.GotFocus
        ' Only the exact placeholder text "Search" is cleared on focus; any other text stays.
        If txtSearchLog.Text = "Search" Then txtSearchLog.Text = String.Empty
    End Sub
    ''' <summary>
    ''' The room load count is reset on every key in the search box.
    ''' </summary>
    Private Sub txtSearchLog_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchLog.KeyDown
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            _roomMessageLoadCount = 0
            If e.Shift AndAlso e.KeyCode = Keys.Enter Then
                ViewLog_click()
            End If
            If e.Alt AndAlso e.KeyCode = Keys.F4 Then
                CloseChat(xArg)
            End If
            If e.Control AndAlso e.KeyCode = Keys.F4 AndAlso Not e.Alt Then
                CloseChat(xArg)
            End If
            ' When _nextFind is set, Enter searches forward. If nothing is found ahead but a match
            ' exists behind, it steps back and switches to searching backward.
            If e.KeyCode = Keys.Enter Then
                If _nextFind Then
                    If Not FindNext(txtSearchLog.Text) Then
                        If FindPrevious(txtSearchLog.Text) Then
                            FindPrevious(txtSearchLog.Text)
                            _nextFind = False
                        End If
                    End If
                Else
                    ' Searching backward with nothing more above: chat rooms, and single chats
                    ' whose history type is not one of the four listed, load older log pages with
                    ' _isTextSearch set. Group chats and the listed history types search forward
                    ' instead and switch _nextFind on; they mark the box OrangeRed if still
                    ' nothing matches.
                    If Not _nextFind Then
                        If Not FindPrevious(txtSearchLog.Text) Then
                            If xArg.IsChatRoom Then
                                _isTextSearch = True
                                WebChat_OnScroll(xArg, True)
                            ElseIf xArg.IsGroupChat Then
                                If Not FindNext(txtSearchLog.Text) Then
                                    txtSearchLog.ForeColor = Color.OrangeRed
                                Else
                                    FindNext(txtSearchLog.Text)
                                    _nextFind = True
                                End If
                            Else
                                Select Case xArg.ChatHistoryType
                                    Case ChatHistoryType.Last7Days, ChatHistoryType.Last1Month, ChatHistoryType.Last3Months, ChatHistoryType.All
                                        If Not FindNext(txtSearchLog.Text) Then
                                            txtSearchLog.ForeColor = Color.OrangeRed
                                        Else
                                            FindNext(txtSearchLog.Text)
                                            _nextFind = True
                                        End If
                                    Case Else
                                        _isTextSearch = True
                                        WebChat_OnScroll(xArg, True)
                                End Select
                            End If
                        End If
                    End If
                End If
                ' OrangeRed text is the not-found marker: it starts the search status timer.
                ' Otherwise the page's onscrollwindow script runs. SuppressKeyPress keeps the
                ' Enter out of the text box.
                If txtSearchLog.ForeColor = Color.OrangeRed Then
                    StartSearchStatusTimer()
                Else
                    webChat.Document.InvokeScript("onscrollwindow")
                End If
                e.SuppressKeyPress = True
            End If
            If e.KeyCode = Keys.Escape Then
                CloseSearchPanel()
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Clears the search text, hides the panel and resets the search state. Then it removes
    ''' highlights, runs the search status handler directly and resets the page's stored highlight
    ''' count. Focus returns to the send box only if the panel was visible, so pressing Escape while
    ''' the panel is already hidden leaves focus where it is.
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try
            If Me.IsDisposed Then Exit Sub
            txtSearchLog.Text = String.Empty
            Dim wasVisible As Boolean = pnlSearch.Visible
            pnlSearch.Visible = False
            _isTextSearch = False
            _roomMessageLoadCount = 0
            HideSearchForAdminOnlyChat(_sendKey.Bare, True, True)
            ClearHighlightText(False)
            SearchStatusTimerElapsed()
            webChat.Document.InvokeScript("resetprevhighlightslength")
            If wasVisible Then
                SetSendFocus(False)
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the page to record the current highlight count, but only while the search panel is
    ''' open.
    ''' </summary>
    Private Sub SetPrevHighlightsLength()
        Try
            If Not pnlSearch.Visible Then Exit Sub
            webChat.Document.InvokeScript("setprevhighlightslength")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Clearing the Tag and _nextFind means the next Enter starts a fresh backward search.
    ''' </summary>
    Private Sub ClearHighlightText(Optional ByVal isSuspand As Boolean = False)
        Try
            If Me.IsDisposed Then Exit Sub
            txtSearchLog.Tag = Nothing
            _nextFind = False
            webChat.Document.InvokeScript("unhighlight")
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the panel with the given text, searches forward once and puts focus in the box so
    ''' Enter continues the search.
    ''' </summary>
    Public Sub SearchText(ByVal text As String)
        Try
            pnlSearch.Visible = True
            txtSearchLog.Text = text
            FindNext(txtSearchLog.Text)
            txtSearchLog.Focus()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub lblSearchDown_Click(sender As Object, e As EventArgs) Handles lblSearchDown.Click
        Try
            FindNext(txtSearchLog.Text)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub lblSearchUp_Click(sender As Object, e As EventArgs) Handles lblSearchUp.Click
        Try
            FindPrevious(txtSearchLog.Text)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub pnlViewLog_Click(sender As Object, e As EventArgs) Handles pnlViewLog.Click
        Try
            ' Only acts when the page still shows the chat background colour and DEFAULTVIEW is
            ' on. It then activates this chat's tab and turns the page white.
            If webChat.Document.BackColor = _chatBackColor AndAlso Modcommon.DEFAULTVIEW Then
                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString, False, False)
                ChangeBackgroundforChat(Color.White)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Status Message Alert"
    ''' <summary>
    ''' Appends a status line for the other user under a date header, then brings the chat window
    ''' forward. The name and personal message are HTML-encoded. The personal message is added only
    ''' when it is not empty, giving for example "Ann's Status: (Away) - At lunch" instead of "Ann's
    ''' Status: Away".
    ''' </summary>
    Public Sub AlertOnStatusMessage(ByVal xArg As ExtendsChatArgs)
        Try
            Dim Id As String = GetUniqueAlphaNumericID()
            DisplayDateHeader(xArg.Key, Now(), False, False)
            If Not xArg.ToUser.PersonalMessage.Equals("") Then
                AppendHtml(xArg.Key, "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span id=""c_" & Id & """  class=""msg_alertstatus"">" & System.Net.WebUtility.HtmlEncode(xArg.ToUser.Name) & "'s Status: (" & ChangeLanguageForText(ToFullString(xArg.ToUser.UserStatus)) & ") - " & System.Net.WebUtility.HtmlEncode(xArg.ToUser.PersonalMessage) & "</span></div><div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(Now()) & "</div></div><br /><br />", "")
            Else
                AppendHtml(xArg.Key, "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span id=""c_" & Id & """  class=""msg_alertstatus"">" & System.Net.WebUtility.HtmlEncode(xArg.ToUser.Name) & "'s Status: " & ChangeLanguageForText(ToFullString(xArg.ToUser.UserStatus)) & "</span></div><div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(Now()) & "</div></div><br /><br />", "")
            End If
            ActivateMyWindow(xArg)

        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region
#Region "Display Notification Message"
    ''' <summary>
    ''' A date header is written first so the notification falls under the current day's heading.
    ''' </summary>
    Public Sub DisplayNotificationMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As String)
        Try
            DisplayDateHeader(xArg.Key, Now(), False, False)
            AppendHtml(xArg.Key, ICHAT_DESIGN.GetNotificationMessage("", msg, Now), "")
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region
#Region "Global_Variable"

#End Region
    ''' <summary>The page's background (white again once the highlighted chat was clicked).</summary>
    Private Sub ChangeBackgroundforChat(clr As Color)
        Try
            ' Skips when the browser is disposed or no document is loaded yet.
            If IsWebBrowserDisposed(True) OrElse webChat.Document Is Nothing Then Exit Sub
            webChat.Document.BackColor = clr
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Shift+Enter in the search box: the chat's log window.</summary>
    Private Sub ViewLog_click()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ' The current search box text is passed along with the chat's args and name.
            Actions.OpenViewLogForm(xArg, xArg.Name, txtSearchLog.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scrolled to the top (or a search that needs more): the previous page of the chat's log is
    ''' loaded above the shown messages.
    ''' </summary>
    Private Function WebChat_OnScroll(xArg As ExtendsChatArgs, Optional isFromSearch As Boolean = False) As Boolean
        ' Returns False only for a missing xArg or an error. It returns True even when the scroll
        ' position keeps anything from loading.
        Try
            If xArg Is Nothing Then Return False
            ' Loading runs only at scroll top 0 or when a search asks for it. It continues from
            ' the chat's HistoryFromDate and HistoryFirstMessageID.
            If ICHAT_TABS.GetBodyScrollTop(Me, xArg) = 0 OrElse isFromSearch Then
                LoadSmoothChatLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, False, isFromSearch, False)
            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

End Class
