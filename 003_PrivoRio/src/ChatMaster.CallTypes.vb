Imports Newtonsoft.Json
Imports NHunspellExtender
Imports OM
Imports OM.Common
Imports OM.DragDrop
Imports OM.OMSnippingSpace
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.User
Imports OM.RD
Imports BELREDOR.RDPro
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Linq
Imports System.Management
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Timers
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports System.Media.SoundPlayer
Imports System.Net.WebRequestMethods
Imports Timer = System.Timers.Timer
Public Partial Class ChatMaster : Inherits OM.Plugin.Details

    ''' <summary>
    ''' Ends a group video room by key. A null or empty key, or a key with no registered room,
    ''' returns without doing anything.
    ''' </summary>
    Public Shared Sub DropP2PVideoRoom(ByVal key As String)
        Dim vid_room As P2PVideoRoomCall = Nothing
        ' The lock covers only the lookup. Teardown runs after it is released, so HangUp (which
        ' takes this same lock to unregister the room) and the popup close never run while it is
        ' held here.
        SyncLock _p2pVideoLock
            If String.IsNullOrEmpty(key) OrElse Not _p2pVideoRooms.TryGetValue(key, vid_room) Then
                Return
            End If
        End SyncLock
        ' The room stays in _p2pVideoRooms until HangUp removes it.
        P2PVideoLog("room drop key=" + key)
        ' The channel is marked left before HangUp sends the leave broadcast and closes the room.
        MarkP2PVideoChannelLeft(vid_room.Channel)
        vid_room.HangUp()
        P2PVideoLog("room drop: hung up, closing popup key=" + key)
        ' The popup closes last, after the room has hung up.
        CloseP2PVideoRoomPopup(vid_room)
        P2PVideoLog("room drop: done key=" + key)
    End Sub

#Region " Class Member Declarations "
#Region "Class"
    Private Class ChatLogArg
        Public StartDate As DateTime
        Public EndDate As DateTime
        Public Months As Integer
        Public ChatKey As String
    End Class

    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        Private _handler As EventHandler
        Public Sub New(ByVal value As String, ByVal text As String, ByVal instant As String, ByVal handler As EventHandler)
            ' The localized "Preset Settings" entry shows its text alone. Every other preset shows
            ' text and value; for example, text "Hi" with value "h" gives "Hi (h)". text must not
            ' be Nothing, since Equals is called on it.
            If text.Equals(Modcommon.ChangeLanguageForText("Preset Settings")) Then
                Me.Text = text
            Else
                Me.Text = text + " " + "(" + value + ")"
            End If
            Me.Visible = True
            ' Tag keeps the raw value apart from the display text.
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            ' The delegate is kept so Dispose can remove the same one that was added.
            _handler = handler
            AddHandler Me.Click, handler
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
            RemoveHandler Me.Click, _handler
        End Sub
    End Class

    Private Class RdProPendingViewOffer

        '*****************************************************
        '* Holds an RD Pro view offer received before the UI
        '* for it exists - by chat room load, folder open,
        '* dropdown selection, etc.
        '*****************************************************

        Public Ip As String
        Public Port As Integer
        Public Pin As String
        Public Fingerprint As String
        Public Candidates As String
        Public AllowControl As Boolean
        Public Sender As String
    End Class

    Private NotInheritable Class RdProGroupOffer

        ' Shared DTO for a single call to a group

        Public HostBare As String
        Public HostTarget As Jid
        Public HostName As String      ' host display name
        Public GroupName As String
        Public Ip As String
        Public Port As Integer
        Public Pin As String
        Public Candidates As String
        Public Control As Boolean
    End Class

    Private NotInheritable Class RdProGroupMember

        ' Shared DTO for a group members

        Public ToJid As Jid         ' group member jid
        Public Name As String       ' group member name
        Public Joined As Boolean    ' true if the user joined the video conference
        Public JoinedAt As DateTime ' date of join
    End Class

