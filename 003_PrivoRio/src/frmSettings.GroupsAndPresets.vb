' Runs the custom group list, the preset message and escape message editors on the settings form,
' and records which settings panels have changed. Custom group saves and server replies rebuild
' GroupItem controls in flpCustomGroup. _selectedGroupItem holds the current selection across
' these methods, and ToggleCustomGroupLoadIcon locks the list while a server request is pending.
' The preset and escape add buttons switch between add and edit modes through their Tag: edit and
' double-click handlers set it, and the add routines read it back. Most change handlers set a
' panel's Tag to "1" unless the form's own Tag is "L", and saving validates the email before
' applying settings.
Imports OM.OMDB.DTO
Imports OM.Common.Templates
Imports OM.Common.Func
Imports OM.Packet.protocol.client
Imports OM.OMDB
Imports OM.Plugin

Partial Public Class frmSettings
    Inherits frmBorder

    ''' <summary>
    ''' Puts a saved group into flpCustomGroup as a new GroupItem; on edit the old item is replaced
    ''' in the same position.
    ''' </summary>
    Private Sub OnCustomGroupSaved(cGroup As CustomGroup, memberCount As Integer, isEdit As Boolean)
        Try
            ' Stays -1 for a new group, so the item is appended at the end; an edit stores the old
            ' item's position here.
            Dim cnt As Integer = -1
            If isEdit AndAlso _selectedGroupItem IsNot Nothing Then
                ' The index is read before removal so the replacement can return there: an edited
                ' item at index 2 of 5 is removed, the new item is added at index 4, and
                ' SetChildIndex moves it back to 2.
                cnt = flpCustomGroup.Controls.GetChildIndex(_selectedGroupItem)
                flpCustomGroup.Controls.Remove(_selectedGroupItem)
                _selectedGroupItem.Dispose()
                SetSelectedGroupItem(Nothing)
            End If

            Dim gi As New GroupItem(cGroup, memberCount)
            gi.Width = GetGroupItemWidth
            ' Drag, edit and delete events are wired on every new item, because the replacement
            ' control is built from scratch and keeps nothing from the disposed one.
            AddHandler gi.picDragHandle.MouseDown, AddressOf GroupItem_DragHandle_MouseDown
            AddHandler gi.picDragHandle.MouseMove, AddressOf GroupItem_DragHandle_MouseMove
            AddHandler gi.picDragHandle.MouseUp, AddressOf GroupItem_DragHandle_MouseUp
            AddHandler gi.EditClicked, AddressOf GroupItem_EditClicked
            AddHandler gi.DeleteClicked, AddressOf GroupItem_DeleteClicked

            ' Layout is suspended across Add and SetChildIndex, so the panel lays out once with
            ' the item already in its final position.
            flpCustomGroup.SuspendLayout()
            flpCustomGroup.Controls.Add(gi)
            If (cnt >= 0) Then
                flpCustomGroup.Controls.SetChildIndex(gi, cnt)
            End If
            flpCustomGroup.ResumeLayout()

            ' Runs after the reorder, because the last-item flag depends on the final child order.
            RefreshGroupItemIsLast()
            SuppressHorizontalScroll()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sizes the first column to the list's width minus 25 when a vertical scrollbar is showing,
    ''' else minus 10. A 300-pixel list gives 275 or 290.
    ''' </summary>
    Public Sub AdjustListViewWidth(ByVal lsv As System.Windows.Forms.ListView)
        Try
            If IsVScrollVisible(lsv.Handle) Then
                lsv.Columns.Item(0).Width = lsv.Width - 25
            Else
                lsv.Columns.Item(0).Width = lsv.Width - 10
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected escape messages after a Yes confirmation and marks the escape panel as
    ''' changed.
    ''' </summary>
    Private Sub DeleteEscapeMessage()
        Try
            If lsvEscape.SelectedItems.Count = 0 Then Exit Sub
            If MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                For Each lvi As System.Windows.Forms.ListViewItem In lsvEscape.SelectedItems
                    If (lvi Is Nothing) Then Exit Sub

                    lsvEscape.Items.Remove(lvi)
                    pnlEscape.Tag = "1"
                    ' Puts the add button back in add mode and clears the text box, so a pending
                    ' edit is dropped once any item is deleted.
                    lblEscapeAdd.Image = My.Resources.Add
                    lblEscapeAdd.Tag = String.Empty
                    txtEscape.TBox.Text = String.Empty
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the highlight and the selection before AddCustomGroup runs. The edit handler below
    ''' calls the same method but keeps the selection.
    ''' </summary>
    Private Sub lblAddCusGroup_Click(sender As Object, e As EventArgs) Handles lblAddCusGroup.Click
        If _selectedGroupItem IsNot Nothing Then
            _selectedGroupItem.Highlight(False)
            _selectedGroupItem = Nothing
        End If

        AddCustomGroup()
    End Sub

    Private Sub lblEditCusGroup_Click(sender As Object, e As EventArgs)
        If _selectedGroupItem IsNot Nothing Then
            AddCustomGroup()
        End If
    End Sub

    ''' <summary>
    ''' After a Yes confirmation, sends a request for the selected group using its server-side ID
    ''' with empty, False and zero fields. The reply goes to AddCustomGroupResponseFromServer.
    ''' </summary>
    Private Sub lblDelCusGroup_Click(sender As Object, e As EventArgs)
        Try
            If _selectedGroupItem Is Nothing Then Exit Sub
            Dim sData As CustomGroup = _selectedGroupItem.GroupData
            If sData Is Nothing Then Exit Sub


            If MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item") & " ' " & sData.CustomGroupName.Trim & " ' ?", PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                ' Disables the group controls and shows the loading picture until the reply
                ' arrives.
                ToggleCustomGroupLoadIcon(True)
                Dim packetId = GetUniqueAlphaNumericID()
                Dim serverGroupID = OMDB.GetServerCustomGroupID(sData.CustomGroupID)
                ' The callback is registered under the packet ID before the request is sent, so
                ' the reply can be matched to AddCustomGroupResponseFromServer.
                ToDoDelegateArgTask.Add(packetId, AddressOf AddCustomGroupResponseFromServer)
                CustomGroupHelper.AddCustomGroupToServer(packetId, serverGroupID, "", False, "", "", "", 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks only the final GroupItem as last. With three items, indexes 0 and 1 get False and
    ''' index 2 gets True.
    ''' </summary>
    Private Sub RefreshGroupItemIsLast()
        Dim subs = flpCustomGroup.Controls.OfType(Of GroupItem)().ToList()

        For i As Integer = 0 To subs.Count - 1
            subs(i).SetIsLast(i = subs.Count - 1)
        Next
    End Sub

    ''' <summary>
    ''' Handles the server reply for a group request. An empty body takes the success path; any
    ''' other body is shown to the user as a message.
    ''' </summary>
    Public Sub AddCustomGroupResponseFromServer(m As OM.Packet.protocol.client.Message)
        Try
            ' Re-enables the group controls first, so they unlock on both success and error
            ' replies.
            ToggleCustomGroupLoadIcon(False)

            If String.IsNullOrEmpty(m.Body) Then
                ' On success the selected item is removed and disposed before LoadCustomGroups
                ' reloads the list.
                If _selectedGroupItem IsNot Nothing Then
                    flpCustomGroup.Controls.Remove(_selectedGroupItem)
                    _selectedGroupItem.Dispose()
                    SetSelectedGroupItem(Nothing)
                End If

                LoadCustomGroups()

                ' Refreshes the favourite-users view only when that view is on and neither the
                ' recent nor the all-users tab is selected.
                If SHOW_FAVOURITE_USERS AndAlso
                    Not RECENT_TAB_SELECTED AndAlso
                    Not ALL_USERS_TAB_SELECTED Then

                    frmUsers.ShowFavouriteUsers(True)
                End If
            Else
                MessageBox.Show(Me, m.Body, PRODUCT_NAME)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True disables the refresh and add labels and every GroupItem, and shows the loading picture
    ''' in front of them; False reverses all of it.
    ''' </summary>
    Private Sub ToggleCustomGroupLoadIcon(val As Boolean)
        lblRefreshCusGroup.Enabled = Not val
        lblAddCusGroup.Enabled = Not val
        For Each c As GroupItem In flpCustomGroup.Controls.OfType(Of GroupItem)()
            c.Enabled = Not val
        Next

        picCustomGroupLoad.Visible = val
        picCustomGroupLoad.BringToFront()
    End Sub

    ''' <summary>
    ''' Checks the email, clears cached settings, applies the form's settings, then closes unless
    ''' the display options panel's Tag was "1".
    ''' </summary>
    Private Sub lblSaveSettings_Click(sender As Object, e As EventArgs) Handles lblSaveSettings.Click
        Try
            ' txtEmail.Tag is set to "V" before validation and cleared again if validation fails.
            ' An empty or whitespace-only email passes the check.
            txtEmail.Tag = "V"
            If Not IsValidEmailFormat(txtEmail.TBox.Text) AndAlso Not txtEmail.TBox.Text.Trim.Equals("") Then
                MessageBox.Show(ChangeLanguageForText("Please enter a valid email id"), PRODUCT_NAME)
                txtEmail.TBox.Focus()
                txtEmail.Tag = String.Empty
                Exit Sub
            End If
            ' The panel Tag is read before Applysettings runs, and this captured value decides
            ' whether the form closes.
            Dim isGeneralTabSelected = CStr(pnldisplayoptions.Tag)

            OMRepository.ClearSettingsFromMemory()
            Applysettings()
            If (isGeneralTabSelected <> "1") Then Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub lblCancelSettings_Click(sender As Object, e As EventArgs) Handles lblCancelSettings.Click
        Try
            txtEmail.Tag = "V"
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the preset shortcut list with 47 entries. That is Ctrl plus 14 of the 26 letters A–Z,
    ''' F2–F12 without F4 (10 entries), Ctrl+F2–F12 (11), Shift+F2–F12 (11), and Alt+Bksp.
    ''' </summary>
    Private Sub LoadShortCutKeys()
        cboPreKeys.SuspendLayout()
        Try

            cboPreKeys.CBox.Items.Clear()

            ' Character codes 65 to 90 are the ASCII capitals A to Z. The condition below leaves
            ' out 12 of those letters.
            For i As Integer = 65 To 90

                If Not Chr(i) = "S" AndAlso Not Chr(i) = "F" AndAlso Not Chr(i) = "C" AndAlso Not Chr(i) = "Z" AndAlso Not Chr(i) = "X" AndAlso Not Chr(i) = "V" AndAlso Not Chr(i) = "A" AndAlso Not Chr(i) = "B" AndAlso Not Chr(i) = "I" AndAlso Not Chr(i) = "U" AndAlso Not Chr(i) = "G" AndAlso Not Chr(i) = "W" Then
                    cboPreKeys.CBox.Items.Add("Ctrl+" & Chr(i))
                End If
            Next

            For f As Integer = 2 To 12
                If Not f = 4 Then
                    cboPreKeys.CBox.Items.Add("F" & f)
                End If
            Next

            For f As Integer = 2 To 12
                cboPreKeys.CBox.Items.Add("Ctrl+F" & f)
            Next

            For f As Integer = 2 To 12
                cboPreKeys.CBox.Items.Add("Shift+F" & f)
            Next

            cboPreKeys.CBox.Items.Add("Alt+Bksp")


        Catch ex As Exception
            LogData(ex)
        End Try
        cboPreKeys.ResumeLayout()
    End Sub

    Private Sub lblPresetAdd_Click(sender As Object, e As EventArgs) Handles lblPresetAdd.Click
        Try
            AddPresetMesssage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the message text and shortcut, rejects a shortcut already in use, then either updates
    ''' the preset being edited or adds a new PresetItem.
    ''' </summary>
    Private Sub AddPresetMesssage()
        Try
            If txtPremsg1.TBox.Text.Trim.Equals("") Then
                MsgBox(ChangeLanguageForText("Please enter preset message"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                txtPremsg1.Focus()
                Exit Sub
            End If

            If cboPreKeys.CBox.Text.Trim.Equals("") Then
                MsgBox(ChangeLanguageForText("Please Select Short Cut Key"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                cboPreKeys.Focus()
                Exit Sub
            End If
            If Not IsKeyExist(cboPreKeys.CBox.Text) Then
                ' Edit mode requires both Tag "E" and a non-null _editingPresetItem. After
                ' updating, the button returns to the add image and Tag "A".
                If lblPresetAdd.Tag = "E" AndAlso _editingPresetItem IsNot Nothing Then
                    _editingPresetItem.UpdateData(txtPremsg1.TBox.Text, cboPreKeys.CBox.Text, cboPreSend.CBox.Text)
                    _editingPresetItem = Nothing
                    lblPresetAdd.Image = My.Resources.Add
                    lblPresetAdd.Tag = "A"
                Else
                    Dim pItem As New PresetItem(txtPremsg1.TBox.Text, cboPreKeys.CBox.Text, cboPreSend.CBox.Text)
                    ' One pixel narrower than the panel's client area;
                    ' SuppressPresetHorizontalScroll also runs after adding.
                    pItem.Width = flpPreset.ClientSize.Width - 1
                    AddHandler pItem.DeleteClicked, AddressOf PresetItem_DeleteClicked
                    AddHandler pItem.EditClicked, AddressOf PresetItem_EditClicked

                    flpPreset.Controls.Add(pItem)
                    RefreshPresetItemIsLast()
                    UpdateActivePresetsCount()
                    SuppressPresetHorizontalScroll()
                End If

                txtPremsg1.TBox.Text = String.Empty
                ' Inputs are reset only after a successful add or update; the send option goes
                ' back to its first entry.
                cboPreKeys.CBox.SelectedIndex = -1
                cboPreSend.CBox.SelectedIndex = 0
            Else
                MsgBox(ChangeLanguageForText("Shortcut") & " [" & cboPreKeys.CBox.Text & "] " & ChangeLanguageForText("already exists!Please specify another shortcut."), MsgBoxStyle.Information, PRODUCT_NAME)
                ' A duplicate shortcut exits here, so pnlPreset.Tag is not marked as changed.
                Exit Sub
            End If
            pnlPreset.Tag = "1"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first item whose Text exactly matches str (case-sensitive), or Nothing if none
    ''' matches or an exception is logged.
    ''' </summary>
    Private Function FinditemInListview(ByVal lsv As System.Windows.Forms.ListView, ByVal str As String) As System.Windows.Forms.ListViewItem
        Try
            For Each itm As System.Windows.Forms.ListViewItem In lsv.Items
                If itm.Text.Equals(str) Then Return itm
            Next
            Return Nothing
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the text box content as an escape message, or renames the selected item in edit mode.
    ''' Whitespace-only input is ignored, but the untrimmed text is stored.
    ''' </summary>
    Private Sub AddEscapeMesssage()
        Try
            If txtEscape.TBox.Text.Trim.Equals("") Then
                Exit Sub
            End If

            Dim lvm As System.Windows.Forms.ListViewItem = FinditemInListview(lsvEscape, txtEscape.TBox.Text)
            ' Edit mode is checked before the lookup result, so the first selected item is renamed
            ' in place and the button returns to add mode.
            If lblEscapeAdd.Tag = "E" AndAlso lsvEscape.SelectedItems.Count > 0 Then
                lvm = lsvEscape.SelectedItems(0)
                lvm.Text = txtEscape.TBox.Text
                lblEscapeAdd.Image = My.Resources.Add
                lblEscapeAdd.Tag = String.Empty
                txtEscape.TBox.Text = String.Empty
            ElseIf lvm Is Nothing Then
                lvm = New System.Windows.Forms.ListViewItem()
                lvm.Text = txtEscape.TBox.Text
                lsvEscape.Items.Add(lvm)
                AdjustListViewWidth(lsvEscape)
            Else
                MsgBox(ChangeLanguageForText("This message is already exists."), MsgBoxStyle.Information, PRODUCT_NAME)
                Exit Sub
            End If
            txtEscape.TBox.Text = String.Empty
            pnlEscape.Tag = "1"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive ordinal match against the existing presets. In edit mode the preset being
    ''' edited is skipped, so keeping its own key (for example "ctrl+d" against "Ctrl+D") is not a
    ''' conflict.
    ''' </summary>
    Private Function IsKeyExist(ByVal pKey As String) As Boolean
        For Each pi In flpPreset.Controls.OfType(Of PresetItem)()
            If pi.ShortcutKey.Equals(pKey, StringComparison.OrdinalIgnoreCase) Then
                If Not lblPresetAdd.Tag = "E" OrElse Not pi Is _editingPresetItem Then Return True
            End If
        Next

        Return False
    End Function

    Private Sub txtLinkserver_TextChanged(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then pnlLinkserver.Tag = "1"
    End Sub

    Private Sub txtReceivedFolderPath_TextChanged(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then pnldisplayoptions.Tag = "1"
    End Sub

    Private Sub pnlLinkserver_VisibleChanged(sender As Object, e As EventArgs) Handles pnlLinkserver.VisibleChanged
        txtLinkserver.Focus()
    End Sub

    ''' <summary>
    ''' Marks the chat panel as changed unless the form Tag is "L". The sender's name picks the
    ''' extra work for the bottom-notification and save-log boxes.
    ''' </summary>
    Private Sub ChatCheckedChanged(sender As Object, e As EventArgs) Handles _
           chkChatidle.CheckedChanged,
           chkAutocopy.CheckedChanged,
           chkBottom.CheckedChanged,
           chkPath.CheckedChanged,
           ChkLeaveGC.CheckedChanged,
           chkAddOffline.CheckedChanged,
           chkChatclose.CheckedChanged,
           chkSaveLog.CheckedChanged,
           chkenterchat.CheckedChanged,
           chkAutoSwitchNewTab.CheckedChanged,
           chkDonotFileAutoDownload.CheckedChanged

        Try
            If Me.Tag = "L" Then Exit Sub
            pnlchat.Tag = "1"

            If CType(sender, CheckBox).Name = chkBottom.Name Then EnableChatNotifyBottom()
            ' Download history is shown when the save-log box is unchecked and hidden when it is
            ' checked.
            If CType(sender, CheckBox).Name = chkSaveLog.Name Then ShowDownloadHistory(Not chkSaveLog.Checked)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub EnableChatNotifyBottom()
        Try
            lnkchatbottom.Enabled = chkBottom.Checked
            lblArrowChatBottom.Enabled = chkBottom.Checked
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub GeneralCheckedChanged(sender As Object, e As EventArgs) Handles _
        chkMessage.CheckedChanged,
        chkBuzz.CheckedChanged,
        chkSLogout.CheckedChanged,
        chkSlogin.CheckedChanged,
        chkStatusPopup.CheckedChanged,
        chkGenpopup.CheckedChanged,
        chkGenexit.CheckedChanged,
        chkStartup.CheckedChanged,
        chkSpellCheck.CheckedChanged,
        chkClickChat.CheckedChanged,
        chkRing.CheckedChanged
        If Not Me.Tag = "L" Then pnlGeneral.Tag = "1"
    End Sub

    Private Sub cboIdle_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then pnlGeneral.Tag = "1"
    End Sub

    Private Sub cboChatClose_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then pnlchat.Tag = "1"
    End Sub

    Private Sub cboChatIdle_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then pnlchat.Tag = "1"
    End Sub

    Private Sub chkOfflineUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkOfflineUser.CheckedChanged
        If Not Me.Tag = "L" Then
            chkOfflineUser.Tag = "1"
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    Private Sub chkSignOut_CheckedChanged(sender As Object, e As EventArgs) Handles chkSignOut.CheckedChanged
        If Not Me.Tag = "L" Then
            chkSignOut.Tag = "1"
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    Private Sub chkHidePhoto_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowPhoto.CheckedChanged
        If Not Me.Tag = "L" Then
            chkShowPhoto.Tag = "1"
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Index 1 shows the bottom-notification controls. Any other index hides them and unchecks
    ''' chkBottom; if that changes its state, ChatCheckedChanged runs and updates the bottom link's
    ''' enabled state.
    ''' </summary>
    Private Sub cboPopup_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then
            pnlchat.Tag = "1"
            If cboPopup.CBox.SelectedIndex = 1 Then
                chkBottom.Visible = True
                lnkchatbottom.Visible = True
                lblArrowChatBottom.Visible = True
                lblShowNewMessage.Visible = True
            Else
                chkBottom.Visible = False
                chkBottom.Checked = False
                lnkchatbottom.Visible = False
                lblArrowChatBottom.Visible = False
                lblShowNewMessage.Visible = False
            End If
        End If
    End Sub

    Private Sub cboChatHistory_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then pnlchat.Tag = "1"
    End Sub

    Private Sub lblEscapeAdd_Click(sender As Object, e As EventArgs) Handles lblEscapeAdd.Click
        Try
            AddEscapeMesssage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblEscapeDelete_Click(sender As Object, e As EventArgs) Handles lblEscapeDelete.Click
        DeleteEscapeMessage()
    End Sub

    ''' <summary>
    ''' Loads the selected escape message into the text box and switches the add button to the save
    ''' image and Tag "E", which AddEscapeMesssage reads as edit mode.
    ''' </summary>
    Private Sub lsvEscape_DoubleClick(sender As Object, e As EventArgs) Handles lsvEscape.DoubleClick
        Dim lvi As System.Windows.Forms.ListViewItem
        If lsvEscape.SelectedItems.Count > 0 Then
            lvi = lsvEscape.SelectedItems(0)
        End If
        If lvi IsNot Nothing Then
            txtEscape.TBox.Text = lvi.Text
            lblEscapeAdd.Image = My.Resources.Save
            lblEscapeAdd.Tag = "E"
        End If

    End Sub

    ''' <summary>
    ''' Enter adds or saves the message like the button does. Escape is only marked handled, so the
    ''' text box does not process it.
    ''' </summary>
    Private Sub txtEscape_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtEscape.KeyPress
        If e.KeyChar = Convert.ToChar(Keys.Enter) Then
            AddEscapeMesssage()
            e.Handled = True
        ElseIf e.KeyChar = Convert.ToChar(Keys.Escape) Then
            e.Handled = True
        End If
    End Sub

    Private Sub lblLogView_Click(sender As Object, e As EventArgs)
        ' Opens the log viewer with no filters, passing 1/1/1900 for both date arguments.
        OpenViewLogForm(Nothing, "", "", False, False, False, False, #1/1/1900#, #1/1/1900#, "")
    End Sub

    Private Sub cboWindowView_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then
            cboWindowView.Tag = "1"
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Besides marking display options as changed, re-applies the chat window background settings
    ''' for the newly chosen view.
    ''' </summary>
    Private Sub cboChatView_SelectionChangeCommitted(sender As Object, e As EventArgs)
        Try
            If Me.Tag = "L" Then Exit Sub
            pnldisplayoptions.Tag = "1"
            SetChatWindowBackgroundSettings()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lsvCustomGroup_MouseDoubleClick(sender As Object, e As MouseEventArgs)
        AddCustomGroup()
    End Sub

End Class
