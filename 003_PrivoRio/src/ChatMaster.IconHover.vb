' Swaps the chat toolbar's picture-box images between a normal and a highlighted look as the
' pointer enters and leaves each icon. It also holds a conditional block with toolbar building,
' icon state, seal, acknowledgement, call buttons, the sealed-chat notice and a scroll timer.
' Fixed icons swap directly between two resource images. State-dependent icons (seal,
' acknowledgement, video, audio, remote desktop, voice) ask a helper that reads the current chat's
' ExtendsChatArgs, so the leave image matches the chat's state rather than a fixed default. Inside
' the block, setters such as SetSeal change the args, then rebuild both toolbar panels through
' DisplayChatToolIcons and DisplayChatToolMoreIcons, which choose placement from feature flags and
' the args' tags; the preprocessor leaves everything between #If False and #End If out of
' compilation.
Imports OM.Common

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Icon Events"

    ''' <summary>
    ''' Restores the plain Snip image when the pointer leaves the screen clipper icon; no chat state
    ''' is consulted.
    ''' </summary>
    Private Sub picScreenClipper_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles picScreenClipper.MouseLeave
        picScreenClipper.Image = My.Resources.Snip
    End Sub

    ''' <summary>
    ''' The poll, preset message and text pairs swap between a _blue resource and its plain
    ''' counterpart, whatever the chat's state.
    ''' </summary>
    Private Sub picPoll_MouseHover(sender As Object, e As EventArgs) Handles picPoll.MouseHover
        picPoll.Image = My.Resources.poll_blue
    End Sub

    Private Sub picPoll_MouseLeave(sender As Object, e As EventArgs) Handles picPoll.MouseLeave
        picPoll.Image = My.Resources.poll
    End Sub

    Private Sub picPresetMessage_MouseHover(sender As Object, e As EventArgs) Handles picPresetMessage.MouseHover
        picPresetMessage.Image = My.Resources.preset2_blue
    End Sub

    Private Sub picPresetMessage_MouseLeave(sender As Object, e As EventArgs) Handles picPresetMessage.MouseLeave
        picPresetMessage.Image = My.Resources.preset2
    End Sub

    ''' <summary>
    ''' The hover image depends on the seal state: GetSealImage(True) gives the blue lock only for
    ''' an unsealed chat and the green lock otherwise, so hovering a sealed chat shows no change.
    ''' </summary>
    Private Sub picSeal_MouseHover(sender As Object, e As EventArgs) Handles picSeal.MouseHover
        picSeal.Image = GetSealImage(True)
    End Sub

    ''' <summary>
    ''' GetExtendsArg and the image helper run inside Try because the helper dereferences the args;
    ''' on an exception it is logged and the icon keeps its current image.
    ''' </summary>
    Private Sub picAcknowledgment_MouseHover(sender As Object, e As EventArgs) Handles picAcknowledgment.MouseHover
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            picAcknowledgment.Image = GetAcknowledgementImage(xArg, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On leave the non-hover image is chosen: grey while acknowledgement is inactive, green while
    ''' it is active.
    ''' </summary>
    Private Sub picAcknowledgment_MouseLeave(sender As Object, e As EventArgs) Handles picAcknowledgment.MouseLeave
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            picAcknowledgment.Image = GetAcknowledgementOpacityImage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' GetSealOpacityImage is GetSealImage with mousehover False, so leaving shows locksettings1
    ''' for an unsealed chat and lockgreen for a sealed one.
    ''' </summary>
    Private Sub picSeal_MouseLeave(sender As Object, e As EventArgs) Handles picSeal.MouseLeave
        picSeal.Image = GetSealOpacityImage()
    End Sub

    Private Sub picText_MouseHover(sender As Object, e As EventArgs) Handles picText.MouseHover
        picText.Image = My.Resources.text1_blue
    End Sub

    Private Sub picText_MouseLeave(sender As Object, e As EventArgs) Handles picText.MouseLeave
        picText.Image = My.Resources.text1
    End Sub

    ''' <summary>
    ''' Video, audio, remote desktop and voice icons pass True on hover and False on leave; their
    ''' helpers read the flag only when the matching tag is empty or recording is off, so an icon
    ''' showing a call or recording state keeps that image under the pointer.
    ''' </summary>
    Private Sub picVideoChat_MouseHover(sender As Object, e As EventArgs) Handles picVideoChat.MouseHover
        picVideoChat.Image = GetVideoIcon(True)
    End Sub

    Private Sub picVideoChat_MouseLeave(sender As Object, e As EventArgs) Handles picVideoChat.MouseLeave
        picVideoChat.Image = GetVideoIcon(False)
    End Sub

    Private Sub picAudioRec_MouseHover(sender As Object, e As EventArgs) Handles picAudioRec.MouseHover
        picAudioRec.Image = GetAudioIcon(True)
    End Sub

    Private Sub picAudioRec_MouseLeave(sender As Object, e As EventArgs) Handles picAudioRec.MouseLeave
        picAudioRec.Image = GetAudioIcon(False)
    End Sub

    Private Sub picViewDesktop_MouseHover(sender As Object, e As EventArgs) Handles picViewDesktop.MouseHover
        picViewDesktop.Image = GetRDIcon(True)
    End Sub

    Private Sub picViewDesktop_MouseLeave(sender As Object, e As EventArgs) Handles picViewDesktop.MouseLeave
        picViewDesktop.Image = GetRDIcon(False)
    End Sub

    Private Sub picVoiceChat_MouseHover(sender As Object, e As EventArgs) Handles picVoiceChat.MouseHover
        picVoiceChat.Image = GetVoiceIcon(True)
    End Sub

    Private Sub picVoiceChat_MouseLeave(sender As Object, e As EventArgs) Handles picVoiceChat.MouseLeave
        picVoiceChat.Image = GetVoiceIcon(False)
    End Sub

#End Region

#If False Then ' repeats of members built from ChatMaster.ChatToolIcons.vb
#Region "Chatr_Master_tools"

    ''' <summary>
    ''' Rebuilds the main toolbar panel from scratch: it clears it and re-adds the request panel,
    ''' smiley, cancel label and status label. It then appends the optional icons in a fixed order
    ''' and ends with the More icon and the more-icons panel. A Nothing xArg returns before the
    ''' clear, so the current toolbar stays as it is.
    ''' </summary>
    Public Sub DisplayChatToolIcons(xArg As ExtendsChatArgs, Optional addmuteicon As Boolean = False)
        Try
            If xArg Is Nothing Then Return

            pnlChatToolContainer.Controls.Clear()

            ' Layout is suspended while the children are added, so the panel lays out once at
            ' ResumeLayout.
            pnlChatToolContainer.SuspendLayout()

            pnlChatToolContainer.Controls.Add(reqPanel)
            pnlChatToolContainer.Controls.Add(picSmiley)
            pnlChatToolContainer.Controls.Add(lblCallCancel)
            pnlChatToolContainer.Controls.Add(lblChatStatus)

            ' The acknowledgement icon is hidden and is not added to either panel here.
            picAcknowledgment.Visible = False

            If ENABLE_VIDEO_CHAT AndAlso PluginServices.IsVideoConferencePluginEnabled Then
                pnlChatToolContainer.Controls.Add(picVideoconference)
            End If
            ' A sealed chat keeps picSeal in this panel, while DisplayChatToolMoreIcons adds it to
            ' the more panel only when the chat is unsealed; adding a control to a second
            ' container removes it from the first, so the icon moves between the panels.
            If ENABLE_CONFIDENTICAL_MESSAGE AndAlso xArg.IsSeal Then
                pnlChatToolContainer.Controls.Add(picSeal)
            End If
            If ENABLE_REMOTE_DESKTOP Then
                ' Tags R, RE and G mark an active remote desktop state and put the icon here; an
                ' empty tag leads DisplayChatToolMoreIcons to put it in the more panel instead.
                If xArg.remotedesktopTag.Equals("R") OrElse
                   xArg.remotedesktopTag.Equals("RE") OrElse
                   xArg.remotedesktopTag.Equals("G") Then
                    pnlChatToolContainer.Controls.Add(picViewDesktop)
                End If
            End If

            ' Video uses the same R, RE and G rule as remote desktop, with an empty tag sending
            ' the icon to the more panel.
            If ENABLE_VIDEO_CHAT Then
                If xArg.VideoChatTag.Equals("R") OrElse
                   xArg.VideoChatTag.Equals("RE") OrElse
                   xArg.VideoChatTag.Equals("G") Then
                    pnlChatToolContainer.Controls.Add(picVideoChat)
                End If
            End If

            If ENABLE_AUDIO_RECORD AndAlso xArg.audiorec Then
                pnlChatToolContainer.Controls.Add(picAudioRec)
            End If
            ' The mute icon appears when the caller asks for it or when the global VIDEOCALL flag
            ' is set.
            If addmuteicon OrElse VIDEOCALL Then
                pnlChatToolContainer.Controls.Add(picMicMute)
            End If
            If ENABLE_VOICE_CHAT Then
                pnlChatToolContainer.Controls.Add(picVoiceChat)
            End If

            pnlChatToolContainer.Controls.Add(picMore)
            pnlChatToolContainer.Controls.Add(pnlMoreIcons)

            ' SHOW_TOOLBAR decides whether the extra icons sit inline (more panel visible, More
            ' icon hidden) or stay behind the More icon.
            If SHOW_TOOLBAR Then
                picMore.Visible = False
                pnlMoreIcons.Visible = True
            Else
                pnlMoreIcons.Visible = False
                picMore.Visible = True
            End If
            pnlChatToolContainer.ResumeLayout()
        Catch ex As Exception
            LogData("DisplayChatToolIcons", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the secondary panel. picSeal is offered only to a manager in an unsealed one-to-one
    ''' chat, and the call and recording icons appear here only while idle (empty tag, recording
    ''' off), the opposite of the main panel's conditions. After layout resumes it shows the recent
    ''' icon and sizes the panel to its children.
    ''' </summary>
    Public Sub DisplayChatToolMoreIcons(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return

            pnlMoreIcons.SuspendLayout()
            pnlMoreIcons.Controls.Clear()

            If ENABLE_CONFIDENTICAL_MESSAGE AndAlso Not xArg.IsSeal AndAlso ExClient.Client().IsManager AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                pnlMoreIcons.Controls.Add(picSeal)
            End If
            pnlMoreIcons.Controls.Add(picScreenClipper)
            pnlMoreIcons.Controls.Add(picPresetMessage)
            pnlMoreIcons.Controls.Add(picPoll)
            If ENABLE_VIDEO_CHAT AndAlso PluginServices.IsVideoConferencePluginEnabled Then
                pnlMoreIcons.Controls.Add(picVideoconference)
            End If
            If ENABLE_BUZZ Then
                pnlMoreIcons.Controls.Add(picBuzz)
            End If
            If ICHAT_DESIGN.IsShowFontIconInChatToolbar() Then
                pnlMoreIcons.Controls.Add(picText)
            End If
            If Not FILE_BLOCK Then
                pnlMoreIcons.Controls.Add(picFileSend)
            End If
            If ENABLE_REMOTE_DESKTOP AndAlso String.IsNullOrEmpty(xArg.remotedesktopTag) Then
                pnlMoreIcons.Controls.Add(picViewDesktop)
            End If
            If ENABLE_VIDEO_CHAT AndAlso String.IsNullOrEmpty(xArg.VideoChatTag) Then
                pnlMoreIcons.Controls.Add(picVideoChat)
            End If
            If ENABLE_AUDIO_RECORD AndAlso Not xArg.audiorec Then
                pnlMoreIcons.Controls.Add(picAudioRec)
            End If
            pnlMoreIcons.ResumeLayout()
            ' The width is fitted last, because AdjustMorePanelWidth sums the widths of whatever
            ' children the panel holds at that moment.
            DisplayChatToolRecentIcon(xArg)
            AdjustMorePanelWidth()
        Catch ex As Exception
            LogData("DisplayChatToolMoreIcons", ex)
        End Try
    End Sub

#End Region

#Region "Chat_Master_Tools_Events"

    ''' <summary>
    ''' Returns the mic-on image when MuteChatTag is empty and the mic-off image otherwise, with
    ''' blue variants on hover. If reading the args fails, the error is logged and the function ends
    ''' without a Return, yielding Nothing.
    ''' </summary>
    Private Function GetmuteImage(Optional mousehover As Boolean = False) As Image
        Try
            If GetExtendsArg().MuteChatTag.Equals(String.Empty) Then
                If mousehover Then
                    Return My.Resources.miconc_blue
                Else
                    Return My.Resources.miconc
                End If
            Else
                If mousehover Then
                    Return My.Resources.micoffc_blue
                Else
                    Return My.Resources.micoffc
                End If
            End If
        Catch ex As Exception
            LogData("GetmuteImage", ex)
        End Try
    End Function

    ''' <summary>
    ''' A sealed chat gets lockgreen whatever the hover state; an unsealed one gets the blue lock on
    ''' hover and locksettings1 otherwise. On an exception it logs and yields Nothing.
    ''' </summary>
    Private Function GetSealImage(Optional mousehover As Boolean = False) As Image
        Try
            If Not GetExtendsArg().IsSeal Then
                If mousehover Then
                    Return My.Resources.lock_blue
                Else
                    Return My.Resources.locksettings1
                End If
            Else
                Return My.Resources.lockgreen
            End If
        Catch ex As Exception
            LogData("GetSealImage", ex)
        End Try
    End Function

    Private Function GetSealOpacityImage() As Image
        Return GetSealImage()
    End Function

    ''' <summary>
    ''' Maps VideoChatTag to an icon: empty gives grey, or blue on hover; R gives video_o; RE gives
    ''' play; G gives stop. A missing args object gives the stop image, and any other tag falls
    ''' through and yields Nothing.
    ''' </summary>
    Private Function GetVideoIcon(Optional mousehover As Boolean = False) As Image
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return My.Resources.video_stop

            If xArg.VideoChatTag = String.Empty Then
                If mousehover = True Then
                    Return My.Resources.video_blue
                Else
                    Return My.Resources.video_grey
                End If
            ElseIf xArg.VideoChatTag = "R" And CALLREQUEST Then
                Return My.Resources.video_o
            ElseIf xArg.VideoChatTag = "RE" Then
                Return My.Resources.video_play
            ElseIf xArg.VideoChatTag = "G" Then
                Return My.Resources.video_stop
            End If
        Catch ex As Exception
            LogData("GetVideoIcon", ex)
        End Try
    End Function

    ''' <summary>
    ''' Recording off gives the grey add image, or blue on hover; recording on gives the green image
    ''' whatever the hover state. Missing args give the grey image.
    ''' </summary>
    Private Function GetAudioIcon(Optional mousehover As Boolean = False) As Image
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return My.Resources.add_rec_g4

            If Not xArg.audiorec Then
                If mousehover Then
                    Return My.Resources.add_rec_g4_blue
                Else
                    Return My.Resources.add_rec_g4
                End If
            Else
                Return My.Resources.add_rec_green3
            End If
        Catch ex As Exception
            LogData("GetAudioIcon", ex)
        End Try
    End Function

    ''' <summary>
    ''' G, RE and R are tested before the empty tag, and only the empty tag reads the hover flag; a
    ''' Nothing tag throws on Equals, which is logged, and the function yields Nothing.
    ''' </summary>
    Private Function GetRDIcon(Optional mousehover As Boolean = False) As Image
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return My.Resources.remote_desktop_grey

            If xArg.remotedesktopTag.Equals("G") Then
                Return My.Resources.remote_desktop_stop
            ElseIf xArg.remotedesktopTag.Equals("RE") Then
                Return My.Resources.remote_desktop_play
            ElseIf xArg.remotedesktopTag.Equals("R") Then
                Return My.Resources.remote_desktop_o
            ElseIf xArg.remotedesktopTag.Equals(String.Empty) Then
                If mousehover Then
                    Return My.Resources.remote_desktop_blue
                Else
                    Return My.Resources.remote_desktop_grey
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same tag mapping as GetVideoIcon with the voice images; R again needs
    ''' CALLREQUEST, or nothing is returned.
    ''' </summary>
    Private Function GetVoiceIcon(Optional mousehover As Boolean = False) As Image
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return My.Resources.voice_chat_stop

            If xArg.VoiceChatTag = "" Then
                If mousehover Then
                    Return My.Resources.voice_chat_blue
                Else
                    Return My.Resources.voice_chat
                End If
            ElseIf xArg.VoiceChatTag = "R" And CALLREQUEST Then
                Return My.Resources.voice_chat_o
            ElseIf xArg.VoiceChatTag = "RE" Then
                Return My.Resources.voicechat_play
            ElseIf xArg.VoiceChatTag = "G" Then
                Return My.Resources.voice_chat_stop
            End If
        Catch ex As Exception
            LogData("GetVoiceIcon", ex)
        End Try
    End Function

#End Region

#Region "Message_Seal"

    ''' <summary>
    ''' Stores both flags on the args, then clears the starter flag whenever the seal is off, so
    ''' IsOTRStarter can be True only on a sealed chat. It then redraws the seal image and rebuilds
    ''' both panels so picSeal lands in the panel for the new state.
    ''' </summary>
    Public Sub SetSeal(xArg As ExtendsChatArgs, val As Boolean, otrStarter As Boolean)
        Try
            xArg.IsOTRStarter = otrStarter
            xArg.IsSeal = val
            '''  <remarks>IsOTRStarter = False when The Chat seal off</remarks>
            If xArg.IsSeal = False Then : xArg.IsOTRStarter = False : End If
            ChangeSealImage(xArg)
            DisplayChatToolIcons(xArg)
            DisplayChatToolMoreIcons(xArg)
            picSeal.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With a Jid, the args come from ICHAT_TABS by the bare address, and the starter flag is True
    ''' only when that Jid's user id equals the logged-in client's id. With Nothing, the current
    ''' chat is toggled and this client counts as the starter.
    ''' </summary>
    Public Sub ToggleSeal(fJid As Packet.Jid)
        Try
            If fJid IsNot Nothing Then
                Dim xArg = ICHAT_TABS.GetExtendsArg(fJid.Bare)
                ToggleSeal(xArg, Modcommon.UserID(fJid).Equals(CStr(ExClient.Client().UserId)))
            Else
                Dim xArg = GetExtendsArg()
                ToggleSeal(xArg, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Negates IsSeal and hands off to SetSeal; for example, an unsealed chat toggled with
    ''' otrStarter False becomes sealed with IsOTRStarter False.
    ''' </summary>
    Public Sub ToggleSeal(xArg As ExtendsChatArgs, Optional otrStarter As Boolean = True)
        Try
            SetSeal(xArg, Not xArg.IsSeal, otrStarter)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Message_Acknowledgement"

    ''' <summary>
    ''' Green while acknowledgement is active; grey, or blue on hover, while inactive. The bare
    ''' Catch swallows errors such as a Nothing xArg and yields Nothing without logging.
    ''' </summary>
    Private Function GetAcknowledgementImage(xArg As ExtendsChatArgs, Optional mousehover As Boolean = False) As Image
        Try
            If Not xArg.IsActiveAcknowledgement Then
                If mousehover Then
                    Return My.Resources.ack_20_blue
                Else
                    Return My.Resources.ack_20_grey
                End If
            Else
                Return My.Resources.ack_20_green
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' The opacity variant is the non-hover image from GetAcknowledgementImage.
    ''' </summary>
    Private Function GetAcknowledgementOpacityImage(xArg As ExtendsChatArgs) As Image
        Return GetAcknowledgementImage(xArg)
    End Function

    Public Sub SetAcknowledgementMessage(xArg As ExtendsChatArgs)
        Try
            picAcknowledgment.Image = GetAcknowledgementOpacityImage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the flag onto the current chat's args, redraws the icon from them, then rebuilds both
    ''' toolbar panels.
    ''' </summary>
    Public Sub SetAcknowledgementMessage(val As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            xArg.IsActiveAcknowledgement = val
            SetAcknowledgementMessage(xArg)
            DisplayChatToolIcons(xArg)
            DisplayChatToolMoreIcons(xArg)
            picSeal.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When no args are passed, the current chat's are used. Either way
    ''' SetAcknowledgementMessage(Boolean) writes to GetExtendsArg(), so a passed-in args object
    ''' only supplies the value that gets negated.
    ''' </summary>
    Public Sub ToggleAcknowledgementMessage(Optional xArg As ExtendsChatArgs = Nothing)
        Try
            If xArg Is Nothing Then xArg = GetExtendsArg()
            SetAcknowledgementMessage(Not xArg.IsActiveAcknowledgement)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Chat_master_Tools_Function"

    ''' <summary>
    ''' Updates the icon of one feature chosen by vvideo ("RD" remote desktop, "V" voice, "E" video)
    ''' from the tag in pictag, then rebuilds both panels. R, G and RE go through the special rules
    ''' below; any other tag, including empty, goes straight to the matching Change...Image call.
    ''' </summary>
    Public Sub Togglevideobuttons(xArg As ExtendsChatArgs, pictag As String, vvideo As String,
                                  Optional sender As Boolean = False)
        Try
            If (pictag.Equals("R") OrElse pictag.Equals("G") OrElse pictag.Equals("RE")) Then
                Select Case vvideo
                    Case "RD"
                        ' RE is always passed with the sender flag False; R and G pass the
                        ' caller's sender flag through.
                        If pictag.Equals("RE") Then
                            ChangeRemoteDesktopImage(xArg, "RE", False, False)
                        Else
                            ChangeRemoteDesktopImage(xArg, pictag, False, sender)
                        End If

                        If pictag.Equals(String.Empty) Then
                            REMOTEDESK = False
                        End If
                    Case "V"
                        ' Voice gets special handling only in a group chat or chat room whose
                        ' voice tag is already G. Without RDVC the icon resets to empty and the
                        ' call flags clear; with RDVC it shows RE or R depending on the voice tag.
                        ' Return skips the panel rebuild, while every other voice case falls
                        ' through to it.
                        If xArg.VoiceChatTag.Equals("G") AndAlso (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then
                            If xArg.RDVC Is Nothing Then
                                ChangeVoicechatImage(xArg, "", False, False)
                                xArg.Iscallmsg = False
                                VIDEOCALL = False
                            Else
                                If xArg.VoiceChatTag.Equals("RE") Then
                                    ChangeVoicechatImage(xArg, "RE", True, False)
                                Else
                                    ChangeVoicechatImage(xArg, "R", False, False)
                                End If
                            End If
                            Return
                        End If
                    Case "E"
                        ' G in a group chat or chat room resets the video icon and call flags when
                        ' there is no RDV. Otherwise it asks RDV whether users remain in the
                        ' channel: yes shows RE, no clears the icon. Return skips the panel
                        ' rebuild.
                        If pictag.Equals("G") Then
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                If xArg.RDV Is Nothing Then
                                    ChangeVideochatImage(xArg, "", False, False)
                                    xArg.Iscallmsg = False
                                    VIDEOCALL = False
                                    If xArg.RDV IsNot Nothing Then xArg.RDV.DeActivatePopup()
                                Else
                                    Select Case xArg.RDV.CheckUsersInChannel(False)
                                        Case True : ChangeVideochatImage(xArg, "RE", True, False)
                                        Case False : ChangeVideochatImage(xArg, "", False, False)
                                    End Select
                                End If
                                Return
                            End If
                        End If
                        ' For R or G with no RDV: without a pending call request the icon and call
                        ' flags reset; with one, the icon shows R and the sender flag is passed
                        ' on.
                        If (pictag.Equals("R") OrElse pictag.Equals("G")) AndAlso xArg.RDV Is Nothing Then
                            If CALLREQUEST = False Then
                                ChangeVideochatImage(xArg, "", False, False)
                                xArg.Iscallmsg = False
                                If xArg.RDV IsNot Nothing Then xArg.RDV.DeActivatePopup()
                                VIDEOCALL = False
                            Else
                                ChangeVideochatImage(xArg, "R", False, sender)
                            End If
                        End If
                End Select
            Else
                Select Case vvideo
                    Case "RD"
                        ChangeRemoteDesktopImage(xArg, pictag, False, False)
                        If pictag.Equals(String.Empty) Then
                            REMOTEDESK = False
                        End If
                    Case "V"
                        ChangeVoicechatImage(xArg, pictag, False, False)
                    Case "E"
                        ChangeVideochatImage(xArg, pictag, False, False)
                End Select
            End If
            DisplayChatToolIcons(xArg)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sums the widths of all children so the panel fits its icons exactly; for example, five
    ''' 24-pixel icons give 120. The running total is an Int16, so a sum above 32767 throws
    ''' OverflowException, which the Catch logs, and the width is left unchanged.
    ''' </summary>
    Private Sub AdjustMorePanelWidth()
        Try
            Dim panelWidth As Int16 = 0
            For Each obj As Control In pnlMoreIcons.Controls
                panelWidth += obj.Width
            Next

            pnlMoreIcons.Width = panelWidth
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Seald Chat Notice"

    ''' <summary>
    ''' Only managers send the notice. Group chats use the groupchat type and everything else uses
    ''' chat; the message goes to _sendKey with a fresh id and a se attribute of 1 when sealed and 0
    ''' otherwise.
    ''' </summary>
    Public Sub SendSealedChatNotification(xArg As ExtendsChatArgs)
        Try
            If Not ExClient.Client().IsManager Then Return

            Dim mess As New OM.Packet.protocol.client.Message()
            If xArg.IsGroupChat Then
                mess.Type = OM.Packet.protocol.client.MessageType.groupchat
            Else
                mess.Type = OM.Packet.protocol.client.MessageType.chat
            End If
            mess.To = _sendKey
            mess.Id = GetUniqueAlphaNumericID()
            mess.SetAttribute("se", IIf(xArg.IsSeal, "1", "0"))
            ExClient.Client().Send(mess)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    Private Sub mnuEarlierMessage_Click(sender As Object, e As EventArgs) Handles mnuEarlierMessage.Click
        LoadChatRoomHistoryLogs(GetExtendsArg(), False)
    End Sub

    ''' <summary>
    ''' Starts a one-second delay unless the window is minimized, first disposing any earlier timer
    ''' so only one exists. Its Elapsed path sets _isScrollTimerEnd and disposes the timer, so it
    ''' acts as a single delay rather than a repeating tick; failures here are silently ignored.
    ''' </summary>
    Private Sub StartScrollTimer()
        Try
            If WinMod.IsWindowMinimized(WindowState) Then Exit Sub

            EndScrollTimer()
            _tmrScroll = New Timers.Timer
            _tmrScroll.Enabled = True
            _tmrScroll.Interval = 1000
            AddHandler _tmrScroll.Elapsed, AddressOf ThreadScrollTimerElapsed
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Elapsed fires on a thread-pool thread, so the work moves to the UI thread with BeginInvoke.
    ''' The form must be created and not disposed, and errors from a form closing in between are
    ''' swallowed.
    ''' </summary>
    Private Sub ThreadScrollTimerElapsed()
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(Sub() ScrollTimerElapsed()))
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread: it flags the delay as finished and then tears the timer down.
    ''' </summary>
    Private Sub ScrollTimerElapsed()
        Try
            If Not Me.Created Then Return

            _isScrollTimerEnd = True
            EndScrollTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no timer exists, so repeated calls are harmless; clearing the field is how
    ''' StartScrollTimer and later calls know no timer is live.
    ''' </summary>
    Private Sub EndScrollTimer()
        Try
            If _tmrScroll Is Nothing Then Exit Sub

            _tmrScroll.Enabled = False
            _tmrScroll.Dispose()
            _tmrScroll = Nothing
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Rechecks the window position when the form becomes visible, but only outside the designer,
    ''' outside the default view and when the window is not minimized; errors are swallowed.
    ''' </summary>
    Private Sub ChatMaster_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        Try
            If IsDesignerWindow() Then Exit Sub

            If Not DEFAULTVIEW AndAlso Me.Visible AndAlso WindowState <> FormWindowState.Minimized Then CheckWindowLocation()
        Catch
        End Try
    End Sub

#End If
End Class
