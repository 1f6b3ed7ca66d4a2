' Handles the settings form's event logic for sound, remote-desktop and chat option controls, the
' received-files storage folder, custom-group refresh, the theme picker window, and hover styling
' of navigation and action labels. Several change handlers record edits by setting a panel's or
' checkbox's Tag to "1", and skip that while the form's own Tag is "L". Folder changes flow from
' lblChangeFolder_Click or ResetFolder into ChangeStoragePath, which commits through
' ChangeFilePath and may restart the application. Custom-group refresh registers a callback keyed
' by a unique id before sending the request. The theme picker is kept as a single instance in
' _chooseTheme, created on demand and cleared when it closes.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Threading
Imports OM.Client
Imports OM.Common
Imports OM.Common.Template
Imports OM.DragDrop
Imports OM.Plugin
Imports OM.RD

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Flags pnlRemoteDesktop with Tag "1" when a colour mode is committed. Nothing is flagged
    ''' while the form's own Tag is "L".
    ''' </summary>
    Private Sub cbocolormode_SelectionChangeCommitted(sender As System.Object, e As System.EventArgs)
        If Not Tag = "L" Then
            pnlRemoteDesktop.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Both sound device lists share pnlVoiceChat as their change flag, under the same "L" guard as
    ''' the colour mode list.
    ''' </summary>
    Private Sub cboSndinput_SelectionChangeCommitted(sender As System.Object, e As System.EventArgs)
        If Not Tag = "L" Then
            pnlVoiceChat.Tag = "1"
        End If
    End Sub

    Private Sub cboSndoutput_SelectionChangeCommitted(sender As System.Object, e As System.EventArgs)
        If Not Tag = "L" Then
            pnlVoiceChat.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' The message output device flags pnldisplayoptions rather than the voice chat panel, under
    ''' the same "L" guard.
    ''' </summary>
    Private Sub cboMessageOutputDevices_SelectionChangeCommitted(sender As System.Object, e As System.EventArgs)
        If Not Tag = "L" Then
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Unlike the combo handlers, the interval handlers flag pnlRemoteDesktop without checking the
    ''' form's Tag, so they set it even while that Tag is "L".
    ''' </summary>
    Private Sub cbointerval_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        pnlRemoteDesktop.Tag = "1"
    End Sub

    ''' <summary>
    ''' IsNumeric on the typed character means only digit keys flag the panel. For example, '5'
    ''' flags it, while 'a' or Backspace leave it unchanged.
    ''' </summary>
    Private Sub cbointerval_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If IsNumeric(e.KeyChar) Then
            pnlRemoteDesktop.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Shared TextChanged handler for the sound-file boxes. It compares the box's Tag with its
    ''' current Text and flags pnldisplayoptions only when Tag is set and differs. For example, Tag
    ''' "ring.wav" with Text "ring2.wav" flags, while a box whose Tag is Nothing never flags. Once
    ''' set, the flag stays "1" even if the text is typed back to match Tag.
    ''' </summary>
    Private Sub SoundFiles_TextChanged(sender As System.Object, e As System.EventArgs)
        Dim t As TextBox = CType(sender, TextBox)
        If t IsNot Nothing Then
            If t.Tag IsNot Nothing AndAlso Not t.Tag.Equals(t.Text) Then
                pnldisplayoptions.Tag = "1"
            End If
        End If
    End Sub

    Private Sub lblChangePassword_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblChangePassword.LinkClicked
        ChangePassword.ShowDialog()
        ChangePassword.BringToFront()
    End Sub

    Private Sub lblRefreshSound_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRefreshSound.Click
        Try
            ' Runs ThreadLoadRDInit on a thread-pool thread so the click returns at once. The
            ' Catch only sees failures to queue the work item, not exceptions thrown inside
            ' ThreadLoadRDInit.
            ThreadPool.QueueUserWorkItem(Sub() ThreadLoadRDInit())
        Catch ex As Exception
            Func.LogData("frmSettings_Load1", ex)
        End Try
    End Sub

    Private Sub lblRefreshSound_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRefreshSound.MouseHover
        Me.lblRefreshSound.Image = My.Resources.refreshsound_blue
    End Sub

    Private Sub lblRefreshSound_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRefreshSound.MouseLeave
        Me.lblRefreshSound.Image = My.Resources.refreshsound_grey
    End Sub

    ''' <summary>
    ''' Marks both the checkbox's own Tag and pnldisplayoptions, so this particular option is
    ''' recorded as changed as well as its panel. chkRecentUsers below works the same way, and both
    ''' skip flagging while the form's Tag is "L".
    ''' </summary>
    Private Sub chkFavouriteUsers_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkFavouriteUsers.CheckedChanged
        If Not Tag = "L" Then
            chkFavouriteUsers.Tag = "1"
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    Private Sub chkRecentUsers_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkRecentUsers.CheckedChanged
        If Not Tag = "L" Then
            chkRecentUsers.Tag = "1"
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Tab from cboPreKeys moves focus to cboPreSend explicitly. Setting IsInputKey makes Tab reach
    ''' the control as an ordinary key, so the form's tab-order navigation doesn't also move focus.
    ''' Together with the next handler this forms the chain txtPremsg1, cboPreKeys, cboPreSend.
    ''' </summary>
    Private Sub cboPreKeys_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        If e.KeyCode = Keys.Tab Then
            cboPreSend.Focus()
            e.IsInputKey = True
        End If
    End Sub

    Private Sub txtPremsg1_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        If e.KeyCode = Keys.Tab Then
            cboPreKeys.Focus()
            e.IsInputKey = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the folder's ACL holds at least one Allow rule and no Deny rule whose
    ''' rights include both the Write and CreateFiles bits. Explicit and inherited rules are read
    ''' with SecurityIdentifier identities and are evaluated regardless of which account they name.
    ''' A missing folder reaches the caller as a plain Exception, while lacking rights to read the
    ''' ACL yields False.
    ''' </summary>
    Private Function CheckFolderPermission(ByVal path As String) As Boolean
        Try
            Dim folderSecurity As DirectorySecurity
            Dim rules As AuthorizationRuleCollection
            Dim current_read_permission As AccessControlType
            Dim rule As FileSystemAccessRule
            Dim read_permission_deny As Boolean = False
            Dim read_permission_allow As Boolean = False
            folderSecurity = Nothing
            Try
                ' DirectoryNotFoundException is rethrown as a generic Exception. The
                ' UnauthorizedAccessException handler below does not catch it, so it propagates to
                ' the caller.
                folderSecurity = Directory.GetAccessControl(path)
            Catch dir_ex As DirectoryNotFoundException
                Throw New Exception("DirectoryNotFoundException")
            End Try

            ' A Nothing security object or rule collection is treated as no permission.
            If folderSecurity Is Nothing Then
                Return False
            End If
            rules = folderSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
            If rules Is Nothing Then
                Return False
            End If
            For Each rule In rules
                ' A rule matches only when every bit of the combined Write|CreateFiles mask is
                ' present. For example, a rule granting Modify or FullControl contains all Write
                ' bits and matches, a ReadAndExecute rule doesn't, and a Deny rule on AppendData
                ' alone fails the mask and is ignored.
                If ((CInt(FileSystemRights.Write) Or CInt(FileSystemRights.CreateFiles)) And rule.FileSystemRights) = (CInt(FileSystemRights.Write) Or CInt(FileSystemRights.CreateFiles)) Then
                    current_read_permission = rule.AccessControlType
                    If current_read_permission = AccessControlType.Allow Then
                        read_permission_allow = True
                    ElseIf current_read_permission = AccessControlType.Deny Then
                        read_permission_deny = True
                    End If
                End If
            Next
            ' One matching Deny outweighs any number of matching Allow rules, and an ACL with no
            ' matching rules returns False.
            Return read_permission_allow = True AndAlso read_permission_deny = False
        Catch unEx As UnauthorizedAccessException
            ' Lacking permission to read the ACL counts as having no write permission.
            Return False
        End Try
    End Function

    Private Sub lblChangeFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblChangeFolder.Click
        Try
            Using fbd As New FolderBrowserDialog
                fbd.Description = ChangeLanguageForText("Select a folder")
                If fbd.ShowDialog() = DialogResult.OK Then
                    ' Choosing the folder already in FILE_PATH does nothing. Otherwise the write
                    ' check runs before the text box is touched, so a refused folder leaves the
                    ' displayed path as it was.
                    If Not FILE_PATH = fbd.SelectedPath Then
                        If CheckFolderPermission(fbd.SelectedPath) Then
                            txtReceivedFolderPath.TBox.Text = fbd.SelectedPath
                            ChangeStoragePath()
                        Else
                            MessageBox.Show(ChangeLanguageForText("No Permission for Folder"), PRODUCT_NAME)
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            ' A folder that disappears between selection and the ACL read ends here, through the
            ' exception CheckFolderPermission rethrows, and is only logged.
            LogData("lblChangeFolder_LinkClicked", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Commits the path in txtReceivedFolderPath against FILE_PATH. A different path goes through
    ''' ChangeFilePath. On success, settings are saved, the unread mail count is reset to 0 and
    ''' stored under "unreadmailcount", and a restart is offered. On failure the box reverts to
    ''' FILE_PATH. When the box already matches FILE_PATH, only SaveStoragePath runs.
    ''' </summary>
    Private Sub ChangeStoragePath()
        Try
            If Not FILE_PATH = txtReceivedFolderPath.TBox.Text Then
                If ChangeFilePath() Then
                    pnldisplayoptions.Tag = "1"
                    SaveChatSettings()
                    UNREAD_MAIL = 0
                    OMDB.SaveSettingstoDB("unreadmailcount", CStr(UNREAD_MAIL))
                    If MessageBox.Show(ChangeLanguageForText("Need to restart for this change to take effect. Are you sure to continue?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        ' Yes starts PRODUCT_EXE_NAME.exe with the application directory as its
                        ' argument and then exits this instance. No keeps running with the new
                        ' settings already saved.
                        Process.Start(PRODUCT_EXE_NAME + ".exe", Path.GetDirectoryName(Application.ExecutablePath))
                        Application.Exit()
                    End If
                Else
                    txtReceivedFolderPath.TBox.Text = FILE_PATH
                End If
            Else
                SaveStoragePath()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblOpenFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOpenFolder.Click
        Try
            ' The text box value is handed to explorer.exe as is, with no check that the folder
            ' exists.
            Dim folder As String = txtReceivedFolderPath.TBox.Text
            System.Diagnostics.Process.Start("explorer.exe", folder)
        Catch ex As Exception
            LogData("lblOpenFolder_LinkClicked", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the default storage folder as Pictures\PRODUCT_FOLDER_NAME\&lt;Number2String of
    ''' user id × 1000&gt;, creates it, and commits it through ChangeStoragePath when it differs
    ''' from the displayed path. A registry user id of 0 returns without changing anything.
    ''' </summary>
    Public Sub ResetFolder()
        Try

            Dim fileLocation As String
            Dim user_id As Long = RegistryHelper.GetUserID()
            If user_id = 0 Then Return
            Dim default_pic_path As String = KnownFolders.GetPath(KnownFolder.Pictures)
            ' The id is multiplied by 1000 before conversion to Integer, so user id 42 gives 42000
            ' for Number2String. An id above 2147483 overflows CInt, and the Catch below logs the
            ' exception with no folder change.
            Dim dir As String = Number2String(CInt(user_id * 1000))
            fileLocation = Path.Combine(Path.Combine(default_pic_path, PRODUCT_FOLDER_NAME), dir)
            CreateDir(fileLocation)

            Dim old_path As String = txtReceivedFolderPath.TBox.Text
            ' This compares against the text box, but ChangeStoragePath compares against
            ' FILE_PATH. So if FILE_PATH already equals the new location, only SaveStoragePath
            ' runs.
            If Not fileLocation = old_path Then
                txtReceivedFolderPath.TBox.Text = fileLocation
                ChangeStoragePath()
            End If
        Catch ex As Exception
            LogData("ResetFolder", ex)
        End Try
    End Sub

    Private Sub lblResetFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblResetFolder.Click
        ResetFolder()
    End Sub

    Private Sub lnkDownloadLog_Click(sender As System.Object, e As System.EventArgs) Handles lnkDownloadLogs.Click
        Try
            DownloadLogsHelper.ShowDownloadLogsForm()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub lblRefreshCusGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRefreshCusGroup.Click
        Try
            ToggleCustomGroupLoadIcon(True)
            Dim uniqueid As String = Func.GetUniqueAlphaNumericID()
            ToDoDelegateArgTask.Add(uniqueid, AddressOf RefreshCustomGroupResponseFromServer)
            CustomGroupHelper.RequestCustomGroups(uniqueid, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty or null Body means success: groups are reloaded, and the user list's favourites
    ''' view is refreshed when favourites are enabled and neither the recent nor the all-users tab
    ''' is selected. A non-empty Body is shown as a message owned by this form. The loading icon is
    ''' hidden first in both cases.
    ''' </summary>
    Public Sub RefreshCustomGroupResponseFromServer(ByVal m As OM.Packet.protocol.client.Message)
        Try
            ToggleCustomGroupLoadIcon(False)
            If String.IsNullOrEmpty(m.Body) Then
                LoadCustomGroups()
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    frmUsers.ShowFavouriteUsers(True)
                End If
            Else
                MessageBox.Show(Me, m.Body, PRODUCT_NAME)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lnkChatBackground_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkChatBackground.LinkClicked
        ' Forwards to the theme picker click handler, passing Nothing for both arguments because
        ' that handler reads neither.
        lblChooseTheme_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Keeps at most one picker in _chooseTheme. An existing picker is restored from minimised and
    ''' raised; otherwise a new one is created next to lblChooseTheme.
    ''' </summary>
    Private Sub lblChooseTheme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblChooseTheme.Click
        Try
            If Not _chooseTheme Is Nothing Then
                If _chooseTheme.WindowState = FormWindowState.Minimized Then
                    _chooseTheme.WindowState = FormWindowState.Normal
                End If
                _chooseTheme.BringToFront()
            Else
                _chooseTheme = New ChooseTheme
                Dim scr As Rectangle = System.Windows.Forms.Screen.FromHandle(Me.Handle).WorkingArea
                Dim pt As Point = GetFormLocation()
                ' Centres the picker horizontally on the label, shifted 20 px right. For example,
                ' form X 100, TableLayoutPanel1 width 200, label X 30 and picker width 300 give
                ' 100 + 200 + 30 - 150 + 20 = 200. The division yields a Double that is rounded
                ' when assigned to Integer.
                Dim targetleft As Integer = pt.X + Me.TableLayoutPanel1.Width + Me.lblChooseTheme.Location.X - _chooseTheme.Width / 2 + 20
                ' Puts the picker's bottom edge at the label's top. For example, form Y 50, title
                ' height 30, label Y 400 and picker height 250 give 230.
                Dim targettop As Integer = pt.Y + Me.lblTitle.Height + Me.lblChooseTheme.Location.Y - _chooseTheme.Height
                _chooseTheme.Location = New Point(targetleft, targettop)
                ' FormClosed routes to CloseChooseTheme, which clears _chooseTheme so the next
                ' click builds a fresh picker.
                AddHandler _chooseTheme.FormClosed, AddressOf CloseChooseTheme
                _chooseTheme.Show()
                _chooseTheme.BringToFront()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parameterless FormClosed handler, accepted through VB's relaxed delegate conversion. It
    ''' detaches itself before disposing, so the closed picker no longer refers back to this form,
    ''' and then sets the field to Nothing in every case.
    ''' </summary>
    Private Sub CloseChooseTheme()
        Try
            If Not _chooseTheme Is Nothing Then
                RemoveHandler _chooseTheme.FormClosed, AddressOf CloseChooseTheme
                _chooseTheme.Dispose()
            End If
            _chooseTheme = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the theme only when the checkbox differs from IS_DARK_THEME, so setting the box to
    ''' the current theme does nothing. There is no "L" check here, and Tag "1" is set only when a
    ''' change is applied.
    ''' </summary>
    Private Sub chkDarkTheme_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkDarkTheme.CheckedChanged
        Try
            If Not IS_DARK_THEME = chkDarkTheme.Checked Then
                Actions.ChangeTheme(chkDarkTheme.Checked)
                chkDarkTheme.Tag = "1"
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hovering a navigation label swaps in the highlighted icon, scaled to 18×18, and the blue
    ''' text colour. The matching MouseLeave restores the plain icon and grey text only when the
    ''' label is not the one named in _selectedlabelname, so the selected section stays highlighted.
    ''' Each pair below follows the same pattern with its own icons.
    ''' </summary>
    Private Sub lblName_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblName.MouseHover
        ReplaceLabelImage(lblName, My.Resources.Display_Details_blue, New Size(18, 18))
        lblName.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblName_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblName.MouseLeave
        ' _selectedlabelname is compared with the control's Name, so it has to hold the exact
        ' name, such as "lblName", for the highlight to stay.
        If Not _selectedlabelname.Equals(lblName.Name) Then
            ReplaceLabelImage(lblName, My.Resources.DisplayDetails, New Size(18, 18))
            lblName.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblFilter_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblFilter.MouseHover
        ReplaceLabelImage(lblFilter, My.Resources.Filters_blue, New Size(18, 18))
        lblFilter.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblFilter_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblFilter.MouseLeave
        If Not _selectedlabelname.Equals(lblFilter.Name) Then
            ReplaceLabelImage(lblFilter, My.Resources.Filters, New Size(18, 18))
            lblFilter.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblCustomGroup_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblCustomGroup.MouseHover
        ReplaceLabelImage(lblCustomGroup, My.Resources.groups_sel, New Size(18, 18))
        lblCustomGroup.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblCustomGroup_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblCustomGroup.MouseLeave
        If Not _selectedlabelname.Equals(lblCustomGroup.Name) Then
            ReplaceLabelImage(lblCustomGroup, My.Resources.groups, New Size(18, 18))
            lblCustomGroup.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblChatRooms_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblChatRooms.MouseHover
        ReplaceLabelImage(lblChatRooms, My.Resources.chat_rooms_sel, New Size(18, 18))
        lblChatRooms.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblChatRooms_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblChatRooms.MouseLeave
        If Not _selectedlabelname.Equals(lblChatRooms.Name) Then
            ReplaceLabelImage(lblChatRooms, My.Resources.chat_rooms, New Size(18, 18))
            lblChatRooms.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblPremsg_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblPremsg.MouseHover
        ReplaceLabelImage(lblPremsg, My.Resources.preset_messages_sel, New Size(18, 18))
        lblPremsg.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblPremsg_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblPremsg.MouseLeave
        If Not _selectedlabelname.Equals(lblPremsg.Name) Then
            ReplaceLabelImage(lblPremsg, My.Resources.preset_messages, New Size(18, 18))
            lblPremsg.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblEscmsg_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblEscmsg.MouseHover
        ReplaceLabelImage(lblEscmsg, My.Resources.escape_messages_sel, New Size(18, 18))
        lblEscmsg.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblEscmsg_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblEscmsg.MouseLeave
        If Not _selectedlabelname.Equals(lblEscmsg.Name) Then
            ReplaceLabelImage(lblEscmsg, My.Resources.escape_messages, New Size(18, 18))
            lblEscmsg.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblCustomStatus_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblCustomStatus.MouseHover
        ReplaceLabelImage(lblCustomStatus, My.Resources.custom_status_sel, New Size(18, 18))
        lblCustomStatus.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblCustomStatus_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblCustomStatus.MouseLeave
        If Not _selectedlabelname.Equals(lblCustomStatus.Name) Then
            ReplaceLabelImage(lblCustomStatus, My.Resources.custom_status, New Size(18, 18))
            lblCustomStatus.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblGeneral_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblGeneral.MouseHover
        ReplaceLabelImage(lblGeneral, My.Resources.general_sel, New Size(18, 18))
        lblGeneral.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblGeneral_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblGeneral.MouseLeave
        If Not _selectedlabelname.Equals(lblGeneral.Name) Then
            ReplaceLabelImage(lblGeneral, My.Resources.General, New Size(18, 18))
            lblGeneral.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblChat_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblChat.MouseHover
        ReplaceLabelImage(lblChat, My.Resources.chat_blue, New Size(18, 18))
        lblChat.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblChat_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblChat.MouseLeave
        If Not _selectedlabelname.Equals(lblChat.Name) Then
            ReplaceLabelImage(lblChat, My.Resources.chat, New Size(18, 18))
            lblChat.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblRemoteDesktop_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblRemoteDesktop.MouseHover
        ReplaceLabelImage(lblRemoteDesktop, My.Resources.remote_desktop_sel, New Size(18, 18))
        lblRemoteDesktop.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblRemoteDesktop_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblRemoteDesktop.MouseLeave
        If Not _selectedlabelname.Equals(lblRemoteDesktop.Name) Then
            ReplaceLabelImage(lblRemoteDesktop, My.Resources.remote_desktop, New Size(18, 18))
            lblRemoteDesktop.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblVideochat_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblVideochat.MouseHover
        ReplaceLabelImage(lblVideochat, My.Resources.video_sel, New Size(18, 18))
        lblVideochat.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblVideochat_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblVideochat.MouseLeave
        If Not _selectedlabelname.Equals(lblVideochat.Name) Then
            ReplaceLabelImage(lblVideochat, My.Resources.video, New Size(18, 18))
            lblVideochat.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblvoicechat_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblvoicechat.MouseHover
        ReplaceLabelImage(lblvoicechat, My.Resources.audio_sel, New Size(18, 18))
        lblvoicechat.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblvoicechat_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblvoicechat.MouseLeave
        If Not _selectedlabelname.Equals(lblvoicechat.Name) Then
            ReplaceLabelImage(lblvoicechat, My.Resources.audio, New Size(18, 18))
            lblvoicechat.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblLinkserver_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblLinkserver.MouseHover
        ReplaceLabelImage(lblLinkserver, My.Resources.server_service_sel, New Size(18, 18))
        lblLinkserver.ForeColor = Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblLinkserver_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblLinkserver.MouseLeave
        If Not _selectedlabelname.Equals(lblLinkserver.Name) Then
            ReplaceLabelImage(lblLinkserver, My.Resources.server_service, New Size(18, 18))
            lblLinkserver.ForeColor = Color.FromArgb(85, 85, 85)
        End If
    End Sub

    ''' <summary>
    ''' Shared by the four section header labels. A BackColor equal to ARGB white (255,255,255)
    ''' selects the down-arrow icons and any other colour the right-arrow icons, on hover and leave
    ''' alike.
    ''' </summary>
    Private Sub lblOther_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblOther.MouseHover, lblDisplay.MouseHover, lblMessage.MouseHover, lblnetwork.MouseHover
        Dim l = CType(sender, Label)
        If l.BackColor = Color.FromArgb(255, 255, 255) Then
            l.Image = My.Resources.down_arrow_sel
        Else
            l.Image = My.Resources.right_arrow_sel
        End If
    End Sub

    Private Sub lblOther_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblOther.MouseLeave, lblDisplay.MouseLeave, lblMessage.MouseLeave, lblnetwork.MouseLeave
        Dim l = CType(sender, Label)
        If l.BackColor = Color.FromArgb(255, 255, 255) Then
            l.Image = My.Resources.down_arrow_unsel
        Else
            l.Image = My.Resources.right_arrow_unsel
        End If
    End Sub

    Private Sub lblAddCusGroup_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblAddCusGroup.MouseHover
        lblAddCusGroup.Image = My.Resources.add_20px_hover
    End Sub

    Private Sub lblAddCusGroup_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblAddCusGroup.MouseLeave
        lblAddCusGroup.Image = My.Resources.add_20px
    End Sub

    Private Sub lblRefreshCusGroup_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblRefreshCusGroup.MouseHover
        lblRefreshCusGroup.Image = My.Resources.refresh_20px_hover
    End Sub

    Private Sub lblRefreshCusGroup_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblRefreshCusGroup.MouseLeave
        lblRefreshCusGroup.Image = My.Resources.refresh_20px
    End Sub

    ''' <summary>
    ''' Play icons for the five sound rows are scaled to the hovered label's own size rather than to
    ''' 18×18.
    ''' </summary>
    Private Sub lblLoginPlay_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblMessagePlay.MouseHover, lblLogoutPlay.MouseHover, lblLoginPlay.MouseHover, lblRingPlay.MouseHover, lblBuzzPlay.MouseHover
        Dim l = CType(sender, Label)
        ReplaceLabelImage(l, My.Resources.play_outline_18_blue, New Size(l.Width, l.Height))
    End Sub

    Private Sub lblLoginPlay_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblMessagePlay.MouseLeave, lblLogoutPlay.MouseLeave, lblLoginPlay.MouseLeave, lblRingPlay.MouseLeave, lblBuzzPlay.MouseLeave
        Dim l = CType(sender, Label)
        ReplaceLabelImage(l, My.Resources.play_outline_18, New Size(l.Width, l.Height))
    End Sub

    ''' <summary>
    ''' Shared by the five browse labels. The icon is regenerated at the label's own size on each
    ''' event through ReplaceLabelImage.
    ''' </summary>
    Private Sub lblLogoutBrowse_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblMessageBrowse.MouseHover, lblLogoutBrowse.MouseHover, lblLoginBrowse.MouseHover, lblRingBrowse.MouseHover, lblBuzzBrowse.MouseHover
        Dim l = CType(sender, Label)
        ReplaceLabelImage(l, My.Resources.folder_outline_20, New Size(l.Width, l.Height))
    End Sub

    Private Sub lblLogoutBrowse_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblMessageBrowse.MouseLeave, lblLogoutBrowse.MouseLeave, lblLoginBrowse.MouseLeave, lblRingBrowse.MouseLeave, lblBuzzBrowse.MouseLeave
        Dim l = CType(sender, Label)
        ReplaceLabelImage(l, My.Resources.folder_outline_20, New Size(l.Width, l.Height))
    End Sub

    ''' <summary>
    ''' While lblPresetAdd.Tag is "E" the save icon shows on both hover and leave. Any other Tag
    ''' switches between the two add icons.
    ''' </summary>
    Private Sub lblPresetAdd_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblPresetAdd.MouseHover
        If lblPresetAdd.Tag = "E" Then
            lblPresetAdd.Image = My.Resources.save
        Else
            lblPresetAdd.Image = My.Resources.add_20px_hover
        End If
    End Sub

    Private Sub lblPresetAdd_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblPresetAdd.MouseLeave
        If lblPresetAdd.Tag = "E" Then
            lblPresetAdd.Image = My.Resources.save
        Else
            lblPresetAdd.Image = My.Resources.add_20px
        End If
    End Sub

    Private Sub lblPresetDelete_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblPresetDelete.MouseHover
        lblPresetDelete.Image = My.Resources.delete_20px_hover
    End Sub

    ''' <summary>
    ''' Assigns a fresh Bitmap scaled to size before disposing the previous image, so the label
    ''' never displays a disposed image. Each My.Resources read returns a new object, so disposing
    ''' the old bitmap doesn't affect later reads. The source image passed in is left for the
    ''' caller.
    ''' </summary>
    Private Sub ReplaceLabelImage(ByVal l As Label, ByVal source As Image, ByVal size As Size)
        Dim old As Image = l.Image
        l.Image = New Bitmap(source, size)
        If old IsNot Nothing Then old.Dispose()
    End Sub

End Class
