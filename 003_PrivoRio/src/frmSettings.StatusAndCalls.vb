' Settings-form handlers for custom statuses, chat rooms, remote desktop, video and voice chat,
' notification sounds and the splitter. Edits go into grids, combo boxes and trackbars, and each
' edit sets the owning panel's Tag to "1" to mark that section as changed. Voice and video
' handlers skip that marking while the form's own Tag is "L". The remote desktop, video and voice
' sections share one RemoteDesktop instance. It is built once on a thread-pool thread, and device
' enumeration is then sent back to the UI thread. Trackbar values apply live while dragging and
' are written to OMDB only once the drag or keypress ends.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Management
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32
Imports NAudio.CoreAudioApi
Imports OM.CamCapture
Imports OM.Common.Func
Imports OM.OMDB.DTO
Imports OM.RD
Imports OM.VDT
Imports OM.VOC.Device
Imports OM.VOC
Imports Newtonsoft.Json
Imports System.Net.Http


Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    'below code is added for custom status
#Region "custom status"
    ''' <summary>
    ''' Adds a new status row or overwrites the selected one, depending on lblCusAdd.Tag: "A" or
    ''' Nothing means add, "E" means edit (set by dgvStatus_DoubleClick). A blank or whitespace-only
    ''' status is rejected before anything else.
    ''' </summary>
    Private Sub lblCusAdd_Click(sender As Object, e As EventArgs) Handles lblCusAdd.Click
        Try
            If txtStatus.TBox.Text.Trim.Equals("") Then
                MsgBox(ChangeLanguageForText("Please enter status."), MsgBoxStyle.Information, PRODUCT_NAME)
                txtStatus.TBox.Focus()
                Return
            End If
            ' A Nothing Tag is normalised to "A" so the string comparisons below never see
            ' Nothing.
            If lblCusAdd.Tag Is Nothing Then lblCusAdd.Tag = "A"

            ' The duplicate check runs only when adding, so an edited row may keep its own text.
            ' It compares column 0 against the trimmed input, while the stored value below is the
            ' untrimmed text.
            If Not lblCusAdd.Tag.Equals("E") Then
                For Each dgvRow As DataGridViewRow In dgvStatus.Rows
                    If dgvRow.Cells(0).Value.Equals(txtStatus.TBox.Text.Trim) Then
                        MsgBox(ChangeLanguageForText("This message Is already exists."), MsgBoxStyle.Information, PRODUCT_NAME)
                        txtStatus.TBox.Focus()
                        Exit Sub
                    End If
                Next
            End If
            ' Edit mode needs a selected row; with none, control falls through to the add branch
            ' and a new row is created instead.
            If lblCusAdd.Tag = "E" AndAlso dgvStatus.SelectedRows.Count > 0 Then
                With dgvStatus.SelectedRows(0)
                    .Cells(0).Value = txtStatus.TBox.Text
                    .Cells(1).Value = txtReplyMsg.TBox.Text
                    .Cells(2).Value = cboChat.CBox.Text
                End With
                ' Saving an edit switches the button back to the add icon and add mode.
                lblCusAdd.Image = My.Resources.add
                lblCusAdd.Tag = "A"
            Else
                ' New rows are selected as they are added, so the most recent entry ends up
                ' highlighted.
                Dim _gopenindex As Integer = dgvStatus.Rows.Add()
                dgvStatus.Rows(_gopenindex).Cells(0).Value = txtStatus.TBox.Text
                dgvStatus.Rows(_gopenindex).Cells(1).Value = txtReplyMsg.TBox.Text
                dgvStatus.Rows(_gopenindex).Cells(2).Value = cboChat.CBox.Text
                dgvStatus.Rows(_gopenindex).Selected = True
            End If
            ' Marks the custom status panel as changed; the grid itself is only written to the
            ' database by AddCustomStatusToDB.
            PnlCustomStatus.Tag = "1"
            txtStatus.TBox.Text = String.Empty
            txtReplyMsg.TBox.Text = String.Empty
            ' Resets the chat-window choice to the translated default label, matching the
            ' translated values shown in column 2.
            cboChat.CBox.Text = ChangeLanguageForText("Open Normal")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills dgvStatus from OMDB at most once; lblCustomStatus.Tag = "Load" is the guard, set
    ''' before the query so a failed load is not retried. Column 2 holds the chat-window value
    ''' translated for display.
    ''' </summary>
    Private Sub LoadCustomStatus()
        If lblCustomStatus.Tag <> "Load" Then
            lblCustomStatus.Tag = "Load"
            Try
                Dim _cs As List(Of CustomStatus) = OMDB.GetCustomStatus()
                For Each _custom As CustomStatus In _cs
                    Dim _gopenindex As Integer = dgvStatus.Rows.Add()
                    dgvStatus.Rows(_gopenindex).Cells(0).Value = _custom.Status
                    dgvStatus.Rows(_gopenindex).Cells(1).Value = _custom.ReplyMessage
                    dgvStatus.Rows(_gopenindex).Cells(2).Value = ChangeLanguageForText(_custom.ChatWindow)
                    dgvStatus.Rows(_gopenindex).Selected = True
                Next
            Catch ex As Exception
                LogData(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the stored statuses with every grid row, then calls CustomStatusHelper.Init so the
    ''' new list is picked up. Column 2 is turned back to English with ChangeEnglishText, reversing
    ''' the translation done in LoadCustomStatus.
    ''' </summary>
    Private Sub AddCustomStatusToDB()
        Try
            Dim _cs As New List(Of CustomStatus)
            ' Rows are cast to Object, so the Cells lookups and value assignments inside the
            ' lambda are late-bound.
            _cs.AddRange(dgvStatus.Rows.Cast(Of Object)().[Select](Function(dgvrow) New CustomStatus() With {
                .Status = dgvrow.Cells(0).Value,
                .ReplyMessage = dgvrow.Cells(1).Value,
                .ChatWindow = ChangeEnglishText(dgvrow.Cells(2).Value)
                    }).ToList())
            OMDB.AddCustomStatuses(_cs)
            CustomStatusHelper.Init()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation using the trimmed status text of the first selected row, then removes
    ''' that row and marks the panel changed. The database is not touched here.
    ''' </summary>
    Private Sub lblCusDelete_Click(sender As Object, e As EventArgs) Handles lblCusDelete.Click
        Try
            Dim _dvgRow1 As DataGridViewRow = Nothing
            _dvgRow1 = dgvStatus.SelectedRows(0)
            If _dvgRow1 Is Nothing Then Exit Sub
            If MessageBox.Show(ChangeLanguageForText("Are you sure To delete the selected item(s)") & " ' " & _dvgRow1.Cells(0).Value.Trim & " ' ?", PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                PnlCustomStatus.Tag = "1"
                dgvStatus.Rows.Remove(_dvgRow1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the selected row into the input fields and puts lblCusAdd into edit mode ("E" with the
    ''' save icon), so the next lblCusAdd click overwrites this row.
    ''' </summary>
    Private Sub dgvStatus_DoubleClick(sender As Object, e As EventArgs) Handles dgvStatus.DoubleClick
        Dim _dvgRow1 As DataGridViewRow = Nothing
        If dgvStatus.SelectedRows.Count > 0 Then _dvgRow1 = dgvStatus.SelectedRows(0)
        If Not _dvgRow1 Is Nothing Then
            txtStatus.TBox.Text = _dvgRow1.Cells(0).Value
            txtReplyMsg.TBox.Text = _dvgRow1.Cells(1).Value
            cboChat.CBox.Text = _dvgRow1.Cells(2).Value
            lblCusAdd.Image = My.Resources.save
            lblCusAdd.Tag = "E"
        End If
    End Sub
#End Region

#Region "Chat rooms"
    ''' <summary>
    ''' Builds the room list, then shows the panel. PerformLayout runs before LayoutChatRoomItems so
    ''' the items are arranged against the panel's updated layout.
    ''' </summary>
    Private Sub lblChatRooms_Click(sender As Object, e As EventArgs) Handles lblChatRooms.Click
        LoadChatRooms()
        showpanel(PnlChatRooms, lblChatRooms)
        PnlChatRooms.PerformLayout()

        LayoutChatRoomItems()

        ' Each section handler stores an 18x18 copy of its icon in _selectedlabelimg.
        _selectedlabelimg = New Bitmap(My.Resources.chat_rooms, New Size(18, 18))
    End Sub

    ''' <summary>
    ''' Works on the current _selectedChatRoomItem. OMDB must allow leaving the room, and the user
    ''' must confirm. A delete request is then sent, and the item control is removed from
    ''' flpChatRooms and disposed.
    ''' </summary>
    Private Sub DeleteChatRoom()
        Try
            If (_selectedChatRoomItem Is Nothing) Then Exit Sub

            Dim _roomId As Integer = _selectedChatRoomItem.ChatRoomId
            If Not OMDB.CanLeaveChatRoom(_roomId) Then
                MessageBox.Show(ChangeLanguageForText("No permission to delete chatroom!"), PRODUCT_NAME)
                Exit Sub
            End If

            If MessageBox.Show(ChangeLanguageForText("Are you sure to remove") & " '" & _selectedChatRoomItem.RoomName.Trim & "' " & ChangeLanguageForText("ChatRoom") & "?", PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                ChatRoom.RequestDeleteChatRoom(_roomId)
                ' The control is removed from the flow panel before Dispose, and the field is
                ' cleared so later Edit/Delete calls exit early.
                flpChatRooms.Controls.Remove(_selectedChatRoomItem)
                _selectedChatRoomItem.Dispose()
                _selectedChatRoomItem = Nothing

                ' With the removed item gone, the remaining items' last-item state is recalculated
                ' before they are laid out again.
                RefreshChatRoomItemIsLast()
                LayoutChatRoomItems()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub EditChatRoom()
        Try
            If (_selectedChatRoomItem Is Nothing) Then Exit Sub
            ' Editing reuses the add dialog, passing the existing name and id; lblAddCRoom_Click
            ' passes "" and 0 for a new room.
            AddChatRoomclick(_selectedChatRoomItem.RoomName, _selectedChatRoomItem.ChatRoomId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblAddCRoom_Click(sender As Object, e As EventArgs) Handles lblAddCRoom.Click
        Try
            ' Creating rooms depends on the ENABLED_CREATE_CHATROOM switch; when it is off, only a
            ' message is shown.
            If ENABLED_CREATE_CHATROOM Then
                AddChatRoomclick("", 0)
            Else
                MessageBox.Show(ChangeLanguageForText("No permission to add chatroom!"), PRODUCT_NAME)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Remote Deskop"
    Private Sub lblRemoteDesktop_Click(sender As Object, e As EventArgs) Handles lblRemoteDesktop.Click
        showpanel(pnlRemoteDesktop, lblRemoteDesktop)
        _selectedlabelimg = New Bitmap(My.Resources.remote_desktop, New Size(18, 18))
        ' Remote desktop, video chat and voice chat all call LoadRDInit, so whichever section
        ' opens first starts device loading.
        LoadRDInit()
        cbocolormode.Focus()
    End Sub
#End Region

#Region "Video Chat"
    Private Sub lblVideochat_Click(sender As Object, e As EventArgs) Handles lblVideochat.Click
        showpanel(pnlVideochat, lblVideochat)
        _selectedlabelimg = New Bitmap(My.Resources.video, New Size(18, 18))
        LoadRDInit()
        cbovdev.Focus()
        cbovdev.Select()
    End Sub
#End Region

#Region "voice chat"
    Private Sub lblVoiceChat_Click(sender As Object, e As EventArgs) Handles lblvoicechat.Click
        showpanel(pnlVoiceChat, lblvoicechat)
        _selectedlabelimg = New Bitmap(My.Resources.audio, New Size(18, 18))
        LoadRDInit()
        chkechocancel.Focus()
    End Sub

    ''' <summary>
    ''' Queues ThreadLoadRDInit only on the first call, unless isLoadAlways forces a reload. The
    ''' flag is set before queuing, so repeated section clicks do not start more workers.
    ''' </summary>
    Public Sub LoadRDInit(Optional isLoadAlways As Boolean = False)
        If _isLoadRDSettings = False OrElse isLoadAlways Then
            _isLoadRDSettings = True
            Try
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ThreadLoadRDInit)
            Catch ex As Exception
                LogData("frmSettings_Load1", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It creates and initialises _rd and subscribes VideoDeviceRec
    ''' to UpdateVideoDevice. Only then does it ask for video devices, so device updates raised from
    ''' that request reach the handler.
    ''' </summary>
    Private Sub ThreadLoadRDInit()
        Try
            _rd = New RemoteDesktop
            _rd.Init()
            AddHandler _rd.UpdateVideoDevice, New RemoteDesktop.UpdateVideoDeviceEventHandler(AddressOf VideoDeviceRec)
            ThreadGetVideoDevice()
        Catch ex As Exception
            LogData("ThreadLoadRDInit", ex)
        End Try
    End Sub

    Private Sub ThreadGetVideoDevice()
        Try
            ' BeginInvoke needs a window handle, so enumeration is skipped if the form's handle
            ' does not exist yet. GetVideodevices then runs asynchronously on the UI thread.
            If IsHandleCreated Then
                BeginInvoke(New MethodInvoker(Sub() _rd.GetVideodevices()))
            End If
        Catch ex As Exception
            LogData("ThreadGetVideoDevice", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the capture-format list for the chosen video device. A captureformats key belongs
    ''' to the device when the key's string contains the device name. Formats whose text is already
    ''' in the list are skipped, so keys sharing the same text appear once.
    ''' </summary>
    Private Sub cbovdev_SelectedIndexChanged(sender As Object, e As EventArgs)
        cbovcap.SuspendLayout()
        Try
            cbovcap.CBox.Items.Clear()
            pnlVideochat.Tag = "1"
            'There can be 1 or more capture devices for 1 video device 
            For Each capmode In RemoteDesktop.captureformats.Keys
                Dim format As New ItemData(RemoteDesktop.captureformats(capmode), capmode)
                If capmode.ToString.Contains(cbovdev.CBox.Items(cbovdev.CBox.SelectedIndex).ToString) Then
                    Dim selectedIndex As Integer = cbovcap.CBox.FindStringExact(format.text)
                    If selectedIndex < 0 Then cbovcap.CBox.Items.Add(New ItemData(RemoteDesktop.captureformats(capmode), capmode))
                End If
            Next

            ' Keeps the previous format if its text is still in the list; otherwise it falls back
            ' to the first entry, or leaves no selection when the list is empty.
            If Not cbovcap.Text.Equals("") Then cbovcap.CBox.SelectedIndex = cbovcap.CBox.FindStringExact(cbovcap.Text)
            If cbovcap.CBox.SelectedIndex < 0 AndAlso cbovcap.CBox.Items.Count > 0 Then cbovcap.CBox.SelectedIndex = 0
        Catch ex As Exception
            LogData("cbovdev_SelectedIndexChanged", ex)
        End Try
        ' ResumeLayout sits outside the Try so layout resumes even when an exception is logged.
        cbovcap.ResumeLayout()
    End Sub

    Private Sub cbovcap_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Tag here is the form's Tag, as in the voice handlers below: while it is "L", changes do
        ' not mark the panel.
        If Tag <> "L" Then
            pnlVideochat.Tag = "1"
        End If
    End Sub

    Private Sub chkechocancel_CheckedChanged(sender As Object, e As EventArgs) Handles chkechocancel.CheckedChanged
        If Me.Tag <> "L" Then pnlVoiceChat.Tag = "1"
    End Sub

    Private Sub trbvoiceact_ValueChanged(sender As Object, e As EventArgs) Handles trbvoiceact.ValueChanged
        If Me.Tag <> "L" Then pnlVoiceChat.Tag = "1"
    End Sub

    Private Sub trbvolume_ValueChanged(sender As Object, e As EventArgs) Handles trbvolume.ValueChanged
        If Me.Tag <> "L" Then pnlVoiceChat.Tag = "1"
    End Sub
#End Region

    ''' <summary>
    ''' Handles clicks on both the share-cursor and control check boxes.
    ''' </summary>
    Private Sub chksharecursor_Click(sender As Object, e As EventArgs) Handles chksharecursor.Click, chkcontrol.Click
        pnlRemoteDesktop.Tag = "1"
    End Sub

    Private Sub togRemoteControl_CheckedChanged(sender As Object, e As EventArgs) Handles togRemoteControl.CheckedChanged
        ' Mirrors the toggle into chkcontrol and marks the remote desktop panel changed directly.
        chkcontrol.Checked = togRemoteControl.Checked
        pnlRemoteDesktop.Tag = "1"
    End Sub

    ''' <summary>
    ''' Each scroll step applies the volume at once through UpdateSoundSettings; saving waits until
    ''' the mouse or key is released.
    ''' </summary>
    Private Sub trbvolume_Scroll(sender As Object, e As EventArgs) Handles trbvolume.Scroll
        _masterVolumnTrackbarScrolling = True
        UpdateSoundSettings(UpdateRDType.MasterVolumn, CShort(trbvolume.Value))
    End Sub

    Private Sub trbvolume_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles trbvolume.MouseDown
        ' The Down handlers, mouse or key, set the second flag that SaveMasterVolumn requires.
        _masterVolumnTrackbarMouseDown = True
    End Sub

    Private Sub trbvolume_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles trbvolume.MouseUp
        SaveMasterVolumn()
    End Sub

    Private Sub trbvolume_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles trbvolume.KeyDown
        _masterVolumnTrackbarMouseDown = True
    End Sub

    Private Sub trbvolume_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles trbvolume.KeyUp
        SaveMasterVolumn()
    End Sub

    ''' <summary>
    ''' Persists "mastervolume" only when a scroll happened during a mouse or key press, then clears
    ''' both flags whatever the outcome. For example, pressing, dragging to 40 and releasing saves
    ''' "40"; a click without movement saves nothing.
    ''' </summary>
    Private Sub SaveMasterVolumn()
        Try
            If _masterVolumnTrackbarScrolling AndAlso _masterVolumnTrackbarMouseDown Then
                Dim _settings As List(Of OM.OMDB.DTO.Settings) = New List(Of OM.OMDB.DTO.Settings)()
                _settings.Add(New OM.OMDB.DTO.Settings With {.Type = "mastervolume", .Value = trbvolume.Value.ToString})
                OMDB.SaveSettings(_settings)
            End If
            _masterVolumnTrackbarMouseDown = False
            _masterVolumnTrackbarScrolling = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The activation-level trackbar follows the same press, scroll and release pattern as the
    ''' volume trackbar.
    ''' </summary>
    Private Sub trbvoiceact_Scroll(sender As Object, e As EventArgs) Handles trbvoiceact.Scroll
        _activationLevelTrackbarScrolling = True
        UpdateSoundSettings(UpdateRDType.ActivationLevel, CShort(trbvoiceact.Value))
    End Sub

    Private Sub trbvoiceact_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles trbvoiceact.MouseDown
        _activationLevelTrackbarMouseDown = True
    End Sub

    Private Sub trbvoiceact_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles trbvoiceact.MouseUp
        SaveActivationLevel()
    End Sub

    Private Sub trbvoiceact_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles trbvoiceact.KeyDown
        _activationLevelTrackbarMouseDown = True
    End Sub

    Private Sub trbvoiceact_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles trbvoiceact.KeyUp
        SaveActivationLevel()
    End Sub

    ''' <summary>
    ''' Persists "voiceactivationlevel" only if the value was scrolled during a press, then clears
    ''' both flags for the next interaction.
    ''' </summary>
    Private Sub SaveActivationLevel()
        Try
            If _activationLevelTrackbarScrolling AndAlso _activationLevelTrackbarMouseDown Then
                Dim _settings As List(Of OM.OMDB.DTO.Settings) = New List(Of OM.OMDB.DTO.Settings)()
                _settings.Add(New OM.OMDB.DTO.Settings With {.Type = "voiceactivationlevel", .Value = trbvoiceact.Value.ToString})
                OMDB.SaveSettings(_settings)
            End If
            _activationLevelTrackbarMouseDown = False
            _activationLevelTrackbarScrolling = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Points all five sound fields at .wav files in the executable's folder; whether those files
    ''' exist is not checked here.
    ''' </summary>
    Private Sub lblRestoreDefault_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblRestoreDefault.LinkClicked
        Dim appDir = Path.GetDirectoryName(Application.ExecutablePath)
        txtLogin.TBox.Text = Path.Combine(appDir, "login.wav")
        txtLogout.TBox.Text = Path.Combine(appDir, "logout.wav")
        txtMessage.TBox.Text = Path.Combine(appDir, "message.wav")
        txtRing.TBox.Text = Path.Combine(appDir, "RING.wav")
        txtBuzz.TBox.Text = Path.Combine(appDir, "Buzz.wav")
    End Sub

    ''' <summary>
    ''' Previews a sound on the device selected in cboMessageOutputDevices, or with an empty device
    ''' name when none is selected. Empty or nonexistent paths are ignored. IsTemp is set on the
    ''' player before PlaySound.
    ''' </summary>
    Private Sub TempPlaySound(fileName As String)
        Try
            If String.IsNullOrEmpty(fileName) OrElse Not File.Exists(fileName) Then Exit Sub
            Dim deviceName As String = String.Empty
            If cboMessageOutputDevices.CBox.SelectedItem IsNot Nothing Then
                Dim item As ItemData = DirectCast(cboMessageOutputDevices.CBox.SelectedItem, ItemData)
                deviceName = item.text
            End If
            Dim player As IPlaySound = GetSoundDeviceInterface(deviceName)
            player.IsTemp = True
            player.PlaySound(deviceName, fileName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblLoginPlay_Click(sender As Object, e As EventArgs) Handles lblLoginPlay.Click
        Try
            TempPlaySound(txtLogin.TBox.Text)
            ' Each Play handler follows the preview with StartRingingForVoiceCall.
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblLogoutPlay_Click(sender As Object, e As EventArgs) Handles lblLogoutPlay.Click
        Try
            TempPlaySound(txtLogout.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblMessagePlay_Click(sender As Object, e As EventArgs) Handles lblMessagePlay.Click
        Try
            TempPlaySound(txtMessage.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All Browse handlers share the OFDSound dialog and reset its filter and title each time.
    ''' RestoreDirectory restores the working directory after the dialog closes, and only an OK
    ''' result replaces the path.
    ''' </summary>
    Private Sub lblLoginBrowse_Click(sender As Object, e As EventArgs) Handles lblLoginBrowse.Click
        Dim oFD As OpenFileDialog = OFDSound
        oFD.Filter = "Files (*.wav)|*.wav"
        oFD.Title = "Select Sound file"
        oFD.RestoreDirectory = True
        If oFD.ShowDialog() = Windows.Forms.DialogResult.OK Then txtLogin.TBox.Text = oFD.FileName
    End Sub

    Private Sub lblLogoutBrowse_Click(sender As Object, e As EventArgs) Handles lblLogoutBrowse.Click
        Dim oFD As OpenFileDialog = OFDSound
        oFD.Filter = "Files (*.wav)|*.wav"
        oFD.Title = "Select Sound file"
        oFD.RestoreDirectory = True
        If oFD.ShowDialog() = DialogResult.OK Then txtLogout.TBox.Text = oFD.FileName
    End Sub

    Private Sub lblMessageBrowse_Click(sender As Object, e As EventArgs) Handles lblMessageBrowse.Click
        Dim oFD As OpenFileDialog = OFDSound
        oFD.Filter = "Files (*.wav)|*.wav"
        oFD.Title = "Select Sound file"
        oFD.RestoreDirectory = True
        If oFD.ShowDialog() = DialogResult.OK Then txtMessage.TBox.Text = oFD.FileName
    End Sub

    Private Sub lblRingPlay_Click(sender As Object, e As EventArgs) Handles lblRingPlay.Click
        Try
            TempPlaySound(txtRing.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblBuzzPlay_Click(sender As Object, e As EventArgs) Handles lblBuzzPlay.Click
        Try
            TempPlaySound(txtBuzz.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblRingBrowse_Click(sender As Object, e As EventArgs) Handles lblRingBrowse.Click
        Dim oFD As OpenFileDialog = OFDSound
        oFD.Filter = "Files (*.wav)|*.wav"
        oFD.Title = "Select Sound file"
        oFD.RestoreDirectory = True
        If oFD.ShowDialog() = DialogResult.OK Then txtRing.TBox.Text = oFD.FileName
    End Sub

    Private Sub lblBuzzBrowse_Click(sender As Object, e As EventArgs) Handles lblBuzzBrowse.Click
        Dim oFD As OpenFileDialog = OFDSound
        oFD.Filter = "Files (*.wav)|*.wav"
        oFD.Title = "Select Sound file"
        oFD.RestoreDirectory = True
        If oFD.ShowDialog() = DialogResult.OK Then
            txtBuzz.TBox.Text = oFD.FileName
        End If
    End Sub

    ''' <summary>
    ''' After the splitter moves, the visible section panel is repainted.
    ''' </summary>
    Private Sub stcSettings_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles stcSettings.SplitterMoved
        RefreshControlHeight()
    End Sub

    ''' <summary>
    ''' Which panel is invalidated depends on flag's trimmed, lower-cased text. Nothing is done when
    ''' flag is Nothing or its text matches none of the four section names.
    ''' </summary>
    Private Sub RefreshControlHeight()
        If flag Is Nothing Then Exit Sub

        Select Case flag.Text.Trim.ToLower
            Case "display details"
                pnldisp1.Invalidate()
            Case "messages"
                pnlMsg1.Invalidate()
            Case "other options"
                pnlOther.Invalidate()
            Case "network"
                pnlNetworkk.Invalidate()
        End Select
    End Sub
End Class
