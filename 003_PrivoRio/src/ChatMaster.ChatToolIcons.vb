' Builds the chat window's tool icon strips and keeps them in step with the per-chat state held in
' ExtendsChatArgs. State changers such as SetSeal, SetAcknowledgementMessage and
' Togglevideobuttons update that state, then call DisplayChatToolIcons and
' DisplayChatToolMoreIcons in that order. A feature whose tag or flag is active gets its icon in
' the main container; an idle one goes to pnlMoreIcons. Because a WinForms control has one parent,
' adding a control to the second panel moves it out of the first, so the later call wins. The
' Get*Icon functions pick images from the same tags, and a one-shot timer raises a scroll flag
' about a second after it starts.
Imports System.Threading
Imports System.Timers

Imports System.Drawing.Drawing2D
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.DragDrop
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.OMDB
Imports BELREDOR.RDPro
Imports OM.Packet
Imports OM.Plugin

Imports System.Runtime.CompilerServices

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Global Variable"

#End Region

#Region "Common"

    ''' <summary>
    ''' Rebuilds pnlChatToolContainer from scratch. The fixed controls are added first, then each
    ''' optional icon whose feature is currently active, then the overflow button and panel last.
    ''' Layout is suspended around the adds so the container lays out once at ResumeLayout.
    ''' </summary>
    Public Sub DisplayChatToolIcons(xArg As ExtendsChatArgs,
                                    Optional addmuteicon As Boolean = False)
        Try

            If xArg Is Nothing Then Exit Sub
            ' Clear also detaches pnlMoreIcons and every icon, so anything not re-added below
            ' disappears from this strip until the next rebuild.
            pnlChatToolContainer.Controls.Clear() 'remove all previews icons except middle panel
            pnlChatToolContainer.SuspendLayout()

            pnlChatToolContainer.Controls.Add(Me.reqPanel)
            pnlChatToolContainer.Controls.Add(Me.picSmiley)
            pnlChatToolContainer.Controls.Add(Me.lblCallCancel)
            pnlChatToolContainer.Controls.Add(Me.lblChatStatus)

            ' The acknowledgement icon is hidden on every rebuild and is not added to either panel
            ' here.
            picAcknowledgment.Visible = False

            ' DisplayChatToolMoreIcons adds the same control to pnlMoreIcons under the same
            ' condition, so after both calls it ends up in the overflow panel.
            If ENABLE_VIDEO_CHAT AndAlso PluginServices.IsVideoConferencePluginEnabled Then
                pnlChatToolContainer.Controls.Add(picVideoconference)
            End If


            ' A sealed chat shows the seal icon here. An unsealed one-to-one chat of a manager
            ' gets it in pnlMoreIcons instead.
            If ENABLE_CONFIDENTICAL_MESSAGE AndAlso xArg.IsSeal Then
                pnlChatToolContainer.Controls.Add(picSeal)
            End If

            ' The classic remote desktop icon shows here only while RD Pro is off and the tag is
            ' "R", "RE" or "G". An empty tag puts it in the overflow panel instead.
            If ENABLE_REMOTE_DESKTOP AndAlso Not RdProSettings.Enabled Then
                If xArg.remotedesktopTag.Equals("R") OrElse xArg.remotedesktopTag.Equals("RE") OrElse xArg.remotedesktopTag.Equals("G") Then
                    pnlChatToolContainer.Controls.Add(picViewDesktop)
                End If
            End If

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


            ' The mute icon appears when the caller asks for it or while the VIDEOCALL flag is
            ' set, whatever this chat's tags are.
            If addmuteicon OrElse VIDEOCALL Then
                pnlChatToolContainer.Controls.Add(picMicMute)
            End If

            If ENABLE_VOICE_CHAT Then
                pnlChatToolContainer.Controls.Add(picVoiceChat)
            End If

            ' Added last so the overflow button and panel sit after every conditional icon.
            pnlChatToolContainer.Controls.Add(picMore)
            pnlChatToolContainer.Controls.Add(pnlMoreIcons)

            ' SHOW_TOOLBAR decides between showing the overflow icons expanded or only the picMore
            ' button.
            If Modcommon.SHOW_TOOLBAR Then
                picMore.Visible = False
                pnlMoreIcons.Visible = True
            Else
                pnlMoreIcons.Visible = False
                picMore.Visible = True
            End If
            pnlChatToolContainer.ResumeLayout()

        Catch ex As Exception
            OM.Common.Func.LogData("DisplayChatToolIcons", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Fills pnlMoreIcons with the icons that DisplayChatToolIcons left out: idle features plus
    ''' always-available tools. It then corrects remote desktop icon placement and resizes the panel
    ''' to fit. It is expected to run after DisplayChatToolIcons so its adds move shared controls
    ''' out of the main strip.
    ''' </summary>
    Public Sub DisplayChatToolMoreIcons(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            pnlMoreIcons.SuspendLayout()
            pnlMoreIcons.Controls.Clear()


            ' Sealing is offered only to managers, only in one-to-one chats that are neither group
            ' chats nor chat rooms, and only while the chat is not already sealed.
            If ENABLE_CONFIDENTICAL_MESSAGE AndAlso Not xArg.IsSeal AndAlso (ExClient.Client().IsManager AndAlso (xArg.IsGroupChat = False) AndAlso (xArg.IsChatRoom = False)) Then
                pnlMoreIcons.Controls.Add(picSeal)
            End If
            pnlMoreIcons.Controls.Add(Me.picScreenClipper)
            pnlMoreIcons.Controls.Add(picPresetMessage)

            pnlMoreIcons.Controls.Add(picPoll)
            If ENABLE_VIDEO_CHAT AndAlso PluginServices.IsVideoConferencePluginEnabled Then
                pnlMoreIcons.Controls.Add(picVideoconference)
            End If

            If ENABLE_BUZZ Then
                pnlMoreIcons.Controls.Add(picBuzz)
            End If

            If ICHAT_DESIGN.IsShowFontIconInChatToolbar Then
                pnlMoreIcons.Controls.Add(picText)
            End If


            If Not Modcommon.FILE_BLOCK Then
                pnlMoreIcons.Controls.Add(picFileSend)
            End If


            ' IsNullOrEmpty treats a Nothing tag the same as an empty one, so an idle remote
            ' desktop session puts the classic icon here.
            If ENABLE_REMOTE_DESKTOP AndAlso String.IsNullOrEmpty(xArg.remotedesktopTag) AndAlso Not RdProSettings.Enabled Then
                pnlMoreIcons.Controls.Add(picViewDesktop)
            End If

            ' RD Pro icon — add when enabled
            If RdProSettings.Enabled Then
                ' The RD Pro icon goes into the overflow panel whenever RD Pro is enabled,
                ' whatever the tag. Its image is set afterwards by EnforceRDProIconVisibility.
                pnlMoreIcons.Controls.Add(picViewDesktopTest)
            End If


            If ENABLE_VIDEO_CHAT AndAlso String.IsNullOrEmpty(xArg.VideoChatTag) Then
                pnlMoreIcons.Controls.Add(picVideoChat)
            End If


            If ENABLE_AUDIO_RECORD AndAlso Not xArg.audiorec Then
                pnlMoreIcons.Controls.Add(picAudioRec)
            End If

            pnlMoreIcons.ResumeLayout()
            ' Enforcement runs after DisplayChatToolRecentIcon, so whichever panel holds a remote
            ' desktop control at that point is corrected last.
            DisplayChatToolRecentIcon(xArg)

            ' Safety net: ensure RD icon visibility matches RD Pro enabled state
            EnforceRDProIconVisibility(xArg)

            ' Width is computed only after every add and removal above, because it sums the
            ' current children of pnlMoreIcons.
            AdjustMorePanelWidth()
        Catch ex As Exception
            OM.Common.Func.LogData("DisplayChatToolMoreIcons", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Safety net: ensures RD Pro icon visibility always matches the RdProSettings.Enabled flag.
    ''' Corrects any state where the RD Classic icon leaked into the toolbar.
    ''' </summary>
    Private Sub EnforceRDProIconVisibility(xArg As ExtendsChatArgs)
        ' When RD Pro is on, the classic icon is detached from any parent and hidden, and the Pro
        ' icon is shown with an image chosen from RDProTag. When it is off, the Pro icon is
        ' detached and hidden and the classic icon is made visible. A full state line is logged
        ' only when a control was detached or the resulting state still looks inconsistent.
        Try
            Dim rdProEnabled = RdProSettings.Enabled
            Dim corrected = False

            If rdProEnabled Then
                ' RD Pro is ON
                ' Hide classic RD icon if visible, show Pro icon
                If picViewDesktop.Parent IsNot Nothing Then
                    Dim prevParent = picViewDesktop.Parent
                    prevParent.Controls.Remove(picViewDesktop)
                    Func.LogData("RD-ICON REMOVE: picViewDesktop -> " & prevParent.Name)
                    corrected = True
                End If
                picViewDesktop.Visible = False

                picViewDesktopTest.Visible = True

                ' Ensure correct RD Pro state icon
                If xArg IsNot Nothing Then
                    ' "G" maps to the stop image, "R" to the o image and "RE" to the play image.
                    ' Any other tag, including empty, gets the grey image and the default tooltip;
                    ' the three active cases leave the tooltip unchanged.
                    Select Case xArg.RDProTag
                        Case "G"
                            picViewDesktopTest.Image = My.Resources.remote_desktop_stop
                        Case "R"
                            picViewDesktopTest.Image = My.Resources.remote_desktop_o
                        Case "RE"
                            picViewDesktopTest.Image = My.Resources.remote_desktop_play
                        Case Else
                            ' Use grey monitor icon
                            picViewDesktopTest.Image = My.Resources.remote_desktop_grey

                            SetDefaultRDProToolTip()

                    End Select
                End If
            Else
                ' RD Pro is OFF — ensure RD Pro icons are hidden, classic icon is visible
                If picViewDesktopTest.Parent IsNot Nothing Then
                    Dim prevParent = picViewDesktopTest.Parent
                    prevParent.Controls.Remove(picViewDesktopTest)
                    Func.LogData("RD-ICON REMOVE: picViewDesktopTest -> " & prevParent.Name)
                    corrected = True
                End If
                picViewDesktopTest.Visible = False
                picViewDesktop.Visible = True
            End If

            ' State log
            Dim hasLeak As Boolean
            ' With Pro on, the branch above has already removed and hidden the classic icon, so
            ' this mainly flags a Pro icon that has no parent, for example one never added to
            ' pnlMoreIcons. With Pro off, the branch leaves the Pro icon hidden and detached and
            ' the classic icon visible, so the flag is normally False.
            If rdProEnabled Then
                ' RD Pro ON: classic icon should not be in toolbar
                hasLeak = (Not picViewDesktopTest.Visible OrElse picViewDesktopTest.Parent Is Nothing) OrElse
                          (picViewDesktop.Visible OrElse picViewDesktop.Parent IsNot Nothing)
            Else
                ' RD Pro OFF: Pro icons must not be in toolbar
                hasLeak = (picViewDesktopTest.Visible OrElse picViewDesktopTest.Parent IsNot Nothing) OrElse
                          Not picViewDesktop.Visible
            End If
            If corrected OrElse hasLeak Then
                Func.LogData($"RD-ICON STATE: RDProEnabled={rdProEnabled} picViewDesktop.Parent={If(picViewDesktop.Parent IsNot Nothing, picViewDesktop.Parent.Name, "Nothing")} .Visible={picViewDesktop.Visible} picViewDesktopTest.Parent={If(picViewDesktopTest.Parent IsNot Nothing, picViewDesktopTest.Parent.Name, "Nothing")} .Visible={picViewDesktopTest.Visible}")
            End If
        Catch ex As Exception
            Func.LogData("EnforceRDProIconVisibility", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns muted image based on expression true or false
    ''' </summary>
    ''' <param name="mousehover"></param>
    Private Function GetmuteImage(Optional mousehover As Boolean = False) As Image
        Try
            ' An empty MuteChatTag means the microphone is on; any other value selects the off
            ' images. Hover only picks the blue variant. On an exception the function returns
            ' Nothing.
            If GetExtendsArg().MuteChatTag.Equals("") Then
                If mousehover Then
                    Return My.Resources.miconc_blue
                End If
                Return My.Resources.miconc
            Else
                If mousehover Then
                    Return My.Resources.micoffc_blue
                End If
                Return My.Resources.micoffc
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("GetmuteImage", ex)
        End Try
    End Function

    Private Function GetSealImage(Optional mousehover As Boolean = False) As Image
        Try
            ' Hover changes only the unsealed image; a sealed chat always gets the green lock.
            If Not GetExtendsArg().IsSeal Then
                If mousehover Then
                    Return My.Resources.lock_blue
                End If
                Return My.Resources.locksettings1
            Else
                Return My.Resources.lockgreen
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("GetSealImage", ex)
        End Try
    End Function

    Private Function GetSealOpacityImage() As Image
        ' Gives the non-hover seal image.
        Return GetSealImage(False)
    End Function

    Private Function GetVideoIcon(Optional mousehover As Boolean = False) As Image
        Try
            Dim xArg = GetExtendsArg()

            ' With no current chat args the stop image is returned.
            If xArg Is Nothing Then Return My.Resources.video_stop

            ' A tag of "R" while CALLREQUEST is False, or any tag other than the listed ones,
            ' matches no branch, so the function returns Nothing. The And evaluates both sides.
            If xArg.VideoChatTag = String.Empty Then

                If mousehover Then
                    Return My.Resources.video_blue
                End If
                Return My.Resources.video_grey

            ElseIf xArg.VideoChatTag = "R" And CALLREQUEST Then
                Return My.Resources.video_o

            ElseIf xArg.VideoChatTag = "RE" Then
                Return My.Resources.video_play

            ElseIf xArg.VideoChatTag = "G" Then
                Return My.Resources.video_stop
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("GetVideoIcon", ex)
        End Try
    End Function

    Private Function GetAudioIcon(Optional mousehover As Boolean = False) As Image
        Try
            Dim xArg = GetExtendsArg()

            ' Three outcomes: no args gives the grey recording image, recording off gives grey or
            ' blue on hover, and recording on gives green.
            If xArg Is Nothing Then
                Return My.Resources.add_rec_g4
            ElseIf Not xArg.audiorec Then
                If mousehover Then
                    Return My.Resources.add_rec_g4_blue
                End If
                Return My.Resources.add_rec_g4
            Else
                Return My.Resources.add_rec_green3
            End If

        Catch ex As Exception
            OM.Common.Func.LogData("GetAudioIcon", ex)
        End Try
    End Function

    Private Function GetRDIcon(Optional mousehover As Boolean = False) As Image
        Try
            Dim xArg = GetExtendsArg()

            ' Tags are checked as "G", "RE", "R", then empty, and hover affects only the empty
            ' case. Any other value returns Nothing.
            If xArg Is Nothing Then
                Return My.Resources.remote_desktop_grey
            ElseIf xArg.remotedesktopTag.Equals("G") Then
                Return My.Resources.remote_desktop_stop
            ElseIf xArg.remotedesktopTag.Equals("RE") Then
                Return My.Resources.remote_desktop_play
            ElseIf xArg.remotedesktopTag.Equals("R") Then
                Return My.Resources.remote_desktop_o
            ElseIf xArg.remotedesktopTag.Equals("") Then
                If mousehover Then
                    Return My.Resources.remote_desktop_blue
                End If
                Return My.Resources.remote_desktop_grey
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)

        End Try
    End Function

    Private Function GetVoiceIcon(Optional mousehover As Boolean = False) As Image
        Try
            Dim xArg = GetExtendsArg()
            ' Mirrors GetVideoIcon: "R" gives the o image only while CALLREQUEST is True, and an
            ' unmatched tag returns Nothing.
            If xArg Is Nothing Then
                Return My.Resources.voice_chat_stop
            ElseIf xArg.VoiceChatTag = "" Then
                If mousehover Then
                    Return My.Resources.voice_chat_blue
                End If
                Return My.Resources.voice_chat
            ElseIf xArg.VoiceChatTag = "R" And CALLREQUEST Then
                Return My.Resources.voice_chat_o
            ElseIf xArg.VoiceChatTag = "RE" Then
                Return My.Resources.voicechat_play
            ElseIf xArg.VoiceChatTag = "G" Then
                Return My.Resources.voice_chat_stop
            End If

        Catch ex As Exception
            OM.Common.Func.LogData("GetVoiceIcon", ex)
        End Try
    End Function


#Region "Seal Function"

    ''' <summary>
    ''' The starter flag is written before the seal flag and cleared again when unsealing, so an
    ''' unsealed chat never keeps IsOTRStarter True. Both panels are then rebuilt in the usual
    ''' order.
    ''' </summary>
    Public Sub SetSeal(xArg As ExtendsChatArgs, val As Boolean, otrStarter As Boolean)
        Try
            xArg.IsOTRStarter = otrStarter
            xArg.IsSeal = val
            If Not xArg.IsSeal Then xArg.IsOTRStarter = False
            ChangeSealImage(xArg)
            DisplayChatToolIcons(xArg)
            DisplayChatToolMoreIcons(xArg)
            picSeal.Refresh()

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    Public Sub ToggleSeal(fJid As Jid)
        Try

            ' Nothing means the current window's own chat is toggled, with the local user as
            ' starter. Otherwise the chat is looked up by the bare JID, and the starter flag is
            ' True only when that JID's user id equals the logged-in user's id.
            If fJid Is Nothing Then 'used in context menu where chat window call itself

                Dim xArg = GetExtendsArg()
                ToggleSeal(xArg, True)
            Else 'Used from OTRstarter packet
                Dim xArg = ICHAT_TABS.GetExtendsArg(fJid.Bare)
                ToggleSeal(xArg, UserID(fJid).Equals(CStr(ExClient.Client.UserId)))
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ToggleSeal(xArg As ExtendsChatArgs, Optional otrStarter As Boolean = True)
        Try
            ' Flips IsSeal and passes the starter flag through to SetSeal.
            SetSeal(xArg, Not xArg.IsSeal, otrStarter)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region


