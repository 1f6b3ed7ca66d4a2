' Saves the settings window's changes. Each settings panel marks itself as changed by setting its
' Tag to "1", and Applysettings checks those markers in a fixed order, calling a save routine for
' each marked panel. The save routines write the values to the local database, UserSettings or the
' registry, copy them into global cache variables, and refresh the main user list or main window.
' Some sections also set flags, and if any flag is set they are all sent together in one
' SyncClientSettings.SendClientSettings call. Other members send a theme change that was not saved
' when the window closes, paint a rounded border on the status grid, and copy the storage folder's
' top-level files into a new folder.
Imports System.IO
Imports System.Threading
Imports System.Management
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports ListViewItem = System.Windows.Forms.ListViewItem
Imports OM.Common
Imports OM.Plugin
Imports OM.OMDB.DTO
Partial Public Class frmSettings
	Inherits frmBorder
	''' <summary>
	''' Runs the sections in order: link server, group order, hidden users, display options, theme,
	''' preset messages, escape messages, custom status, general, chat, remote desktop, video and
	''' voice. The save routines shown here catch their own errors. A throw from the database calls
	''' made directly in this body, however, skips every later section and the final sync.
	''' </summary>
	Private Sub Applysettings()
		Dim presetmessage As Boolean
		Dim Escapemessage As Boolean
		Dim customStatus As Boolean
		Dim displayoption As Boolean
		Dim displaychat As Boolean
		Dim darkTheme As Boolean
		Try
			' Tag is an Object compared late-bound, so a Tag of Nothing compares as an empty
			' string and that section is skipped.
			If (pnlLinkserver.Tag = "1") Then
				SaveLinkServerSettings()
			End If
			' Sort orders are renumbered from each group's position in the flow panel, and
			' controls that are not GroupItem are skipped. For example, groups shown in the order
			' B, A, C get 1, 2, 3. Only a group whose stored order differs is written to the
			' database and to the server.
			If (PnlBorderCustomgroup.Tag = "1") Then
				Dim Index As Integer = 0
				For Each ctr As Control In flpCustomGroup.Controls
					If TypeOf ctr Is GroupItem Then
						Dim grp As GroupItem = CType(ctr, GroupItem)
						Dim SortOrder As Integer = (Index + 1)
						If grp.GroupData.SortOrder <> SortOrder Then
							Dim customgroupid As Integer = grp.GroupData.CustomGroupID
							OMDB.UpdateSortOrder(customgroupid, SortOrder)
							SortCustomGroupToServer(grp.GroupData.ServerCustomGroupID, SortOrder)
							grp.GroupData.SortOrder = SortOrder
						End If
						Index += 1
					End If
				Next
				' The marker is cleared here, so a second apply does not send the same order
				' again.
				PnlBorderCustomgroup.Tag = ""
				' Reloads the favourites list so it shows the new group order.
				frmUsers.ShowFavouriteUsers(False)
			End If
			If pnlHideUser.Tag = "1" Then
				SaveHideUserSettings()
				' A change to hidden users is sent to other clients through the displayoption flag
				' of the sync call.
				displayoption = True
			End If
			If pnldisplayoptions.Tag = "1" Then
				SaveDisplayOptions()
				darkTheme = True
			End If
			If chkDarkTheme.Tag = "1" Then
				' The tag is cleared here, so SendDisplayOptionClientSettings does not send the
				' theme a second time when the window closes.
				chkDarkTheme.Tag = String.Empty
				darkTheme = True
			End If
			If pnlPreset.Tag = "1" Then
				' Preset messages are replaced as a whole: all stored rows are deleted, then the
				' editor's list is inserted again. Escape messages and custom status below work
				' the same way.
				OMDB.DeletePresetMessages()
				AddPresetMessageToDB()
				frmUsers.ShowPresetMsgInMenu()
				presetmessage = True
			End If
			If pnlEscape.Tag = "1" Then
				OMDB.DeleteEscapeMessages()
				AddEscapeMessageToDB()
				Escapemessage = True
			End If
			If PnlCustomStatus.Tag = "1" Then
				OMDB.DeleteCustomStatus()
				AddCustomStatusToDB()
				frmUsers.LoadCustomStatus()
				customStatus = True
			End If
			If (pnlGeneral.Tag = "1") Then
				SaveGeneralSettings()
			End If
			If (pnlchat.Tag = "1") Then
				SaveChatSettings()
				' Chat settings are synced only when an emoji code is present. Saving chat
				' settings without one stays local.
				If Not String.IsNullOrEmpty(EmojiCode) Then
					displaychat = True
				End If
			End If
			If (pnlRemoteDesktop.Tag = "1") Then
				SaveRemoteDesktopSettings()
			End If
			If (pnlVideochat.Tag = "1") Then
				SaveVideoChatSettings()
			End If
			If (pnlVoiceChat.Tag = "1") Then
				SaveVoiceChatSettings()
			End If
			If (presetmessage = True OrElse
				Escapemessage = True OrElse
				customStatus = True OrElse
				displayoption = True OrElse
				displaychat = True OrElse
				darkTheme = True) Then
				' A single call sends every changed category. Its first, second and eighth
				' arguments are fixed.
				SyncClientSettings.SendClientSettings(False, True, presetmessage, Escapemessage, customStatus, displayoption, displaychat, False, darkTheme)
			End If
		Catch ex As Exception
			LogData("Applysettings", ex)
		End Try
	End Sub

	''' <summary>
	''' Sends the theme only if the theme checkbox is still marked. The tag is cleared first so it
	''' is sent once, and the send runs on the thread pool so closing the window does not wait for
	''' it.
	''' </summary>
	Private Sub SendDisplayOptionClientSettings()
		Try
			If chkDarkTheme.Tag = "1" Then
				chkDarkTheme.Tag = String.Empty
				ThreadPool.QueueUserWorkItem(Sub() SyncClientSettings.SendDisplayOptionSettings())
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>A theme switched (applied at once) and not saved is still sent when the window closes.</summary>
	Private Sub frmSettings_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
		SendDisplayOptionClientSettings()
	End Sub

	''' <summary>
	''' Handles painting for dgvStatus. It draws over the grid a 5-pixel rounded border: radius 5
	''' gives 10×10 corner arcs. gridRect is one pixel smaller than the control so the right and
	''' bottom edges fall inside it.
	''' </summary>
	Private Sub dgvPremsg_Paint(sender As Object, e As PaintEventArgs) Handles dgvStatus.Paint
		Try
			Dim grid = DirectCast(sender, DataGridView)
			Dim g = e.Graphics
			g.SmoothingMode = SmoothingMode.AntiAlias
			Dim radius As Integer = 5
			Dim gridRect = New Rectangle(0, 0, grid.Width - 1, grid.Height - 1)
			Dim arcSize As Integer = radius * 2
			' Find the background color from a parent (so we can erase the rounded corners)
			Dim backColor As Color = Color.White
			' Walks up the parent chain to the nearest ancestor that is not transparent. If there
			' is none, the corners are filled with White.
			Dim ctl As Control = grid.Parent
			While ctl IsNot Nothing
				If ctl.BackColor <> Color.Transparent Then
					backColor = ctl.BackColor
					Exit While
				End If
				ctl = ctl.Parent
			End While

			Using path As New GraphicsPath()
				' The arcs start at 180° in the top-left corner and go clockwise, so CloseFigure
				' joins them into one rounded rectangle.
				path.AddArc(gridRect.X, gridRect.Y, arcSize, arcSize, 180, 90)
				' Top left 
				path.AddArc(gridRect.Right - arcSize, gridRect.Y, arcSize, arcSize, 270, 90)
				' Top right 
				path.AddArc(gridRect.Right - arcSize, gridRect.Bottom - arcSize, arcSize, arcSize, 0, 90)
				' Bottom right 
				path.AddArc(gridRect.X, gridRect.Bottom - arcSize, arcSize, arcSize, 90, 90)
				' Bottom left 
				path.CloseFigure()

				' Fill the rounded corners with the color from a parent
				Using complementRegion As New Region(New Rectangle(0, 0, grid.Width, grid.Height))
					' The full client rectangle minus the rounded path leaves only the four corner
					' slivers, which are painted over.
					complementRegion.Exclude(path)
					Using br As New SolidBrush(backColor)
						g.FillRegion(br, complementRegion)
					End Using
				End Using

				Using p As New Pen(Color.LightGray, 1)
					' Inset alignment keeps the one-pixel stroke inside the path, so it is not
					' clipped at the control's edge.
					p.Alignment = PenAlignment.Inset
					g.DrawPath(p, path)
				End Using
			End Using
			' Redraw the bottom line of the column headers (since we erased it) 
			Dim y As Integer = grid.ColumnHeadersHeight - 1
			Using p As New Pen(Color.LightGray, 1)
				' The line runs from x=1 to Width-2, inside the side borders. With a 30-pixel
				' header it is drawn at y=29.
				g.DrawLine(p, 1, y, grid.Width - 2, y)
			End Using
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Rebuilds the hidden list from scratch: it clears the cached HIDE_USER_GROUPS, deletes every
	''' stored row, then inserts one row per child of the two panels. Every child is cast to
	''' CurveUser.
	''' </summary>
	Public Sub SaveHideUserSettings()
		Try
			HIDE_USER_GROUPS = Nothing
			OMDB.DeleteHideUserGroup()
			For Each ctr As CurveUser In FLPhidegroup.Controls
				' Group entries are stored with user id 0 and their display label as the group
				' name.
				AddHideUserGroupToDB(0, ctr.lblDisplayname.Text)
			Next
			For Each ctr As CurveUser In FLPHideUser.Controls
				' User entries are stored with the id looked up from UserKey and the control's
				' Name as the group name.
				AddHideUserGroupToDB(UserID(ctr.UserKey), ctr.Name)
			Next
			' Reapplies hiding in the main user list from the saved data.
			frmUsers.Hideuserandgroups()
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Inserts one row. A failure is logged here, so the caller's loop goes on with the remaining
	''' rows.
	''' </summary>
	Private Sub AddHideUserGroupToDB(userid As Integer, groupname As String)
		Try
			Dim HideusergroupData As HideUserGroup = New HideUserGroup
			HideusergroupData.UserId = userid
			HideusergroupData.GroupName = groupname
			OMDB.AddHideUserGroup(HideusergroupData)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Returns True only when every top-level file was copied. It returns False when the user
	''' declines or when any copy fails. GetDirectories runs before the Try, so a missing source
	''' throws out to the caller.
	''' </summary>
	Private Function DirectoryCopy(ByVal sourceDirName As String, ByVal destDirName As String, ByVal copySubDirs As Boolean) As Boolean
		Dim Isstorage As Boolean
		Dim dir As DirectoryInfo = New DirectoryInfo(sourceDirName)
		Dim dirs As DirectoryInfo() = dir.GetDirectories()
		Try
			If (Not dir.Exists) Then
				Throw New DirectoryNotFoundException(Convert.ToString("Source directory does not exist or could not be found: ") & sourceDirName)
			End If
			Dim Isuccesscreate As Boolean = True
			If (Not Directory.Exists(destDirName)) Then
				Directory.CreateDirectory(destDirName)
			Else
				' An existing destination is taken as a used storage folder only if its database
				' path holds OM.db3. In that case the user is asked, and answering No copies
				' nothing.
				Dim dbfile As String = Path.Combine(ToDbPath(destDirName), "OM.db3")
				If (File.Exists(dbfile)) Then
					If MessageBox.Show(ChangeLanguageForText("Storage Folder is not empty. Do you want to continue?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.No Then
						Isuccesscreate = False
					End If
				End If
			End If
			If Isuccesscreate Then
				' Only top-level files are copied. Each existing target is deleted first because
				' CopyTo with overwrite False throws when the file exists. A file that fails is
				' logged and the copy stops with the result False.
				Dim files As FileInfo() = dir.GetFiles()
				For Each file As FileInfo In files
					Dim temppath As String = Path.Combine(destDirName, file.Name)
					Try
						DeleteFile(temppath)
						file.CopyTo(temppath, False)
					Catch ex As Exception
						LogData(ex)
						Return False
					End Try
				Next
				Isstorage = True
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
		Return Isstorage
	End Function

	Private Function ChangeFilePath() As Boolean
		Dim Issuccesschange As Boolean
		Try
			' Copies from the current FILE_PATH to the folder typed in the text box. An exception
			' that leaves DirectoryCopy is shown with its inner exception and stack trace, then
			' logged, and the result stays False.
			Issuccesschange = DirectoryCopy(FILE_PATH, txtReceivedFolderPath.TBox.Text, True)
		Catch ex As Exception
			Dim msg As StringBuilder = New StringBuilder
			msg.Append(ex.Message)
			If Not IsNothing(ex.InnerException) Then
				msg.Append(vbNewLine).Append(ex.InnerException)
			End If
			If Not IsNothing(ex.StackTrace) Then
				msg.Append(vbNewLine).Append(ex.StackTrace)
			End If
			MsgBox(msg)
			LogData(ex)
		End Try
		Return Issuccesschange
	End Function

	''' <summary>
	''' Builds a ChatOptions record for storage, mirrors the same values into global cache
	''' variables, then stores the storage path and the react emoji list.
	''' </summary>
	Private Sub SaveChatSettings()
		Try
			'Save in DB
			Dim chatOptions As New ChatOptions()
			chatOptions.ChatIdle = chkChatidle.Checked
			chatOptions.AutoCopy = chkAutocopy.Checked
			chatOptions.Bottom = chkBottom.Checked
			chatOptions.MsgNotifyBottom = isMsgNotify
			chatOptions.AddOffline = chkAddOffline.Checked
			chatOptions.AutoSwitchNewTab = chkAutoSwitchNewTab.Checked
			IS_AUTO_SWITCH_NEW_TAB = chatOptions.AutoSwitchNewTab
			chatOptions.DonotFileAutoDownload = chkDonotFileAutoDownload.Checked
			Client().IsDonotFileAutoDownload = chatOptions.DonotFileAutoDownload
			chatOptions.AllowEnter = chkenterchat.Checked
			ALLOW_ENTER = chkenterchat.Checked
			' The value is inverted: a checked box means logs are not saved. Checked gives SaveLog
			' False, and CHATLOG_SAVE below becomes False as well.
			chatOptions.SaveLog = Not chkSaveLog.Checked
			chatOptions.ChatClose = chkChatclose.Checked
			chatOptions.Popup = ChangeEnglishText(cboPopup.CBox.Text)
			chatOptions.ChatHistory = ChangeEnglishText(cboChatHistory.CBox.Text)
			chatOptions.NetworkPath = chkPath.Checked
			chatOptions.ChatCloseMinute = cbochatclose.CBox.Text
			chatOptions.ChatIdleMinute = cboIdle.CBox.Text

			'Save in cache
			CHATLOG_SAVE = chatOptions.SaveLog
			SetChatLogSaveRelatedSettings()
			CHAT_IDLE = chkChatidle.Checked
			CHAT_AUTOCOPY = chkAutocopy.Checked
			CHAT_BOTTOM = chkBottom.Checked
			' The cached flag comes from the link text and not from isMsgNotify. Any text other
			' than exactly "Message" gives True.
			If Not lnkchatbottom.Text.Equals("Message") Then
				MSG_NOTIFY_BOTTOM = True
			Else
				MSG_NOTIFY_BOTTOM = False
			End If
			CHAT_POPUP = ChangeEnglishText(cboPopup.CBox.Text)
			' If ChangeEnglishText returns Nothing, the cache holds an empty string instead.
			If CHAT_POPUP Is Nothing Then
				CHAT_POPUP = String.Empty
			End If
			CHAT_HISTORY = ChangeEnglishText(cboChatHistory.CBox.Text)
			CONVERT_TO_NETWORK_PATH = chkPath.Checked
			' Empty minute text keeps the previous CLOSE_INACTIVE_CHAT_MIN.
			If Not String.IsNullOrEmpty(cbochatclose.CBox.Text) Then
				CLOSE_INACTIVE_CHAT_MIN = cbochatclose.CBox.Text
			End If
			UserSettings.SetChatOptions(chatOptions)
			' The storage path is written on every chat save, even when it has not changed.
			SaveStoragePath()
			If Not String.IsNullOrEmpty(_reactEmojiList) Then
				SaveReactMessage(_reactEmojiList)
			End If

			If chkAddOffline.Checked <> ADD_OFFLINEUSER_GROUP_CHAT Then
				ADD_OFFLINEUSER_GROUP_CHAT = chkAddOffline.Checked
			End If
			If chkChatclose.Checked <> CLOSE_INACTIVE_CHAT Then
				CLOSE_INACTIVE_CHAT = chkChatclose.Checked
			End If
			' Called after CLOSE_INACTIVE_CHAT is updated, so it works from the new value.
			EnableCloseInactiveChatsSingleView()
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub ShowDownloadHistory(ByVal val As Boolean)
		Try
			lnkDownloadLogs.Visible = val
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub SaveStoragePath()
		Try
			' Writes under the "Settings" key, using FOLDER_PATH as the value name.
			RegistryHelper.SetValue("Settings", FOLDER_PATH, txtReceivedFolderPath.TBox.Text)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub SaveRemoteDesktopSettings()
		Try
			Dim RemoteDesktopOptions As New RemoteDesktopOptions
			' Stores the selected index, which is -1 when nothing is selected.
			RemoteDesktopOptions.colormode = cbocolormode.CBox.SelectedIndex
			RemoteDesktopOptions.updateinterval = cbointerval.Nbox.Value
			RemoteDesktopOptions.sharecursor = chksharecursor.Checked
			RemoteDesktopOptions.controldesktop = chkcontrol.Checked
			UserSettings.SetRemoteDesktopOptions(RemoteDesktopOptions)
			UpdateRemoteDesktopSettings(UpdateRDType.All, String.Empty)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub SaveVideoChatSettings()
		Try
			Dim vdi As New VideochatOptions
			' The camera is stored as its list index in text form, for example index 2 is stored
			' as "2".
			vdi.camera = CType(cbovdev.CBox.SelectedIndex, String)
			Dim itmd As ItemData = CType(cbovcap.CBox.SelectedItem, ItemData)
			vdi.captureformat = itmd.text
			vdi.captureformatkey = itmd.id
			UserSettings.SetvideochatOptions(vdi)
			UpdateVideoSettings(UpdateRDType.All, String.Empty)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Replaces a chosen device id with the last working id when the device names match. For
	''' example, a selected "Headset" with id 3 and a last working "Headset" with id 1 is stored as
	''' "1".
	''' </summary>
	Private Sub SaveVoiceChatSettings()
		Try
			Dim vcop As New VoiceChatOptions
			Dim successSetting As VoiceChatSuccessDeviceOptions = UserSettings.GetVoiceChatSuccessDeviceOptions()
			Dim successInputDeviceID As Short
			Dim successOutputDeviceID As Short
			Dim successduplex As Boolean
			' A value that does not parse leaves the id at 0.
			Integer.TryParse(successSetting.successInputDeviceID, successInputDeviceID)
			Integer.TryParse(successSetting.successOutputDeviceID, successOutputDeviceID)
			Boolean.TryParse(successSetting.successduplex, successduplex)
			' Nothing is replaced with an empty string so the Equals calls below can run.
			If String.IsNullOrEmpty(successSetting.successInputDeviceName) Then
				successSetting.successInputDeviceName = String.Empty
			End If
			If String.IsNullOrEmpty(successSetting.successOutputDeviceName) Then
				successSetting.successOutputDeviceName = String.Empty
			End If

			' The sound system is always set to WASAPI, whatever was stored before.
			vcop.soundsystem = CStr(SoundSystem.SOUNDSYSTEM_WASAPI)
			vcop.echocancel = chkechocancel.Checked

			Dim itmd = CType(cboSndinput.CBox.SelectedItem, ItemData)
			vcop.inputdeviceid = itmd.id
			vcop.inputdevicename = itmd.text
			If CDbl(vcop.inputdeviceid) > -1 AndAlso successSetting.successInputDeviceName.Equals(vcop.inputdevicename) Then
				vcop.inputdeviceid = CType(successInputDeviceID, String)
			End If

			itmd = CType(cboSndoutput.CBox.SelectedItem, ItemData)
			vcop.outputdeviceid = itmd.id
			vcop.outputdevicename = itmd.text
			If CDbl(vcop.outputdeviceid) > -1 AndAlso successSetting.successOutputDeviceName.Equals(vcop.outputdevicename) Then
				vcop.outputdeviceid = CType(successOutputDeviceID, String)
			End If

			vcop.mastervolume = CType(trbvolume.Value, String)
			vcop.voiceactivationlevel = CType(trbvoiceact.Value, String)
			UserSettings.SetVoiceChatOptions(vcop)
			' Revalidates only when at least one device id is 0 or above and it differs from the
			' last working id, or when duplex differs. For example, input 1 matching 1 but output
			' 2 against 0 triggers SetValidDevice.
			If CDbl(vcop.inputdeviceid) > -1 OrElse CDbl(vcop.outputdeviceid) > -1 Then
				If (CDbl(vcop.inputdeviceid) > -1 AndAlso (CDbl(vcop.inputdeviceid) <> successInputDeviceID)) OrElse (CDbl(vcop.outputdeviceid) > -1 AndAlso (CDbl(vcop.outputdeviceid) <> successOutputDeviceID)) OrElse
					 vcop.duplex <> successduplex Then
					OM.RD.ValidateDevice.SetValidDevice(vcop.duplex, vcop.echocancel, CType(vcop.inputdeviceid, Short), CType(vcop.outputdeviceid, Short))
				End If
			End If
			' Sound settings are applied on every voice save, whether or not validation ran.
			UpdateSoundSettings(UpdateRDType.All, 0)
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	Private Sub SaveGeneralSettings()
		Try
			Dim soundOptions As New SoundOptions
			soundOptions.LoginSound = txtLogin.TBox.Text
			soundOptions.LogoutSound = txtLogout.TBox.Text
			soundOptions.MessageSound = txtMessage.TBox.Text
			soundOptions.RingSound = txtRing.TBox.Text
			soundOptions.BuzzSound = txtBuzz.TBox.Text
			' The device name is cached before InitPlaySoundDevice runs, so that call sees the new
			' device.
			Dim itmd As ItemData = CType(cboMessageOutputDevices.CBox.SelectedItem, ItemData)
			MESSAGE_SOUND_DEVICE = itmd.text
			soundOptions.MessageSoundDevice = MESSAGE_SOUND_DEVICE
			InitPlaySoundDevice()
			MESSAGE_SOUND = soundOptions.MessageSound
			BUZZ_SOUND = soundOptions.BuzzSound
			LOGIN_SOUND = soundOptions.LoginSound
			LOGOUT_SOUND = soundOptions.LogoutSound
			RING_SOUND = soundOptions.RingSound
			UserSettings.SetSoundOptions(soundOptions)
			SetWindowsStartupSettings(chkStartup.Checked)

			Dim generalOptions = New GeneralOptions
			generalOptions.ConfirmationExit = chkGenexit.Checked
			generalOptions.SpellCheck = chkSpellCheck.Checked
			generalOptions.ClickChat = chkClickChat.Checked

			generalOptions.ShowPopupMessage = chkGenpopup.Checked
			generalOptions.StatusPopup = chkStatusPopup.Checked

			generalOptions.IsLoginSound = chkSlogin.Checked
			generalOptions.IsLogoutSound = chkSLogout.Checked
			generalOptions.IsMessageSound = chkMessage.Checked
			generalOptions.IsRingSound = chkRing.Checked
			generalOptions.IsBuzzSound = chkBuzz.Checked

			generalOptions.ShowIdle = togIdle.Checked
			generalOptions.IdleMinute = cboIdle.CBox.Text

			If Not String.IsNullOrEmpty(generalOptions.IdleMinute) Then
				' IIf evaluates both branches. With the toggle on and the text "10", the interval
				' is 10. With the toggle off, it is 0.
				SystemIdleTimer.SetIdleInterval(CType(IIf(togIdle.Checked, Val(generalOptions.IdleMinute), 0), Short))
			End If
			generalOptions.Language = cboLanguage.CBox.Text
			generalOptions.OfflineUser = chkOfflineUser.Checked
			generalOptions.SignOut = chkSignOut.Checked

			OFFLINEUSER_SEPARATEGROUP = generalOptions.OfflineUser

			' The request to all devices is sent only when the option differs from the cached
			' SIGN_OUT.
			If generalOptions.SignOut <> SIGN_OUT Then
				SIGN_OUT = generalOptions.SignOut
				RequestAllDeviceSignout()
			End If

			' Offline users are regrouped only when that checkbox was marked as changed.
			If chkOfflineUser.Tag = "1" Then
				ShowOfflineusersinSameGroup()
			End If

			OM_LANGUAGE = cboLanguage.CBox.Text

			UserSettings.SetGeneralOptions(generalOptions)

			SHOW_POPUP_MESSAGE = chkGenpopup.Checked
			' The main window refreshes popup status only when the value actually changes.
			If SHOW_STATUS_POPUP <> chkStatusPopup.Checked Then
				SHOW_STATUS_POPUP = chkStatusPopup.Checked
				frmMain.ShowPopupStatus()
			End If

			IS_LOGIN_SOUND = chkSlogin.Checked
			IS_LOGOUT_SOUND = chkSLogout.Checked
			IS_MESSAGE_SOUND = chkMessage.Checked
			IS_RING_SOUND = chkRing.Checked
			IS_BUZZ_SOUND = chkBuzz.Checked

			CLICK_CHAT = chkClickChat.Checked

			' Spell check is switched only on change, which avoids switching it needlessly on each
			' save.
			If SPELL_CHECK <> chkSpellCheck.Checked Then
				SPELL_CHECK = chkSpellCheck.Checked
				DoggleSpellCheck()
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub
End Class
