Imports OM.Packet.protocol.client

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Every message from the server (frmMain.OnMessage) and the ones the client replays (read
    ''' marks, queued files): plug-in traffic goes to its plug-in, custom-group data to its helper,
    ''' chat traffic to the chat windows.
    ''' </summary>
    Public Shared Sub ProcessMessage(xClient As OM.Client.XMPPClient, msg As Message)
        Try
            If msg Is Nothing Then Exit Sub
            MessageGrabber.OnElement(msg)
            If msg.GetAttribute("mt") = CStr(CInt(OM.Packet.MessageModeType.ManageData)) Then CustomGroupHelper.ProcessManageData(msg) : Exit Sub
            ' Call signals: 54 TeamTalk screen, 55 video, 56 voice, 154 RD-Pro screen, 156 mobile video, 157 browser voice.
            Select Case msg.GetAttribute("cmd")
                Case "54" : RemoteDesktop(msg) : Exit Sub
                Case "55" : VideoChat(msg) : Exit Sub
                Case "56" : Voicechat(msg) : Exit Sub
                Case "154" : ChatMaster.ReceiveRDProSignal(msg) : Exit Sub
                Case "156" : ChatMaster.HandleMobileVideoCall(msg) : Exit Sub
                Case "157" : ChatMaster.HandleVoiceCallRtc(msg) : Exit Sub
            End Select
            ChatMaster.ReceiveMessage(msg)
        Catch ex As Exception
            LogData("ProcessMessage", ex)
        End Try
    End Sub

    ''' <summary>The new-message sound, unless sounds are off or the user does not want to be disturbed.</summary>
    Public Shared Sub PlayMessageSound()
        Try
            If Not IS_MESSAGE_SOUND OrElse ExClient.Client.UserStatus = ShowType.dnd Then Exit Sub
            If IPLAY_SOUND IsNot Nothing AndAlso IO.File.Exists(MESSAGE_SOUND) Then IPLAY_SOUND.PlaySound(MESSAGE_SOUND)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