#Region "DRP"
    ' A pending peer-to-peer voice-chat invitation from a single
    ' contact (sender bare jid <-> current user). Stored on ExtendsChatArgs.VoiceOffer;
    ' Pin carries the caller desktop signalling pin (read by host gate).
    Private NotInheritable Class P2PVoiceOffer
        Public Pin As String
        Public Candidates As String
        Public Channel As String
        Public Received As DateTime

        ' Direct browser voice call on the caller RTC wire.
        Public RtcId As String
        Public RtcPeer As Jid
    End Class

    ' Active 1:1 voice call: the outbound hello/answer plus both UDP pipes.
    ' It lives in _p2pVoiceCalls until hang-up (pin-update / ack / decline
    ' control frames are keyed relative to the peer, so 1:1 never clashes).
    ' The Fallback action re-enters the launch gate for the
    ' hidden/audio-masked paths whose caller prepares no shell.
    Private NotInheritable Class P2PVoiceCall
        Public Key As String                          '  1:1 call-site key
        Public Voice As BELREDOR.RDPro.RdProVoice
        Public Shell As OM.RD.RemoteDesktop           '  active/pending 1:1 shell
        Public Answer As OM.Packet.protocol.client.Message
        Public AnswerSent As Boolean
        Public Answered As Boolean        '  answer delivered (irreversible)
        Public LocalEnd As Boolean
        Public FellBack As Boolean
        Public Fallback As System.Action
        Public Expire As System.Threading.Timer
        Public Offered As Boolean         '  the request went out with P2P candidates
        Public Request As OM.Packet.protocol.client.Message   '  caller's request until it is sent

        ' Browser RTC peer state for the same attempt when dual lanes are in
        ' play. The native UDP peer remains optional.
        Public RtcId As String
        Public RtcPeer As Jid
        Public RtcClosed As Boolean
        Public RtcAnswered As Boolean
        Public Dual As Boolean

        '  sender's local end: answer is irreversible, so a successful
        '  hang-up never rides the normal cancel path - it lands on the
        '  sender as an ordinary voice stop. Pre-answer there is no peer,
        '  the hello stays pending; hang-up is just shell teardown.
        Public Sub HangUp()
            ' LocalEnd is set first, before the RTC close and the registry removal.
            LocalEnd = True
            ChatMaster.SendVoiceCallRtcClose(Me)
            Dim voiceToClose As BELREDOR.RDPro.RdProVoice
            SyncLock ChatMaster._p2pVoiceLock
                Dim callNow As P2PVoiceCall = Nothing
                ' Removes the entry only while it is still this instance, so a newer call
                ' registered under the same Key stays in place. A Nothing Key skips the registry
                ' entirely.
                If Key IsNot Nothing AndAlso
                   ChatMaster._p2pVoiceCalls.TryGetValue(Key, callNow) AndAlso
                   callNow Is Me Then
                    ChatMaster._p2pVoiceCalls.Remove(Key)
                End If
            End SyncLock
            ' Voice is read once into a local, so the null check and HangUp act on the same
            ' object.
            voiceToClose = Voice
            '  Close short-circuits to a silent end - we are gone from the
            '  registries, so the UDP teardown wire reaches no one
            If voiceToClose IsNot Nothing Then voiceToClose.HangUp()
        End Sub

        Public Sub SetMuted(muted As Boolean)
            ' Read once; a Nothing Voice makes this a no-op.
            Dim voiceNow As BELREDOR.RDPro.RdProVoice = Voice
            If voiceNow IsNot Nothing Then voiceNow.SetMuted(muted)
        End Sub

        '  a connected call ends for good (remote hang-up after its grace, or a lost link):
        '  the call shell ends the voice call, which tears the P2P leg down
        Public Sub EndCallWithReason()
            Dim shellNow As OM.RD.RemoteDesktop = Shell
            ChatMaster.RunP2PVoiceOnUi(Sub() If shellNow IsNot Nothing Then shellNow.EndVoiceCall() Else HangUp())
        End Sub

        Public Function HasPeer() As Boolean
            Dim voiceNow As BELREDOR.RDPro.RdProVoice = Voice
            ' False until Voice exists, is connected and has not ended.
            Return voiceNow IsNot Nothing AndAlso
                   voiceNow.Connected AndAlso
                   Not voiceNow.Ended
        End Function
    End Class

    ' Single room voice participant. Audio never goes contact by contact:
    ' an opted chat room starter opens a lane only with members that accepted
    ' it, and each connected member becomes one 1:1 UDP lane. A late joiner is
    ' therefore a meshed joiner: the starter receives the join broadcast and
    ' re-rosters the existing connected members.
    Private NotInheritable Class P2PRoomPeer
        Public Name As String
        Public Connected As Boolean
        Public WeOffered As Boolean   '  we sent them a caller host offer (answer comes back)
        Public Answered As Boolean    '  a valid answer was delivered
        Public RtcId As String
        Public RtcJid As Jid
    End Class

    ' Active single room voice call (DM or chat room),
    ' keyed by RoomVoiceCallKey.
    Private NotInheritable Class P2PRoomCall
        Public Key As String          '  RoomVoiceCallKey registry key
        Public Channel As String      '  P2PVoiceChannelKey for this room
        Public RoomJid As Jid        '  focus/peer address (bare jid in a DM)
        Public IsChatRoom As Boolean
        Public Room As BELREDOR.RDPro.RdProVoiceRoom
        Public Shell As OM.RD.RemoteDesktop   '  starter only, until it goes RTC
        ''' <summary>
        ''' Keys compare case-insensitively, so names that differ only in letter case share one row.
        ''' </summary>
        Public ReadOnly Peers As New Dictionary(Of String, P2PRoomPeer)(StringComparer.OrdinalIgnoreCase)
        Public Ended As Boolean
        Public Interrupted As Boolean   '  hang-up while the channel stays alive
        Public IsStarter As Boolean    '  user request: table must exist before anyone joins
        Public ToName As String        '  chat room name for opened-room window
        Public JoinTimer As Threading.Timer
        Public RoomName As String      '  group name for opened-room window
        Public Muted As Boolean
        Public ReadOnly RtcOffered As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public RtcHost As RtcGroupOffer
        Public RtcLeftSent As Boolean
        Public ReadOnly RtcRoster As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetMuted(isMuted As Boolean)
            ' Muted is stored even while Room is still Nothing.
            Me.Muted = isMuted
            If Room IsNot Nothing Then Room.SetMuted(isMuted)
            ' Only the starter re-sends the room roster after a mute change.
            If IsStarter Then ChatMaster.SendRoomRoster(Me, True)
        End Sub

        Public Sub StopJoinTimer()
            ' Dispose failures are swallowed and the field is cleared either way, so repeated
            ' calls are harmless.
            Try
                If JoinTimer IsNot Nothing Then JoinTimer.Dispose()
            Catch ex As Exception
            End Try
            JoinTimer = Nothing
        End Sub

        Public Function HasPeer() As Boolean
            ' False for an empty Peers; one connected row is enough.
            For Each peerEntry As P2PRoomPeer In Peers.Values
                If peerEntry.Connected Then Return True
            Next
            Return False
        End Function

        '  user ending the room: one frame to the single channel rolls the
        '  roster back to us alone; the wire registry row and the 1:1 pending
        '  offers for this room are dropped so they cannot be accepted later
        Public Sub HangUp()
            ' Ended makes HangUp run once; later calls return at once.
            If Ended Then Return
            Ended = True
            '  build the leave frame from live peers BEFORE teardown
            MarkP2PVoiceChannelLeft(Channel)
            StopJoinTimer()
            SyncLock _p2pVoiceLock
                Dim callNow As P2PRoomCall = Nothing
                ' Same-instance check as in the 1:1 call: a newer room under this Key stays
                ' registered.
                If _p2pRooms.TryGetValue(Key, callNow) AndAlso callNow Is Me Then
                    _p2pRooms.Remove(Key)
                End If
            End SyncLock
            P2PVoiceLog("room leave key=" + Key)
            ' The leave broadcast goes out before Peers is cleared and Room is closed.
            SendP2PRoomBroadcast(Me, "leave")
            CloseRoomRtcRings(Me)
            Peers.Clear()
            If Room IsNot Nothing Then Room.Close()

        End Sub
    End Class

    Private NotInheritable Class RtcGroupOffer
        Public Id, RoomKey, RoomName As String
        Public Host As Jid, HostKey, HostName As String
        Public Pin, Fp, Cand As String
        Public Late As Boolean
        Public Jt As String
        Public ReadOnly Roster As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Channel As String
            Get
                ' An Id of "42" gives "rtc^42"; a Nothing Id gives "rtc^".
                Return "rtc^" & Id
            End Get
        End Property
    End Class

    Private NotInheritable Class P2PVideoOffer
        Public Pin As String
        Public Candidates As String
        Public Channel As String
        Public Received As DateTime
    End Class

    Private NotInheritable Class P2PVideoCall
        Public Key As String
        Public Video As BELREDOR.RDPro.RdProVideo
        Public Channel As String
        Public PeerName As String
        Public Answer As OM.Packet.protocol.client.Message
        Public AnswerSent As Boolean
        Public Answered As Boolean
        Public LocalEnd As Boolean
        Public FellBack As Boolean
        Public Fallback As System.Action
        Public Expire As System.Threading.Timer
        Public PopupShell As OM.RD.RemoteDesktop  '  self-video popup shell
        Public Caller As Boolean                  '  this side requested the call

        Public Sub HangUp()
            ' LocalEnd is set before the registry removal and the video hang-up.
            LocalEnd = True
            Dim video_to_close As BELREDOR.RDPro.RdProVideo
            SyncLock _p2pVideoLock
                Dim vid_call As P2PVideoCall = Nothing
                ' Removes the entry only while it is still this instance, so a newer call under
                ' the same Key is kept. A Nothing Key skips the registry.
                If Key IsNot Nothing AndAlso
                   _p2pVideoCalls.TryGetValue(Key, vid_call) AndAlso
                   vid_call Is Me Then
                    _p2pVideoCalls.Remove(Key)
                End If
            End SyncLock
            ' Video is read once into a local, so the null check and HangUp act on the same
            ' object.
            video_to_close = Video
            If video_to_close IsNot Nothing Then video_to_close.HangUp()
        End Sub
    End Class

    Private NotInheritable Class MobileVideoCall

        'A browser mobile video call (launcher bridge) ringing the focused chat
        'room. The popup shell lives on the UI thread; teardown closes it via
        'BeginInvoke so the shell's own UiThread-marshalled Closed fires afterwards.

        Public Key As String
        Public Id As String
        Public PeerJid As Jid
        Public PeerName As String
        Public PeerDev As String        '  peer's dev jid (guests have one each)
        Public IsCaller As Boolean
        Public Pin As String
        Public Candidates As String
        Public CallerCandidates As String
        Public Video As BELREDOR.RDPro.RdProVideo
        Public Connected As Boolean
        Public LocalEnd As Boolean
        Public Accepted As Boolean
        Public Closed As Boolean
        Public PopupShell As OM.RD.RemoteDesktop
        Public Ring As System.Threading.Timer
    End Class

    ' One peer row in a peer-to-peer room video call.
    Friend NotInheritable Class P2PVideoRoomPeer
        Public Name As String
        Public Connected As Boolean
        Public WeOffered As Boolean
        Public Answered As Boolean
    End Class

    Friend NotInheritable Class P2PVideoRoomCall
        Public Key As String          '  RoomVoiceCallKey registry key
        Public Channel As String      '  P2PVoiceChannelKey for this room
        Public RoomJid As Jid        '  focus/peer address (bare jid in a DM)
        Public IsChatRoom As Boolean
        Public Room As BELREDOR.RDPro.RdProVideoRoom
        Public PopupShell As OM.RD.RemoteDesktop   ' popup video shell
        ''' <summary>
        ''' Keys compare case-insensitively, so names that differ only in letter case share one row.
        ''' </summary>
        Public ReadOnly Peers As New Dictionary(Of String, P2PVideoRoomPeer)(StringComparer.OrdinalIgnoreCase)
        Public Ended As Boolean
        Public Interrupted As Boolean   '  hang-up while the channel stays alive
        Public IsStarter As Boolean    '  user request: room exists before anyone joins
        Public ToName As String        '  chat room name for opened-room window
        Public JoinTimer As Threading.Timer
        Public Muted As Boolean

        Public Sub SetMuted(isMuted As Boolean)
            Me.Muted = isMuted
            ' Muted is stored even while Room is still Nothing.
            If Room IsNot Nothing Then Room.SetMuted(isMuted)
        End Sub

        Public Sub StopJoinTimer()
            Try
                ' Dispose failures are swallowed and the field is cleared either way, so repeated
                ' calls are harmless.
                If JoinTimer IsNot Nothing Then JoinTimer.Dispose()
            Catch ex As Exception
            End Try
            JoinTimer = Nothing
        End Sub

        Public Function HasPeer() As Boolean
            ' False for an empty Peers; one connected row is enough.
            For Each peerEntry As P2PVideoRoomPeer In Peers.Values
                If peerEntry.Connected Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Counts only Connected rows; an empty Peers gives 0.
        ''' </summary>
        Public Function ConnectedPeerCount() As Integer
            Dim count As Integer = 0
            For Each peerEntry As P2PVideoRoomPeer In Peers.Values
                If peerEntry.Connected Then count += 1
            Next
            Return count
        End Function

        Public Sub HangUp()
            ' Ended makes HangUp run once, so a second call (for example from DropP2PVideoRoom)
            ' returns at once.
            If Ended Then Return
            Ended = True
            StopJoinTimer()
            SyncLock _p2pVideoLock
                Dim vid_room As P2PVideoRoomCall = Nothing
                ' Same-instance check: a newer room registered under this Key is left in place.
                If _p2pVideoRooms.TryGetValue(Key, vid_room) AndAlso
                   vid_room Is Me Then
                    _p2pVideoRooms.Remove(Key)
                End If
            End SyncLock
            P2PVideoLog("room leave key=" + Key)
            ' The leave broadcast goes out before Peers is cleared and Room is closed.
            SendP2PVideoRoomBroadcast(Me, "leave")
            Peers.Clear()
            If Room IsNot Nothing Then Room.Close()
        End Sub
    End Class
#End Region

#End Region
#End Region
End Class
