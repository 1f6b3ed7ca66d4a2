' Runs the status strip and keyboard handling of a chat window. SetChatStatus is the one routine
' that docks and styles lblChatStatus. ShowChatStatus builds typing text and StartChatStateTimer
' then keeps it up, while HideChatStatus takes it and its companion labels down again. The Obo
' stop label is created lazily, painted by hand, and sends a stop request to the "Obo" plugin when
' clicked. The search panel keeps _nextFind, _isTextSearch and _roomMessageLoadCount between
' keystrokes, and the embedded page is driven through InvokeScript. Status and notification lines
' are appended to the chat as HTML.
Imports System.Threading
Imports System.ComponentModel
Imports OM.Packet
Imports OM.Plugin
Imports OM.OMDB
Imports OM.Common
Imports System.Data.SqlClient
Imports OM.Packet.protocol.client
Imports System.Drawing

Partial Public Class ChatMaster
    Inherits Details


#Region "Chat Status"

    ''' <summary>
    ''' Shows status in lblChatStatus, or does nothing while a calling or spellcheck message is
    ''' already shown, so those messages cannot be overwritten. Text holding the translated
    ''' "Calling" or "Processing" word also rebuilds the row of docked labels in
    ''' pnlChatToolContainer and stops the chat-state timer, so that status stays up until
    ''' HideChatStatus clears it.
    ''' </summary>
    Private Sub SetChatStatus(status As String)

        Try

            If ContainsCallingMessage() Then Exit Sub
            If ContainsSpellcheckMessage() Then Exit Sub

            Dim CallMessage As String = Modcommon.ChangeLanguageForText("Calling")
            Dim ProcessingText As String = Modcommon.ChangeLanguageForText("Processing")

            ' The default layout fills the panel and keeps a 20px right pad; the two branches
            ' below override it to a fixed 66x21 label docked left.
            lblChatStatus.Visible = True
            lblChatStatus.AutoSize = False
            lblChatStatus.TextAlign = ContentAlignment.MiddleLeft
            lblChatStatus.Padding = New System.Windows.Forms.Padding(0, 0, 20, 0)
            lblChatStatus.Dock = DockStyle.Fill

            lblChatStatus.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            lblChatStatus.ForeColor = Color.FromArgb(161, 161, 161)
            lblChatStatus.Text = status

            ToolTip1.SetToolTip(lblChatStatus, status)

            ' Each label is removed and then added, so its position in the collection is known.
            ' With Left docking, the control added last is laid out first and sits leftmost.
            ' Adding lblChatStatus last here gives the order: status, then Cancel.
            If status.Contains(CallMessage) Then
                lblChatStatus.Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
                pnlChatToolContainer.Controls.Remove(lblChatStatus)
                pnlChatToolContainer.Controls.Remove(lblCallCancel)
                pnlChatToolContainer.Controls.Add(lblCallCancel)

                lblChatStatus.Dock = DockStyle.Left
                lblChatStatus.Size = New Size(66, 21)

                lblCallCancel.Text = Modcommon.ChangeLanguageForText("Cancel")
                lblCallCancel.Visible = True
                lblCallCancel.AutoSize = False
                lblCallCancel.Dock = DockStyle.Left
                lblCallCancel.Size = New Size(60, 21)
                lblCallCancel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                If Template.IS_DARK_THEME Then
                    lblCallCancel.ForeColor = ToColor("#318CE8")
                Else
                    lblCallCancel.ForeColor = Color.Blue
                End If

                StopChatStateTimer(False)
                pnlChatToolContainer.Controls.Add(lblChatStatus)

            End If

            ' The same reordering is used here. lblOboStop is added before lblspellcheck, and
            ' lblChatStatus is added last, so the row reads: status, lblspellcheck, stop button.
            ' EnsureOboStopLabel must run first because lblOboStop can still be Nothing.
            If status.Contains(ProcessingText) Then
                lblChatStatus.Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
                pnlChatToolContainer.Controls.Remove(lblChatStatus)
                pnlChatToolContainer.Controls.Remove(lblspellcheck)

                EnsureOboStopLabel()
                pnlChatToolContainer.Controls.Remove(lblOboStop)
                pnlChatToolContainer.Controls.Add(lblOboStop)
                pnlChatToolContainer.Controls.Add(lblspellcheck)

                lblChatStatus.Dock = DockStyle.Left
                lblChatStatus.Size = New Size(66, 21)

                lblspellcheck.Visible = True
                lblspellcheck.AutoSize = False
                lblOboStop.Visible = True

                StopChatStateTimer(False)
                pnlChatToolContainer.Controls.Add(lblChatStatus)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the typing line for a participant. Typing events merge names into the text the label
    ''' already shows. Any other message type replaces the text with a single-name line. The method
    ''' returns early while _notificationTimer runs or while a calling or spellcheck message is
    ''' shown.
    ''' </summary>
    Private Sub ShowChatStatus(xArg As ExtendsChatArgs, displayName As String, mType As protocol.client.MessageType, Optional isTypingFromMobile As Boolean = False)

        Try

            If Not _notificationTimer Is Nothing AndAlso _notificationTimer.Enabled Then Exit Sub
            If ContainsCallingMessage() Then Exit Sub
            If ContainsSpellcheckMessage() Then Exit Sub

            ' Send and Receive first clear a visible status. lblChatStatus.Text is then empty when
            ' read on the next line.
            If (mType = protocol.client.MessageType.Receive OrElse mType = protocol.client.MessageType.Send) Then
                If lblChatStatus.Visible Then
                    HideChatStatus(True)
                End If
            End If

            Dim buildstatus As String = lblChatStatus.Text
            Dim mobilelabel As String = String.Empty
            If isTypingFromMobile Then
                mobilelabel = " " & Modcommon.ChangeLanguageForText("(on Mobile)")
            End If

            ' The trailing "is/are typing message" phrase is stripped to leave the comma list of
            ' names. Each name is wrapped in ", x," so that only a whole name matches. For
            ' example, with the label "Alice is typing message" and displayName "Bob", the list is
            ' "Alice" and ", Alice," lacks ", Bob,", so the result is "Alice, Bob are typing
            ' message". A second event from Bob finds ", Bob," and exits without refreshing.
            If (mType = protocol.client.MessageType.Typing) Then
                buildstatus = buildstatus.Replace(" " & Modcommon.ChangeLanguageForText("is typing message"), "").Replace(" " & Modcommon.ChangeLanguageForText("are typing message"), "")
                If Not [String].Format(", {0},", buildstatus).Contains([String].Format(", {0},", displayName)) AndAlso Not [String].Format(", {0},", buildstatus).Contains([String].Format(", {0},", displayName & mobilelabel)) Then
                    ' Any non-empty remaining list takes the plural form. An empty list starts a
                    ' fresh singular "X is typing message".
                    If Not String.IsNullOrEmpty(buildstatus) AndAlso buildstatus.Split(","c).Count > 0 Then
                        buildstatus = String.Format("{0}, {1} {2}", buildstatus, displayName & mobilelabel, Modcommon.ChangeLanguageForText("are typing message"))
                    Else
                        buildstatus = String.Format("{0} {1}", displayName & mobilelabel, Modcommon.ChangeLanguageForText("is typing message"))
                    End If

                Else
                    Exit Sub
                End If
            Else
                buildstatus = [String].Format("{0} {1}", displayName & mobilelabel, Modcommon.ChangeLanguageForText("is typing message"))

            End If

            SetChatStatus(buildstatus)
            ' The showing interval is reset to 0 together with restarting the chat-state timer, so
            ' each update is timed from now. The same event is also mirrored into the recent-chats
            ' list.
            _chatStatusShowingInterval = 0
            ShowTypingmsginRecentTab(xArg, displayName, mType, isTypingFromMobile, False)
            StartChatStateTimer()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the typing indicator of the current CHAT_KEY in the recent list. The RecentInfo flags
    ''' are reset, the stored typing message is deleted, and that row is redrawn. Nothing changes
    ''' when no typing message is stored for the key.
    ''' </summary>
    Private Sub HideTypingstatus()
        Try

            If CollectionHelper.CheckTypingMsgExists(Modcommon.CHAT_KEY) Then
                Dim xRecentInfo As RecentInfo = RecentCollection.GetRecent(Modcommon.CHAT_KEY)
                If Not xRecentInfo Is Nothing Then
                    xRecentInfo.istyping = False
                    xRecentInfo.TypingInterval = 0
                    CollectionHelper.DeleteTypingMsg(Modcommon.CHAT_KEY)
                    xRecentInfo.typingmsg = ""
                    frmUsers.UpdateCellValue(Modcommon.CHAT_KEY)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Clears the status label and takes down whichever companion label is showing. The recent-list
    ''' typing text is cleared only when the Recent tab is selected, the filter grid is hidden and
    ''' some typing message exists. With checkCallingMessage set, a calling message is left in
    ''' place.
    ''' </summary>
    Private Sub HideChatStatus(Optional checkCallingMessage As Boolean = False)

        Try

            If RECENT_TAB_SELECTED AndAlso Not frmUsers.dgvFilterUsers.Visible AndAlso CollectionHelper.GetTypingMsgCount() > 0 Then
                HideTypingstatus()
            End If
            Dim xExtendsArg = GetExtendsArg()

            If checkCallingMessage AndAlso ContainsCallingMessage() Then Exit Sub
            ' Text and tooltip are cleared even when the label is already hidden. Control removal
            ' below happens only for a visible label.
            lblChatStatus.Text = String.Empty

            ToolTip1.SetToolTip(lblChatStatus, String.Empty)
            If Not lblChatStatus.Visible Then Exit Sub
            lblChatStatus.Visible = False
            If (Not lblOboStop Is Nothing) AndAlso lblOboStop.Visible Then
                lblOboStop.Visible = False
                pnlChatToolContainer.Controls.Remove(lblOboStop)
            End If
            ' Cancel and spellcheck are handled as alternatives. Hiding Cancel also clears
            ' CallingMessage on the chat's args, so later ContainsCallingMessage checks can let
            ' other statuses through.
            If lblCallCancel.Visible Then
                lblCallCancel.Visible = False
                If Not xExtendsArg Is Nothing Then
                    xExtendsArg.CallingMessage = ""
                End If
                pnlChatToolContainer.Controls.Remove(lblCallCancel)
            ElseIf lblspellcheck.Visible Then
                lblspellcheck.Visible = False
                pnlChatToolContainer.Controls.Remove(lblspellcheck)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Creates lblOboStop at most once. Later calls exit at the Nothing check, so the Paint and
    ''' Click handlers are never attached twice. The label starts hidden and is not placed in the
    ''' panel here; SetChatStatus adds it.
    ''' </summary>
    Private Sub EnsureOboStopLabel()

        Try

            If Not lblOboStop Is Nothing Then Exit Sub
            lblOboStop = New Label() With {
                .Name = "lblOboStop",
                .Dock = DockStyle.Left,
                .Size = New Size(22, 21),
                .Cursor = Cursors.Hand,
                .BackColor = Color.Transparent,
                .Visible = False
            }
            AddHandler lblOboStop.Paint, AddressOf OboStop_Paint
            AddHandler lblOboStop.Click, AddressOf OboStop_Click
            ToolTip1.SetToolTip(lblOboStop, Modcommon.ChangeLanguageForText("Stop"))

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Draws a rounded red square centred in the label, lighter in the dark theme. With the 22x21
    ''' size from EnsureOboStopLabel, boxX = (22-11)\2 = 5 and boxY = (21-11)\2 = 5, both by integer
    ''' division.
    ''' </summary>
    Private Sub OboStop_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)

        Try

            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            Dim boxSize As Integer = 11
            Dim boxX As Integer = (lblOboStop.Width - boxSize) \ 2
            Dim boxY As Integer = (lblOboStop.Height - boxSize) \ 2
            Dim boxRect As New Rectangle(boxX, boxY, boxSize, boxSize)
            Dim radius As Integer = 3
            Using stopPath As New System.Drawing.Drawing2D.GraphicsPath()
                ' The four 90-degree arcs of diameter radius*2 = 6 go clockwise from the top-left
                ' corner. CloseFigure joins them with straight edges into a rounded rectangle.
                stopPath.AddArc(boxRect.X, boxRect.Y, radius * 2, radius * 2, 180.0F, 90.0F)
                stopPath.AddArc(boxRect.Right - radius * 2, boxRect.Y, radius * 2, radius * 2, 270.0F, 90.0F)
                stopPath.AddArc(boxRect.Right - radius * 2, boxRect.Bottom - radius * 2, radius * 2, radius * 2, 0.0F, 90.0F)
                stopPath.AddArc(boxRect.X, boxRect.Bottom - radius * 2, radius * 2, radius * 2, 90.0F, 90.0F)
                stopPath.CloseFigure()
                Dim fillColor As Color = If(Template.IS_DARK_THEME, ToColor("#FF6B6B"), ToColor("#D32F2F"))
                Using fillBrush As New SolidBrush(fillColor)
                    e.Graphics.FillPath(fillBrush, stopPath)
                End Using
            End Using

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub OboStop_Click(sender As Object, e As System.EventArgs)
        StopOboReply()
    End Sub

    ''' <summary>
    ''' Cancels an Obo reply in progress. IsOboProcessing and the chat's stored SendBox text are
    ''' cleared, a message carrying chatkey and oboreplystop=1 goes to the "Obo" plugin, and the
    ''' status row is hidden. The False argument means a calling message is not protected here.
    ''' </summary>
    Public Sub StopOboReply()

        Try

            Dim xExtendsArg = GetExtendsArg()
            If Not xExtendsArg Is Nothing Then
                xExtendsArg.IsOboProcessing = False
                xExtendsArg.SendBox = String.Empty
            End If

            Dim xMessage As New protocol.client.Message()
            xMessage.SetAttribute("chatkey", Modcommon.CHAT_KEY)
            xMessage.SetAttribute("oboreplystop", "1")
            xMessage.SetAttribute("plugin_id", "")
            PluginServices.SendMessageToPlugin("Obo", xMessage)
            HideChatStatus(False)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Copy items are always shown, while paste in the send box follows DISALLOW_PASTE.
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
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows "Improve Reply" only when the Obo plugin is enabled and the send box holds
    ''' non-whitespace text. With shortcut set, the item is clicked directly. showAIBOTMenu follows
    ''' only the plugin check, not the text check.
    ''' </summary>
    Private Sub EnableAIBOTMenu(Optional shortcut As Boolean = False)

        Try

            Dim showAIBOTMenu As Boolean = False
            If PluginServices.IsOboPluginEnabled() Then
                mnuAIBot.Visible = True
                showAIBOTMenu = True
                If Not String.IsNullOrWhiteSpace(txtSend.Text) Then
                    mnuAIBot.Text = Modcommon.ChangeLanguageForText("Improve Reply")
                Else
                    mnuAIBot.Visible = False
                End If
            Else
                mnuAIBot.Visible = False
            End If

            If shortcut Then
                If showAIBOTMenu Then
                    mnuAIBot.PerformClick()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copy, cut and delete in the send-box menu are enabled only when txtSend has text.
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
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Maps the standard key codes 113..123 (Keys.F2..Keys.F12) to "F2".."F12" for preset lookups.
    ''' Any other code leaves the result as Nothing.
    ''' </summary>
    Private Function BuildFunctionKey(pkeycode As Integer) As String
        Select Case pkeycode
            Case 113
                BuildFunctionKey = "F2"
            Case 114
                BuildFunctionKey = "F3"
            Case 115
                BuildFunctionKey = "F4"
            Case 116
                BuildFunctionKey = "F5"
            Case 117
                BuildFunctionKey = "F6"
            Case 118
                BuildFunctionKey = "F7"
            Case 119
                BuildFunctionKey = "F8"
            Case 120
                BuildFunctionKey = "F9"
            Case 121
                BuildFunctionKey = "F10"
            Case 122
                BuildFunctionKey = "F11"
            Case 123
                BuildFunctionKey = "F12"
        End Select
    End Function

    ''' <summary>
    ''' Drops the chat from auto-close tracking before the tab closes; escape is passed straight
    ''' through to the tab container.
    ''' </summary>
    Public Sub CloseChat(xArg As ExtendsChatArgs, Optional escape As Boolean = False)
        AutoCloseChatHelper.RemoveChat(xArg.Key)
        ICHAT_TABS.CloseChat(Me, xArg, escape)
    End Sub

    Private Sub pnlSearch_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlSearch.Paint
        Try

            Using borderPen As New Pen(ColorTranslator.FromHtml("#e0e0e0"))
                ' Width and height are reduced by 1 so that the 1px pen's right and bottom edges
                ' fall inside the client area and are visible.
                Dim rect1 = New Rectangle(Me.pnlSearch.ClientRectangle.X, Me.pnlSearch.ClientRectangle.Y, Me.pnlSearch.ClientRectangle.Width - 1, Me.pnlSearch.ClientRectangle.Height - 1)
                e.Graphics.DrawRectangle(borderPen, rect1)
            End Using

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keyboard shortcuts for the chat view. Branches are tried in order: Ctrl+Shift+A in a group
    ''' chat, Ctrl+Shift+I, then Ctrl without Alt, then Alt, then Shift, then no modifier. For
    ''' example, Ctrl+Shift+A outside a group chat fails the first test and reaches Case Keys.A,
    ''' which selects all.
    ''' </summary>
    Private Sub webChat_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webChat.PreviewKeyDown
        Try

            Dim xExtendsArg = GetExtendsArg()

            If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.A AndAlso (Not e.Alt) AndAlso (Not xExtendsArg Is Nothing) AndAlso xExtendsArg.IsGroupChat Then
                ChooseUsers()
            ElseIf e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.I Then
                EnableAIBOTMenu(True)
            ElseIf e.Control AndAlso (Not e.Alt) Then
                ' Select Case takes the first matching case, so the named letters, and F4 before
                ' the F2..F12 range, win over the preset cases below. For example, Ctrl+F4 closes
                ' the chat, while Ctrl+B reaches the A..Z case and sends preset "Ctrl+B", since
                ' Keys.B is 66 and Chr(66) is "B". Ctrl+Shift+S matches Case Keys.S but fails its
                ' inner test, so nothing happens.
                Select Case e.KeyCode
                    Case Keys.M
                        frmMain.ChangeMailListTab()
                    Case Keys.P
                        frmMain.ChangeReportListTab()
                    Case Keys.R
                        frmMain.ChangeReminderListTab()
                    Case Keys.D
                        frmMain.ChangeDeskListTab()
                    Case Keys.E
                        frmMain.ChangeDriveListTab()
                    Case Keys.W
                        frmMain.ChangeWallListTab()
                    Case Keys.T
                        frmMain.ChangeTaskListTab()
                    Case Keys.N
                        frmMain.ChangeNotesListTab()
                    Case Keys.F4
                        CloseChat(xExtendsArg)
                    Case Keys.A
                        webChat.Document.ExecCommand("SelectAll", False, Nothing)
                    Case Keys.C
                        If xExtendsArg.IsEnabledSelecteMessages Then
                            CopyMultiSelectedMessage(xExtendsArg)
                        Else
                            CopyReceive()
                        End If
                    Case Keys.U
                        frmMain.ShowUserList()
                    Case Keys.F
                        SearchChat(True)
                    Case Keys.S
                        If Not FILE_BLOCK AndAlso (Not e.Alt) AndAlso (Not e.Shift) Then
                            ScreenClipper(_sendKey.Bare, False)
                        End If
                    Case Keys.F2 To Keys.F12
                        SendPresetMessage("Ctrl+" & BuildFunctionKey(e.KeyCode))
                    Case Keys.A To Keys.Z
                        SendPresetMessage("Ctrl+" & Chr(e.KeyCode))
                End Select
            ElseIf e.Alt = True Then
                Select Case e.KeyCode
                    Case Keys.Back
                        SendPresetMessage("Alt+Bksp")
                    Case Keys.None
                        CloseChat(xExtendsArg)
                    Case Keys.F4
                        CloseChat(xExtendsArg)
                End Select
            ElseIf e.Shift = True Then
                Select Case e.KeyCode
                    Case Keys.F2 To Keys.F12
                        SendPresetMessage("Shift+" & BuildFunctionKey(e.KeyCode))
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.F2 To Keys.F12
                        SendPresetMessage(BuildFunctionKey(e.KeyCode))
                    Case Keys.Escape
                        CloseSearchPanel()
                End Select
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region "Search Panel"

    ''' <summary>
    ''' Clears the literal placeholder "Search" on focus; any other text is kept.
    ''' </summary>
    Private Sub txtSearchLog_GotFocus(sender As Object, e As System.EventArgs) Handles txtSearchLog.GotFocus
        If (txtSearchLog.Text = "Search") Then txtSearchLog.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Handles Enter in the search box as a find step. _nextFind holds the current direction: True
    ''' searches forward first, False searches backward first. The room message load counter is
    ''' reset on every key.
    ''' </summary>
    Private Sub txtSearchLog_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSearchLog.KeyDown
        Try
            Dim xExtendsArg = GetExtendsArg()
            _roomMessageLoadCount = 0
            ' Shift+Enter opens the log and then still falls through to the Enter branch below,
            ' because the checks are independent Ifs.
            If e.Shift AndAlso e.KeyCode = Keys.Enter Then
                ViewLog_click()
            End If

            If e.Alt AndAlso e.KeyCode = Keys.F4 Then
                CloseChat(xExtendsArg)
            End If

            If e.Control AndAlso e.KeyCode = Keys.F4 AndAlso (Not e.Alt) Then
                CloseChat(xExtendsArg)
            End If

            If e.KeyCode = Keys.Enter Then
                ' When a forward search finds nothing but a backward one does, the direction flips
                ' to backward for the next Enter.
                If _nextFind Then
                    If Not FindNext(txtSearchLog.Text) Then
                        If FindPrevious(txtSearchLog.Text) Then
                            FindPrevious(txtSearchLog.Text)
                            _nextFind = False
                        End If
                    End If
                ElseIf Not _nextFind Then
                    ' When nothing is found backward, chat rooms load more history through
                    ' WebChat_OnScroll with _isTextSearch set. Group chats and one-to-one chats
                    ' whose history type is in the listed ranges search forward instead. A hit
                    ' there switches to forward mode, and a miss turns the text OrangeRed. Other
                    ' one-to-one history types also load through scrolling.
                    If Not FindPrevious(txtSearchLog.Text) Then

                        If xExtendsArg.IsChatRoom Then
                            _isTextSearch = True
                            WebChat_OnScroll(xExtendsArg, True)
                        ElseIf xExtendsArg.IsGroupChat Then
                            If Not FindNext(txtSearchLog.Text) Then
                                txtSearchLog.ForeColor = Color.OrangeRed
                            Else
                                FindNext(txtSearchLog.Text)
                                _nextFind = True
                            End If
                        Else
                            Select Case xExtendsArg.ChatHistoryType
                                Case ChatHistoryType.last7days, ChatHistoryType.last1month, ChatHistoryType.last3months, ChatHistoryType.all
                                    If Not FindNext(txtSearchLog.Text) Then
                                        txtSearchLog.ForeColor = Color.OrangeRed
                                    Else
                                        FindNext(txtSearchLog.Text)
                                        _nextFind = True
                                    End If
                                Case Else
                                    _isTextSearch = True
                                    WebChat_OnScroll(xExtendsArg, True)
                            End Select
                        End If
                    End If
                End If

                ' The OrangeRed colour serves as the not-found flag. A miss starts the
                ' search-status timer, and a hit tells the page script to update for the scroll.
                ' SuppressKeyPress keeps Enter from reaching the text box.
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
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Resets all search state and hides the panel. Visibility is read before hiding, so focus
    ''' returns to the send box only when the panel was actually open. SearchStatusTimerElapsed is
    ''' called directly instead of waiting for the timer.
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try
            If Me.IsDisposed Then Exit Sub
            txtSearchLog.Text = String.Empty
            Dim visibility = pnlSearch.Visible
            pnlSearch.Visible = False
            _isTextSearch = False
            _roomMessageLoadCount = 0
            HideSearchForAdminOnlyChat(_sendKey.Bare, True, True)
            ClearHighlightText()
            SearchStatusTimerElapsed()
            webChat.Document.InvokeScript("resetprevhighlightslength")
            If visibility Then
                SetSendFocus(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The page script is called only while the search panel is open.
    ''' </summary>
    Private Sub SetPrevHighlightsLength()
        Try
            If Not pnlSearch.Visible Then Exit Sub
            webChat.Document.InvokeScript("setprevhighlightslength")
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Clears the search box Tag and resets _nextFind to False, so the next Enter searches backward
    ''' first. The page highlights are removed; isSuspand does not change this path.
    ''' </summary>
    Private Sub ClearHighlightText(Optional isSuspand As Boolean = False)
        Try
            If Me.IsDisposed Then Exit Sub
            txtSearchLog.Tag = Nothing
            _nextFind = False
            webChat.Document.InvokeScript("unhighlight")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the search panel with given text, runs one forward search and focuses the box for
    ''' further Enter presses.
    ''' </summary>
    Public Sub SearchText(text As String)
        Try
            pnlSearch.Visible = True
            txtSearchLog.Text = text
            Me.FindNext(txtSearchLog.Text)
            txtSearchLog.Focus()
        Catch

        End Try
    End Sub

    Private Sub lblSearchDown_Click(sender As Object, e As System.EventArgs) Handles lblSearchDown.Click
        Try
            Me.FindNext(txtSearchLog.Text)
        Catch
        End Try
    End Sub

    Private Sub lblSearchUp_Click(sender As Object, e As System.EventArgs) Handles lblSearchUp.Click
        Try
            Me.FindPrevious(txtSearchLog.Text)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs only while the document background equals _chatBackColor in the default view. After the
    ''' background becomes white, later clicks do nothing unless _chatBackColor is itself white.
    ''' </summary>
    Private Sub pnlViewLog_Click(sender As Object, e As System.EventArgs) Handles pnlViewLog.Click
        Try
            If webChat.Document.BackColor = _chatBackColor AndAlso DEFAULTVIEW Then
                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString, False, False)
                ChangeBackgroundforChat(Color.White)
            End If
        Catch
        End Try
    End Sub

#End Region


#Region "Display Notification"

    ''' <summary>
    ''' Appends a status line under a date header for now. The user name and personal message are
    ''' HTML-encoded, while the status enum name passes through ToFullString and translation. A
    ''' personal message adds "(status) - message", and an empty one shows only the status. The span
    ''' id uses a new unique ID so each line stays distinct.
    ''' </summary>
    Public Sub AlertOnStatusMessage(xArg As ExtendsChatArgs)
        Try
            Dim PerformanceTime = Func.GetUniqueAlphaNumericID()
            DisplayDateHeader(xArg.Key, Now, False, False)
            If Not xArg.ToUser.PersonalMessage.Equals("") Then
                AppendHtml(xArg.Key, "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span id=""c_" & PerformanceTime & """  class=""msg_alertstatus"">" + System.Net.WebUtility.HtmlEncode(xArg.ToUser.Name) + "'s Status: (" + Modcommon.ChangeLanguageForText(ToFullString(CType(xArg.ToUser.UserStatus, [Enum]))) + ") - " + System.Net.WebUtility.HtmlEncode(xArg.ToUser.PersonalMessage) + "</span></div>" & "<div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(Now) & "</div></div><br /><br />", "")
            Else
                AppendHtml(xArg.Key, "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span id=""c_" & PerformanceTime & """  class=""msg_alertstatus"">" + System.Net.WebUtility.HtmlEncode(xArg.ToUser.Name) + "'s Status: " + Modcommon.ChangeLanguageForText(ToFullString(CType(xArg.ToUser.UserStatus, [Enum]))) + "</span></div>" & "<div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(Now) & "</div></div><br /><br />", "")
            End If

            ActivateMyWindow(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The date header is written before the notification, so the notification falls under today's
    ''' header.
    ''' </summary>
    Public Sub DisplayNotificationMessage(xArg As ExtendsChatArgs, msg As String)
        Try
            DisplayDateHeader(xArg.Key, Now, False, False)
            AppendHtml(xArg.Key, ICHAT_DESIGN.GetNotificationMessage(String.Empty, msg, Now), "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
