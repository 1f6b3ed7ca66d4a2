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
            ' A one-to-one entry of the sign-in sync's answer (chat-log mode, RequestCentralLogOnly): queued until the batch (tcnt) is in.
            If msg.GetAttribute("mt") = CStr(CInt(MessageType.get_cetnralmessage)) AndAlso msg.Type = MessageType.chat Then
                If msg.HasAttribute("tcnt") Then ChatLogHelper.SetTotalLogCount(CShort(Val(msg.GetAttribute("tcnt"))))
                ChatLogHelper.AddQueueAndCheck(msg) : Exit Sub
            End If
            ' A room entry of that answer (ChatRoom.RequestChatroomMessage); an earlier-messages answer has its request's task.
            If msg.GetAttribute("mt") = CStr(CInt(MessageType.get_cetnralmessage)) AndAlso msg.Type = MessageType.groupchat AndAlso msg.HasAttribute("chatroom") AndAlso Not ToDoTask.CheckTaskExists(msg.Id) Then
                If msg.HasAttribute("tcnt") Then NewMessageChatroomHelper.SetTotalLogCount(CShort(Val(msg.GetAttribute("tcnt"))))
                NewMessageChatroomHelper.AddQueueAndCheck(msg) : Exit Sub
            End If
            ' 53 the server's answer to Check for Updates, 60 to the preferences sync, 89 its activity log (asked by ChatLogHelper.ProcessQueue), 90 its answer to a log download with no logs. Call signals: 54 TeamTalk screen, 55 video, 56 voice, 154 RD-Pro screen, 156 mobile video, 157 browser voice; 193 the server's codec answer to a call request; 142 a room's pin.
            Select Case msg.GetAttribute("cmd")
                Case "54" : RemoteDesktop(msg) : Exit Sub
                Case "55" : VideoChat(msg) : Exit Sub
                Case "56" : Voicechat(msg) : Exit Sub
                Case "154" : ChatMaster.ReceiveRDProSignal(msg) : Exit Sub
                Case "156" : ChatMaster.HandleMobileVideoCall(msg) : Exit Sub
                Case "157" : ChatMaster.HandleVoiceCallRtc(msg) : Exit Sub
                Case "142" : ProcessPinMessage(msg) : Exit Sub
                Case CStr(CInt(OM.Packet.ChatCommand.ControlMessage))
                    ' A one-to-one pin (SetPinMessage): kept with its sender and shown in his chat, as ProcessPinMessage does for a room.
                    OMDB.UpdatePinMessage(CLng(UserID(msg.From)), msg.Body)
                    If ICHAT_TABS.IsChatFormExsits(msg.From.Bare) Then ICHAT_TABS.GetChatForm(msg.From.Bare).DisplayPinMessage(ICHAT_TABS.GetExtendsArg(msg.From.Bare), msg.Body, False)
                    Exit Sub
                Case CStr(CInt(OM.Packet.CMD.ADaVA)) : ProcessVoiceCodecSettings(msg) : Exit Sub
                Case "53" : UpdateVersion.SetVersion(msg) : Exit Sub
                Case "89" : ActivityLogHelper.ProcessActivityLogs(msg) : Exit Sub
                Case "90" : DownloadLogsHelper.ResponseDownloadLogs(msg) : Exit Sub
                Case CStr(CInt(OM.Packet.protocol.client.IQSubTypeCommand.SyncClientSettings)) : SyncClientSettings.Process(msg) : Exit Sub
                Case CStr(CInt(OM.Common.Commands.CAD.ClientSettings)) : frmMain.ApplyClientSettings(Split(msg.Body, ControlChars.NullChar)) : Exit Sub
            End Select
            ' A group chat invitation (muc#user x with an invite): the group's window opens and joins the room.
            Dim x = msg.SelectSingleElement("x")
            If x IsNot Nothing AndAlso x.SelectSingleElement(GetType(OM.Packet.protocol.iq.Invite)) IsNot Nothing Then
                frmMain.CreatGroupChat(msg.From, Not msg.HasAttribute("noneedpresence"), False, msg.GetAttribute("chatheader"), True, "", msg.HasAttribute("rssinglechat"))
                Exit Sub
            End If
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
