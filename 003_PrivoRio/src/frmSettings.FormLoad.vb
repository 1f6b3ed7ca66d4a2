' Builds and fills the preferences window when it loads, and holds helpers for the reaction emoji
' list, rounded control shapes, right-to-left text boxes, side-menu label layout, hidden users and
' groups, and the chat room list. The load handler runs first: it wires the control events, fills
' every combo box, applies the Modcommon feature flags, picks the first panel to show, and then
' calls the loaders for each section. The hidden-user and chat-room loaders rebuild their flow
' panels from OMDB data. Each item's remove or double-click handler updates the database, the
' search box's SelectedUsers and the panel together. Settings that the combo boxes commit later
' depend on the item order added here.
Imports OM.OMDB.DTO
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.IO
Imports OM.File
Imports OM.DragDrop
Imports System.Data
Imports System.Drawing.Drawing2D
Imports Newtonsoft.Json
Imports System.Net.Sockets
Imports System.Web
Imports NHunspell
Imports NHunspellExtender
Imports OM.Common
Imports OM.Snip
Imports OM.ChatCommands
Imports OM.User

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder
#Region "Form Load"
    ''' <summary>
    ''' Any exception in the steps below is logged and ends the rest of loading. The language scan
    ''' has its own Try, so a failure there does not stop the later steps.
    ''' </summary>
    Private Sub frmSettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            ' The side-menu section headers start with the Display section shown as expanded (down
            ' arrow) and the other sections collapsed (right arrow).
            stcSettings.SplitterColor = Color.Transparent
            lblDisplay.Image = My.Resources.down_arrow_unsel
            lblMessage.Image = My.Resources.right_arrow_unsel
            lblOther.Image = My.Resources.right_arrow_unsel
            lblnetwork.Image = My.Resources.right_arrow_unsel

            Me.FixSoundIconSizes()

            ' Right padding the width of a vertical scrollbar keeps the hidden-user chips clear of
            ' the scrollbar when it appears, so no horizontal scroll is needed.
            Me.FLPHideUser.Padding = New Padding(0, 0, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, 0)
            Me.SuppressHorizontalScroll()
            Me.txtReceivedFolderPath.TBox.ReadOnly = True
            Me.txtReceivedFolderPath.TBox.BackColor = Color.White
            Me.txtReceivedFolderPath.TBox.ForeColor = Color.Gray

            Me.Text = Modcommon.PRODUCT_NAME & " - " & Modcommon.ChangeLanguageForText("Preferences")

            AddHandler flpChatRooms.Resize, AddressOf flpChatRooms_Resize
            AddHandler PnlChatRooms.Resize, AddressOf PnlChatRooms_Resize
            AddHandler PnlChatRooms.VisibleChanged, AddressOf PnlChatRooms_VisibleChanged
            ' Running the resize handler once by hand sizes the chat rooms panel now instead of
            ' waiting for the first real Resize event.
            PnlChatRooms_Resize(PnlChatRooms, EventArgs.Empty)

            AddHandler flpCustomGroup.Resize, AddressOf flpCustomGroup_Resize

            AddHandler txtHideUser.UserAdded, AddressOf OnUserAdded
            AddHandler txtHideUser.UserRemoved, AddressOf OnUserRemoved
            AddHandler txthidegroup.groupAdded, AddressOf OnGroupAdded
            AddHandler txthidegroup.groupRemoved, AddressOf OnGroupRemoved

            ' Most combo handlers use SelectionChangeCommitted, which fires only on user choice,
            ' so the SelectedIndex values set later in this method do not trigger them. The
            ' cbovdev and cbovcap handlers use SelectedIndexChanged, so they also fire on changes
            ' made in code.
            AddHandler cbointerval.Nbox.ValueChanged, AddressOf cbointerval_ValueChanged
            AddHandler cbointerval.Nbox.KeyPress, AddressOf cbointerval_KeyPress
            AddHandler cboWindowView.CBox.SelectionChangeCommitted, AddressOf cboWindowView_SelectionChangeCommitted
            AddHandler cboChatView.CBox.SelectionChangeCommitted, AddressOf cboChatView_SelectionChangeCommitted
            AddHandler cbovdev.CBox.SelectedIndexChanged, AddressOf cbovdev_SelectedIndexChanged
            AddHandler cbovcap.CBox.SelectedIndexChanged, AddressOf cbovcap_SelectedIndexChanged
            AddHandler cbocolormode.CBox.SelectionChangeCommitted, AddressOf cbocolormode_SelectionChangeCommitted
            AddHandler cboChatHistory.CBox.SelectionChangeCommitted, AddressOf cboChatHistory_SelectionChangeCommitted
            AddHandler cboPopup.CBox.SelectionChangeCommitted, AddressOf cboPopup_SelectionChangeCommitted
            AddHandler cboLanguage.CBox.SelectionChangeCommitted, AddressOf cboLanguage_SelectionChangeCommitted

            AddHandler cboSndinput.CBox.SelectionChangeCommitted, AddressOf cboSndinput_SelectionChangeCommitted
            AddHandler cboSndoutput.CBox.SelectionChangeCommitted, AddressOf cboSndoutput_SelectionChangeCommitted
            AddHandler cboMessageOutputDevices.CBox.SelectionChangeCommitted, AddressOf cboMessageOutputDevices_SelectionChangeCommitted
            AddHandler cboIdle.CBox.SelectionChangeCommitted, AddressOf cboIdle_SelectionChangeCommitted
            AddHandler cbochatclose.CBox.SelectionChangeCommitted, AddressOf cboChatClose_SelectionChangeCommitted

            AddHandler txtLinkserver.TBox.TextChanged, AddressOf txtLinkserver_TextChanged
            AddHandler txtEmail.TBox.TextChanged, AddressOf txtemail_TextChanged
            AddHandler txtPhone.TBox.TextChanged, AddressOf txtphone_TextChanged
            AddHandler txtTitle.TBox.TextChanged, AddressOf txtTitle_TextChanged
            AddHandler txtEmail.TBox.LostFocus, AddressOf txtEmail_LostFocus
            ' All five sound-file boxes share one TextChanged handler.
            AddHandler txtLogin.TBox.TextChanged, AddressOf SoundFiles_TextChanged
            AddHandler txtLogout.TBox.TextChanged, AddressOf SoundFiles_TextChanged
            AddHandler txtMessage.TBox.TextChanged, AddressOf SoundFiles_TextChanged
            AddHandler txtRing.TBox.TextChanged, AddressOf SoundFiles_TextChanged
            AddHandler txtBuzz.TBox.TextChanged, AddressOf SoundFiles_TextChanged
            AddHandler txtEscape.TBox.TextChanged, AddressOf txtescape_TextChanged
            AddHandler txtPremsg1.TBox.TextChanged, AddressOf txtPremsg1_TextChanged
            AddHandler txtStatus.TBox.TextChanged, AddressOf txtStatus_TextChanged
            AddHandler txtReplyMsg.TBox.TextChanged, AddressOf txtReplyMsg_TextChanged
            AddHandler txtPremsg1.TBox.PreviewKeyDown, AddressOf txtPremsg1_PreviewKeyDown

            ' The interval spinner cannot go below 10.
            cbointerval.Nbox.Minimum = 10

            ' Item order matters: handlers that read SelectedIndex map 0, 1 and 2 to the views in
            ' the order added here.
            cboWindowView.SuspendLayout()
            cboWindowView.CBox.Items.Add(Modcommon.ChangeLanguageForText("Popup"))
            cboWindowView.CBox.Items.Add(Modcommon.ChangeLanguageForText("Tabbed"))
            cboWindowView.CBox.Items.Add(Modcommon.ChangeLanguageForText("Single"))
            cboWindowView.ResumeLayout()

            cboChatView.SuspendLayout()
            cboChatView.CBox.Items.Add(Modcommon.ChangeLanguageForText("Compact"))
            cboChatView.CBox.Items.Add(Modcommon.ChangeLanguageForText("Bubble"))
            cboChatView.ResumeLayout()

            cbovidcodec.CBox.Items.Add(Modcommon.ChangeLanguageForText("Theora"))

            cboChatHistory.CBox.SuspendLayout()
            cboChatHistory.CBox.Items.Add(Modcommon.ChangeLanguageForText("None"))
            cboChatHistory.CBox.Items.Add(Modcommon.ChangeLanguageForText("Today"))
            cboChatHistory.CBox.Items.Add(Modcommon.ChangeLanguageForText("From Yesterday"))
            cboChatHistory.CBox.Items.Add(Modcommon.ChangeLanguageForText("Last 3 Days"))
            cboChatHistory.CBox.Items.Add(Modcommon.ChangeLanguageForText("Last 7 Days"))
            cboChatHistory.CBox.ResumeLayout()

            cboPopup.CBox.SuspendLayout()
            cboPopup.CBox.Items.Add(Modcommon.ChangeLanguageForText("Always on Top"))
            cboPopup.CBox.Items.Add(Modcommon.ChangeLanguageForText("In Minimized State"))
            cboPopup.CBox.Items.Add(Modcommon.ChangeLanguageForText("Non-Disturb Display"))
            cboPopup.CBox.ResumeLayout()

            cboIdle.CBox.SuspendLayout()
            ' The idle and auto-close lists hold fixed numeric strings that are not translated.
            ' Their defaults are set further down: idle to index 0 ("5") and auto-close to index 1
            ' ("10").
            cboIdle.CBox.Items.Add("5")
            cboIdle.CBox.Items.Add("10")
            cboIdle.CBox.Items.Add("15")
            cboIdle.CBox.Items.Add("20")
            cboIdle.CBox.ResumeLayout()

            cbochatclose.CBox.SuspendLayout()
            cbochatclose.CBox.Items.Add("5")
            cbochatclose.CBox.Items.Add("10")
            cbochatclose.CBox.Items.Add("15")
            cbochatclose.CBox.Items.Add("20")
            cbochatclose.CBox.ResumeLayout()

            cboPreSend.CBox.SuspendLayout()
            cboPreSend.CBox.Items.Add(Modcommon.ChangeLanguageForText("Yes"))
            cboPreSend.CBox.Items.Add(Modcommon.ChangeLanguageForText("No"))
            cboPreSend.CBox.ResumeLayout()

            Me.ChangeLanguage()

            ' Without a preset request, the display section is opened to the full height of its
            ' children and the other sections are collapsed to a 25-pixel header strip.
            If Not Modcommon.SHOWPRESET Then
                Me.pnldisp1.Height = Me.GetTotChildControlsHeight(pnldisp1)
                Me.pnlMsg1.Height = 25
                Me.pnlNetworkk.Height = 25
                Me.pnlOther.Height = 25
            End If

            ' The link server box can be edited only when sign-out is not disabled.
            If Modcommon.DISABLE_SIGNOUT = False Then
                txtLinkserver.ReadOnly = False
            Else
                txtLinkserver.ReadOnly = True
            End If

            ToolTip1.SetToolTip(lblChangePhoto, Modcommon.ChangeLanguageForText("Change Photo"))
            ToolTip1.SetToolTip(lblClearPhoto, Modcommon.ChangeLanguageForText("Clear Photo"))
            ToolTip1.SetToolTip(lblRefreshSound, Modcommon.ChangeLanguageForText("Reload Sound Devices"))
            ToolTip1.SetToolTip(lblVideoRefresh, Modcommon.ChangeLanguageForText("Reload Video Devices"))
            ToolTip1.SetToolTip(chkChatidle, Modcommon.ChangeLanguageForText("Show my Status as 'Idle' if I'm inactive for"))
            ' The current user is cached before the panel branch below, which may open sections
            ' that read it.
            _currentUser = UserServices.GetCurrentUser
            If Modcommon.CHANGE_PASSWORD = True Then
                lblChangePassword.Visible = True
            Else
                lblChangePassword.Visible = False
            End If
            If Modcommon.CHANGE_EMAIL_AND_PHONE = True Then
                txtPhone.ReadOnly = False
                txtEmail.ReadOnly = False
                txtTitle.ReadOnly = False
            Else
                txtPhone.ReadOnly = True
                txtEmail.ReadOnly = True
                txtTitle.ReadOnly = True
            End If
            DoubleBuffered = True

            ' Chooses the first panel to show. The order of checks gives login the highest
            ' priority, then custom status, then video, and falls back to display details. Each
            ' branch expands its section header and keeps an 18x18 copy of the selected label's
            ' icon in _selectedlabelimg.
            If Not Modcommon.SHOWPRESET Then
                _selectedbutton = lblDisplay
                If Modcommon.SHOWLOGIN Then
                    ButtonClick(lblnetwork, Nothing)
                    showpanel(pnlLinkserver, lblLinkserver)
                    _selectedlabelimg = New System.Drawing.Bitmap(My.Resources.ls_s, New System.Drawing.Size(18, 18))
                ElseIf Modcommon.SHOWCUSTOMSTATUS Then
                    ButtonClick(lblMessage, Nothing)
                    showpanel(PnlCustomStatus, lblCustomStatus)
                    _selectedlabelimg = New System.Drawing.Bitmap(My.Resources.custom_status, New System.Drawing.Size(18, 18))
                    LoadCustomStatus()
                ElseIf Modcommon.SHOWVIDEO Then
                    ButtonClick(lblOther, Nothing)
                    showpanel(pnlVideochat, lblVideochat)
                    _selectedlabelimg = New System.Drawing.Bitmap(My.Resources.video, New System.Drawing.Size(18, 18))
                    LoadRDInit(False)
                Else
                    Me.showpanel(pnldisplayoptions, lblName)
                    Me.lblName.Image = New Drawing.Bitmap(My.Resources.Display_Details_blue, New System.Drawing.Size(18, 18))
                    _selectedlabelimg = New System.Drawing.Bitmap(My.Resources.DisplayDetails, New System.Drawing.Size(18, 18))
                End If
            End If

            Me.cbocolormode.SuspendLayout()
            Me.cbocolormode.CBox.Items.Add("16-bit colors")
            Me.cbocolormode.CBox.Items.Add("24-bit colors")
            Me.cbocolormode.CBox.Items.Add("32-bit colors")
            Me.cbocolormode.ResumeLayout()
            ' Index 2 is the third item added, so the default colour mode is 32-bit.
            Me.cbocolormode.CBox.SelectedIndex = 2

            cboChat.CBox.SuspendLayout()
            cboChat.CBox.Items.Add(Modcommon.ChangeLanguageForText("Open Normal"))
            cboChat.CBox.Items.Add(Modcommon.ChangeLanguageForText("Minimize"))
            cboChat.CBox.Items.Add(Modcommon.ChangeLanguageForText("Close"))
            cboChat.CBox.ResumeLayout()
            ' Sets the default by text, so it only matches if the translated text equals the item
            ' added just above.
            Me.cboChat.CBox.Text = Modcommon.ChangeLanguageForText("Open Normal")

            ' AutoSize is turned off so the heights set below take effect.
            txtReplyMsg.AutoSize = False
            txtStatus.AutoSize = False

            ' All three controls get the tallest of their heights and cboChat's top. For example,
            ' with heights 24, 22 and 26 and cboChat.Top at 40, each becomes 26 high at top 40.
            Dim iHeight As Integer = Math.Max(cboChat.Height, Math.Max(txtStatus.Height, txtReplyMsg.Height))
            Dim iTop As Integer = cboChat.Top
            txtStatus.Height = iHeight
            txtReplyMsg.Height = iHeight
            cboChat.Height = iHeight
            txtStatus.Top = iTop
            txtReplyMsg.Top = iTop
            cboChat.Top = iTop

            SuspendLayout()
            ' At 96 DPI the form is 600 pixels tall. At other DPI the height is scaled by
            ' DPIHelper and the photo box is fixed at 120x120.
            If CURRENT_DPI = DPIType.DPI_96 Then
                Me.Height = 600
            Else
                Me.Height = DPIHelper.GetDPIHeight(600)
                pctPhoto.Size = New Size(120, 120)
            End If

            Me.StartPosition = FormStartPosition.CenterScreen
            ' The form's Tag is "L" while the rest of loading runs and is cleared near the end.
            ' Any handler that reads Tag in between sees "L".
            Me.Tag = "L"
            ResumeLayout()
            lblTitle.Text = PRODUCT_NAME & " - " & Modcommon.ChangeLanguageForText("Preferences")
            HideMinMaxButton()

            cboLanguage.SuspendLayout()
            Try
                ' Each .txt file in the Languages folder beside the executable becomes one entry.
                ' Mid is 1-based and drops the last four characters, so "English.txt" (11
                ' characters) gives Mid(..., 1, 7) = "English". "Template" is skipped. If the
                ' folder is missing, or no entry is added, the exception is logged under
                ' "frmSettings_Load2" and loading continues.
                Dim tmpfiles() As String = Directory.GetFiles(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath) & "\Languages\", String.Format("*.txt"))
                For Each file As String In tmpfiles
                    If (Not Mid(Path.GetFileName(file), 1, (Path.GetFileName(file).ToString().Length) - 4).Equals("Template")) Then
                        cboLanguage.CBox.Items.Add((Mid(Path.GetFileName(file), 1, (Path.GetFileName(file).ToString().Length) - 4)))
                    End If
                Next
                cboLanguage.CBox.SelectedIndex = 0
            Catch ex As Exception
                LogData("frmSettings_Load2", ex)
            End Try
            cboLanguage.ResumeLayout()

            cboIdle.CBox.SelectedIndex = 0
            cbochatclose.CBox.SelectedIndex = 1

            ' The link server comes from the registry under "Security", with an empty string if
            ' the value is absent. The value as read is also stored in the box's Tag next to the
            ' editable text.
            txtLinkserver.TBox.Text = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP, "")

            txtLinkserver.Tag = txtLinkserver.TBox.Text

            dgvStatus.BorderStyle = BorderStyle.None
            picvideo.BorderStyle = BorderStyle.None
            lsvEscape.BorderStyle = BorderStyle.None

            ' The section loaders run after the combo boxes are filled, so any selection they
            ' restore finds its items already present.
            LoadDisplayOptions()

            LoadShortCutKeys()

            Me.StyleGeneralPanel()
            Me.LoadGeneralOptions()
            Me.LoadPresetMessages()
            Me.LoadHideUsers()

            Me.lblChangePhoto.Visible = CHANGE_PROFILE_PICTURE
            Me.lblClearPhoto.Visible = CHANGE_PROFILE_PICTURE

            Me.lblRemoteDesktop.Visible = Modcommon.ENABLE_REMOTE_DESKTOP
            Me.lblvoicechat.Visible = Modcommon.ENABLE_VOICE_CHAT
            Me.lblVideochat.Visible = Modcommon.ENABLE_VIDEO_CHAT
            ' DoEvents lets pending window messages run, so the Visible changes above are
            ' processed before the labels are repositioned.
            System.Windows.Forms.Application.DoEvents()

            ' Repositioning reads the same ENABLE flags that set visibility just above, so both
            ' stay in step.
            Me.ResetOtherControlsLocation()

            If Modcommon.ENABLE_REMOTE_DESKTOP Then
                LoadRemoteDesktop()
            End If
            If Modcommon.ENABLE_VOICE_CHAT Then
                LoadVoiceChat()
            End If
            If Modcommon.ENABLE_VIDEO_CHAT Then
                LoadVideoChat()
            End If
            ' SHOWPRESET is cleared after use, so the preset layout applies only to the opening
            ' that asked for it.
            If Modcommon.SHOWPRESET Then
                Modcommon.SHOWPRESET = False
            End If

            Tag = String.Empty

            ' Each text box is switched to right-to-left or left-to-right according to the text
            ' just loaded into it.
            CheckSettingsRTL(txtEmail)
            CheckSettingsRTL(txtPhone)
            CheckSettingsRTL(txtTitle)
            CheckSettingsRTL(txtEscape)
            CheckSettingsRTL(txtStatus)
            CheckSettingsRTL(txtReplyMsg)
            CheckSettingsRTL(txtPremsg1)

            SetChatWindowBackgroundSettings()

            GetVoiceCodecSettingsFromServer(Nothing, Commands.CAD.None, "")

            txtTitle.Focus()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Emoji Replace"
    ''' <summary>
    ''' Puts the chosen emoji into one slot of the comma-separated reaction list, then updates the
    ''' editor web page and the reset link. EmojiID names the slot with an "emoimg" prefix. For
    ''' example, "emoimg3" gives postion 3, and arr(3) is replaced by data.
    ''' </summary>
    Public Sub ReplaceDefaultEmoji(data As String)
        Try

            ReplaceEmojiSymbolToUnicode(EmojiCode)

            Dim imgData As String = ReplaceEmojiSymbolToImage(data)

            Dim postion As Short
            Dim arr() As String = Split(_reactEmojiList, ",")
            ' If the suffix does not parse, postion stays 0 and the first slot is replaced. A
            ' suffix past the end of the list raises an exception, which is logged, and the web
            ' page is then left unchanged.
            Short.TryParse(EmojiID.Replace("emoimg", ""), postion)
            arr(postion) = data
            _reactEmojiList = String.Join(",", arr)

            ' The page script "editreactemoji" gets the image form of the emoji together with its
            ' slot ID, so the page can update the matching element.
            webEditEmoji.Document.InvokeScript("editreactemoji", New Object() {imgData, EmojiID})

            pnldisplayoptions.Tag = "1"

            ' The reset link is shown only while the list differs from the fixed six-entry
            ' default. A single changed slot makes it visible, and restoring every default hides
            ' it again.
            If _reactEmojiList.Equals("👍,❤,😂,😳,😢,🙏") Then
                lnkResetEmoji.Visible = False
            Else
                lnkResetEmoji.Visible = True
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the Emoji picker at a fixed offset of (360, 396) from the form's top-left corner,
    ''' passing this form as the last argument.
    ''' </summary>
    Private Function webEditEmoji_mouseclick(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            Dim em As New Emoji(Nothing, False, "", "", Me.Location.X + 360, Me.Location.Y + 396, False, Nothing, Me)
            em.Show()
            em.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "Curve Rectangle"
    ''' <summary>
    ''' Clips the control to a rounded rectangle by joining four quarter arcs clockwise from the
    ''' top-left. For example, with radius 10 on a 100x40 control, the arcs start at (0,0), (79,0),
    ''' (79,19) and (0,19). The -1 keeps the right and bottom arcs inside the last pixel row and
    ''' column. The clip is computed from the current size, so it must be applied again after a
    ''' resize.
    ''' </summary>
    Private Sub ApplyRoundedRegion(ctrl As Control, radius As Integer)
        Try
            Dim diameter As Integer = radius * 2
            Dim width As Integer = ctrl.Width
            Dim height As Integer = ctrl.Height

            Dim path As New GraphicsPath()
            path.AddArc(0, 0, diameter, diameter, 180, 90)
            path.AddArc(width - diameter - 1, 0, diameter, diameter, 270, 90)
            path.AddArc(width - diameter - 1, height - diameter - 1, diameter, diameter, 0, 90)
            path.AddArc(0, height - diameter - 1, diameter, diameter, 90, 90)
            path.CloseAllFigures()

            ctrl.Region = New Region(path)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Assign RTL"
    ''' <summary>
    ''' CheckRTL decides the direction from the box's current text. The property is set only when
    ''' the direction actually changes.
    ''' </summary>
    Private Sub CheckSettingsRTL(txtbox As FlatRoundedTextBox, Optional isFullRTL As Boolean = False)
        Try
            Dim isrtlbox As System.Windows.Forms.RightToLeft = CheckRTL(txtbox.TBox.Text, isFullRTL)
            If txtbox.TBox.RightToLeft <> isrtlbox Then
                ' Changing RightToLeft can leave text selected. If nothing was selected before,
                ' the selection is cleared again. Any exception here is ignored and not logged.
                Dim sel As Short = txtbox.TBox.SelectionLength
                txtbox.TBox.RightToLeft = isrtlbox
                If sel = 0 AndAlso txtbox.TBox.SelectionLength > 0 Then
                    txtbox.TBox.SelectionLength = 0
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Reset control positions based on remote desktop, video and voice chat "
    ''' <summary>
    ''' Places the video and voice labels in the slots below the fixed menu labels. The slot pitch
    ''' is label height plus the gap measured between lblGeneral and lblChat. With height 20 and gap
    ''' 5, slot 4 is at y = 4*20 + 4*5 + 5 = 105. If remote desktop is off, its slot is freed and
    ''' video moves up to slot 3 (y = 80).
    ''' </summary>
    Private Sub ResetOtherControlsLocation()
        Dim count As Short = 4
        Dim xLocation As Short = lblGeneral.Location.X
        Dim lblheight As Integer = lblGeneral.Height
        Dim gap As Integer = lblChat.Location.Y - (lblGeneral.Location.Y + lblheight)

        If Not Modcommon.ENABLE_REMOTE_DESKTOP Then
            count -= 1
        End If

        ' Voice chat takes the slot after video when video is shown, and otherwise takes video's
        ' slot.
        If Modcommon.ENABLE_VIDEO_CHAT Then
            lblVideochat.Location = New System.Drawing.Point(xLocation, count * lblheight + count * gap + 5)
            count += 1
        End If
        If Modcommon.ENABLE_VOICE_CHAT Then
            lblvoicechat.Location = New System.Drawing.Point(xLocation, count * lblheight + count * gap + 5)
        End If
    End Sub
