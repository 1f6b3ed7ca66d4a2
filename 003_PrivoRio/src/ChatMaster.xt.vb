' Backs a chat window plugin form. It lays out the panels on resize, sends or inserts preset
' messages, and records microphone audio to a WAV file that is encoded to MP3 and sent. It also
' toggles the history search panel, hides the extra tool icons, saves the window's geometry to
' settings and answers whether a chat is active or has unread messages. AudioRec_click,
' WaveIn_DataAvailable and WaveIn_RecordingStopped share the waveIn, waveWriter, Filez and
' outputMp3File fields: the click starts the device, each buffer is written to the WAV file, and
' stopping raises RecordingStopped, which does the cleanup and the encoding. ChatPanel.Tag carries
' "Max", "Min" or empty between resize events, so a restore can tell which state it came from.
Imports System.IO
Imports NAudio.Wave
Imports NAudio.MediaFoundation
Imports OM.Packet
Imports OM.Common
Imports OM.OMDB.DTO

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Other Declarations"

#End Region

#Region "Events"
    Private Sub ChatMaster_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' The send panel may take up to a third of the form: with Height 600 the limit is 200,
            ' and a taller send panel puts the splitter back at 90.
            Dim maxheight As Int16 = Me.Height / 3
            Dim sendheight As Int16 = pnlSendContainer.Height
            If (SplitterEX1.Location.Y < 0 AndAlso sendheight > 100) OrElse sendheight > maxheight Then
                SplitterEX1.SplitPosition = 90
            End If
            ' The scroll position is only restored when there is chat state and the blinking arrow
            ' is not showing.
            If xArg Is Nothing Then
            ElseIf Not xArg.IsBlinkingArrow Then
                SetScrollPosition(xArg)
            End If
            SetMaxSize()
            SetSearchStatusLocation()
            If WindowState = FormWindowState.Maximized Then
                ' "Max" is kept while the window is minimized (see the Minimized branch below), so
                ' restoring from a minimized maximized window is not treated like restoring from
                ' "Min".
                ChatPanel.Tag = "Max"
                Try
                    ' MoveScroll runs only once the chat has been shown (set in ChatMaster_Shown)
                    ' and loading has finished.
                    If Not xArg Is Nothing AndAlso _loaded AndAlso xArg.chatshown AndAlso Not xArg.IsBlinkingArrow Then
                        MoveScroll(xArg)
                    End If
                Catch ex As Exception

                End Try
            ElseIf WindowState = FormWindowState.Normal Then
                If Not xArg Is Nothing Then
                    ' A restore from a plain minimize, with chat at the bottom enabled, closes the
                    ' bottom chat forms.
                    If xArg.chatshown AndAlso ChatPanel.Tag = "Min" AndAlso CHAT_BOTTOM Then
                        CloseChatBottomForms()
                    End If
                    Try
                        If _loaded AndAlso xArg.chatshown AndAlso Not xArg.IsBlinkingArrow Then
                            MoveScroll(xArg)
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' Cleared after a restore, so the next minimize records "Min" again.
                ChatPanel.Tag = String.Empty
                ChatPanel.Invalidate()
            ElseIf WindowState = FormWindowState.Minimized Then
                If ChatPanel.Tag <> "Max" Then
                    ChatPanel.Tag = "Min"
                End If
            End If

            Try
                If VIDEOCALL Then
                    If xArg.vpnl Is Nothing Then Exit Sub
                    ' Centres a 200-pixel-wide area with equal side padding: a Width of 800 gives
                    ' (800 - 200) / 2 = 300 on each side. Errors here are swallowed by the inner
                    ' Try and are not logged.
                    xArg.vpnl.Padding = New Padding(CInt(Me.Width - 200) / 2, 5, CInt(Me.Width - 200) / 2, 5)
                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Functions/Methods"

