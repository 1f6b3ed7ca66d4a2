Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports OM.Client
Imports OM.Common
Imports OM.Packet.protocol.client
Imports BELREDOR.RDPro
Imports OM.User
Imports Newtonsoft.Json.Linq

''' <summary>
''' Multi-party P2P video rooms. The signalling travels over the messenger
''' network as command 55 with the "p2pvv" attribute:
'''  - "join"   - a participant joins the call.
'''  - "offer"  - carries the SDP offer and the first ICE candidates.
'''  - "answer" - the answer to an offer.
'''  - "leave" / "full" / "end" - call teardown.
'''  - "tt"     - the call moved to TeamTalk group video.
''' </summary>
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Writes the avatar of the user and of every member of the group chat as a raw
    ''' 128x128 BGRA file into the temporary "rdpro_avatars" folder, keyed by AvatarKey.
    ''' </summary>
    Private Shared Sub ExportP2PVideoAvatars(xArg As ExtendsChatArgs)

        ' Every failure is logged and swallowed; an avatar that cannot be written is simply not
        ' exported.
        Try
            Dim dir As String = Path.Combine(Path.GetTempPath(), "rdpro_avatars")
            Directory.CreateDirectory(dir)
            ' Our own avatar is written first, so it exists even when the chat form or its member
            ' list is missing.
            WriteAvatarBgra(dir, ExClient.Client().Displayname)

            Dim chat = ICHAT_TABS.GetGroupChatForm(xArg.Key)

            If chat Is Nothing Then Return

            Dim memberCount As Long = 0
            Dim names As String() = ICHAT_TABS.GetGroupChatUsers(chat, xArg, memberCount)

            If names Is Nothing Then Return

            For Each name As String In names
                ' A null name becomes empty and writes nothing. Trim makes the lookup by name
                ' match; the key ignores spaces anyway.
                WriteAvatarBgra(dir, If(name, "").Trim())
            Next

        Catch ex As Exception
            Func.LogData("ExportP2PVideoAvatars", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Renders the user photo (or a letter image for an unknown user) as a
    ''' tightly packed 128x128 BGRA file named after the avatar key.
    ''' </summary>
    Private Shared Sub WriteAvatarBgra(dir As String, name As String)

        Try
            Dim key As String = AvatarKey(name)
            ' A name with no ASCII letter or digit gives an empty key, and that member gets no
            ' avatar file.
            If String.IsNullOrEmpty(key) Then Return

            Dim photo As Image

            Dim user As LUser = UserCollection.GetUserByName(name)
            If user IsNot Nothing Then
                photo = GetUserPhoto(CInt(user.UserId), user.UserStatus, True, False, True, True, 5, False, "", "")
            Else
                photo = LetterImage.GetUserImage(0, False, name)
            End If

            If photo Is Nothing Then Return

            Using bmp As New Bitmap(128, 128, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

                Dim bd As System.Drawing.Imaging.BitmapData

                Using g As Graphics = Graphics.FromImage(bmp)
                    g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                    ' Fill with the dark background before drawing the portrait on it
                    g.Clear(Color.FromArgb(255, 26, 29, 33))
                    g.DrawImage(photo, New Rectangle(0, 0, 128, 128))
                End Using

                ' The Graphics is disposed before LockBits, so all drawing is in the bitmap when
                ' its bits are read.
                bd = bmp.LockBits(New Rectangle(0, 0, 128, 128), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

                Try
                    ' The source stride may carry padding, while the native renderer
                    ' expects tightly packed 512-byte rows.
                    Dim rowBytes As Integer = 128 * 4
                    Dim raw = New Byte(bd.Stride * 128 - 1) {}
                    Marshal.Copy(bd.Scan0, raw, 0, raw.Length)

                    ' 128 rows of 512 bytes give exactly 65536 bytes.
                    Dim packed = New Byte(128 * rowBytes - 1) {}
                    Dim finalFile As String

                    For y As Integer = 0 To 127
                        ' Only the first 512 bytes of each source row are copied, which drops any
                        ' stride padding. Format32bppArgb is stored in memory as B, G, R, A bytes
                        ' on little-endian Windows, which is the BGRA layout of the file.
                        Array.Copy(raw, y * bd.Stride, packed, y * rowBytes, rowBytes)
                    Next

                    ' The bytes go to a .tmp file first and are then renamed, so a reader never
                    ' sees a half-written .bgra. A failed write leaves the .tmp behind, and the
                    ' next export overwrites it.
                    Dim tmpFile As String = Path.Combine(dir, key & ".bgra.tmp")
                    File.WriteAllBytes(tmpFile, packed)

                    finalFile = Path.Combine(dir, key & ".bgra")
                    ' File.Move on .NET 4.0 throws if the target exists, so the old file is
                    ' deleted first. Between the delete and the move there is briefly no avatar
                    ' file.
                    If File.Exists(finalFile) Then File.Delete(finalFile)

                    File.Move(tmpFile, finalFile)

                Finally
                    ' Finally unlocks the bits even when a file operation throws, before the
                    ' bitmap is disposed.
                    bmp.UnlockBits(bd)
                End Try

            End Using

        Catch ex As Exception
            Func.LogData("WriteAvatarBgra " & name, ex)
        End Try

    End Sub

    ''' <summary>The avatar key: every ASCII letter or digit of the name, lower cased.</summary>
    Private Shared Function AvatarKey(name As String) As String

        If String.IsNullOrEmpty(name) Then Return String.Empty

        Dim sb As New StringBuilder()

        For Each c As Char In name
            ' The ASCII test is needed because Char.IsLetterOrDigit also accepts non-ASCII
            ' letters. Example: "José Ñ-2" gives "jos2". Names that differ only in case, spaces or
            ' punctuation share one key and one file, and the last write wins.
            If c < ChrW(128) AndAlso Char.IsLetterOrDigit(c) Then sb.Append(Char.ToLower(c))
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Joins the P2P video room of an accepted invitation for this chat. Returns
    ''' False when there is no matching invitation or the call runs on TeamTalk.
    ''' </summary>
    Private Function StartP2PVideoRoom(xArg As ExtendsChatArgs) As Boolean

        Try

            Dim roomCall As P2PVideoRoomCall

            If Not IsP2PVideoRoomChat(xArg) Then Return False

            Dim channel As String = Nothing

            SyncLock _p2pVideoLock
                ' An accepted invitation is answered on the call channel the invitation carried.
                _p2pVideoRoomInvites.TryGetValue(xArg.Key, channel)
            End SyncLock

            ' The channel must equal the one the accepted invitation carried. Otherwise False is
            ' returned and the call takes the TeamTalk route named in the log.
            If String.IsNullOrEmpty(channel) OrElse Not String.Equals(channel, xArg.Vchannel) Then
                P2PVideoLog("room accept -> TeamTalk (no matching P2P invite) key=" & xArg.Key & " vchannel=" & xArg.Vchannel & " invite=" & If(channel, "<none>"))
                Return False
            End If

            If IsP2PVideoRoomOnTeamTalk(xArg.Key, channel) Then
                ' The call already runs on TeamTalk - never start a P2P room on top of it
                P2PVideoLog("room join key=" & xArg.Key & " - this call moved to TeamTalk, joining it there")
                Return False
            End If

            ' Avatars are written before the room is created and announced, so they are on disk
            ' before any peer can answer.
            ExportP2PVideoAvatars(xArg)

            roomCall = NewP2PVideoRoom(xArg, channel)

            SendP2PVideoRoomBroadcast(roomCall, "join")

            P2PVideoLog("room join key=" & xArg.Key & " channel=" & channel)

            ' This is a one-shot timer (period Infinite) that fires after 15 s. It acts only for
            ' the starter of a live room that still has no peer. StopJoinTimer cancels it on
            ' teardown.
            roomCall.JoinTimer = New System.Threading.Timer(
                Sub(state)
                    If roomCall Is Nothing OrElse roomCall.Ended OrElse Not roomCall.IsStarter Then Return
                    If roomCall.Room Is Nothing OrElse roomCall.Room.HasPeer() Then Return

                    SendP2PVideoRoomBroadcast(roomCall, "join")
                End Sub, Nothing, 15000, System.Threading.Timeout.Infinite)
            Return True

        Catch ex As Exception
            Func.LogData("StartP2PVideoRoom", ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Checks that the P2P video room call of this chat runs on the chat's call channel.
    ''' </summary>
    Public Function AttachP2PVideoRoomCall(xArg As ExtendsChatArgs) As Boolean

        Try

            If Not IsP2PVideoRoomChat(xArg) Then Return False

            Dim roomCall As P2PVideoRoomCall = GetP2PVideoRoom(xArg.Key)

            ' A stale room from an earlier call on another channel is never attached.
            If roomCall Is Nothing OrElse roomCall.Ended OrElse Not String.Equals(roomCall.Channel, xArg.Vchannel) Then
                Return False
            End If

            P2PVideoLog("room starter connected key=" & xArg.Key & " peers=" & roomCall.Peers.Count)

            Return True

        Catch ex As Exception
            Func.LogData("AttachP2PVideoRoomCall", ex)
        End Try

        Return False

    End Function

    ''' <summary>True while the given P2P video room call is the current call or call request.</summary>
    Private Shared Function InP2PVideoRoomCall(c As P2PVideoRoomCall) As Boolean

        If c Is Nothing OrElse c.Ended Then Return False

        ' A call counts while it is the active video call or the pending call request of its key.
        ' An ended call never counts.
        Return (VIDEOCALL AndAlso String.Equals(VOICECALL_KEY, c.Key)) OrElse
               (CALLREQUEST AndAlso String.Equals(CALLREQUEST_KEY, c.Key))

    End Function

    ''' <summary>Broadcasts a p2pvv stanza into the chat room of the call.</summary>
    Private Shared Sub SendP2PVideoRoomBroadcast(c As P2PVideoRoomCall, kind As String)

        Try

            Dim m As New Message()
            m.Type = MessageType.groupchat
            m.To = c.RoomJid
            m.SetAttribute("cmd", 55)
            m.SetAttribute("p2pvv", kind)
            ' "K" carries the call channel, so receivers can drop stanzas that belong to another
            ' call.
            m.SetAttribute("K", c.Channel)
            If c.IsChatRoom Then m.SetAttribute("chatroom", "1")
            ExClient.Client().Send(m)

        Catch ex As Exception
            Func.LogData("SendP2PVideoRoomBroadcast", ex)
        End Try

    End Sub

    ''' <summary>Sends a p2pvv stanza directly to one participant of the chat.</summary>
    Private Shared Sub SendP2PVideoRoomDirect(c As P2PVideoRoomCall, toName As String, kind As String, pin As String, cand As String)

        Try

            Dim u = UserCollection.GetUserByName(toName)

            If u Is Nothing Then
                P2PVideoLog("room " & kind & " skipped - unknown member " & toName)
                Return
            End If

            Dim m As New Message()
            m.Type = MessageType.normal
            m.To = u.JKey
            m.SetAttribute("mt", 2)
            m.SetAttribute("cmd", 55)
            ' A direct message comes From the user, not the room, so "gkey" names the chat for the
            ' receiver.
            m.SetAttribute("gkey", c.Key)
            m.SetAttribute("p2pvv", kind)
            m.SetAttribute("K", c.Channel)
            If Not String.IsNullOrEmpty(pin) Then m.SetAttribute("ppin", pin)
            If Not String.IsNullOrEmpty(cand) Then m.SetAttribute("pcand", cand)
            If c.IsChatRoom Then m.SetAttribute("chatroom", "1")
            ExClient.Client().Send(m)

        Catch ex As Exception
            Func.LogData("SendP2PVideoRoomDirect", ex)
        End Try

    End Sub

    ''' <summary>Handles received P2P video room signalling commands.</summary>
    Public Shared Sub HandleP2PVideoRoom(msg As Message)

        ' Processed on the UI thread
        RunP2PVoiceOnUi(Sub() HandleP2PVideoRoomOnUi(msg))

    End Sub

    ''' <summary>Handles received P2P video room signalling commands on the UI thread.</summary>
    Private Shared Sub HandleP2PVideoRoomOnUi(msg As Message)

        Try

            Dim peerName As String
            Dim roomCall As P2PVideoRoomCall
            Dim kind As String = msg.GetAttribute("p2pvv")
            ' A missing channel becomes empty. For "end", an empty channel clears the Rejoin icon
            ' of any call in the chat.
            Dim vchannel As String = If(msg.HasAttribute("K"), msg.GetAttribute("K"), String.Empty)
            Dim key As String

            ' A group chat stanza names the room in its bare JID and the sender in its resource. A
            ' direct stanza carries the room in "gkey", and the sender is looked up by user id.
            If msg.Type = MessageType.groupchat Then
                key = msg.From.Bare
                peerName = msg.From.Resource
            Else
                key = msg.GetAttribute("gkey")
                Dim u = UserCollection.GetUser(CInt(UserID(msg.From)))
                peerName = If(u Is Nothing, String.Empty, u.Name)
            End If

            ' This drops echoes of our own broadcasts (the name compare ignores case) and senders
            ' that could not be resolved.
            If String.IsNullOrEmpty(peerName) OrElse String.Equals(peerName, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then Return

            roomCall = GetP2PVideoRoom(key)

            Select Case kind

                Case "end"
                    ' Clear the Rejoin icon, unless the end targets another room of this chat.
                    Dim endArg = ICHAT_TABS.GetExtendsArg(key)

                    If endArg IsNot Nothing AndAlso endArg.VideoChatTag IsNot Nothing AndAlso endArg.VideoChatTag.Equals("RE") Then
                        If String.IsNullOrEmpty(vchannel) OrElse String.Equals(endArg.Vchannel, vchannel) Then
                            P2PVideoLog("room end from " & peerName & " - clearing our Rejoin icon key=" & key)
                            ResetP2PVideoUi(key)
                        End If
                    End If

                    ' The invitation is removed only when its channel matches, so the end of an
                    ' older call cannot cancel a newer invitation.
                    SyncLock _p2pVideoLock
                        Dim invitedChannel As String = Nothing
                        If _p2pVideoRoomInvites.TryGetValue(key, invitedChannel) AndAlso String.Equals(invitedChannel, vchannel) Then _p2pVideoRoomInvites.Remove(key)
                    End SyncLock

                    Return

                Case "tt"
                    SyncLock _p2pVideoLock
                        ' The TeamTalk channel is recorded per chat key even when we are not in
                        ' the call.
                        If Not String.IsNullOrEmpty(key) AndAlso Not String.IsNullOrEmpty(vchannel) Then _p2pVideoRoomTeamTalk(key) = vchannel
                    End SyncLock

                    If InP2PVideoRoomCall(roomCall) AndAlso String.Equals(roomCall.Channel, vchannel) Then

                        ' The call moved to TeamTalk on the other device
                        SwitchP2PVideoRoomToTeamTalk(roomCall, peerName & " moved the call to TeamTalk")

                    Else
                        P2PVideoLog("room tt from " & peerName & " noted key=" & key)
                    End If

                    Return

            End Select

            If kind = "join" AndAlso Not InP2PVideoRoomCall(roomCall) AndAlso IsP2PVideoRoomOnTeamTalk(key, vchannel) Then
                ' AndAlso binds tighter than OrElse, so this reads (video call on this key) or
                ' (call request on this key). Either means we are in this call but it is no longer
                ' a live P2P room.
                If VIDEOCALL AndAlso String.Equals(VOICECALL_KEY, key) OrElse
                   CALLREQUEST AndAlso String.Equals(CALLREQUEST_KEY, key) Then
                    ' A late join to a call that runs on TeamTalk is answered with the TeamTalk channel.
                    P2PVideoLog("room join from " & peerName & " - call is on TeamTalk, telling them key=" & key)
                    ' The throwaway call object carries only the key, channel and chatroom flag
                    ' that SendP2PVideoRoomDirect reads.
                    SendP2PVideoRoomDirect(New P2PVideoRoomCall() With {.Key = key, .Channel = vchannel, .IsChatRoom = msg.HasAttribute("chatroom")}, peerName, "tt", Nothing, Nothing)
                    Return
                End If
            End If

            ' Every remaining kind needs a live room on the same channel, so stanzas from older or
            ' other calls are dropped. A late "leave" is common after teardown and is not logged.
            If Not InP2PVideoRoomCall(roomCall) OrElse Not String.Equals(roomCall.Channel, vchannel) Then
                If kind <> "leave" Then P2PVideoLog("room " & kind & " from " & peerName & " ignored key=" & key & " (not in this call)")
                Return
            End If

            Dim existing As P2PVideoRoomPeer = Nothing

            roomCall.Peers.TryGetValue(peerName, existing)

            Select Case kind

                Case "join"
                    Dim rejoining As Boolean
                    Dim joinPeer As P2PVideoRoomPeer

                    ' A full call has no seat for a new member
                    If existing Is Nothing AndAlso Not RdProVideoRoom.AdmitsNewMember(roomCall.Peers.Count + 1) Then
                        P2PVideoLog("room join from " & peerName & " REFUSED - call full (" & (roomCall.Peers.Count + 1) & "/9) key=" & key)
                        If roomCall.IsStarter Then SendP2PVideoRoomDirect(roomCall, peerName, "full", Nothing, Nothing)
                        Return
                    End If

                    P2PVideoLog("room join from " & peerName & " key=" & key)

                    ' A join from a known member replaces its media leg
                    rejoining = existing IsNot Nothing

                    ' The side that receives a join makes the offer, so the entry is marked
                    ' WeOffered and replaces any old entry for this name.
                    joinPeer = New P2PVideoRoomPeer() With {.Name = peerName, .WeOffered = True}
                    roomCall.Peers(peerName) = joinPeer

                    ThreadPool.QueueUserWorkItem(Sub(state) RunP2PVideoRoomDial(roomCall, peerName, True, rejoining, Nothing, Nothing))

                Case "offer"
                    Dim replacing As Boolean
                    Dim pin As String
                    Dim cand As String
                    Dim offerPeer As P2PVideoRoomPeer

                    ' Two crossing offers: ours wins when our name sorts lower.
                    If existing IsNot Nothing Then
                        If existing.Connected Then
                            P2PVideoLog("room duplicate offer from " & peerName & " ignored (already connected)")
                            Return
                        ElseIf existing.WeOffered AndAlso String.CompareOrdinal(ExClient.Client().Displayname, peerName) < 0 Then
                            P2PVideoLog("room crossing offer from " & peerName & " ignored (ours wins)")
                            Return
                        End If
                    End If

                    pin = msg.GetAttribute("ppin")
                    cand = msg.GetAttribute("pcand")
                    offerPeer = New P2PVideoRoomPeer() With {.Name = peerName, .WeOffered = False}
                    replacing = existing IsNot Nothing
                    roomCall.Peers(peerName) = offerPeer

                    P2PVideoLog("room offer from " & peerName & " -> dialing key=" & key)

                    ThreadPool.QueueUserWorkItem(Sub(state) RunP2PVideoRoomDial(roomCall, peerName, False, replacing, pin, cand))

                Case "answer"
                    Dim answerCand As String

                    ' Only the first answer to an offer we made counts.
                    If existing Is Nothing OrElse Not existing.WeOffered OrElse existing.Answered Then Return

                    existing.Answered = True
                    answerCand = msg.GetAttribute("pcand")

                    ThreadPool.QueueUserWorkItem(Sub(state) RunP2PVideoRoomAccept(roomCall, peerName, answerCand))

                Case "leave"
                    If existing Is Nothing Then Return

                    ' The connected state is read before the entry is removed.
                    Dim wasConnected As Boolean = existing.Connected

                    P2PVideoLog("room leave from " & peerName & " key=" & key & " connected=" & wasConnected)

                    roomCall.Peers.Remove(peerName)

                    If roomCall.Room IsNot Nothing Then ThreadPool.QueueUserWorkItem(Sub(state) roomCall.Room.HangUpPeer(peerName))

                    If wasConnected Then
                        RemoveP2PVideoRoomMemberIcon(roomCall.Key, peerName)
                    End If

                    ' If no other member remains, the whole room is over.
                    If Not wasConnected OrElse roomCall.HasPeer() Then Return

                    EndP2PVideoRoomCall(roomCall, roomCall.Key)

                Case "full"
                    P2PVideoLog("room full for us key=" & key & " (max 9 members)")
                    DropP2PVideoRoom(roomCall.Key)
                    ResetP2PVideoUi(roomCall.Key)
                    ' MessageBox blocks the UI thread until it is dismissed; the room is already
                    ' dropped by then.
                    MessageBox.Show(ChangeLanguageForText("The video call has reached its maximum limit of 9 participants. You cannot join this call at the moment."))

            End Select

        Catch ex As Exception
            Func.LogData("HandleP2PVideoRoom", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Switches a call that runs as a P2P video room over to the TeamTalk group
    ''' video when the TeamTalk fallback is enabled, and tells the other
    ''' participants with a p2pvv.tt broadcast.
    ''' </summary>
    Private Shared Sub SwitchP2PVideoRoomToTeamTalk(c As P2PVideoRoomCall, reason As String)

        Try

            If c Is Nothing OrElse c.Ended Then Return

            ' With the fallback off the room is left running, not ended.
            If Not RdProSettings.FallbackToTeamTalk Then
                P2PVideoLog("room P2P problem key=" & c.Key & " (" & reason & "), TeamTalk fallback is off - staying on P2P")
                Return
            End If

            c.Ended = True
            c.StopJoinTimer()

            Dim asCaller As Boolean
            Dim channel As String
            Dim key As String
            Dim xArg As ExtendsChatArgs

            SyncLock _p2pVideoLock

                Dim p As P2PVideoRoomCall = Nothing

                ' The entry is removed only if it is still this object, so a newer room under the
                ' same key survives.
                If _p2pVideoRooms.TryGetValue(c.Key, p) AndAlso p Is c Then _p2pVideoRooms.Remove(c.Key)
                ' The channel is recorded so a late join gets a "tt" reply.
                _p2pVideoRoomTeamTalk(c.Key) = c.Channel
            End SyncLock

            P2PVideoLog("room P2P failed key=" & c.Key & " (" & reason & ") -> TeamTalk group video")
            ' The broadcast goes out before the room closes, while the call data is still intact.
            SendP2PVideoRoomBroadcast(c, "tt")

            ' These values are copied before the peers and room are torn down.
            asCaller = c.IsStarter
            channel = c.Channel
            key = c.Key

            CloseP2PVideoRoomPopup(c)

            c.Peers.Clear()

            If c.Room IsNot Nothing Then c.Room.Close()

            xArg = ICHAT_TABS.GetExtendsArg(key)

            If xArg Is Nothing Then
                P2PVideoLog("room TeamTalk switch key=" & key & " - chat gone")
                Return
            End If

            StartTeamTalkVideoRoomFallback(xArg, channel, asCaller)

        Catch ex As Exception
            Func.LogData("SwitchP2PVideoRoomToTeamTalk", ex)
        End Try

    End Sub

    ''' <summary>Starts the TeamTalk group video call in the given chat on a P2P video room channel.</summary>
    Private Shared Sub StartTeamTalkVideoRoomFallback(xArg As ExtendsChatArgs, channel As String, asCaller As Boolean)

        Try

            If xArg Is Nothing Then Return

            Dim f = ICHAT_TABS.GetGroupChatForm(xArg.Key)

            If f Is Nothing Then
                P2PVideoLog("room TeamTalk fallback - no chat form key=" & xArg.Key)
                Return
            End If

            VIDEOCALL = True
            VOICECALL_KEY = xArg.Key

            SetP2PVideoIcon(xArg.Key, "G")

            xArg.RDV = New OM.RD.RemoteDesktop()

            f.AddMuteMicIcon(xArg, True)

            f.ADDRDVhandler(xArg)

            ' CShort throws for counts above 32767; the Catch logs it and the fallback does not
            ' start.
            Dim userCount As Short = CShort(ICHAT_TABS.GetGroupUserCount(f, xArg))

            xArg.RDV.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client().ServerIP,
                                     asCaller, ExClient.Client().Displayname, If(String.IsNullOrEmpty(xArg.Vsender), channel, xArg.Vsender),
                                     channel, False, True, False, IntPtr.Zero, True, userCount, False, Is_Above_1_9_22_Server())

            P2PVideoLog("TeamTalk group video fallback started key=" & xArg.Key & " asCaller=" & asCaller)

        Catch ex As Exception
            Func.LogData("StartTeamTalkVideoRoomFallback", ex)
        End Try

    End Sub

    ''' <summary>Receives the media events of a P2P video room and handles them on the UI thread.</summary>
    Private Shared Sub OnP2PVideoRoomEvent(sender As RdProVideoRoom, name As String, peerName As String, params As JObject)

        Dim peer As P2PVideoRoomPeer = Nothing
        Dim roomCall As P2PVideoRoomCall = TryCast(sender.Tag, P2PVideoRoomCall)

        ' Events from a room whose Tag is not a P2PVideoRoomCall are ignored.
        If roomCall Is Nothing Then Return

        If String.IsNullOrEmpty(peerName) Then

            ' Room wide events carry no peer name
            If name = "vcallroom.ended" Then RunP2PVoiceOnUi(Sub() FinishP2PVideoRoomCall(roomCall, roomCall.Key))
            Return
        End If

        Select Case name
            Case "vcallroom.candidates"
                Dim candidates As String = RdProVoice.JoinList(TryCast(params("candidates"), JArray))
                RunP2PVoiceOnUi(Sub() peer = AnswerP2PVideoRoomPeer(roomCall, peerName, candidates))

            Case "vcallroom.connected"
                RunP2PVoiceOnUi(Sub() MarkP2PVideoRoomConnected(roomCall))

            Case "vcallroom.ended"
                Dim reason As String = RdProVoice.Text(params("reason"))
                RunP2PVoiceOnUi(Sub() FinishP2PVideoRoomPeer(roomCall, peerName, peer, reason))
        End Select

    End Sub

    ''' <summary>A media leg of the room connected: the call of this chat is running.</summary>
    Private Shared Sub MarkP2PVideoRoomConnected(c As P2PVideoRoomCall)

        Try

            If c Is Nothing OrElse c.Ended Then Return

            VIDEOCALL = True
            VOICECALL_KEY = c.Key

            ' Any leg that connects marks the whole chat call as running and clears a pending
            ' request on the same key.
            If CALLREQUEST_KEY = c.Key Then CALLREQUEST = False

            SetP2PVideoIcon(c.Key, "G")
            ShowP2PVideoRoomPopup(c)
            ShowP2PVideoRoomMemberIcon(c.Key, ExClient.Client().Displayname)

        Catch ex As Exception
            Func.LogData("MarkP2PVideoRoomConnected", ex)
        End Try

    End Sub

    ''' <summary>Runs an action on the chat form of a chat key, or else on the UI thread.</summary>
    Private Shared Sub RunOnChatForm(key As String, work As MethodInvoker)

        Try

            Dim f = GetChatForm(key)

            ' BeginInvoke queues the work and returns. Without a live handle it cannot be used, so
            ' the work goes to the UI thread instead.
            If f IsNot Nothing AndAlso Not f.IsDisposed AndAlso f.IsHandleCreated Then
                f.BeginInvoke(work)
            Else
                RunP2PVoiceOnUi(work)
            End If

        Catch ex As Exception
            Func.LogData("RunOnChatForm", ex)
        End Try

    End Sub

    ''' <summary>Shows the video room status popup for the call of this chat.</summary>
    Private Shared Sub ShowP2PVideoRoomPopup(c As P2PVideoRoomCall)

        Try

            Dim roomKey As String

            If c Is Nothing OrElse c.PopupShell IsNot Nothing Then Return
            roomKey = c.Key

            Dim popup As New VideoPopupClosure() With {.RoomKey = roomKey}
            RunOnChatForm(roomKey, AddressOf popup.ShowPopup)

            Dim popupTimer As System.Threading.Timer = Nothing
            ' The timer fires once, disposes itself, and after 1.2 s brings the popup to the front
            ' only if the call is still current.
            popupTimer = New System.Threading.Timer(
                Sub(state)
                    popupTimer.Dispose()

                    RunOnChatForm(roomKey,
                        Sub()
                            Dim current As P2PVideoRoomCall = GetP2PVideoRoom(roomKey)

                            If Not InP2PVideoRoomCall(current) Then Return

                            If current.PopupShell IsNot Nothing Then current.PopupShell.RaiseP2PVideoPopup()
                        End Sub)
                End Sub, Nothing, 1200, System.Threading.Timeout.Infinite)

        Catch ex As Exception
            Func.LogData("ShowP2PVideoRoomPopup", ex)
        End Try

    End Sub

    ''' <summary>Mute/unmute toggle of the video room pop up.</summary>
    Private Shared Sub OnP2PVideoRoomPopupMute(key As String, muted As Boolean)

        Try
            Dim c As P2PVideoRoomCall = GetP2PVideoRoom(key)
            If c IsNot Nothing Then c.SetMuted(muted)
        Catch ex As Exception
            Func.LogData("OnP2PVideoRoomPopupMute", ex)
        End Try

    End Sub

    ''' <summary>End call button of the video room pop up.</summary>
    Private Shared Sub OnP2PVideoRoomPopupEnd(key As String)

        Try
            P2PVideoLog("room ended from popup key=" & key)
            DropP2PVideoRoom(key)
            ResetP2PVideoUi(key)
        Catch ex As Exception
            Func.LogData("OnP2PVideoRoomPopupEnd", ex)
        End Try

    End Sub

    ''' <summary>Closes the pop up of the call, if one is shown.</summary>
    Private Shared Sub CloseP2PVideoRoomPopup(c As P2PVideoRoomCall)

        If c Is Nothing Then Return

        Dim shell = c.PopupShell
        ' The field is cleared before the close is queued, so repeated calls close the shell once.
        ' The close runs later on the chat form's thread.
        c.PopupShell = Nothing

        If shell Is Nothing Then Return

        RunOnChatForm(c.Key, Sub() shell.CloseNow())

    End Sub

End Class
