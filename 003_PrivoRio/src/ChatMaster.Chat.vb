Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.Common.Extensions.String
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.User
Imports System.Runtime.InteropServices
Imports OM.Snip
Imports BELREDOR.RDPro
Imports Newtonsoft.Json.Linq
Imports OM.File
Imports PaintEventArgs = System.Windows.Forms.PaintEventArgs
Partial Public Class ChatMaster
    Inherits Details


#Region "Mobile native video calls"

    Private Shared Function MvField(body As JObject, name As String) As String
        Try
            If body Is Nothing OrElse body(name) Is Nothing Then Return String.Empty
            Return body(name).ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Shared Sub StartMobileVideoCall(key As String)
        Try
            If Not RdProVideo.Enabled Then Return
            If String.IsNullOrEmpty(key) Then Return
            If Modcommon.VOICECALL OrElse Modcommon.VIDEOCALL OrElse Modcommon.CALLREQUEST Then
                MobileVideoLog("start refused - a call is already active key=" & key)
                Return
            End If
            Dim xArg = Modcommon.ICHAT_TABS.GetExtendsArg(key)
            If xArg Is Nothing OrElse xArg.IsGroupChat OrElse xArg.IsChatRoom Then Return
            Dim peerName = If(xArg.ToUser IsNot Nothing, xArg.ToUser.Name, key)
            HookMobileVideoEvents()
            DropMobileVideo(key)
            Dim id = Guid.NewGuid().ToString("N").Substring(0, 12)
            Dim opts = MobileVideoOptionsFor(peerName)
            MobileVideoLog("caller starting key=" & key & " id=" & id)
            ThreadPool.QueueUserWorkItem(AddressOf CallerStart, New Object() {key, id, opts, peerName})
        Catch ex As Exception
            Func.LogData(NameOf(StartMobileVideoCall), ex)
        End Try
    End Sub
    Public Shared Sub AcceptMobileVideoCall(key As String)
        Try
            Dim call0 = GetMobileVideo(key)
            If call0 Is Nothing OrElse call0.IsCaller OrElse call0.Accepted Then Return
            call0.Accepted = True
            If call0.Ring IsNot Nothing Then call0.Ring.Dispose()
            Dim opts = MobileVideoOptionsFor(call0.PeerName)
            Dim peerPin = call0.Pin, peerCands = call0.CallerCandidates, id = call0.Id
            MobileVideoLog("callee accepting key=" & key & " id=" & id)
            ThreadPool.QueueUserWorkItem(AddressOf CalleeStart, New Object() {key, id, opts, peerPin, peerCands})
        Catch ex As Exception
            Func.LogData(NameOf(AcceptMobileVideoCall), ex)
        End Try
    End Sub
    Public Shared Sub DeclineMobileVideoCall(key As String, Optional busy As Boolean = False)
        Try
            Dim c = GetMobileVideo(key)
            If c Is Nothing OrElse c.IsCaller Then Return
            Dim body As New JObject()
            If busy Then body("busy") = True
            SendMobileVideoSignal(c.PeerJid, "decline", c.Id, body)
            MobileVideoLog("callee declined key=" & key & " id=" & c.Id & " busy=" & CStr(busy))
            DropMobileVideo(key)
        Catch ex As Exception
            Func.LogData(NameOf(DeclineMobileVideoCall), ex)
        End Try
    End Sub
    Public Shared Sub HangUpMobileVideoCall(key As String)
        Try
            Dim c = GetMobileVideo(key)
            If c Is Nothing Then Return
            c.LocalEnd = True
            If Not c.Connected AndAlso Not c.Closed Then
                c.Closed = True
                SendMobileVideoSignal(c.PeerJid, "cancel", c.Id, Nothing)
            End If
            DropMobileVideo(key)
        Catch ex As Exception
            Func.LogData(NameOf(HangUpMobileVideoCall), ex)
        End Try
    End Sub
    Private Shared Sub MobileVideoRingExpired(state As Object)
        Dim c = TryCast(state, MobileVideoCall)
        If c Is Nothing Then Return
        RunP2PVoiceOnUi(Sub() CalleeDeclined(c))
    End Sub
    Public Shared Sub DropMobileVideo(key As String)
        Dim c As MobileVideoCall = Nothing
        SyncLock _mvLock
            If String.IsNullOrEmpty(key) OrElse Not _mvCalls.TryGetValue(key, c) Then Return
            _mvCalls.Remove(key)
        End SyncLock
        MobileVideoLog("drop key=" & key)
        Try
            If c.Ring IsNot Nothing Then c.Ring.Dispose()
        Catch
        End Try
        CloseMobileVideoPopup(c)
        ResetMobileVideoBusy(c.Key)
        If c.Video IsNot Nothing Then c.Video.HangUp()
    End Sub
    Public Shared Sub HandleMobileVideoCall(msg As OM.Packet.protocol.client.Message)
        RunP2PVoiceOnUi(Sub() HandleMobileVideoCallOnUi(msg))
    End Sub
    Private Shared Sub HandleMobileVideoCallOnUi(msg As OM.Packet.protocol.client.Message)
        Try
            If Not RdProVideo.Enabled Then Return
            If msg Is Nothing OrElse msg.From Is Nothing OrElse msg.Type <> OM.Packet.protocol.client.MessageType.chat Then Return
            If Modcommon.UserID(msg.From) = ExClient.Client().UserId Then Return
            If msg.SelectSingleElement("delay") IsNot Nothing Then Return
            Dim key = msg.From.Bare
            Dim body = MobileVideoBody(msg)
            If body Is Nothing Then Return
            Dim t = MvField(body, "t"), id = MvField(body, "id")
            If String.IsNullOrEmpty(t) OrElse String.IsNullOrEmpty(id) Then Return
            Select Case t
                Case "ring"
                    If Not String.Equals(MvField(body, "media"), "video", StringComparison.OrdinalIgnoreCase) Then Return
                    Dim pin = MvField(body, "pin")
                    Dim cands = MobileVideoCandString(body("cand"))
                    If String.IsNullOrEmpty(pin) OrElse String.IsNullOrEmpty(cands) Then Return
                    If Modcommon.VOICECALL OrElse Modcommon.VIDEOCALL OrElse Modcommon.CALLREQUEST Then
                        Dim b As New JObject
                        b("busy") = True
                        SendMobileVideoSignal(msg.From, "decline", id, b)
                        MobileVideoLog("ring id=" & id & " from " & key & " - busy")
                        Return
                    End If
                    HookMobileVideoEvents()
                    DropMobileVideo(key)
                    Dim xArg = Modcommon.ICHAT_TABS.GetExtendsArg(key)
                    Dim peerName = If(xArg IsNot Nothing AndAlso xArg.ToUser IsNot Nothing, xArg.ToUser.Name, key)
                    Dim c As New MobileVideoCall() With {.Key = key, .Id = id, .IsCaller = False, .PeerName = peerName, .PeerJid = msg.From, .Pin = pin, .CallerCandidates = cands}
                    SyncLock _mvLock
                        _mvCalls(key) = c
                    End SyncLock
                    c.Ring = New System.Threading.Timer(AddressOf MobileVideoRingExpired, c, 45000, Timeout.Infinite)
                    SendMobileVideoSignal(msg.From, "ringing", id, Nothing)
                    MobileVideoLog("ring id=" & id & " from " & key & " -> incoming (ringing sent). ALERT-UI pending: AcceptMobileVideoCall/DeclineMobileVideoCall")
                    ShowMobileVideoIncoming(key, peerName, id)
                Case "ringing"
                    Dim c = FindMobileVideoById(id)
                    If c IsNot Nothing AndAlso c.IsCaller Then
                        MobileVideoLog("peer ringing id=" & id & " key=" & c.Key)
                    End If
                Case "accept"
                    Dim c = FindMobileVideoById(id)
                    If c Is Nothing OrElse Not c.IsCaller Then Return
                    If c.Accepted Then
                        SendMobileVideoSignal(New OM.Packet.Jid(c.Key), "elsewhere", id, DevField(MvField(body, "dev")))
                        Return
                    End If
                    c.Accepted = True
                    c.PeerDev = MvField(body, "dev")
                    c.PeerJid = msg.From
                    If c.Ring IsNot Nothing Then c.Ring.Dispose()
                    SendMobileVideoSignal(New OM.Packet.Jid(c.Key), "elsewhere", id, DevField(c.PeerDev))
                    Dim peerCands = MobileVideoCandString(body("cand"))
                    Dim vid = c.Video
                    MobileVideoLog("accept id=" & id & " from " & msg.From.ToString() & " peer=[" & peerCands & "]")
                    If vid IsNot Nothing AndAlso Not String.IsNullOrEmpty(peerCands) Then
                        ThreadPool.QueueUserWorkItem(AddressOf ApplyPeerCand, New Object() {vid, peerCands})
                    End If
                Case "decline"
                    Dim c = FindMobileVideoById(id)
                    If c Is Nothing OrElse Not c.IsCaller Then Return
                    Dim busy = String.Equals(MvField(body, "busy"), "1") OrElse String.Equals(MvField(body, "busy"), "true", StringComparison.OrdinalIgnoreCase)
                    MobileVideoLog("declined id=" & id & If(busy, " (busy)", ""))
                    DropMobileVideo(c.Key)
                Case "cancel"
                    Dim c = FindMobileVideoById(id)
                    If c Is Nothing Then Return
                    MobileVideoLog("peer cancelled id=" & id & " key=" & c.Key)
                    DropMobileVideo(c.Key)
                Case "elsewhere"
                    Dim c = FindMobileVideoById(id)
                    If c Is Nothing OrElse c.IsCaller Then Return
                    Dim dev = MvField(body, "el")
                    If String.IsNullOrEmpty(dev) OrElse Not String.Equals(dev, MobileVideoDeviceId) Then
                        MobileVideoLog("answered on another device id=" & id & " key=" & c.Key)
                        DropMobileVideo(c.Key)
                    End If
            End Select
        Catch ex As Exception
            Func.LogData(NameOf(HandleMobileVideoCall), ex)
        End Try
    End Sub
    Private Shared Function DevField(dev As String) As JObject
        Dim o As New JObject()
        o("el") = If(dev, String.Empty)
        Return o
    End Function
    Private Shared Sub ShowMobileVideoIncoming(key As String, name As String, id As String)
        MobileVideoLog("incoming alert pending key=" & key & " id=" & id & " name=" & name)
    End Sub
    Private Shared Sub OnMobileVideoEvent(sender As RdProVideo, name As String, params As JObject)
        Dim c = TryCast(sender.Tag, MobileVideoCall)
        If c Is Nothing Then Return

        Select Case name
            Case "vcall.connected"
                MobileVideoLog("connected key=" & c.Key)
                RunP2PVoiceOnUi(Sub() MarkMobileVideoConnected(c.Key))
            Case "vcall.ended"
                Dim reason = sender.EndReason, wasConnected = sender.Connected
                RunP2PVoiceOnUi(Sub() OnMobileVideoEnded(c, reason, wasConnected))
            Case "vcall.muted"
                Dim muted = False
                Try : If params IsNot Nothing AndAlso params("muted") IsNot Nothing Then muted = params("muted").ToObject(Of Boolean)()
                Catch : End Try
                RunP2PVoiceOnUi(Sub() UpdateMobileVideoPopupMute(c.Key, muted))
        End Select
    End Sub
    Private Shared Sub MarkMobileVideoConnected(key As String)
        Try
            Dim c = GetMobileVideo(key)
            If c Is Nothing Then Return
            c.Connected = True
            If c.Ring IsNot Nothing Then c.Ring.Dispose()
            Modcommon.VIDEOCALL = True
            Modcommon.VOICECALL_KEY = key
            If Modcommon.CALLREQUEST_KEY = key Then Modcommon.CALLREQUEST = False
            ShowMobileVideoPopup(key)
        Catch ex As Exception
            Func.LogData(NameOf(MarkMobileVideoConnected), ex)
        End Try
    End Sub
    Private Shared Sub OnMobileVideoEnded(c As MobileVideoCall, reason As String, wasConnected As Boolean)
        Try
            SyncLock _mvLock
                Dim cur As MobileVideoCall = Nothing
                If _mvCalls.TryGetValue(c.Key, cur) AndAlso cur Is c Then _mvCalls.Remove(c.Key)
            End SyncLock
            MobileVideoLog("ended key=" & c.Key & " reason=" & reason & " connected=" & CStr(wasConnected) & " localEnd=" & CStr(c.LocalEnd))
            CloseMobileVideoPopup(c)
            ResetMobileVideoBusy(c.Key)
            If Not wasConnected AndAlso Not c.LocalEnd AndAlso Not c.Closed Then
                c.Closed = True
                SendMobileVideoSignal(c.PeerJid, "cancel", c.Id, Nothing)
            End If
        Catch ex As Exception
            Func.LogData(NameOf(OnMobileVideoEnded), ex)
        End Try
    End Sub
    Private Shared Sub ResetMobileVideoBusy(key As String)
        Try
            If Modcommon.VOICECALL_KEY = key Then Modcommon.VIDEOCALL = False
            If Modcommon.CALLREQUEST_KEY = key Then Modcommon.CALLREQUEST = False
        Catch
        End Try
    End Sub
    Private Shared Sub ShowMobileVideoPopup(key As String)
        Try
            Dim c = GetMobileVideo(key)
            If c Is Nothing OrElse c.PopupShell IsNot Nothing Then Return
            RunOnChatForm(key, Sub()
                                   Dim shell = c.Video.AttachFormCallPopup(key, Sub(muted) OnMobileVideoPopupMute(key, muted), Sub() OnMobileVideoPopupEnd(key))
                                   c.PopupShell = shell
                               End Sub)
        Catch ex As Exception
            Func.LogData(NameOf(ShowMobileVideoPopup), ex)
        End Try
    End Sub
    Private Shared Sub OnMobileVideoPopupMute(key As String, muted As Boolean)
        Try
            Dim c = GetMobileVideo(key)
            If c IsNot Nothing AndAlso c.Video IsNot Nothing Then c.Video.SetMuted(muted)
        Catch ex As Exception
            Func.LogData(NameOf(OnMobileVideoPopupMute), ex)
        End Try
    End Sub
    Private Shared Sub OnMobileVideoPopupEnd(key As String)
        Try
            MobileVideoLog("ended from popup key=" & key)
            HangUpMobileVideoCall(key)
        Catch ex As Exception
            Func.LogData(NameOf(OnMobileVideoPopupEnd), ex)
        End Try
    End Sub
    Private Shared Sub UpdateMobileVideoPopupMute(key As String, muted As Boolean)
        Try
            RunOnChatForm(key, Sub()
                                   Return
                               End Sub)
        Catch ex As Exception
            Func.LogData(NameOf(UpdateMobileVideoPopupMute), ex)
        End Try
    End Sub
    Private Shared Sub CloseMobileVideoPopup(c As MobileVideoCall)
        If c Is Nothing Then Return
        Dim key = c.Key, shell = c.PopupShell
        c.PopupShell = Nothing
        If shell IsNot Nothing Then RunOnChatForm(key, Sub() shell.HangupShell())
    End Sub