#Region "Send Preset Messages"
    ''' <summary>
    ''' Looks the preset up by its shortcut key and returns False when none exists. A preset whose
    ''' InstantSend is exactly "Yes" (case-sensitive) is sent at once; any other is appended to the
    ''' send box. Also returns False for an instant preset while the send box is read-only, and when
    ''' an exception is caught.
    ''' </summary>
    Public Function SendPresetMessage(shortcutkey As String) As Boolean
        Try
            Dim preset As PresetMessage = GetPresetMessage(shortcutkey)
            If preset Is Nothing Then Return False
            If Not String.IsNullOrEmpty(preset.InstantSend) AndAlso preset.InstantSend.Equals("Yes") Then
                If txtSend.ReadOnly Then Return False
                ' The typed draft is put back after Send and the caret moved to its end, so the
                ' box holds what it held before the preset went out.
                Dim currentTypedMsg = txtSend.Text
                Send(preset.PresetMsg, "", False)
                txtSend.Text = currentTypedMsg
                txtSend.SelectionStart = txtSend.Text.Length
            Else
                If Not txtSend.ReadOnly Then
                    txtSend.AppendText(preset.PresetMsg)
                End If
                SetSendFocus()
            End If
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the menu from scratch each time: one item per preset, a separator only when at
    ''' least one preset exists, then the settings entry last. When the list is Nothing the method
    ''' exits early, leaving the menu empty without even the settings entry.
    ''' </summary>
    Private Sub ShowPresetMsgInMenu()
        Try
            mnuPresetMessages.DropDownItems.Clear()
            Dim lst = GetPresetMessages()
            If lst Is Nothing Then Exit Sub
            For Each item In lst
                mnuPresetMessages.DropDownItems.Add(New DynamicToolStripMenuItem(item.ShortcutKey, item.PresetMsg, item.InstantSend, AddressOf PresetMsg_click))
            Next
            If mnuPresetMessages.DropDownItems.Count > 0 Then
                mnuPresetMessages.DropDownItems.Add(New ToolStripSeparator())
            End If
            mnuPresetMessages.DropDownItems.Add(New DynamicToolStripMenuItem("", ChangeLanguageForText("Preset Settings"), "", AddressOf Settings_click))
        Catch ex As Exception
            LogData("ShowPresetMsgInMenu", ex)
        End Try
    End Sub
#End Region

#End Region

#Region "Audio Record Functions/Methods"
    Private Function GetAudioFileName() As String
        Dim FileName As String
        Try
            ' The name holds year, month and day. HH is the 24-hour clock, so 2:05:09 PM
            ' gives "140509".
            FileName = "Audio_" + Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "_" + Now.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture).Replace(":", "") + ".wav"
        Catch ex As Exception
            LogData("GetAudioFileName", ex)
        End Try
        ' When formatting fails, FileName was never assigned and Nothing is returned.
        Return FileName
    End Function

    ''' <summary>
    ''' Walks the recorded bytes two at a time, since each sample is a 16-bit little-endian value
    ''' (see the format set in AudioRec_click). Multiplying by 1.0 and clamping keeps each sample
    ''' within Short range before it is written back.
    ''' </summary>
    Private Sub WaveIn_DataAvailable(sender As Object, e As WaveInEventArgs)
        Try
            For i As Integer = 0 To e.BytesRecorded - 1 Step 2
                'This is a "short" sample between -32768 and 32767
                Dim sample As Short = BitConverter.ToInt16(e.Buffer, i)
                'Make sure the sample is within the allowed bounds
                sample = Math.Max(Short.MinValue, Math.Min(Short.MaxValue, sample * 1.0F))
                'Convert our Short sample back into bytes
                Dim bytes() As Byte = BitConverter.GetBytes(sample)
                'Write the new sample to the wave file (Assumes a 16 bit sampling resolution)
                waveWriter.Write(bytes, 0, 2)
                ' Flushes after every two-byte sample, so the file on disk keeps up with the
                ' recording while it runs.
                waveWriter.Flush()
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raised after waveIn.StopRecording. The writer is disposed first so that NAudio finishes the
    ''' WAV header before AudioFileReader opens the same file. The handlers are then detached and
    ''' the device released, so the next AudioRec_click starts from a fresh WaveInEvent.
    ''' </summary>
    Private Sub WaveIn_RecordingStopped(sender As Object, e As StoppedEventArgs)
        Try
            waveWriter.Dispose()
            RemoveHandler waveIn.DataAvailable, AddressOf WaveIn_DataAvailable
            RemoveHandler waveIn.RecordingStopped, AddressOf WaveIn_RecordingStopped
            waveIn.Dispose()
            waveIn = Nothing
            Try
                Using reader As New AudioFileReader(Filez)
                    MediaFoundationApi.Startup()
                    Try
                        ' Encodes at 192000 bits per second. Media Foundation is started just for
                        ' this call and always shut down, even when encoding throws.
                        MediaFoundationEncoder.EncodeToMp3(reader, outputMp3File, 192000)
                    Finally
                        MediaFoundationApi.Shutdown()
                    End Try
                End Using
            Catch ex As Exception
                ' Nothing is sent when conversion failed; the WAV stays.
                LogData("Error converting to MP3: ", ex)
                Exit Sub
            End Try
            ' The MP3 is sent and then the WAV is deleted. The MP3 file is left in the Audios
            ' folder.
            WaitFileWithCaptionAndSend(outputMp3File, "101", "", #1/1/1900#)
            If File.Exists(Filez) Then
                File.Delete(Filez)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles recording on xArg.audiorec. The first click creates the file names, the device and
    ''' the writer and starts capturing; the second click only stops the device and leaves the rest
    ''' of the cleanup to WaveIn_RecordingStopped.
    ''' </summary>
    Private Sub AudioRec_click(xArg As ExtendsChatArgs)
        Try
            Dim AudioPath = Path.Combine(FILE_PATH, "Audios")
            If Not xArg.audiorec Then
                xArg.audiorec = True
                ' The WAV goes into the Audios folder under FILE_PATH, and the MP3 gets the same
                ' name with an .mp3 extension.
                Filez = AudioPath & "\" & GetAudioFileName()
                outputMp3File = Path.ChangeExtension(Filez, ".mp3")
                waveIn = New WaveInEvent
                AddHandler waveIn.DataAvailable, AddressOf WaveIn_DataAvailable
                AddHandler waveIn.RecordingStopped, AddressOf WaveIn_RecordingStopped
                ' 44100 Hz mono; NAudio's two-argument WaveFormat is 16-bit, which matches the
                ' two-byte steps in WaveIn_DataAvailable.
                waveIn.WaveFormat = New WaveFormat(44100, 1)
                ' The writer must exist before StartRecording, because the first DataAvailable
                ' writes to it straight away.
                waveWriter = New WaveFileWriter(Filez, waveIn.WaveFormat)
                Try
                    waveIn.StartRecording()
                Catch ex As Exception
                    ' On a failed start, the writer, icon and flag are reset so that the next
                    ' click tries a new recording instead of stopping one.
                    waveWriter.Dispose()
                    picAudioRec.Image = My.Resources.add_rec_g4
                    xArg.audiorec = False
                    MessageBox.Show(ChangeLanguageForText("Sound device unavailable"))
                    ' Last, as it throws too where the sound library is missing (Mono).
                    waveIn.Dispose()
                    Exit Sub
                End Try
                picAudioRec.Image = My.Resources.add_rec_green3
            Else
                picAudioRec.Image = My.Resources.add_rec_g4
                waveIn.StopRecording()
                xArg.audiorec = False
            End If
            ' The tool icons are refreshed on both paths so that they match the new recording
            ' state.
            DisplayChatToolIcons(xArg, False)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub PresetMsg_click(sender As Object, e As EventArgs)
        Dim item As DynamicToolStripMenuItem = CType(sender, DynamicToolStripMenuItem)
        Try
            ' The clicked item's Tag is passed as the shortcut key to SendPresetMessage.
            SendPresetMessage(CStr(item.Tag))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Settings_click(sender As Object, e As EventArgs)
        Try
            ' Opens the main settings form on its "Display" page.
            frmMain.ShowSettingsForm("Display", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Search Chat History"
    ''' <summary>
    ''' Shows the history search panel; hide disables the up, down and view-log buttons. While
    ''' multi-select is on, this action forwards the selected messages instead and nothing else
    ''' happens.
    ''' </summary>
    Private Sub SearchChat(hide As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg IsNot Nothing AndAlso xArg.IsEnabledSelecteMessages Then ' Forward Messages
                ForwardMultiSelectedMessage(xArg)
                Exit Sub
            End If

            HideSearchForAdminOnlyChat(xArg.Key, True, False)
            If hide Then
                lblSearchUp.Enabled = False
                lblSearchDown.Enabled = False
                lblViewLog.Enabled = False
            Else
                lblSearchUp.Enabled = True
                lblSearchDown.Enabled = True
                lblViewLog.Enabled = True
            End If
            If Not pnlSearch.Visible Then
                pnlSearch.Visible = True
                ' Views where GalleryView is not 0 drop the view-log and starred labels from the
                ' panel; the default view adds them back if they were removed earlier.
                If xArg.GalleryView <> 0 Then
                    pnlSearch.Controls.Remove(lblViewLog)
                    pnlSearch.Controls.Remove(lblStarredMsg)
                ElseIf Not pnlSearch.Contains(lblViewLog) Then
                    pnlSearch.Controls.Add(lblViewLog)
                    pnlSearch.Controls.Add(lblStarredMsg)
                End If
                pnlSearch.BringToFront()
            End If
            If pnlSearch.Visible Then
                txtSearchLog.Focus()
            End If
        Catch ex As Exception
            LogData("HideSearchIcons", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Switches the search buttons only when the text and the button state disagree. Clearing the
    ''' box disables them and removes highlights; typing into an empty box enables them. Escape is
    ''' ignored here.
    ''' </summary>
    Private Sub txtSearchLog_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearchLog.KeyUp
        Try
            If e.KeyCode = Keys.Escape Then Exit Sub
            If txtSearchLog.Text.Equals("") AndAlso lblSearchUp.Enabled Then
                SearchChat(True)
                ClearHighlightText(False)
            ElseIf Not txtSearchLog.Text.Equals("") AndAlso Not lblSearchUp.Enabled Then
                SearchChat(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty search box gets the grey text colour.
    ''' </summary>
    Private Sub txtSearchLog_TextChanged(sender As Object, e As EventArgs) Handles txtSearchLog.TextChanged
        If String.IsNullOrEmpty(txtSearchLog.Text) Then
            txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
        End If
    End Sub

#End Region

#Region "Chat Tools"
    Private Sub SplitterEX1_MouseMove(sender As Object, e As MouseEventArgs) Handles SplitterEX1.MouseMove
        HideMoreIcon()
    End Sub

    Private Sub pnlChatTool_MouseLeave(sender As Object, e As EventArgs) Handles pnlChatTool.MouseLeave
        HideMoreIcon()
    End Sub

    ''' <summary>
    ''' Applies only when the toolbar is not pinned open: the extra-icons panel is swapped back for
    ''' the More button. During a voice call or call request the voice chat image is redrawn
    ''' afterwards.
    ''' </summary>
    Private Sub HideMoreIcon()
        If Not SHOW_TOOLBAR AndAlso pnlMoreIcons.Visible Then
            pnlMoreIcons.Visible = False
            picMore.Visible = True
            If VOICECALL OrElse CALLREQUEST Then
                Dim xArg As ExtendsChatArgs = GetExtendsArg()
                ChangeVoicechatImage(xArg, xArg.VoiceChatTag, False, False)
            End If
        End If
    End Sub
#End Region

    Public Sub ShowHistoryMenu(xArg As ExtendsChatArgs)
        ICHAT_TABS.ShowHistoryMenu(Me, xArg)
    End Sub

    ''' <summary>
    ''' Runs once per start: it clears the page body's title attribute and then disables itself.
    ''' </summary>
    Private Sub TmrAutoCopy_Tick(sender As Object, e As EventArgs) Handles TmrAutoCopy.Tick
        Try
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.Body.SetAttribute("title", "")
            End If
            TmrAutoCopy.Enabled = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Focus moves to the send box unless the main window's search box holds focus; isFocus forces
    ''' it anyway.
    ''' </summary>
    Public Sub SetSendFocus(Optional isFocus As Boolean = False)
        Try
            If Not frmMain.SearchFocusExists() OrElse isFocus Then
                Dim xArg As ExtendsChatArgs = GetExtendsArg()
                Me.txtSend.Focus()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A draft is applied only when it belongs to the active tab's key, and _sendBoxKey records
    ''' which chat the box text now belongs to.
    ''' </summary>
    Public Sub SetSendText(draftmsg As String, key As String)
        Try
            If ICHAT_TABS.GetActiveChatKey.Equals(key) Then
                txtSend.Text = draftmsg
                txtSend.SelectionStart = txtSend.Text.Length
                _sendBoxKey = key
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With a message id and no search text, a page script scrolls to the element whose id is "c_"
    ''' plus that id. With search text, the next match is found instead. Nothing happens without an
    ''' id.
    ''' </summary>
    Public Sub ScrollToSearchElement(xArg As ExtendsChatArgs)
        Try
            If String.IsNullOrEmpty(xArg.SearchMessageId) Then Exit Sub
            If String.IsNullOrEmpty(xArg.SearchMessage) Then
                webChat.Document.InvokeScript("scrolltoelement", New String() {"c_" + xArg.SearchMessageId, xArg.Key, 1})
            Else
                FindFilterNext(xArg.SearchMessage)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets chatshown, which ChatMaster_Resize requires before it calls MoveScroll. Then it scrolls
    ''' to the search target or to the bottom, and consumes the Open and received-buzz flags once
    ''' each.
    ''' </summary>
    Private Sub ChatMaster_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            If IsDesignerWindow() Then Exit Sub
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            xArg.chatshown = True
            ' Makes sure CHAT_POPUP is not Nothing before ToUpper is called on it below.
            If String.IsNullOrEmpty(CHAT_POPUP) Then
                CHAT_POPUP = String.Empty
            End If

            If String.IsNullOrEmpty(xArg.SearchMessageId) Then
                ScrollToBottom(xArg, False, False)
            Else
                ScrollToSearchElement(xArg)
            End If

            If xArg.Open AndAlso Client().IsActive Then
                SetSendFocus()
            End If
            xArg.Open = False


            If xArg.IsReceivedBuzz AndAlso Client().IsActive Then
                SetSendFocus(True)
                xArg.IsReceivedBuzz = False
            End If

            'SET BACKCOLOR
            If CHAT_POPUP.ToUpper() = "Non-Disturb Display".ToUpper AndAlso Not DEFAULTVIEW Then Exit Sub
            ' With the page in its default light background, the send box takes the chat back
            ' colour, written as a six-digit hex string.
            If Not _txtSend.Equals("") AndAlso webChat.Document.BackColor = ColorTranslator.FromHtml("#fdfafa") Then
                _txtSend.BackColor = ColorTranslator.FromHtml(String.Format("#{0:x2}{1:x2}{2:x2}", _chatBackColor.R, _chatBackColor.G, _chatBackColor.B))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub pnlChatToolContainer_Click(sender As Object, e As EventArgs) Handles pnlChatToolContainer.Click
        Try
            ' In the default view, when the page shows the chat back colour, a click activates
            ' this chat's tab and resets the background to white.
            If webChat.Document IsNot Nothing AndAlso webChat.Document.BackColor = _chatBackColor AndAlso DEFAULTVIEW Then
                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString, False, False)
                ChangeBackgroundforChat(Color.White)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saves only the values that changed, in one SaveSettings call, and skips a minimized window.
    ''' Position and size are recorded only in the normal state, so a maximized window changes
    ''' nothing but ChatMax: going from "N" to maximized saves just ChatMax = "M".
    ''' </summary>
    Private Sub SaveChatSize()
        Try
            If Me.WindowState = FormWindowState.Minimized Then Exit Sub
            Dim lst As New List(Of Settings)
            Dim mState As String
            If Me.WindowState = FormWindowState.Maximized Then
                mState = "M"
            Else
                mState = "N"
            End If

            If Not CHAT_MAX.Equals(mState) Then
                CHAT_MAX = mState
                lst.Add(New Settings() With {.Type = "ChatMax", .Value = mState})
            End If
            If Not CHAT_TOP.Equals(CStr(Me.Top)) AndAlso mState = "N" Then
                CHAT_TOP = Me.Top
                lst.Add(New Settings() With {.Type = "ChatTop", .Value = CHAT_TOP})
            End If
            If Not CHAT_LEFT.Equals(CStr(Me.Left)) AndAlso mState = "N" Then
                CHAT_LEFT = Me.Left
                lst.Add(New Settings() With {.Type = "ChatLeft", .Value = CHAT_LEFT})
            End If
            If Not CHAT_WIDTH.Equals(CStr(Me.Width)) AndAlso mState = "N" Then
                CHAT_WIDTH = Me.Width
                lst.Add(New Settings() With {.Type = "ChatWidth", .Value = CHAT_WIDTH})
            End If
            If Not CHAT_HEIGHT.Equals(CStr(Me.Height)) AndAlso mState = "N" Then
                CHAT_HEIGHT = Me.Height
                lst.Add(New Settings() With {.Type = "ChatHeight", .Value = CHAT_HEIGHT})
            End If

            If lst.Count > 0 Then OMDB.SaveSettings(lst)
            If Not Me.Visible Then Exit Sub
            If Me.WindowState = FormWindowState.Maximized Then
                ' The maximize label's Tag follows the state after saving, and is only set while
                ' the form is visible.
                lblMax.Tag = "Max"
            Else
                lblMax.Tag = "Restore"
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A maximized window is left alone.
    ''' </summary>
    Private Sub CheckWindowLocation()
        Try
            If Me.WindowState = FormWindowState.Maximized Then Exit Sub
            If Not IsValidWinLocation(Me.Location) Then
                ' When the current location is off screen, the saved location is checked instead,
                ' and the window is moved there, corrected if needed.
                If IsValidWinLocation(New Point(CHAT_LEFT, CHAT_TOP), True) Then
                    Me.Location = New Point(CHAT_LEFT, CHAT_TOP)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when mLocation needed no correction. The far edges are pulled in first:
    ''' with a screen width of 1920 and a window width of 800, X = 1500 gives 1500 + 800 &gt;= 1920,
    ''' so X becomes 1120. Negative coordinates are raised to 0 only when IsValidWindowPosition
    ''' rejects the rectangle.
    ''' </summary>
    Private Function IsValidWinLocation(mLocation As Point, Optional setLocation As Boolean = False) As Boolean
        Try
            Dim ScreenWidth As Int16 = SystemVirtualScreenWidth()
            Dim ScreenHeight As Int16 = SystemVirtualScreenHeight()

            ScreenWidth = SystemInformation.VirtualScreen.Width
            ScreenHeight = SystemInformation.VirtualScreen.Height
            Dim notValidPosition As Boolean
            '================================================================
            'Check window width
            '
            If mLocation.X + Me.Width >= ScreenWidth Then
                mLocation.X = ScreenWidth - Me.Width
                notValidPosition = True
            End If
            If mLocation.Y + Me.Height >= ScreenHeight Then
                mLocation.Y = ScreenHeight - Me.Height
                notValidPosition = True
            End If
            '
            '================================================================
            If Not Me.IsValidWindowPosition(mLocation.X, mLocation.Y, Me.Width, Me.Height) Then
                If mLocation.X < 0 Then
                    mLocation.X = 0
                    notValidPosition = True
                End If
                If mLocation.Y < 0 Then
                    mLocation.Y = 0
                    notValidPosition = True
                End If
            End If

            If notValidPosition Then
                If setLocation Then
                    ' Cascades corrected windows by 20 pixels per open chat or group form, floored
                    ' at 0: with 3 forms open, (1120, 300) becomes (1060, 240). The result is also
                    ' stored as the saved location.
                    Dim count = GroupChatForms.Count + ChatForms.Count
                    mLocation.X = mLocation.X - (20 * count)
                    mLocation.Y = mLocation.Y - (20 * count)
                    If mLocation.X < 0 Then mLocation.X = 0
                    If mLocation.Y < 0 Then mLocation.Y = 0

                    Me.Location = mLocation

                    CHAT_LEFT = mLocation.X
                    CHAT_TOP = mLocation.Y
                End If
            End If
            Return Not notValidPosition
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Trims the last message and strips its HTML tags. Returns Nothing if that throws.
    ''' </summary>
    Public Function GetLastMessage(xArg As ExtendsChatArgs) As String
        Try
            Return RegexHelper.RemoveHTMLTag(xArg.LastMessage.Trim, True)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' A chat counts as active when the global CHAT_KEY matches this chat's bare id, or when this
    ''' window is in the foreground outside the default view. An exception gives False.
    ''' </summary>
    Public Function IsActiveChat() As Boolean
        Try
            If CHAT_KEY.Equals(_sendKey.Bare) OrElse (WinMod.IsActiveWindow(Me.Handle) AndAlso Not _defaultView) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

        End Try
    End Function

    Public Function IsActiveWindowAndChat() As Boolean
        Try
            ' Requires both the foreground window and a matching CHAT_KEY.
            Return WinMod.IsActiveWindow(Me.Handle) AndAlso CHAT_KEY.Equals(_sendKey.Bare)
        Catch ex As Exception

        End Try
    End Function

    Public Function IsActiveWindowAndChat(xArg As ExtendsChatArgs) As Boolean
        Try
            Dim isActive = WinMod.IsActiveWindow(Me.Handle)
            ' In popup view only window activity counts; in other views the given chat must also
            ' be the active tab.
            If WINDOW_VIEW <> WindowViewType.Popup Then
                If isActive Then isActive = ICHAT_TABS.IsActiveChatKey(xArg)
            End If
            Return isActive
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' True when either the unread collection or the ack-unread collection holds the chat's key;
    ''' False when neither does or when an exception is caught.
    ''' </summary>
    Public Function ChatNewMessageExists(xArg As ExtendsChatArgs) As Boolean
        Try
            If UnreadMessageCollection.CheckUserExists(xArg.Key) Then
                Return True
            End If
            If AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