#Region "Acknowledgement Message"


    Private Function GetAcknowledgementImage(xArg As ExtendsChatArgs,
                                             Optional mousehover As Boolean = False) As Image
        ' Hover only changes the inactive image. Exceptions are swallowed without logging, in
        ' which case the function returns Nothing.
        Try

            If Not xArg.IsActiveAcknowledgement Then
                If mousehover Then
                    Return My.Resources.ack_20_blue
                End If
                Return My.Resources.ack_20_grey
            Else
                Return My.Resources.ack_20_green
            End If
        Catch ex As Exception

        End Try
    End Function

    Private Function GetAcknowledgementOpacityImage(xArg As ExtendsChatArgs) As Image
        Return GetAcknowledgementImage(xArg, False)
    End Function

    Public Sub SetAcknowledgementMessage(xArg As ExtendsChatArgs)
        Try
            picAcknowledgment.Image = GetAcknowledgementOpacityImage(xArg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the flag onto the chat returned by GetExtendsArg rather than a passed-in chat,
    ''' refreshes the icon image and rebuilds both panels.
    ''' </summary>
    Public Sub SetAcknowledgementMessage(val As Boolean)
        Try
            Dim xArg = GetExtendsArg()
            xArg.IsActiveAcknowledgement = val
            SetAcknowledgementMessage(xArg)
            DisplayChatToolIcons(xArg)
            DisplayChatToolMoreIcons(xArg)
            picSeal.Refresh()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ToggleAcknowledgementMessage(Optional xArg As ExtendsChatArgs = Nothing)
        Try

            ' The current value is read from xArg, but SetAcknowledgementMessage(Boolean) writes
            ' the negated value to the chat returned by GetExtendsArg.
            If xArg Is Nothing Then
                xArg = GetExtendsArg()
            End If

            SetAcknowledgementMessage(Not xArg.IsActiveAcknowledgement)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region


#End Region


#Region "Toggle icons & Picture Click icons"

#Region "Video icon, rec icon Call"

    ''' <summary>
    ''' vvideo selects the feature: "RD" is remote desktop, "V" voice chat and "E" video chat. The
    ''' tags "R", "G" and "RE" get call-aware handling, and any other tag is applied to the image
    ''' directly. Group and room paths that take Exit Sub return before the panel rebuild at the
    ''' end.
    ''' </summary>
    Public Sub Togglevideobuttons(xArg As ExtendsChatArgs, pictag As String, vvideo As String, Optional sender As Boolean = False)
        Try
            If pictag.Equals("R") OrElse pictag.Equals("G") OrElse pictag.Equals("RE") Then


                Select Case vvideo
                    Case "RD" 'For RemoteDesktop
                        ' "RE" is applied without the sender argument; "R" and "G" pass it
                        ' through.
                        If pictag.Equals("RE") Then
                            ChangeRemoteDesktopImage(xArg, "RE")
                        Else
                            ChangeRemoteDesktopImage(xArg, pictag, , sender)
                        End If
                        If pictag.Equals("") Then
                            REMOTEDESK = False
                        End If

                    Case "V" 'For Voicechat
                        ' For "G" in a group chat or room: with no voice channel object the icon
                        ' and call flags reset to idle. With one, the icon shows "RE" while users
                        ' remain in the channel and idle otherwise. This path then exits without
                        ' rebuilding the panels.
                        If pictag.Equals("G") Then
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                If xArg.RDVC Is Nothing Then
                                    ChangeVoicechatImage(xArg, "", False)
                                    xArg.Iscallmsg = False
                                    VOICECALL = False
                                Else
                                    If xArg.RDVC.CheckUsersInChannel Then
                                        ChangeVoicechatImage(xArg, "RE", True, False)
                                    Else
                                        ChangeVoicechatImage(xArg, "")
                                    End If
                                End If
                                Exit Sub
                            End If
                        End If
                        ' With no voice channel object, "R" or "G" resets to idle when no call
                        ' request is pending, and otherwise shows the request icon. When a channel
                        ' object exists, nothing changes here apart from the panel rebuild.
                        If (pictag.Equals("R") OrElse pictag.Equals("G")) AndAlso xArg.RDVC Is Nothing Then
                            If Not CALLREQUEST Then
                                ChangeVoicechatImage(xArg, "")
                                xArg.Iscallmsg = False
                                VOICECALL = False
                            Else
                                ChangeVoicechatImage(xArg, "R", , sender)
                            End If

                        End If

                    Case "E"  'For Videochat
                        ' Same decision as the voice case, using RDV and VIDEOCALL for video.
                        If pictag.Equals("G") Then
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                If xArg.RDV Is Nothing Then
                                    ChangeVideochatImage(xArg, "")
                                    xArg.Iscallmsg = False
                                    VIDEOCALL = False

                                    If xArg.RDV IsNot Nothing Then
                                        xArg.RDV.DeActivatePopup()
                                    End If

                                Else
                                    If xArg.RDV.CheckUsersInChannel Then
                                        ChangeVideochatImage(xArg, "RE", True)
                                    Else
                                        ChangeVideochatImage(xArg, "")
                                    End If
                                End If
                                Exit Sub
                            End If
                        End If

                        ' For one-to-one chats, or "R" in groups, with no video channel object:
                        ' idle when CALLREQUEST is False, request icon otherwise.
                        If (pictag.Equals("R") OrElse pictag.Equals("G")) AndAlso xArg.RDV Is Nothing Then
                            If Not CALLREQUEST Then
                                ChangeVideochatImage(xArg, "")
                                xArg.Iscallmsg = False

                                If xArg.RDV IsNot Nothing Then
                                    xArg.RDV.DeActivatePopup()
                                End If

                                VIDEOCALL = False
                            Else
                                ChangeVideochatImage(xArg, "R", , sender)
                            End If
                        End If

                End Select
            Else

                ' Typically the empty tag lands here. Remote desktop additionally clears
                ' REMOTEDESK when the tag is empty.
                Select Case vvideo
                    Case "RD" 'For RemoteDesktop
                        ChangeRemoteDesktopImage(xArg, pictag)
                        If pictag.Equals("") Then
                            REMOTEDESK = False
                        End If

                    Case "V" 'For Voicechat
                        ChangeVoicechatImage(xArg, pictag)

                    Case "E" 'For Videochat
                        ChangeVideochatImage(xArg, pictag)
                End Select

            End If
            DisplayChatToolIcons(xArg)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sizes pnlMoreIcons to the sum of its children's widths, counting hidden children too. For
    ''' example, three 24-pixel icons give 72. The sum is a Short, so a total above 32767 throws
    ''' OverflowException, which is logged and leaves the width unchanged.
    ''' </summary>
    Private Sub AdjustMorePanelWidth()
        Try
            Dim width As Short = 0
            For Each ctl As Control In pnlMoreIcons.Controls
                width += ctl.Width
            Next
            pnlMoreIcons.Width = width
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Sub SendSealedChatNotification(xArg As ExtendsChatArgs)
        Try
            ' Only managers send this. The message type follows whether the chat is a group chat,
            ' it is addressed to _sendKey, and it carries "se" as "1" when sealed or "0" when not.
            If Not ExClient.Client.IsManager Then Exit Sub
            Dim pkt As client.Message = New client.Message()
            If xArg.IsGroupChat Then
                pkt.Type = client.MessageType.groupchat
            Else
                pkt.Type = client.MessageType.chat
            End If
            pkt.To = Me._sendKey
            pkt.Id = Func.GetUniqueAlphaNumericID()
            pkt.SetAttribute("se", IIf(xArg.IsSeal, "1", "0"))
            ExClient.Client.Send(pkt)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Private Sub mnuEarlierMessage_Click(sender As Object, e As EventArgs) Handles mnuEarlierMessage.Click
        Dim xArg = GetExtendsArg()
        LoadChatRoomHistoryLogs(xArg, False)
    End Sub


#End Region

#Region "Utility"

    Private Sub StartScrollTimer()
        Try
            ' No timer is started while the window is minimized. Any existing timer is ended
            ' first, so at most one is alive.
            If WinMod.IsWindowMinimized(Me.WindowState) Then
                Exit Sub
            End If
            EndScrollTimer()
            ' System.Timers.Timer raises Elapsed on a thread-pool thread, which is why the handler
            ' marshals to the UI thread.
            _tmrScroll = New Timers.Timer()
            Me._tmrScroll.Enabled = True
            Me._tmrScroll.Interval = 1000
            AddHandler _tmrScroll.Elapsed, AddressOf ThreadScrollTimerElapsed

        Catch ex As Exception

        End Try
    End Sub

    Private Sub ThreadScrollTimerElapsed()
        Try
            ' BeginInvoke needs a created, undisposed window handle, so ticks arriving during
            ' creation or after disposal are dropped.
            If Me.Created AndAlso Not Me.IsDisposed Then
                BeginInvoke(New MethodInvoker(AddressOf ScrollTimerElapsed))
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Setting the flag and ending the timer on the first tick makes the
    ''' timer one-shot, firing about 1000 ms after StartScrollTimer.
    ''' </summary>
    Private Sub ScrollTimerElapsed()
        Try
            If Not Me.Created Then Exit Sub
            _isScrollTimerEnd = True
            EndScrollTimer()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    Private Sub EndScrollTimer()
        Try
            ' Can be called repeatedly: after the first call the field is Nothing and later calls
            ' return at once.
            If _tmrScroll Is Nothing Then Exit Sub

            _tmrScroll.Enabled = False
            _tmrScroll.Dispose()
            _tmrScroll = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ChatMaster_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        Try
            ' Window location is checked only outside designer mode, when DEFAULTVIEW is off and
            ' the window becomes visible while not minimized.
            If IsDesignerWindow() Then Exit Sub
            If Not DEFAULTVIEW Then
                If Me.Visible = True Then
                    If Not Me.WindowState = FormWindowState.Minimized Then
                        CheckWindowLocation()
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub


#End Region

#End Region
End Class
