' Sets up the settings form's profile, preset-message and escape-message panes, and translates the
' form's captions. LoadDisplayOptions copies stored display settings into the profile controls and
' into several global flags; SetChatWindowBackgroundSettings later compares the chat-view combo
' against the same translated "Compact" text that it writes. Preset messages become PresetItem
' controls in flpPreset, and their Delete and Edit events drive one shared editor made of
' txtPremsg1, cboPreKeys, cboPreSend and lblPresetAdd, whose Tag switches between "A" and "E". The
' count badge beside lblActivePresets is repainted from the live controls, so every add or remove
' must be followed by RefreshPresetItemIsLast and UpdateActivePresetsCount. The preset and escape
' loaders each run once per form, gated by a "Load" tag on their side-menu label.
Imports OM.Packet
Imports OM.Common
Imports OM.Client
Imports OM.DragDrop
Imports OM.MsgBox
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.Net.Mail
Imports System.IO
Imports System.Net.Http
Imports OM.Plugin
Imports OM.RD
Imports System.Math
Imports OM.Snip
Imports OM.ChatCommands
Imports OM.File.UploadFile
Imports NHunspellExtender
Imports OM.OMDB.DTO
Imports OM.OMDB.DAO

Partial Public Class frmSettings
    Inherits frmBorder

    ''' <summary>
    ''' Does nothing when no current user is set. userId starts as the client's own id and only
    ''' becomes _currentUser.UserId if the name and group lookup succeeds, so a failed lookup still
    ''' loads the photo for the client id.
    ''' </summary>
    Private Sub LoadDisplayOptions()
        If _currentUser Is Nothing Then Exit Sub

        Dim userId As Integer = Client.UserId
        Try
            Dim user As LUser = UserCollection.GetUser(_currentUser.UserId)
            ' The inner Try keeps a failed lookup, such as a Nothing user whose Name access
            ' throws, from skipping the settings and photo below. The failure is logged under its
            ' own tag.
            Try
                lblVDisplayname.Text = user.Name
                lblVGroup.Text = user.Groupname
                userId = _currentUser.UserId

            Catch ex As Exception
                Func.LogData("LoadDisplayOptions1", ex)
            End Try

            ' The option values come from UserSettings, not from the looked-up user record.
            Dim ds As DisplayOptions = UserSettings.GetDisplayOptions

            txtEmail.TBox.Text = ds.Email
            txtPhone.TBox.Text = ds.Phone
            txtTitle.TBox.Text = ds.Title

            pctPhoto.Image = GetUserPhoto(userId, _currentUser.UserStatus, True, True, True, True, 5, False, "", _photoKey)

            ' Stored values are passed through ChangeLanguageForText so the combo shows them in
            ' the current UI language.
            cboWindowView.CBox.Text = ChangeLanguageForText(ds.WindowView)
            ' The checkbox has the opposite sense of the stored flag: checked means the photo is
            ' shown, while HidePhoto True means it is hidden.
            chkShowPhoto.Checked = Not ds.HidePhoto
            chkFavouriteUsers.Checked = ds.FavouriteUsers
            chkRecentUsers.Checked = ds.RecentUsers
            chkDarkTheme.Checked = Template.IS_DARK_THEME
            ' The global flag and the combo are set together. The combo text is the translated
            ' "Compact" or "Bubble", and SetChatWindowBackgroundSettings matches against that
            ' exact translated string.
            COMPACT_CHAT_VIEW = ds.CompactView
            If COMPACT_CHAT_VIEW Then
                cboChatView.CBox.Text = ChangeLanguageForText("Compact")
            Else
                cboChatView.CBox.Text = ChangeLanguageForText("Bubble")
            End If
            HIDE_PHOTO = ds.HidePhoto
            ALL_USERS_TAB_SELECTED = ds.AllUsersTab
            RECENT_TAB_SELECTED = ds.RecentTab
            SHOW_FAVOURITE_USERS = ds.FavouriteUsers

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows lblChatAppearance only when CAN_CHANGE_CHAT_BACKGROUND is True and the chat view is
    ''' not Compact. If the flag is False the label is hidden; if the flag is True and Compact is
    ''' selected it is also hidden; otherwise it is shown.
    ''' </summary>
    Private Sub SetChatWindowBackgroundSettings()

        Try

            Dim state As Boolean = CAN_CHANGE_CHAT_BACKGROUND

            ' The comparison uses the translated caption, so it matches only if the combo was
            ' filled through ChangeLanguageForText as in LoadDisplayOptions.
            If cboChatView.CBox.Text = ChangeLanguageForText("Compact") AndAlso CAN_CHANGE_CHAT_BACKGROUND Then state = False ' Go to compact mode
            lblChatAppearance.Visible = state

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "PRESET MESSAGES"

    ''' <summary>
    ''' Builds the preset list only the first time it is called. The "Load" tag is set before
    ''' loading, so a failure part way through is logged and not retried on later calls. Layout is
    ''' suspended while the items are added and resumed in Finally, even on the early exit.
    ''' </summary>
    Private Sub LoadPresetMessages()
        If lblPremsg.Tag = "Load" Then Exit Sub

        lblPremsg.Tag = "Load"

        flpPreset.SuspendLayout()

        Try

            For Each ctl As Control In flpPreset.Controls
                ctl.Dispose()
            Next
            flpPreset.Controls.Clear()

            Dim list = Actions.GetPresetMessages()
            ' When there are no presets the panel stays empty. The last-item marker, the count
            ' repaint and the combo reset below are skipped in that case.
            If list Is Nothing Then Exit Sub
            For Each preset In list


                Dim item As New PresetItem(preset.PresetMsg, preset.ShortcutKey, preset.InstantSend)
                ' Each item takes the panel's client width minus one pixel. Together with
                ' SuppressPresetHorizontalScroll, this keeps the list from scrolling sideways.
                item.Width = flpPreset.ClientSize.Width - 1
                ' Items raise their own Delete and Edit events carrying themselves, so the
                ' handlers here need no index into the panel.
                AddHandler item.DeleteClicked, AddressOf PresetItem_DeleteClicked
                AddHandler item.EditClicked, AddressOf PresetItem_EditClicked
                flpPreset.Controls.Add(item)
            Next
            ' These run after all items are added: the last-item flag depends on final order, and
            ' the badge counts the controls now present.
            RefreshPresetItemIsLast()
            UpdateActivePresetsCount()
            SuppressPresetHorizontalScroll()

            cboPreSend.CBox.SelectedIndex = 0

        Catch ex As Exception
            Func.LogData(ex)
        Finally
            flpPreset.ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' Walks the PresetItem controls in panel order and passes True only for the final one. For
    ''' example, with three items the calls are False, False, True; with none there are no calls. It
    ''' must be rerun whenever an item is added or removed, because the last position changes.
    ''' </summary>
    Private Sub RefreshPresetItemIsLast()

        Try
            Dim presets As List(Of PresetItem) = flpPreset.Controls.OfType(Of PresetItem).ToList

            For i As Integer = 0 To presets.Count - 1
                presets(i).SetIsLast(i = presets.Count - 1)
            Next

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores no count itself. Invalidating the label makes its Paint handler recount the
    ''' PresetItem controls.
    ''' </summary>
    Private Sub UpdateActivePresetsCount()
        lblActivePresets.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws a rounded pill to the right of the label's own text, holding the current number of
    ''' PresetItem controls in flpPreset. Errors are logged, and the frame is then drawn without the
    ''' badge.
    ''' </summary>
    Private Sub lblActivePresets_Paint(sender As Object, e As PaintEventArgs) Handles lblActivePresets.Paint

        Try
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            Dim text As String = flpPreset.Controls.OfType(Of PresetItem)().Count().ToString
            Dim font As Font = lblActivePresets.Font
            ' The pill text uses a font 1.5 points smaller than the label's. The pill is measured
            ' with the full-size font, so the smaller text sits inside it with some slack.
            Dim pingFont As Font = New Font(font.FontFamily, font.Size - 1.5F, font.Style)

            Dim paddingLeft As Integer = 6
            Dim paddingY As Integer = 2

            Dim flags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine
            ' Both sizes are measured unbounded and single-line. The label text's width fixes
            ' where the pill starts: 6 pixels after it.
            Dim textSize As Size = TextRenderer.MeasureText(g, lblActivePresets.Text, font, New Size(Integer.MaxValue, Integer.MaxValue), flags)
            Dim pingSize As Size = TextRenderer.MeasureText(g, text, font, New Size(Integer.MaxValue, Integer.MaxValue), flags)
            ' Worked example: if "3" measures 8 by 15, the pill is 8+12=20 wide and 15+4=19 high.
            ' In a 25-pixel label it starts at y=(25-19)\2=3, and roundness is 19\2=9, using
            ' integer division.
            Dim pingPillWidth As Integer = pingSize.Width + paddingLeft * 2
            Dim pingPillHeight As Integer = pingSize.Height + paddingY * 2
            Dim pingStartX As Integer = textSize.Width + 6
            Dim pingStartY As Integer = (lblActivePresets.Height - pingPillHeight) \ 2

            Dim roundness As Integer = pingPillHeight \ 2
            Dim pingRect As New Rectangle(pingStartX, pingStartY, pingPillWidth, pingPillHeight)

            Using gp As New Drawing2D.GraphicsPath()
                ' Each arc's bounding box is roundness by roundness, so the corner radius is half
                ' of roundness. The corners go clockwise from top-left at 180, 270, 0 and 90
                ' degrees, each sweeping 90, and CloseFigure adds the straight edges between them.
                gp.AddArc(pingRect.X, pingRect.Y, roundness, roundness, 180, 90)
                gp.AddArc(pingRect.Right - roundness, pingRect.Y, roundness, roundness, 270, 90)
                gp.AddArc(pingRect.Right - roundness, pingRect.Bottom - roundness, roundness, roundness, 0, 90)
                gp.AddArc(pingRect.X, pingRect.Bottom - roundness, roundness, roundness, 90, 90)
                gp.CloseFigure()

                Using b As New SolidBrush(Color.FromArgb(241, 245, 249)) ' "#f1f5f9"
                    g.FillPath(b, gp)
                End Using

            End Using

            ' The count is drawn inset by the same padding used to size the pill, so it sits
            ' inside the filled shape.
            TextRenderer.DrawText(g, text, pingFont, New Point(pingStartX + paddingLeft, pingStartY + paddingY),
                                  Color.FromArgb(161, 166, 177), flags:=flags) ' "#a1a6b1"

            pingFont.Dispose()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation, showing the trimmed message text. Only on Yes does it remove and
    ''' dispose the control, refresh the last-item flag and badge, and return the editor to add
    ''' mode. This change affects only the panel; nothing here writes to storage.
    ''' </summary>
    Private Sub PresetItem_DeleteClicked(item As PresetItem)

        If MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)") & " ' " & item.PresetMsg.Trim & " ' ?", PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            flpPreset.Controls.Remove(item)
            item.Dispose()
            RefreshPresetItemIsLast()
            UpdateActivePresetsCount()
            ' The editor is reset to add mode ("A", add icon, empty text, no shortcut, first send
            ' option), whether or not the deleted item was the one being edited.
            pnlPreset.Tag = "1"
            lblPresetAdd.Image = My.Resources.add
            lblPresetAdd.Tag = "A"
            txtPremsg1.TBox.Text = String.Empty
            cboPreKeys.CBox.SelectedIndex = -1
            cboPreSend.CBox.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads the item's values into the shared editor and switches it to edit mode: save icon and
    ''' Tag "E". The control itself is kept in _editingPresetItem, so later code can update that
    ''' same item instead of adding a new one.
    ''' </summary>
    Private Sub PresetItem_EditClicked(item As PresetItem)

        txtPremsg1.TBox.Text = item.PresetMsg
        cboPreKeys.CBox.Text = item.ShortcutKey
        cboPreSend.CBox.Text = item.InstantSend
        lblPresetAdd.Image = My.Resources.save
        lblPresetAdd.Tag = "E"
        _editingPresetItem = item

    End Sub

#End Region

#Region "ESCAPE MESSAGES"

    ''' <summary>
    ''' Uses the same once-only "Load" tag gate as the preset list, with lblEscmsg's tag, and adds
    ''' one ListViewItem per message text. A Nothing list leaves the view empty and skips
    ''' AdjustListViewWidth; Finally still resumes layout.
    ''' </summary>
    Private Sub LoadEscapeMessages()
        If lblEscmsg.Tag = "Load" Then Exit Sub

        lblEscmsg.Tag = "Load"

        lsvEscape.SuspendLayout()

        Try
            lsvEscape.Items.Clear()

            Dim list = Actions.GetEscapeMessages()
            If list Is Nothing Then Exit Sub
            For Each escape In list

                Dim item As New ListViewItem
                item.Text = escape.EscapeMsg
                lsvEscape.Items.Add(item)
            Next

            AdjustListViewWidth(lsvEscape)
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            lsvEscape.ResumeLayout()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Truncates text with an ellipsis to fit Width minus a 15-pixel margin. With ModifyString,
    ''' MeasureText rewrites the string it is given in place, so String.Copy supplies a separate
    ''' instance and leaves the caller's string untouched.
    ''' </summary>
    Private Function CompactString(ByVal MyString As String, ByVal Width As Integer, ByVal Font As Font) As String

        Dim tmpString As String = String.Copy(MyString)
        TextRenderer.MeasureText(tmpString, Font, New System.Drawing.Size(Width - 15, 0), TextFormatFlags.ModifyString Or TextFormatFlags.WordEllipsis)

        ' The rewritten string keeps its original length, so leftover characters follow the
        ' ellipsis. InStrRev gives the 1-based start of the last "...", and adding 2 keeps through
        ' its final dot; for example, a start of 10 keeps characters 1 to 12.
        If tmpString.Contains("...") Then
            CompactString = Mid(tmpString, 1, InStrRev(tmpString, "...") + 2)
        Else
            CompactString = tmpString
        End If
    End Function

    ''' <summary>
    ''' Captions are written in English, so English returns at once. Every other language passes
    ''' each English caption through ChangeLanguageForText. Any failure is logged, and captions not
    ''' yet reached keep their previous text.
    ''' </summary>
    Private Sub ChangeLanguage()

        Try
            If OM_LANGUAGE.Equals("English") Then Exit Sub

            ' Side-menu padding is added outside the translation call, so the lookup key stays the
            ' bare English phrase.
            Dim space As String = "       "

            ' GENERAL
            lblResetFolder.Text = ChangeLanguageForText("Reset")
            ToolTip1.SetToolTip(lblRefreshCusGroup, ChangeLanguageForText("Sync"))
            lblTitle.Text = PRODUCT_NAME & " - " & ChangeLanguageForText("Preferences")
            chkGenexit.Text = ChangeLanguageForText("Always ask me confirmation, when exit out of Messenger.")
            chkGenpopup.Text = ChangeLanguageForText("Show popup message when a user enters or exits.")
            chkSignOut.Text = ChangeLanguageForText("Sign out of all devices")
            chkStatusPopup.Text = ChangeLanguageForText("Show notification pop-up message for status other than online.")
            chkStartup.Text = ChangeLanguageForText("Load at Windows startup (recommended).")
            chkPath.Text = ChangeLanguageForText("Convert local path to network path")

            lblIdleTxt.Text = ChangeLanguageForText("Show my Status as 'Idle' if I'm inactive for")
            lblCusStatus.Text = ChangeLanguageForText("Custom Status")
            lblcus1.Text = ChangeLanguageForText("Enter Custom Status:")
            lblCus3.Text = ChangeLanguageForText("Reply Message for this Status:")
            lblCus2.Text = ChangeLanguageForText("Chat Window")
            lblEscapeTitle.Text = ChangeLanguageForText("Escape Messages")
            lblEscape2.Text = ChangeLanguageForText("IM Chat window will not open for the below defined messages. Instead, they will be displayed at right bottom screen.")
            lblEscape3.Text = ChangeLanguageForText("Message:")
            lblGeneralTitle.Text = ChangeLanguageForText("General")
            lblIdlemin.Text = ChangeLanguageForText("minutes")
            lblLanguage.Text = ChangeLanguageForText("Language:")


            ' DISPLAY OPTIONS
            lblDisplayTitle.Text = ChangeLanguageForText("Display Options")
            lblDisplayname.Text = ChangeLanguageForText("Display Name:")
            lblGroup.Text = ChangeLanguageForText("Department:")
            lblEmail.Text = ChangeLanguageForText("Email:")
            lblPhone.Text = ChangeLanguageForText("Phone:")
            lblUserTitle.Text = ChangeLanguageForText("Title:")
            lbldispPhoto.Text = ChangeLanguageForText("Photo:")
            chkShowPhoto.Text = ChangeLanguageForText("Show Profile Picture in Contacts List")
            chkFavouriteUsers.Text = ChangeLanguageForText("Show My User List Tab")
            chkRecentUsers.Text = ChangeLanguageForText("Show Recent User List Tab")
            lblChatView.Text = ChangeLanguageForText("Chat View")
            chkOfflineUser.Text = ChangeLanguageForText("Show offline users in a separate department")
            lnkChatAppearance.Text = ChangeLanguageForText("Chat Appearance")
            lblWindowView.Text = ChangeLanguageForText("Window View:")


            ' SIDE MENU
            lblDisplay.Text = space & ChangeLanguageForText("Display Details")
            lblName.Text = space & ChangeLanguageForText("Display Options")
            lblFilter.Text = space & ChangeLanguageForText("Hide Users/Departments")
            lblCustomGroup.Text = space & ChangeLanguageForText("Groups")
            lblMessage.Text = space & ChangeLanguageForText("Messages")
            lblEscmsg.Text = space & ChangeLanguageForText("Escape Messages")
            lblPremsg.Text = space & ChangeLanguageForText("Preset Messages")
            lblRemoteDesktop.Text = space & ChangeLanguageForText("Remote Desktop")
            lblCustomStatus.Text = space & ChangeLanguageForText("Custom Status")
            lblOther.Text = space & ChangeLanguageForText("Other Options")

            lblGeneral.Text = space & ChangeLanguageForText("General")
            lblChat.Text = space & ChangeLanguageForText("Chat")
            lblnetwork.Text = space & ChangeLanguageForText("Network")
            lblLinkserver.Text = space & ChangeLanguageForText("Server Service")


            ' CHAT
            lblChatTitle.Text = ChangeLanguageForText("Chat")
            chkChatidle.Text = ChangeLanguageForText("Minimize chat window while I'm 'Idle'")
            chkSpellCheck.Text = ChangeLanguageForText("Enable Spell Checker")
            chkClickChat.Text = ChangeLanguageForText("Single click on the user to chat")
            chkAutocopy.Text = ChangeLanguageForText("Auto-Copy selected text to clipboard")
            lblPopup.Text = ChangeLanguageForText("New Chat window popup state")
            ' This and the grid headers below translate whatever text the control already holds.
            ' They give the intended result only while that text is still the English original.
            lnkchatbottom.Text = ChangeLanguageForText(lnkchatbottom.Text)
            chkBottom.Text = ChangeLanguageForText("Show new")
            lblShowNewMessage.Text = ChangeLanguageForText("at screen corner")
            mnuMessageNotification.Text = ChangeLanguageForText("Message")
            mnuAlertNotification.Text = ChangeLanguageForText("Alert")

            chkAddOffline.Text = ChangeLanguageForText("Include offline users in group chat")
            chkAutoSwitchNewTab.Text = ChangeLanguageForText("Auto-switch to unread tab on focus")
            chkDonotFileAutoDownload.Text = ChangeLanguageForText("Do not file auto-download")
            chkenterchat.Text = ChangeLanguageForText("Allow Enter key to send messages")

            chkSaveLog.Text = ChangeLanguageForText("Disable local chat logs")
            lblSaveLogNote.Text = ChangeLanguageForText("(Note: Enabling this, will affect performance & some workings)")
            lnkDownloadLogs.Text = ChangeLanguageForText("History")

            chkChatclose.Text = ChangeLanguageForText("Auto-close inactive windows")
            lblChatHistory1.Text = ChangeLanguageForText("Chat History default days")
            lblChatTitle.Text = ChangeLanguageForText("Chat")
            lblchatclosemin.Text = ChangeLanguageForText("min")

            ' VIDEO
            lblChatRooms.Text = space & ChangeLanguageForText("Chat Rooms")
            lblVideochat.Text = space & ChangeLanguageForText("Video")
            lblvoicechat.Text = space & ChangeLanguageForText("Audio")
            lblSaveSettings.Text = ChangeLanguageForText("Save")
            lblCancelSettings.Text = ChangeLanguageForText("Cancel")
            lblChangePassword.Text = ChangeLanguageForText("Change Password")

            lblVideochat1.Text = ChangeLanguageForText("Video Call")
            gbxvideodev.Text = ChangeLanguageForText("Video Devices")
            lblvcap.Text = ChangeLanguageForText("Capture Format")
            gbxvideocode.Text = ChangeLanguageForText("Video Codec")
            lblvcode.Text = ChangeLanguageForText("Codec")
            lblvquality.Text = ChangeLanguageForText("Quality")
            lblvbit.Text = ChangeLanguageForText("Bit Rate (KBits)")
            lblvbit2.Text = ChangeLanguageForText("0 = VBR")

            Label4.Text = ChangeLanguageForText("Chat Rooms")
            lblStoragefolder.Text = ChangeLanguageForText("Storage Location")
            lblChangeFolder.Text = ChangeLanguageForText("Change")
            lblOpenFolder.Text = ChangeLanguageForText("Open")
            lblResetFolder.Text = ChangeLanguageForText("Reset")
            lblRecFolderPath.Text = ChangeLanguageForText("Your chat data, settings, and received files are stored here.")
            ' This caption uses its own longer leading padding, again added after translation.
            lblCRoom1.Text = "           " & ChangeLanguageForText("Manage Chat Rooms For communication")

            'HIDE
            lblFilterTitle.Text = ChangeLanguageForText("Hide Users")
            Label3.Text = ChangeLanguageForText("Hide Departments")
            lblHide1.Text = ChangeLanguageForText("List Of users you wish To hide In your display list.")
            lblhidedepartment.Text = ChangeLanguageForText("List of departments you wish to hide in your display list.")

            lblRemoteDesktop1.Text = ChangeLanguageForText("Remote Desktop")
            lblcolormode.Text = ChangeLanguageForText("Color mode")
            lblUpdateinterval.Text = ChangeLanguageForText("Update Interval")
            chksharecursor.Text = ChangeLanguageForText("Share desktop cursor")
            chkcontrol.Text = ChangeLanguageForText("Allow remote users To control my desktop")

            'SOUND
            lblSoundFiles.Text = ChangeLanguageForText("Sound Files")
            chkSlogin.Text = ChangeLanguageForText("Login")
            chkSLogout.Text = ChangeLanguageForText("Logout")
            chkMessage.Text = ChangeLanguageForText("Message")
            chkRing.Text = ChangeLanguageForText("Ring")
            chkBuzz.Text = ChangeLanguageForText("Buzz")
            ' The link area starts at 6, matching the six leading spaces, so only the translated
            ' words are clickable. For "Restore Default" (15 characters) it covers characters 6 to
            ' 20.
            Dim text As String = ChangeLanguageForText("Restore Default")
            lblRestoreDefault.Text = "      " & text
            lblRestoreDefault.LinkArea = New LinkArea(6, text.Length)
            ' The label is resized to the measured text plus 10 pixels and then right-aligned to
            ' pnlSoundCard, so a longer translation grows to the left.
            Dim restoreSize As Size = System.Windows.Forms.TextRenderer.MeasureText(lblRestoreDefault.Text, lblRestoreDefault.Font)
            lblRestoreDefault.Width = restoreSize.Width + 10
            lblRestoreDefault.Left = pnlSoundCard.Right - lblRestoreDefault.Width

            'VOICE
            lblVoiceChat1.Text = ChangeLanguageForText("Voice Call")
            chkechocancel.Text = ChangeLanguageForText("Enable echo cancellation (remove echo from speakers)")
            grbInput.Text = ChangeLanguageForText("Sound Input Control")
            Label6.Text = ChangeLanguageForText("Input devices")
            label2.Text = ChangeLanguageForText("Voice Activation Level")

            grbOutput.Text = ChangeLanguageForText("Sound Output Control")
            Label7.Text = ChangeLanguageForText("Output devices")

            Label8.Text = ChangeLanguageForText("Master Volume")
            rbtWASAPI.Text = ChangeLanguageForText("Windows Audio Session")
            rdbdsound.Text = ChangeLanguageForText("DirectSound")
            rdbwinmm.Text = ChangeLanguageForText("Windows Standard")
            Label1.Text = ChangeLanguageForText("Gain Input")
            label5.Text = ChangeLanguageForText("Gain Output")

            'PRESET
            lblPresetTitle.Text = ChangeLanguageForText("Preset Messages")
            lblPresetMsg1.Text = ChangeLanguageForText("Preset Messages are the user defined messages For Chatting. Build your own preset messages And its relevant shortcut Keys.")
            lblPremsg1.Text = ChangeLanguageForText("Preset Message")
            lblPremsg2.Text = ChangeLanguageForText("Shortcut")
            lblPremsg3.Text = ChangeLanguageForText("Instant Send")

            'STATUS
            For Each col As DataGridViewColumn In dgvStatus.Columns
                col.HeaderText = ChangeLanguageForText(col.HeaderText)
            Next

            'GROUP
            lblCustomGroup1.Text = ChangeLanguageForText("Groups")
            ' Like the chat-rooms caption, the group caption gets its padding outside the
            ' translated phrase.
            lblCustomGroup2.Text = "         " & ChangeLanguageForText("Manage your own group Of users For communication")
            lblLSTitle.Text = ChangeLanguageForText("Server Service")
            lblLS2.Text = ChangeLanguageForText("Provide the IP Address where the Server Service is running.")
            lblLinkserver4.Text = ChangeLanguageForText("Server IP Address/Host Name")

            lblvdev.Text = ChangeLanguageForText("Video Capture Device")
            lblmsec.Text = ChangeLanguageForText("msec")

            chkDarkTheme.Text = ChangeLanguageForText("Dark Mode")

            lblTestVoiceChat.Text = ChangeLanguageForText("Test Voice")
            lbltestvideo.Text = ChangeLanguageForText("Test Video")

            lblPlaySoundOn.Text = "      " & ChangeLanguageForText("Output Device")

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