#End Region

#Region "Load Hide Users"
    ''' <summary>
    ''' Rebuilds the hidden users and groups from GetHideUserGroups. A row with UserId 0 is a group
    ''' keyed by GroupName, and any other row is a user. Each row adds a removable CurveUser chip to
    ''' the matching flow panel and a matching SearchUser to the search box's SelectedUsers, so both
    ''' stay in step. A Nothing list leaves both empty.
    ''' </summary>
    Private Sub LoadHideUsers()
        Try
            Dim hideuserlist As List(Of HideUserGroup) = GetHideUserGroups()
            If hideuserlist Is Nothing Then
                Exit Sub
            End If
            For Each userlist In hideuserlist

                If userlist.UserId = 0 Then

                    Dim container As New CurveUser(userlist.GroupName)
                    container.SetFontSize(8.5)

                    ' The lambda captures this row's container, so removing it deletes exactly
                    ' that chip. Exit For stops the loop right after Remove, because changing the
                    ' collection mid-enumeration would throw.
                    AddHandler container.RemoveUser,
                            Sub(displayName As String)
                                For Each item In txthidegroup.SelectedUsers
                                    If item.Name = displayName Then
                                        txthidegroup.SelectedUsers.Remove(item)
                                        Exit For
                                    End If
                                Next
                                ' Groups are removed from the database by name with user ID 0.
                                ' After that the remaining chips are resized and the new last chip
                                ' gets no bottom margin.
                                OMDB.RemoveHideUserGroup(0, displayName)
                                FLPhidegroup.Controls.Remove(container)
                                Me.txthidegroup.LoadUsers()
                                FLPhidegroup.Controls.Cast(Of System.Windows.Forms.Control).ToList.ForEach(Sub(c) DirectCast(c, CurveUser).UserNameWidth = Me.GetusercontrolWidth)
                                If FLPhidegroup.Controls.Count > 0 Then
                                    DirectCast(FLPhidegroup.Controls(FLPhidegroup.Controls.Count - 1), CurveUser).BottomMargin = 0
                                End If
                            End Sub
                    FLPhidegroup.Controls.Add(container)
                    ' Group entries are marked with UserKey "G" and UserId 0.
                    txthidegroup.SelectedUsers.Add(New SearchUser() With {.UserId = 0, .Name = userlist.GroupName, .UserKey = "G"})

                Else

                    ' UserCollection.GetUser is looked up by ID for the chip name, the chip key
                    ' and the SearchUser fields.
                    Dim container As New CurveUser(UserCollection.GetUser(userlist.UserId).Name)
                    container.SetFontSize(8.5)

                    AddHandler container.RemoveUser,
                            Sub(displayName As String)
                                For Each item In txtHideUser.SelectedUsers
                                    If item.Name = displayName Then
                                        txtHideUser.SelectedUsers.Remove(item)
                                        Exit For
                                    End If
                                Next
                                ' The user's database row is found by looking up the displayed
                                ' name, so this depends on GetUser resolving that name to the same
                                ' user.
                                OMDB.RemoveHideUserGroup(UserCollection.GetUser(displayName).UserId)
                                FLPHideUser.Controls.Remove(container)
                                Me.txtHideUser.LoadUsers()
                                FLPHideUser.Controls.Cast(Of System.Windows.Forms.Control).ToList.ForEach(Sub(c) DirectCast(c, CurveUser).UserNameWidth = Me.GetusercontrolWidth)
                                If FLPHideUser.Controls.Count > 0 Then
                                    DirectCast(FLPHideUser.Controls(FLPHideUser.Controls.Count - 1), CurveUser).BottomMargin = 0
                                End If
                            End Sub

                    container.UserKey = UserCollection.GetUser(userlist.UserId).UserId
                    FLPHideUser.Controls.Add(container)

                    txtHideUser.SelectedUsers.Add(New SearchUser() With {.UserId = UserCollection.GetUser(userlist.UserId).UserId, .Name = UserCollection.GetUser(userlist.UserId).Name, .UserKey = UserCollection.GetUser(userlist.UserId).Key})
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        Finally
        End Try
    End Sub

