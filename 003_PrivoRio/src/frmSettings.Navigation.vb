' Runs the settings form's left-hand navigation and saves what its panels edit. Clicking a
' category header highlights it, picks a default sub-item panel, and expands or collapses the
' header's group panel one 32-pixel step per timer tick. Clicking a sub-item switches the visible
' panel and loads its data. The fields _pp, flag, _slbl, _selectedlabelname and _selectedlabelimg
' carry the current header, the animating panel and the highlighted sub-item between handlers.
' Each handler must call showpanel before it overwrites _selectedlabelimg, because showpanel
' restores the previous item's icon from that field. The file also saves preset and escape
' messages, display options, email and the link server address, and sends custom group add and
' sort commands to the server.
Imports OM.User
Imports System.Media
Imports OM.Common
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports OM.OMDB
Imports OM.Client
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.Plugin
Imports OM.Snip

Partial Public Class frmSettings
    Inherits frmBorder

#Region "Variables"
#End Region


#Region "Functions and Sub Routines"
    Private Sub ButtonClick(sender As Object, e As EventArgs) Handles lblOther.Click, lblDisplay.Click,
        lblMessage.Click, lblnetwork.Click, lblTitle.Click
        Try
            Dim lbl = CType(sender, Label)
            ' While SHOWLOGIN is true, clicks on every header except lblnetwork are ignored.
            If SHOWLOGIN AndAlso Not lbl.Name.Equals("lblnetwork") Then
                Exit Sub
            End If

            ' A white background marks the header that is already selected, so a repeated click on
            ' it does nothing.
            If lbl.BackColor = Color.FromArgb(255, 255, 255) Then
                Exit Sub 'already clicked
            End If
            lbl.Image = My.Resources.down_arrow_unsel
            lbl.BackColor = Color.FromArgb(255, 255, 255)
            lbl.ForeColor = Color.FromArgb(20, 99, 158)

            _selectedlabelname = lbl.Name

            Try

                ' flag holds the last header whose group was expanded; its collapsed look is
                ' restored here. If flag is the header just clicked, the whole method returns
                ' right after that restyle, so no panel is switched.
                If flag IsNot Nothing Then
                    flag.Image = My.Resources.right_arrow_unsel
                    flag.BackColor = Color.FromArgb(243, 244, 246)
                    flag.ForeColor = Color.FromArgb(85, 85, 85)
                    If flag.Equals(lbl) Then
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                ' A failure while restyling the old header is only logged; the click is still
                ' processed.
                LogData("ButtonClick1", ex)
            End Try

            Dim _p As Panel = lbl.Parent
            ' For the Other group, hidden children reappear only where the matching feature switch
            ' allows (remote desktop, voice chat, video chat). Every other group simply shows all
            ' of its hidden children.
            If lbl.Equals(lblOther) Then
                For Each objc As Control In _p.Controls
                    If Not objc.Visible Then
                        Select Case objc.Name
                            Case lblRemoteDesktop.Name
                                objc.Visible = ENABLE_REMOTE_DESKTOP
                            Case lblvoicechat.Name
                                objc.Visible = ENABLE_VOICE_CHAT
                            Case lblVideochat.Name
                                objc.Visible = ENABLE_VIDEO_CHAT
                            Case Else
                                objc.Visible = True
                        End Select
                    End If
                Next
            Else
                For Each objc As Control In _p.Controls
                    If Not objc.Visible Then
                        objc.Visible = True
                    End If
                Next
            End If


            ' Each header opens a default sub-item panel and gives that item its selected icon,
            ' while _selectedlabelimg gets the unselected icon to be restored later.
            If lbl.Equals(lblDisplay) Then
                showpanel(pnldisplayoptions, lblName)
                lblName.Image = New Bitmap(My.Resources.Display_Details_blue, New Size(18, 18))
                _selectedlabelimg = New Bitmap(My.Resources.DisplayDetails, New Size(18, 18))
            ElseIf lbl.Equals(lblMessage) Then
                showpanel(pnlPreset, lblPremsg)
                lblPremsg.Image = New Bitmap(My.Resources.preset_messages_sel, New Size(18, 18))
                _selectedlabelimg = New Bitmap(My.Resources.preset_messages, New Size(18, 18))
            ElseIf lbl.Equals(lblVideochat) Then
                showpanel(pnlVideochat, lblVideochat)
                lblVideochat.Image = New Bitmap(My.Resources.video_sel, New Size(18, 18))
                _selectedlabelimg = New Bitmap(My.Resources.video, New Size(18, 18))
                LoadRDInit(False)
            ElseIf lbl.Equals(lblOther) Then
                ' _video and _voice act as one-shot requests: if either is set, the Other header
                ' opens on the video or voice panel instead of General, and the request is
                ' cleared.
                If _video Then
                    _video = False
                    showpanel(pnlVideochat, lblVideochat)
                    lblVideochat.Image = New Bitmap(My.Resources.video_sel, New Size(18, 18))
                    _selectedlabelimg = New Bitmap(My.Resources.video, New Size(18, 18))
                ElseIf _voice Then
                    _voice = False
                    showpanel(pnlVoiceChat, lblvoicechat)
                    lblvoicechat.Image = New Bitmap(My.Resources.audio_sel, New Size(18, 18))
                    _selectedlabelimg = New Bitmap(My.Resources.audio, New Size(18, 18))
                Else
                    showpanel(pnlGeneral, lblGeneral)
                    StyleGeneralPanel()
                    _selectedlabelimg = New Bitmap(My.Resources.General, New Size(18, 18))
                    lblGeneral.Image = New Bitmap(My.Resources.general_sel, New Size(18, 18))
                End If
            ElseIf lbl.Equals(lblnetwork) Then
                showpanel(pnlLinkserver, lblLinkserver)
                _selectedlabelimg = New Bitmap(My.Resources.server_service, New Size(18, 18))
                lblLinkserver.Image = New Bitmap(My.Resources.server_service_sel, New Size(18, 18))
            End If


            ' The clicked header's group collapses through tmrDecrease when it is at its full
            ' height of 415, and otherwise expands through tmrIncrease. Every other group panel
            ' snaps to 32, the header-only height.
            For Each _tp As Panel In TableLayoutPanel1.Controls
                If _tp.Equals(_p) Then
                    If _tp.Height = 415 Then
                        _pp = _tp
                        tmrIncrease.Enabled = False
                        tmrDecrease.Enabled = True
                    Else
                        _pp = _tp
                        tmrDecrease.Enabled = False
                        tmrIncrease.Enabled = True
                        flag = lbl
                    End If

                ElseIf _tp.Height = 32 AndAlso lbl.Equals(lblnetwork) Then
                    _pp = _p
                    tmrDecrease.Enabled = False
                    tmrIncrease.Enabled = True
                Else
                    _tp.Height = 32
                End If
            Next
            ' Focus moves to the first input of the opened panel, matched on the header name after
            ' it passes through ChangeEnglishText.
            Select Case ChangeEnglishText(lbl.Name)
                Case "lblDisplay"
                    txtTitle.Focus()
                Case "lblMessage"
                    txtPremsg1.Focus()
                Case "lblOther"
                    chkGenexit.Select()
                    chkGenexit.Focus()
                Case "lblnetwork"
                    txtLinkserver.Focus()
                Case "lblUserTitle"
                    txtTitle.Focus()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds up the heights of visible children plus a 12-pixel margin. For example, a 32 header and
    ''' a 350 body give 394. The Short conversion throws OverflowException above 32767, and that
    ''' exception is not caught here.
    ''' </summary>
    Private Function GetTotChildControlsHeight(ByVal parentControl As Control) As Short
        Dim iTotHeight As Short
        For Each child As Control In parentControl.Controls
            If child.Visible Then
                iTotHeight = CType(iTotHeight + child.Height, Short)
            End If
        Next
        Return CType((iTotHeight + 12), Short)
    End Function

    Private Sub increaseheight()
        Dim iTotalHeight As Short = GetTotChildControlsHeight(_pp)

        ' Groups with exactly two children get 5 extra pixels on top of the computed target.
        If _pp.Controls.Count = 2 Then
            iTotalHeight = iTotalHeight + 5
        End If

        ' Grows by 32 per tick until the next step would pass the target, then snaps to it and
        ' stops. With a target of 394: 384 would become 416, so the height is set to 394 and the
        ' timer stops.
        Dim iNewHeight As Short = CType((_pp.Height + 32), Short)
        If iNewHeight > iTotalHeight Then
            _pp.Height = iTotalHeight
            tmrIncrease.Enabled = False
        Else
            _pp.Height = iNewHeight
        End If
        ' Layout is refreshed after every growth step so the surrounding controls follow the
        ' expanding panel.
        RefreshControlHeight()
    End Sub

    Private Sub decreaseheight()
        Dim iTotalHeight As Short = GetTotChildControlsHeight(_pp)

        If _pp.Controls.Count = 2 Then
            iTotalHeight = iTotalHeight + 5
        End If

        ' Shrinks by 32 per tick; once a step would go below 25, the height settles at 32 and the
        ' timer stops. For example 96 to 64 to 32, then 0 is below 25, so it stays at 32.
        Dim iNewHeight As Short = CType((_pp.Height - 32), Short)

        If iNewHeight < 25 Then
            _pp.Height = 32
            tmrDecrease.Enabled = False
        Else
            _pp.Height = iNewHeight
        End If

    End Sub


    ''' <summary>
    ''' Each tick advances the open animation by one step; ButtonClick enables the timer and
    ''' increaseheight disables it.
    ''' </summary>
    Private Sub tmrIncrease_Tick(sender As Object, e As EventArgs) Handles _
        tmrIncrease.Tick
        increaseheight()
    End Sub


    Private Sub tmrDecrease_Tick(sender As Object, e As EventArgs) Handles _
        tmrDecrease.Tick
        decreaseheight()
    End Sub

    ''' <summary>
    ''' Sub-item handlers call showpanel first and only then store this item's unselected icon in
    ''' _selectedlabelimg, ready for the next switch.
    ''' </summary>
    Private Sub lblname_Click(sender As Object, e As EventArgs) Handles lblName.Click
        showpanel(pnldisplayoptions, lblName)
        _selectedlabelimg = New Bitmap(My.Resources.DisplayDetails, New Size(18, 18))
        txtTitle.Focus()
    End Sub

    Private Sub lblfilter_Click(sender As Object, e As EventArgs) Handles lblFilter.Click
        showpanel(pnlHideUser, lblFilter)
        _selectedlabelimg = New Bitmap(My.Resources.Filters, New Size(18, 18))
        ' The two nested hide panels are raised above the rest of the filter panel's content.
        PnlHidedepartments.BringToFront()
        PnlHideUsers.BringToFront()
        txtHideUser.Focus()

    End Sub

    Private Sub lblpremsg_Click(sender As Object, e As EventArgs) Handles _
        lblPremsg.Click
        showpanel(pnlPreset, lblPremsg)
        _selectedlabelimg = New Bitmap(My.Resources.preset_messages, New Size(18, 18))
        LoadPresetMessages()
        txtPremsg1.Focus()
    End Sub

    ''' <summary>
    ''' Public entry point that opens preset messages through the Message header click path; the
    ''' icon is set again after ButtonClick returns.
    ''' </summary>
    Public Sub ShowPresetMessagePanel()
        ButtonClick(lblMessage, Nothing)
        _selectedlabelimg = New Bitmap(My.Resources.preset_messages, New Size(18, 18))
    End Sub

    '----custom status----
    Private Sub lblCustomStatus_Click(sender As Object, e As EventArgs) _
        Handles lblCustomStatus.Click
        showpanel(PnlCustomStatus, lblCustomStatus)
        _selectedlabelimg = New Bitmap(My.Resources.custom_status, New Size(18, 18))
        LoadCustomStatus()
        txtStatus.Focus()
    End Sub

    Private Sub lblEscmsg_Click(sender As Object, e As EventArgs) Handles _
        lblEscmsg.Click
        showpanel(pnlEscape, lblEscmsg)
        _selectedlabelimg = New Bitmap(My.Resources.escape_messages, New Size(18, 18))
        LoadEscapeMessages()
        txtEscape.Focus()
    End Sub

    ''' <summary>
    ''' Stops any running test video or voice session, then shows and raises the panel. It
    ''' highlights the label, gives the previously highlighted label back its grey colour and saved
    ''' icon, and records the new label in _slbl.
    ''' </summary>
    Private Sub showpanel(ByVal pnl As Panel, ByVal lbl As Label)
        Try
            ' A Tag of "S" on lbltestvideo marks a running video test, and the voice test is
            ' detected from its button's translated caption.
            If lbltestvideo.Tag = "S" Then
                closeTestvideochat()
            End If
            If lblTestVoiceChat.Text = ChangeLanguageForText("Stop Test Voice") Then
                CloseTestVoiceChat()
            End If
            ' Nothing changes when this label is already highlighted and is the recorded
            ' selection.
            If lbl.ForeColor = Color.FromArgb(20, 99, 158) AndAlso _selectedlabelname.Equals(lbl.Name) Then Exit Sub

            If pnl.Visible = False Then
                pnl.Visible = True
            End If

            _selectedlabelname = lbl.Name
            lbl.ForeColor = Color.FromArgb(20, 99, 158)
            pnl.BringToFront()

            If _slbl IsNot Nothing Then
                _slbl.ForeColor = Color.FromArgb(85, 85, 85)
                ' At this point _selectedlabelimg still holds the previous item's unselected icon,
                ' because callers replace it only after this method returns.
                _slbl.Image = _selectedlabelimg
            End If
            _slbl = lbl

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblgeneral_Click(sender As Object, e As EventArgs) Handles lblGeneral.Click
        showpanel(pnlGeneral, lblGeneral)
        _selectedlabelimg = New Bitmap(My.Resources.General, New Size(18, 18))
        StyleGeneralPanel()
        LoadGeneralOptions()
        chkGenexit.Focus()
        chkGenexit.Select()
        chkGenexit.Invalidate()
    End Sub

    Private Sub lblchat_Click(sender As Object, e As EventArgs) Handles lblChat.Click
        Try
            showpanel(pnlchat, lblChat)
            _selectedlabelimg = New Bitmap(My.Resources.chat, New Size(18, 18))
            LoadChatOptions()
            chkChatidle.Focus()
            chkChatidle.Select()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lbllinkserver_Click(sender As Object, e As EventArgs) Handles _
        lblLinkserver.Click
        showpanel(pnlLinkserver, lblLinkserver)
        _selectedlabelimg = New Bitmap(My.Resources.server_service, New Size(18, 18))
        txtLinkserver.Focus()
    End Sub

    ''' <summary>
    ''' Wraps a type/value pair in a settings record and stores it; failures are logged, not raised.
    ''' </summary>
    Private Sub SaveSettings(ByVal type As String, ByVal value As String)
        Try
            Dim s As New DTO.Settings() With {
                .Type = type,
                .Value = value
            }
            OMDB.SaveSettings(s)
            s = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole preset list from the PresetItem controls in their panel order. After
    ''' saving, the cached CHAT_PRESET_MESSAGES is cleared and reloaded through GetPresetMessages.
    ''' </summary>
    Private Sub AddPresetMessageToDB()
        Try
            Dim list As New List(Of DTO.PresetMessage)()
            For Each c As PresetItem In flpPreset.Controls.OfType(Of PresetItem)()
                list.Add(New DTO.PresetMessage() With {
                    .PresetMsg = c.PresetMsg, .ShortcutKey = c.ShortcutKey,
                    .InstantSend = c.InstantSend
                })
            Next
            OMDB.AddPresetMessages(list)
            CHAT_PRESET_MESSAGES = Nothing
            GetPresetMessages()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for escape messages, taken from the list view item texts; the
    ''' CHAT_ESCAPE_MESSAGES cache is cleared and reloaded afterwards.
    ''' </summary>
    Private Sub AddEscapeMessageToDB()
        Try
            Dim list As New List(Of DTO.EscapeMessage)()
            list.AddRange((From item In lsvEscape.Items Select New DTO.EscapeMessage() With
                {
                     .EscapeMsg = item.Text
                 }).ToList)
            OMDB.AddEscapeMessages(list)
            CHAT_ESCAPE_MESSAGES = Nothing
            GetEscapeMessages()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' A blank address reverts to the value kept in Tag, and an unchanged address exits early.
    ''' Otherwise the address is written to the registry and config, and the main timer is stopped.
    ''' The server label is then marked "S", and the client is closed and signed off; it reconnects
    ''' automatically only when the saved-password registry flag is true.
    ''' </summary>
    Private Sub SaveLinkServerSettings()
        Try
            If txtLinkserver.TBox.Text.Trim.Equals("") Then
                txtLinkserver.TBox.Text = CStr(txtLinkserver.Tag)
            End If
            ' The panel Tag is cleared before the comparison, so it is reset even when nothing is
            ' saved.
            pnlLinkserver.Tag = String.Empty
            If txtLinkserver.TBox.Text.Trim.Equals(txtLinkserver.Tag) Then Exit Sub
            RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, txtLinkserver.TBox.Text)
            frmMain.EndTimer()

            ConfigHelper.Save(txtLinkserver.TBox.Text)

            frmMain.lblServer.Tag = "S"
            frmMain._xClient.Close()
            frmMain.Signoff()
            If RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False) = True Then
                frmMain._frmlogin.ServerConnect(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetSelectedGroupItem(ByVal item As GroupItem)
        _selectedGroupItem = item
    End Sub

    ''' <summary>
    ''' Closes an active filter search, then rebuilds the user grid from UserCollection without the
    ''' signed-in user, followed by chat rooms and AI chats. Nothing is rebuilt while the recent tab
    ''' is selected and recent users are shown.
    ''' </summary>
    Private Sub ShowOfflineusersinSameGroup()
        Try
            If frmUsers.dgvFilterUsers.Visible Then
                frmMain.HideSearch(False, True, False, False)
            End If

            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                Exit Sub
            End If

            Dim users = UserCollection.GetUsers()

            frmUsers.ClearUsers()
            For Each lusr As UserInfo In users
                If lusr.UserId <> ExClient.Client().UserId Then frmUsers.AddUsersToGrid(lusr, False, True)
            Next
            frmUsers.AddChatRooms()
            frmUsers.AddAIChats()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the email setting locally and updates the cached record of the current user when one
    ''' exists.
    ''' </summary>
    Private Sub SaveEmailToDB()
        Try
            OMDB.SaveSettings(New DTO.Settings() With {.Type = "email", .Value = txtEmail.TBox.Text})
            Dim user = UserCollection.GetUser(CInt(_currentUser.UserId))
            If user IsNot Nothing Then
                user.Email = txtEmail.TBox.Text
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The previous recent-users and compact-view values are captured before the globals are
    ''' overwritten, so ApplyDisplayOptionChanges can compare old and new.
    ''' </summary>
    Private Sub SaveDisplayOptions()
        Try
            Dim showrecentusers = SHOW_RECENT_USERS
            Dim display_as_dept = COMPACT_CHAT_VIEW
            pnldisplayoptions.Tag = String.Empty

            ' Email comes from the stored settings rather than the textbox; SaveEmailToDB writes
            ' it separately.
            Dim email As String = OMDB.GetSettingsValue("email", "", False)
            Dim set_display_options As New DisplayOptions() With {.Email = email, .Phone = txtPhone.TBox.Text _
            , .Title = txtTitle.TBox.Text _
            , .HidePhoto = Not chkShowPhoto.Checked _
            , .FavouriteUsers = chkFavouriteUsers.Checked _
            , .RecentUsers = chkRecentUsers.Checked}

            ' Compact view is on only when the combo text is exactly "Compact".
            COMPACT_CHAT_VIEW = (cboChatView.CBox.Text.Equals("Compact"))
            set_display_options.CompactView = COMPACT_CHAT_VIEW
            set_display_options.WindowView = ChangeEnglishText(cboWindowView.CBox.Text)
            set_display_options.RecentTab = RECENT_TAB_SELECTED

            HIDE_PHOTO = set_display_options.HidePhoto
            SHOW_FAVOURITE_USERS = set_display_options.FavouriteUsers
            SHOW_RECENT_USERS = set_display_options.RecentUsers

            ' -- Show All Users
            CheckShowAllUserTab()
            ' The recent tab cannot stay selected when recent users are turned off.
            If Not SHOW_RECENT_USERS Then
                set_display_options.RecentTab = False
            End If
            set_display_options.AllUsersTab = ALL_USERS_TAB_SELECTED

            ' ---

            UserSettings.SetDisplayOptions(set_display_options)
            ' The controls' Tag values are converted with CBitToBoolean and passed in. The final
            ' argument is true only when compact view was toggled by this save.
            ApplyDisplayOptionChanges(
                CBitToBoolean(CStr(chkShowPhoto.Tag)),
                showrecentusers,
                CBitToBoolean(CStr(chkFavouriteUsers.Tag)),
                CBitToBoolean(CStr(chkRecentUsers.Tag)),
                CBitToBoolean(CStr(cboWindowView.CBox.Tag)),
                cboWindowView.CBox.Text, (display_as_dept <> COMPACT_CHAT_VIEW))

            Dim user = UserCollection.GetUser(CInt(_currentUser.UserId))
            If user IsNot Nothing Then
                user.Phone = txtPhone.TBox.Text
            End If

            ' The profile is published only after the phone and global flags are updated locally.
            PublishUserProfile()

            pctPhoto.Tag = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsValidEmailFormat(ByVal s As String) As Boolean
        Return Regex.IsMatch(s,
                             "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$")
    End Function

    ''' <summary>
    ''' Sends a chat-type message with attributes mt=5 and cmd=105, whose body joins the fields with
    ''' "||". For example, group 42 named Team with sort order 3 gives "42||Team||3".
    ''' </summary>
    Private Sub AddCustomGroupToServer(serverCustomGroupID As Long, Optional customGroupName As String = "",
                                       Optional sortorder As Integer = 0)
        Try
            Dim gId = GetUniqueAlphaNumericID()
            ' ReSharper disable once InconsistentNaming
            Dim _msg = New Message() With {.Id = gId, .Type = MessageType.chat, .From = ExClient.Client().MyJid}
            _msg.SetAttribute("mt", 5)
            ' for custom groups
            _msg.SetAttribute("cmd", 105)
            'add custom group
            _msg.Body = $"{serverCustomGroupID}||{customGroupName}||{sortorder}"
            ExClient.Client().Send(_msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same message shape with cmd=150 and a body of id and sort order only, such as "42||3".
    ''' </summary>
    Private Sub SortCustomGroupToServer(serverCustomGroupID As Long, Optional sortOrder As Integer = 0)
        Try
            Dim gId = GetUniqueAlphaNumericID()
            ' ReSharper disable once InconsistentNaming
            Dim _msg = New Message() With {.Id = gId, .Type = MessageType.chat, .From = ExClient.Client().MyJid}
            _msg.SetAttribute("mt", 5)
            ' for custom groups
            _msg.SetAttribute("cmd", 150)
            _msg.Body = $"{serverCustomGroupID}||{sortOrder}"
            ExClient.Client().Send(_msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
End Class