#End Region


    Private Shared Sub MarkP2PVideoChannelLeft(channel As String)
        If String.IsNullOrEmpty(channel) Then Return
        SyncLock _p2pVideoLock
            _p2pVideoRoomLeftChannels(channel) = DateTime.UtcNow
        End SyncLock
    End Sub
    Public Shared Function RecentlyLeftP2PVideoChannel(channel As String) As Boolean
        If String.IsNullOrEmpty(channel) Then Return False
        SyncLock _p2pVideoLock
            Dim t As DateTime
            If _p2pVideoRoomLeftChannels.TryGetValue(channel, t) Then
                If (DateTime.UtcNow - t).TotalMilliseconds < 25000 Then Return True
                _p2pVideoRoomLeftChannels.Remove(channel)
            End If
        End SyncLock
        Return False
    End Function

    Private Shared Function IsP2PVideoRoomChat(xArg As ExtendsChatArgs) As Boolean
        Return xArg IsNot Nothing AndAlso (xArg.IsGroupChat OrElse xArg.IsChatRoom) AndAlso RdProVideoRoom.Enabled
    End Function
    Private Shared Function GetP2PVideoRoom(key As String) As P2PVideoRoomCall
        SyncLock _p2pVideoLock
            Dim c As P2PVideoRoomCall = Nothing
            If Not String.IsNullOrEmpty(key) Then _p2pVideoRooms.TryGetValue(key, c)
            Return c
        End SyncLock
    End Function
    Private Shared Function IsP2PVideoRoomOnTeamTalk(key As String, channel As String) As Boolean
        SyncLock _p2pVideoLock
            Dim ok As String = Nothing
            Return Not String.IsNullOrEmpty(key) AndAlso _p2pVideoRoomTeamTalk.TryGetValue(key, ok) AndAlso String.Equals(ok, channel)
        End SyncLock
    End Function
    Private Shared Sub HookP2PVideoRoomEvents()
        SyncLock _p2pVideoLock
            If _p2pVideoRoomHooked Then Return
            _p2pVideoRoomHooked = True
        End SyncLock
        AddHandler BELREDOR.RDPro.RdProVideoRoom.RoomEvent, AddressOf OnP2PVideoRoomEvent
    End Sub
    Private Shared Function VideoRoomOptionsFor(xArg As ExtendsChatArgs) As RdProVideoRoomOptions
        Dim opt As New RdProVideoRoomOptions
        Try
            opt.DisplayName = ExClient.Client().Displayname
            Dim t = If(String.IsNullOrEmpty(xArg.ChatRoomTitle), xArg.SendKey.User, xArg.ChatRoomTitle)
            opt.Title = "Group Video Call - " + t
        Catch
        End Try
        Return opt
    End Function
    Private Shared Function NewP2PVideoRoom(xArg As ExtendsChatArgs, channel As String) As P2PVideoRoomCall
        HookP2PVideoRoomEvents()
        Dim old = GetP2PVideoRoom(xArg.Key)
        If old IsNot Nothing Then old.HangUp()
        Dim c As New P2PVideoRoomCall With {.Key = xArg.Key, .Channel = channel, .RoomJid = xArg.SendKey,
                                          .IsChatRoom = xArg.IsChatRoom, .ToName = xArg.Vsender}
        c.Room = New RdProVideoRoom(xArg.Key, VideoRoomOptionsFor(xArg))
        c.Room.Tag = c
        SyncLock _p2pVideoLock
            _p2pVideoRooms(xArg.Key) = c
            _p2pVideoRoomInvites(xArg.Key) = channel
        End SyncLock
        Return c
    End Function
    Private Sub MarkP2PVideoRoomInvite(xArg As ExtendsChatArgs, msg As OM.Packet.protocol.client.Message)
        Try
            If Not IsP2PVideoRoomChat(xArg) OrElse String.IsNullOrEmpty(xArg.Vchannel) Then Return
            msg.SetAttribute("p2p", "1")
            ExportP2PVideoAvatars(xArg)
            Dim c = NewP2PVideoRoom(xArg, xArg.Vchannel)
            c.IsStarter = True
            P2PVideoLog("room request with P2P key=" & xArg.Key & " channel=" & xArg.Vchannel)
        Catch ex As Exception
            Func.LogData(NameOf(MarkP2PVideoRoomInvite), ex)
        End Try
    End Sub
    Public Shared Sub RememberP2PVideoRoomInvite(key As String, msg As OM.Packet.protocol.client.Message)
        Try
            Dim p2p = msg.HasAttribute("p2p") AndAlso msg.GetAttribute("p2p").Equals("1")
            SyncLock _p2pVideoLock
                If p2p AndAlso msg.HasAttribute("K") AndAlso RdProVideoRoom.Enabled Then
                    _p2pVideoRoomInvites(key) = msg.GetAttribute("K")
                    P2PVideoLog("incoming group video OFFERS P2P key=" & key & " channel=" & msg.GetAttribute("K"))
                Else
                    _p2pVideoRoomInvites.Remove(key)
                    P2PVideoLog("incoming group video NO P2P -> TeamTalk key=" & key & " p2p=" & CStr(p2p) & " enabled=" & CStr(RdProVideoRoom.Enabled))
                End If
            End SyncLock
        Catch ex As Exception
            Func.LogData(NameOf(RememberP2PVideoRoomInvite), ex)
        End Try
    End Sub

End Class