#End Region

#Region "Load Chat Rooms"

    ''' <summary>
    ''' Layout is suspended for the whole rebuild and resumed in Finally, so it is restored even if
    ''' a query throws.
    ''' </summary>
    Private Sub LoadChatRooms()

        flpChatRooms.SuspendLayout()
        Try

            ' Old items are copied to a list before Clear and are disposed afterwards, because
            ' Clear only detaches controls and does not free them.
            Dim oldRoomItems As List(Of System.Windows.Forms.Control) = flpChatRooms.Controls.Cast(Of System.Windows.Forms.Control).ToList
            flpChatRooms.Controls.Clear()
            For Each oldItem In oldRoomItems
                oldItem.Dispose()
            Next

            Dim chatrooms As List(Of OM.OMDB.DTO.ChatRoom) = Modcommon.OMDB.GetChatRooms
            For Each room In chatrooms

                ' role is the current user's role in the room, or empty if they are not a member.
                ' iCount counts the other members: a room of 5 that includes the current user
                ' shows 4. Both IDs are compared as strings.
                Dim chatroomusers As List(Of ChatRoomUser) = Modcommon.OMDB.GetChatRoomUsers(room.ChatRoomID)
                Dim role As String = ""
                Dim iCount As Integer = chatroomusers.Count
                For Each member In chatroomusers

                    If CStr(member.ServerUserID) = CStr(Client().UserId) Then
                        role = member.Role
                        iCount -= 1
                    End If

                Next

                Dim userItem = New ChatRoomItem(room.GetRoomName, room.ChatRoomID, role, iCount)
                ' Each item is sized to the panel's current usable width.
                userItem.Width = GetChatRoomItemWidth()

                AddHandler userItem.EditClicked, AddressOf ChatRoomItem_EditClicked
                AddHandler userItem.DeleteClicked, AddressOf ChatRoomItem_DeleteClicked
                AddHandler userItem.DoubleClick, AddressOf ChatRoomItem_DoubleClick

                flpChatRooms.Controls.Add(userItem)

            Next

            ' Marks which item is last after every room has been added.
            RefreshChatRoomItemIsLast()
        Catch ex As Exception
            LogData(ex)

        Finally

            flpChatRooms.ResumeLayout()
            ' These run after ResumeLayout, so they work on the final set of items.
            SuppressChatRoomsHorizontalScroll()
            LayoutChatRoomItems()
        End Try
    End Sub

    ''' <summary>
    ''' Handles a double-click on a chat room item. _selectedChatRoomItem is stored before
    ''' AddChatRoomclick runs, so that call sees the item that was double-clicked.
    ''' </summary>
    Private Sub ChatRoomItem_DoubleClick(sender As Object, e As EventArgs)
        Try
            Dim customitem As ChatRoomItem = TryCast(sender, ChatRoomItem)
            If customitem Is Nothing Then Return
            _selectedChatRoomItem = customitem
            AddChatRoomclick(customitem.RoomName, customitem.ChatRoomId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region


End Class
