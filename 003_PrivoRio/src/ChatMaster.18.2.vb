' Runs a chat window: layout on resize, preset messages, voice notes, in-chat search, send-box
' focus and draft text, and saving the window's placement. Per-chat state lives in the
' ExtendsChatArgs object returned by GetExtendsArg, and window-wide settings live in Modcommon
' globals. A voice note takes a fixed path: AudioRec_click opens a WaveInEvent and a WAV writer,
' WaveIn_DataAvailable fills the file, and a second click stops capture so that
' WaveIn_RecordingStopped can encode an MP3, send it and delete the WAV. Nearly every handler
' catches its own exceptions and logs them through Func.LogData instead of rethrowing.
#Region "Imports"

Imports System.IO
Imports System.Threading
Imports System.Windows.Threading
Imports OM.Common
Imports OM.Packet
Imports PrivoRio.Common
Imports PrivoRio.OMDB.DTO
Imports PrivoRio.Module
Imports OM.OMDB
Imports System.ComponentModel
Imports NAudio.Wave
Imports NAudio.MediaFoundation

#End Region

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Rebuilds the layout after a size or window-state change. ChatPanel.Tag records the last
    ''' state: "Max", "" for normal and "Min". A minimize that follows a maximize keeps "Max", so
    ''' only a restore from a plain minimize closes the bottom forms.
    ''' </summary>
    Private Sub ChatMaster_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            Dim xArg = GetExtendsArg()


            ' The send area may take at most a third of the window. For example, Height 600 gives
            ' maxHeight 200, so a 250-pixel send container sends the splitter back to 90.
            Dim maxHeight As Short = CShort(Me.Height / 3)
            Dim currSendContainerHeight As Short = CShort(Me.pnlSendContainer.Height)

            If (Me.SplitterEX1.Location.Y < 0 AndAlso currSendContainerHeight > 100) OrElse (currSendContainerHeight > maxHeight) Then
                Me.SplitterEX1.SplitPosition = 90
            End If

            If xArg IsNot Nothing AndAlso Not xArg.IsBlinkingArrow Then SetScrollPosition(xArg)

            SetMaxSize()
            SetSearchStatusLocation()

            If Me.WindowState = FormWindowState.Maximized Then
                Me.ChatPanel.Tag = "Max"
                Try
                    ' chatshown is set only in ChatMaster_Shown, so the view does not scroll
                    ' before the form has first been shown.
                    If xArg IsNot Nothing AndAlso _loaded AndAlso xArg.chatshown AndAlso Not xArg.IsBlinkingArrow Then
                        MoveScroll(xArg)
                    End If
                Catch ex As Exception

                End Try

            ElseIf Me.WindowState = FormWindowState.Normal Then
                If xArg IsNot Nothing Then
                    ' Restoring from the "Min" state closes the bottom-docked chat forms when
                    ' CHAT_BOTTOM is on.
                    If xArg.chatshown AndAlso Me.ChatPanel.Tag = "Min" AndAlso Modcommon.CHAT_BOTTOM Then
                        CloseChatBottomForms()
                    End If

                    Try
                        If _loaded AndAlso xArg.chatshown AndAlso Not xArg.IsBlinkingArrow Then
                            MoveScroll(xArg)
                        End If
                    Catch ex As Exception
                    End Try
                End If

                Me.ChatPanel.Tag = String.Empty
                Me.ChatPanel.Invalidate()

            ElseIf Me.WindowState = FormWindowState.Minimized Then
                If Me.ChatPanel.Tag <> "Max" Then Me.ChatPanel.Tag = "Min"
            End If

            Try
                ' Centres the video panel in a 200-pixel-wide column. For example, Width 800 gives
                ' 300 pixels of padding on each side.
                If Modcommon.VIDEOCALL Then
                    If xArg.vpnl Is Nothing Then Exit Sub
                    xArg.vpnl.Padding = New Padding(CInt((Me.Width - 200) / 2), 5, CInt((Me.Width - 200) / 2), 5)
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a preset by its shortcut key. It returns True once the preset has been handled. It
    ''' returns False when no preset matches, when an instant send meets a read-only send box, or
    ''' when an exception occurs, because the Catch path falls through to the default value.
    ''' </summary>
    Public Function SendPresetMessage(shortcutkey As String) As Boolean
        Try
            Dim presetMessages As OM.OMDB.DTO.PresetMessage = Actions.GetPresetMessage(shortcutkey)
            If presetMessages Is Nothing Then Return False

            If Not String.IsNullOrEmpty(presetMessages.InstantSend) AndAlso presetMessages.InstantSend.Equals("Yes") Then
                If Me.txtSend.ReadOnly Then Return False
                ' The text the user has already typed is kept aside and written back after Send,
                ' with the caret at the end. This way, sending the preset leaves the draft in
                ' place whatever Send does to the box.
                Dim msgwithoutPresetMsg As String = Me.txtSend.Text

                'to send a message without presetMessage
                Send(presetMessages.PresetMsg, String.Empty, False)
                Me.txtSend.Text = msgwithoutPresetMsg
                Me.txtSend.SelectionStart = txtSend.Text.Length
            Else
                ' A preset that is not sent at once is appended at the end of the existing text
                ' and is only inserted if the box accepts input.
                If Not Me.txtSend.ReadOnly Then
                    Me.txtSend.AppendText(presetMessages.PresetMsg)
                End If
                SetSendFocus()
            End If
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The menu is cleared and rebuilt from the database on every call, so edits to the presets
    ''' show up the next time it opens.
    ''' </summary>
    Private Sub ShowPresetMsgInMenu()
        Try
            Me.mnuPresetMessages.DropDownItems.Clear()

            Dim PresetMessages As List(Of OM.OMDB.DTO.PresetMessage) = Actions.GetPresetMessages()
            If PresetMessages Is Nothing Then Exit Sub

            For Each presetmsg As OM.OMDB.DTO.PresetMessage In PresetMessages
                Me.mnuPresetMessages.DropDownItems.Add(New DynamicToolStripMenuItem(
                                                       presetmsg.ShortcutKey,
                                                       presetmsg.PresetMsg,
                                                       presetmsg.InstantSend,
                                                       AddressOf PresetMsg_click))
            Next

            ' The separator is added only when at least one preset exists, so an empty list shows
            ' the settings entry alone.
            If Me.mnuPresetMessages.DropDownItems.Count > 0 Then
                Me.mnuPresetMessages.DropDownItems.Add(New ToolStripSeparator)
            End If

            ' The settings entry is always last and has an empty shortcut key.
            Me.mnuPresetMessages.DropDownItems.Add(New DynamicToolStripMenuItem(
                              "",
                              Modcommon.ChangeLanguageForText("Preset Settings"), "",
                              AddressOf Settings_click))
        Catch ex As Exception
            Func.LogData("ShowPresetMsgInMenu", ex)
        End Try
    End Sub

    Private Function GetAudioFileName() As String
        Try
            ' Colons are stripped from the time part, giving a name such as
            ' Audio_<yyyyMMdd>_150405.wav, because a colon is not allowed in a Windows file name.
            Dim stamp As DateTime = DateAndTime.Now
            Return "Audio_" & stamp.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "_" & stamp.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture).Replace(":", "") & ".wav"
        Catch ex As Exception
            Func.LogData("GetAudioFileName", ex)
        End Try
    End Function

    Private Sub WaveIn_DataAvailable(ByVal sender As Object, ByVal e As WaveInEventArgs)
        Try
            '--- Change from 1.0 to 1.5 for 50% increase. ---
            ' Loop through bytes in 16 bit (2 bytes) chunks... 
            For index As Integer = 0 To e.BytesRecorded - 1 Step 2
                ' The 2-byte step matches the 16-bit samples produced by the 44100 Hz mono
                ' WaveFormat set in AudioRec_click.
                Dim sample As Short = BitConverter.ToInt16(e.Buffer, index)

                ' With a factor of 1.0 each sample passes through unchanged. The clamp keeps any
                ' scaled value inside the Int16 range of -32768 to 32767 before CShort.
                sample = CShort(Math.Max(-32768, Math.Min(32767, (sample * 1.0F))))

                'Now put the audio back in... 
                Dim sampleToWrite As Byte() = BitConverter.GetBytes(sample)
                waveWriter.Write(sampleToWrite, 0, 2)
                waveWriter.Flush()
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs once capture ends after StopRecording. The WAV writer is disposed first so that its
    ''' header is finalized before AudioFileReader opens the file.
    ''' </summary>
    Private Sub WaveIn_RecordingStopped(ByVal sender As Object, ByVal e As StoppedEventArgs)
        Try
            waveWriter.Dispose()
            RemoveHandler waveIn.DataAvailable, AddressOf WaveIn_DataAvailable
            RemoveHandler waveIn.RecordingStopped, AddressOf WaveIn_RecordingStopped
            ' waveIn is cleared so that the next click on the record button builds a fresh capture
            ' device.
            waveIn.Dispose()
            waveIn = Nothing

            Try
                ' Media Foundation is started just for this encode and is shut down in the Finally
                ' block even when encoding throws. The MP3 is written at 192000 bits per second.
                Using reader = New AudioFileReader(Filez)
                    MediaFoundationApi.Startup()
                    Try
                        MediaFoundationEncoder.EncodeToMp3(reader, outputMp3File, 192000)
                    Finally
                        MediaFoundationApi.Shutdown()
                    End Try
                End Using
            Catch ex As Exception
                Func.LogData("Error converting to MP3: ", ex)
                ' When conversion fails, nothing is sent and the WAV file is left on disk.
                Exit Sub
            End Try

            ' The temporary WAV is deleted only after the MP3 has been handed to the send routine.
            WaitFileWithCaptionAndSend(outputMp3File, "101", "", #1/1/1900#)
            If File.Exists(Filez) Then
                File.Delete(Filez)
            End If


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles voice recording, using xArg.audiorec as the on/off state. The fields Filez,
    ''' outputMp3File, waveIn and waveWriter are shared with the two wave handlers, which finish the
    ''' recording after a stop.
    ''' </summary>
    Private Sub AudioRec_click(xArg As ExtendsChatArgs)
        Try
            Dim audrecPath As String = IO.Path.Combine(FILE_PATH, "Audios")
            If Not xArg.audiorec Then
                xArg.audiorec = True

                ' The MP3 path is the WAV path with its extension changed, so both files sit side
                ' by side in the Audios folder under FILE_PATH.
                Filez = audrecPath + "\" + GetAudioFileName()
                outputMp3File = Path.ChangeExtension(Filez, ".mp3")

                waveIn = New WaveInEvent()
                AddHandler waveIn.DataAvailable, AddressOf WaveIn_DataAvailable
                AddHandler waveIn.RecordingStopped, AddressOf WaveIn_RecordingStopped

                waveIn.WaveFormat = New NAudio.Wave.WaveFormat(44100, 1)
                waveWriter = New WaveFileWriter(Filez, waveIn.WaveFormat)
                Try
                    waveIn.StartRecording()
                Catch ex As Exception
                    ' If capture cannot start, this block undoes the start-up: it unhooks the
                    ' handlers, resets the icon and the flag, and tells the user. Then it exits
                    ' before the icon refresh below.
                    waveWriter.Dispose()
                    RemoveHandler waveIn.DataAvailable, AddressOf WaveIn_DataAvailable
                    RemoveHandler waveIn.RecordingStopped, AddressOf WaveIn_RecordingStopped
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
                ' StopRecording does not finish the file here; WaveIn_RecordingStopped does the
                ' encoding and sending when NAudio raises it.
                waveIn.StopRecording()
                xArg.audiorec = False
            End If

            DisplayChatToolIcons(xArg, False)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub PresetMsg_click(ByVal sender As Object, e As EventArgs)
        ' The item's Tag is passed to SendPresetMessage as the shortcut key to look up.
        Dim presetmsg As DynamicToolStripMenuItem = DirectCast(sender, DynamicToolStripMenuItem)
        Try
            SendPresetMessage(presetmsg.Tag)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub Settings_click(ByVal sender As Object, e As EventArgs)
        Try
            frmMain.ShowSettingsForm("Display", True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the search bar. The hide argument disables the up, down and view-log buttons while the
    ''' search text is empty.
    ''' </summary>
    Private Sub SearchChat(ByVal hide As Boolean)
        Try
            Dim xArg = GetExtendsArg()
            ' While multi-select mode is on, this action forwards the selected messages instead of
            ' opening search.
            If xArg IsNot Nothing AndAlso xArg.IsEnabledSelecteMessages Then
                ForwardMultiSelectedMessage(xArg)
                Exit Sub
            End If

            HideSearchForAdminOnlyChat(xArg.Key, True, False)

            If hide Then
                Me.lblSearchUp.Enabled = False
                Me.lblSearchDown.Enabled = False
                Me.lblViewLog.Enabled = False
            Else
                Me.lblSearchUp.Enabled = True
                Me.lblSearchDown.Enabled = True
                Me.lblViewLog.Enabled = True
            End If

            If Not Me.pnlSearch.Visible Then
                Me.pnlSearch.Visible = True

                ' The view-log and starred labels appear in the search bar only when the gallery
                ' tabs are at the top. The Contains check stops them from being added twice.
                If xArg.GalleryView = TabControlAlignment.Top Then
                    If Not Me.pnlSearch.Contains(Me.lblViewLog) Then
                        Me.pnlSearch.Controls.Add(Me.lblViewLog)
                        Me.pnlSearch.Controls.Add(Me.lblStarredMsg)
                    End If
                Else
                    Me.pnlSearch.Controls.Remove(Me.lblViewLog)
                    Me.pnlSearch.Controls.Remove(Me.lblStarredMsg)
                End If

                Me.pnlSearch.BringToFront()
            End If

            If Me.pnlSearch.Visible Then Me.txtSearchLog.Focus()
        Catch ex As Exception
            Func.LogData("HideSearchIcons", ex)
        End Try
    End Sub

    ''' <summary>
    ''' lblSearchUp.Enabled doubles as the current state, so SearchChat runs only when the text
    ''' changes between empty and non-empty, not on every key. Escape is ignored.
    ''' </summary>
    Private Sub txtSearchLog_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearchLog.KeyUp
        Try
            If e.KeyCode = Keys.Escape Then Exit Sub
            If Me.txtSearchLog.Text.Equals("") AndAlso Me.lblSearchUp.Enabled Then
                ' Emptying the box also clears the highlighted matches in the chat view.
                SearchChat(True)
                ClearHighlightText(False)
            ElseIf Not Me.txtSearchLog.Text.Equals("") AndAlso Not Me.lblSearchUp.Enabled Then
                SearchChat(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchLog_TextChanged(sender As Object, e As EventArgs) Handles txtSearchLog.TextChanged
        If String.IsNullOrEmpty(Me.txtSearchLog.Text) Then
            ' An empty box is drawn in the grey placeholder colour.
            Me.txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
        End If
    End Sub

    Private Sub SplitterEX1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
Handles SplitterEX1.MouseMove
        HideMoreIcon()
    End Sub

    Private Sub pnlChatTool_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles pnlChatTool.MouseLeave
        HideMoreIcon()
    End Sub

    ''' <summary>
    ''' Collapses the extra-icons panel back to the single "more" button, but only when the toolbar
    ''' is not set to always show.
    ''' </summary>
    Private Sub HideMoreIcon()
        If Not Modcommon.SHOW_TOOLBAR AndAlso Me.pnlMoreIcons.Visible Then
            Me.pnlMoreIcons.Visible = False
            Me.picMore.Visible = True
            ' During a voice call or call request the voice-chat icon is redrawn, because
            ' collapsing the panel changes which icons are visible.
            If VOICECALL OrElse CALLREQUEST Then
                Dim xArg = GetExtendsArg()
                ChangeVoicechatImage(xArg, xArg.VoiceChatTag, False, False)
            End If
        End If
    End Sub

    Sub ShowHistoryMenu(xArg As ExtendsChatArgs)
        ICHAT_TABS.ShowHistoryMenu(Me, xArg)
    End Sub

    ''' <summary>
    ''' A one-shot timer: it clears the title attribute on the chat document's body once and then
    ''' disables itself.
    ''' </summary>
    Private Sub TmrAutoCopy_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
Handles TmrAutoCopy.Tick
        Try
            If Not IsWebBrowserDisposed(True) Then
                Me.webChat.Document.Body.SetAttribute("title", "")
            End If
            Me.TmrAutoCopy.Enabled = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Focuses the send box unless the main window's search box has focus. Passing isFocus = True
    ''' forces focus anyway.
    ''' </summary>
    Public Sub SetSendFocus(Optional ByVal isFocus As Boolean = False)
        Try
            If Not frmMain.SearchFocusExists() OrElse isFocus Then
                Dim xArg = GetExtendsArg()
                Me.txtSend.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetSendText(draftmsg As String, key As String)
        Try
            ' A draft is applied only when its key matches the active chat tab, so drafts for
            ' background chats do not overwrite this box.
            If ICHAT_TABS.GetActiveChatKey().Equals(key) Then
                Me.txtSend.Text = draftmsg
                Me.txtSend.SelectionStart = txtSend.Text.Length
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without a message id. Without search text it asks the page script to scroll to
    ''' the element with id "c_" plus the message id. With search text it runs the text search
    ''' instead.
    ''' </summary>
    Public Sub ScrollToSearchElement(xArg As ExtendsChatArgs)
        Try
            If String.IsNullOrEmpty(xArg.SearchMessageId) Then Exit Sub
            If String.IsNullOrEmpty(xArg.SearchMessage) Then
                Me.webChat.Document.InvokeScript("scrolltoelement", {"c_" + xArg.SearchMessageId, xArg.Key, 1})
            Else
                FindFilterNext(xArg.SearchMessage)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChatMaster_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            If IsDesignerWindow() Then Exit Sub

            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' Marks the chat as shown, which lets ChatMaster_Resize start moving the scroll
            ' position.
            xArg.chatshown = True
            If String.IsNullOrEmpty(CHAT_POPUP) Then
                CHAT_POPUP = String.Empty
            End If

            If String.IsNullOrEmpty(xArg.SearchMessageId) Then
                ' A chat opened from a search result scrolls to that message; any other chat
                ' scrolls to the bottom.
                ScrollToBottom(xArg, False, False)
            Else
                ScrollToSearchElement(xArg)
            End If

            If xArg.Open AndAlso ExClient.Client.IsActive Then
                SetSendFocus()
            End If

            ' Open is cleared after the first showing, so later Shown events do not take focus
            ' again unless a buzz arrived.
            xArg.Open = False

            If xArg.IsReceivedBuzz AndAlso ExClient.Client.IsActive Then
                SetSendFocus(True)
                xArg.IsReceivedBuzz = False
            End If

            ' The comparison ignores case by upper-casing both sides. Outside the default view,
            ' the do-not-disturb popup mode skips the colour update below.
            If CHAT_POPUP.ToUpper = "Non-Disturb Display".ToUpper AndAlso Not DEFAULTVIEW Then
                Exit Sub
            End If

            If Not Me._txtSend.Equals("") Then
                If Me.webChat.Document.BackColor = ColorTranslator.FromHtml("#fdfafa") Then
                    ' The chat colour is written as lower-case hex. For example, R 253, G 250, B
                    ' 250 gives "#fdfafa".
                    Me._txtSend.BackColor = ColorTranslator.FromHtml(String.Format("#{0:x2}{1:x2}{2:x2}", Me._chatBackColor.R, _chatBackColor.G, _chatBackColor.B))
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In the default view, a click on the toolbar area of a chat still shown in the chat
    ''' background colour makes this tab active and turns its background white. Any error is
    ''' ignored.
    ''' </summary>
    Private Sub pnlChatToolContainer_Click(sender As Object, e As EventArgs) Handles pnlChatToolContainer.Click
        Try
            If Me.webChat.Document IsNot Nothing Then
                If Me.webChat.Document.BackColor = _chatBackColor AndAlso Modcommon.DEFAULTVIEW Then
                    ICHAT_TABS.ChangeActiveTab(Me._sendKey.BareJid.ToString(), False, False)
                    ChangeBackgroundforChat(Color.White)
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the window state and bounds to the Modcommon globals and saves them in the database.
    ''' Only values that differ from the stored ones are sent, and they go in a single SaveSettings
    ''' call.
    ''' </summary>
    Private Sub SaveChatSize()
        Try
            ' A minimized window is skipped so that its off-screen bounds are never stored.
            If Me.WindowState = FormWindowState.Minimized Then Exit Sub
            ''Saving Chat Window MAX
            Dim _currentSettingsList As New List(Of OM.OMDB.DTO.Settings)

            Dim chatMax As String
            If Me.WindowState = FormWindowState.Maximized Then
                chatMax = "M"
            Else
                chatMax = "N"
            End If
            If Not Modcommon.CHAT_MAX.Equals(chatMax) Then
                Modcommon.CHAT_MAX = chatMax
                _currentSettingsList.Add(New OM.OMDB.DTO.Settings With {.Type = "ChatMax", .Value = chatMax})
            End If
            ''Saving Chat TOP
            If Not Modcommon.CHAT_TOP.Equals(CStr(Me.Top)) AndAlso chatMax = "N" Then
                Modcommon.CHAT_TOP = Me.Top
                _currentSettingsList.Add(New OM.OMDB.DTO.Settings With {.Type = "ChatTop", .Value = Modcommon.CHAT_TOP})
            End If
            ''Saving Chat LEFT
            If Not Modcommon.CHAT_LEFT.Equals(CStr(Me.Left)) AndAlso chatMax = "N" Then
                Modcommon.CHAT_LEFT = Me.Left
                _currentSettingsList.Add(New OM.OMDB.DTO.Settings With {.Type = "ChatLeft", .Value = Modcommon.CHAT_LEFT})
            End If
            ''Saving Chat Size WIDTH
            If Not Modcommon.CHAT_WIDTH.Equals(CStr(Me.Width)) AndAlso chatMax = "N" Then
                Modcommon.CHAT_WIDTH = Me.Width
                _currentSettingsList.Add(New OM.OMDB.DTO.Settings With {.Type = "ChatWidth", .Value = Modcommon.CHAT_WIDTH})
            End If

            ''Saving Chat Size HEIGHT
            If Not Modcommon.CHAT_HEIGHT.Equals(CStr(Me.Height)) AndAlso chatMax = "N" Then
                Modcommon.CHAT_HEIGHT = Me.Height
                _currentSettingsList.Add(New OM.OMDB.DTO.Settings With {.Type = "ChatHeight", .Value = Modcommon.CHAT_HEIGHT})
            End If

            If _currentSettingsList.Count > 0 Then
                Modcommon.OMDB.SaveSettings(_currentSettingsList)
            End If

            ' The lblMax tag drives the maximize or restore button, and it is updated only while
            ' the form is visible.
            If Not Me.Visible Then Exit Sub

            If Me.WindowState = FormWindowState.Maximized Then
                Me.lblMax.Tag = "Max"
            Else
                Me.lblMax.Tag = "Restore"
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the current position is off screen, the stored CHAT_LEFT and CHAT_TOP are checked with
    ''' setLocation True, which moves the form itself when they also need adjusting. The assignment
    ''' below runs only when the stored position needed no change.
    ''' </summary>
    Private Sub CheckWindowLocation()
        Try
            'Checking Validation of CHAT_LEFt and CHAT_TOP for Non-primary Monitor
            If WindowState = FormWindowState.Maximized Then Exit Sub
            If Not IsValidWinLocation(Location) Then
                If IsValidWinLocation(New Point(CInt(CHAT_LEFT), CInt(CHAT_TOP)), True) Then
                    Location = New Point(CInt(CHAT_LEFT), CInt(CHAT_TOP))
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the point needs no adjustment and False when it had to be pulled back on
    ''' screen. The point is a local copy, so the caller's value changes only through setLocation.
    ''' </summary>
    Private Function IsValidWinLocation(mLocation As Point, Optional setLocation As Boolean = False) As Boolean
        Try
            Dim isValidPosition As Boolean

            Dim winCount As Integer = 0
            Dim screenWidth As Short = SystemVirtualScreenWidth()
            Dim screenHeight As Short = SystemVirtualScreenHeight()

            screenWidth = CShort(SystemInformation.VirtualScreen.Width)
            screenHeight = CShort(SystemInformation.VirtualScreen.Height)

            ' The right and bottom edges are clamped to the virtual screen. For example, a width
            ' of 1920 with X 1800 and a form width of 400 gives 2200 >= 1920, so X becomes 1520. A
            ' window that ends exactly on the edge also counts as adjusted.
            If (mLocation.X + Me.Width) >= screenWidth Then
                mLocation.X = screenWidth - Me.Width
                isValidPosition = True
            End If

            If (mLocation.Y + Me.Height) >= screenHeight Then
                mLocation.Y = screenHeight - Me.Height
                isValidPosition = True
            End If

            ' Negative coordinates are reset to 0 only when the base class rejects the rectangle,
            ' so a window on a monitor left of or above the primary one can keep them.
            If Not MyBase.IsValidWindowPosition(mLocation.X, mLocation.Y, Me.Width, Me.Height) Then

                If mLocation.X < 0 Then
                    mLocation.X = 0
                    isValidPosition = True
                End If

                If mLocation.Y < 0 Then
                    mLocation.Y = 0
                    isValidPosition = True
                End If
            End If

            If isValidPosition Then
                If setLocation Then
                    ' Each open chat or group form shifts the point up and left by 20 pixels. For
                    ' example, three open forms move 1520 to 1460, clamped at 0, so windows
                    ' restored to the same place do not stack exactly.
                    winCount += Util.GroupChatForms.Count + Util.ChatForms.Count
                    mLocation.X = mLocation.X - (20 * winCount)
                    mLocation.Y = mLocation.Y - (20 * winCount)

                    If mLocation.X < 0 Then mLocation.X = 0
                    If mLocation.Y < 0 Then mLocation.Y = 0

                    Me.Location = mLocation

                    CHAT_LEFT = mLocation.X
                    CHAT_TOP = mLocation.Y
                End If
            End If

            Return Not isValidPosition
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Function GetLastMessage(xArg As ExtendsChatArgs) As String
        Try
            ' Trims and strips HTML tags. Any exception, such as a missing LastMessage, returns
            ' Nothing.
            Return RegexHelper.RemoveHTMLTag(xArg.LastMessage.Trim, True)
        Catch
        End Try
    End Function

    Public Function IsActiveChat() As Boolean
        Try

            ' True when the global active key is this chat's bare JID, or when this window is in
            ' the foreground outside the default view. Any exception returns False.
            If CHAT_KEY.Equals(Me._sendKey.Bare) OrElse (IsActiveWindow(Me.Handle) AndAlso Not Me._defaultView) Then
                Return True
            Else
                Return False
            End If
        Catch
        End Try
    End Function

    Public Function IsActiveWindowAndChat() As Boolean
        Try
            ' Both conditions must hold: this window is in the foreground and the global active
            ' key is this chat.
            Return IsActiveWindow(Me.Handle) AndAlso CHAT_KEY.Equals(Me._sendKey.Bare)
        Catch
        End Try
    End Function

    Public Function IsActiveWindowAndChat(xArg As ExtendsChatArgs) As Boolean
        Try
            Dim active As Boolean = IsActiveWindow(Me.Handle)
            ' Outside popup view several chats share the window as tabs, so being in the
            ' foreground is not enough; ICHAT_TABS decides whether this chat's tab is the active
            ' one.
            If (Not WINDOW_VIEW = WindowViewType.Popup) AndAlso active = True Then
                active = ICHAT_TABS.IsActiveChatKey(xArg)
            End If
            Return active
        Catch
        End Try
    End Function

    Public Function ChatNewMessageExists(xArg As ExtendsChatArgs) As Boolean
        Try

            ' A chat counts as having new messages if its key is in either the unread collection
            ' or the acknowledgement-unread collection. An exception returns False.
            If UnreadMessageCollection.CheckUserExists(xArg.Key) Then Return True
            If AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then Return True

            Return False

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

End Class
