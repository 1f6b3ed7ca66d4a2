' Holds the per-peer and per-popup state behind a peer-to-peer video room, as small closure
' objects whose methods serve as callbacks. PeerDialClosure dials a peer and, if Connect returns
' False, passes the failure to RunP2PVideoOnUi. PeerCandidatesClosure forwards a candidate string,
' PeerLinkClosure handles a peer connecting or leaving, and PeerAnswerClosure and
' PeerLinkEndedClosure use its RoomCall and PeerName. Before changing anything, each peer callback
' checks that the room has not ended and that the peer is still listed in RoomCall.Peers.
' VideoPopupClosure and VideoPopupCloseClosure create, raise and tear down the room's popup shell,
' which is shared through room.PopupShell.
Imports OM.Plugin

Partial Public Class ChatMaster
    Inherits Details

    Partial Friend NotInheritable Class PeerDialClosure
        ''' <summary>
        ''' When True, ConnectPeer hangs up the peer's current link before calling Connect, so the
        ''' old link and the new attempt do not run side by side.
        ''' </summary>
        Public Replacing As Boolean
        Public Pin As String
        Public Candidates As String
        Public Peer As ChatMaster.PeerDialTarget
        ''' <summary>
        ''' Created on the first failed Connect and kept on the closure, so a later failure from the
        ''' same closure reuses the same invoker.
        ''' </summary>
        Public ConnectFailedInvoker As MethodInvoker

        Friend Sub ConnectPeer()
            ' When Replacing is set, any existing link to this peer is hung up before dialing again.
            If Me.Replacing Then
                Me.Peer.RoomCall.Room.HangUpPeer(Me.Peer.PeerName)
            End If
            ' A False result counts as a failed dial. The failure is not handled inline here but
            ' is queued through RunP2PVideoOnUi, so OnConnectFailed runs on that path.
            If Not Me.Peer.RoomCall.Room.Connect(Me.Peer.PeerName, Me.Pin, Me.Candidates, Nothing) Then
                Dim method As MethodInvoker
                If Me.ConnectFailedInvoker IsNot Nothing Then
                    method = Me.ConnectFailedInvoker
                Else
                    Me.ConnectFailedInvoker = New MethodInvoker(AddressOf OnConnectFailed)
                    method = Me.ConnectFailedInvoker
                End If
                ChatMaster.RunP2PVoiceOnUi(method)
            End If
        End Sub

        Friend Sub OnConnectFailed()
            ' Acts only while the room is live and the peer's entry is still the one held in Entry.
            ' If a newer attempt has replaced that entry, this failure is ignored and the newer
            ' attempt is kept.
            If Not Me.Peer.RoomCall.Ended AndAlso Me.Peer.RoomCall.Peers.ContainsKey(Me.Peer.PeerName) AndAlso Me.Peer.RoomCall.Peers(Me.Peer.PeerName) Is Me.Entry Then
                ' The failed peer is removed from Peers before the room is switched, and the
                ' reason passed to the switch names that peer.
                Me.Peer.RoomCall.Peers.Remove(Me.Peer.PeerName)
                ChatMaster.SwitchP2PVideoRoomToTeamTalk(Me.Peer.RoomCall, "could not dial " & Me.Peer.PeerName)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Carries one peer's candidate string, so the candidates can be added later from a timer
    ''' callback instead of at once.
    ''' </summary>
    Friend NotInheritable Class PeerCandidatesClosure
        Public Candidates As String
        Public Peer As ChatMaster.PeerDialTarget

        ''' <summary>
        ''' Matches the TimerCallback signature. The state argument is ignored, and the work goes
        ''' straight to AddCandidates.
        ''' </summary>
        Friend Sub OnCandidatesTimer(ByVal state As Object)
            AddCandidates()
        End Sub

        ''' <summary>
        ''' Adds the peer's ICE candidates to the room.
        ''' </summary>
        Friend Sub AddCandidates()
            Me.Peer.RoomCall.Room.AddPeerCandidates(Me.Peer.PeerName, Me.Candidates)
        End Sub
    End Class

    Partial Friend NotInheritable Class PeerLinkClosure
        Public PeerName As String

        ''' <summary>
        ''' Does nothing once the room has ended. If HasPeer is still true, the room is dropped and
        ''' a rejoin prompt is shown. Otherwise, the whole room call is ended.
        ''' </summary>
        Friend Sub OnPeerLeft()
            If Not RoomCall.Ended Then
                If RoomCall.HasPeer() Then
                    ChatMaster.DropP2PVideoRoom(RoomCall.Key)
                    ChatMaster.ShowP2PVideoRoomRejoin(RoomCall.Key)
                    Return
                End If
                ChatMaster.EndP2PVideoRoomCall(RoomCall, RoomCall.Key)
            End If
        End Sub

        Friend Sub OnPeerConnected()
            Dim peer As ChatMaster.P2PVideoRoomPeer = Nothing
            ' TryGetValue skips the update if the peer has already been removed, for example by a
            ' failure handler that ran first.
            If Not RoomCall.Ended AndAlso RoomCall.Peers.TryGetValue(PeerName, peer) Then
                peer.Connected = True
                ChatMaster.P2PVideoLog("room connected to " & PeerName & " key=" & RoomCall.Key)
                ' Marks the room connected as a whole and then shows this peer's member icon, in
                ' that order.
                ChatMaster.MarkP2PVideoRoomConnected(RoomCall)
                ChatMaster.ShowP2PVideoRoomMemberIcon(RoomCall.Key, PeerName)
            End If
        End Sub
    End Class

    Friend NotInheritable Class PeerAnswerClosure
        Public Sdp As String
        Public Owner As ChatMaster.PeerLinkClosure

        ''' <summary>
        ''' Sends the room SDP answer to the peer.
        ''' </summary>
        Friend Sub SendAnswer()
            If Not Owner.RoomCall.Ended Then
                Dim peer As ChatMaster.P2PVideoRoomPeer = Nothing
                ' The answer is sent only when the peer is still present and WeOffered is False,
                ' so the side that made the offer never sends an answer back.
                If Owner.RoomCall.Peers.TryGetValue(Owner.PeerName, peer) AndAlso Not peer.WeOffered Then
                    ChatMaster.SendP2PVideoRoomDirect(Owner.RoomCall, Owner.PeerName, "answer", Nothing, Sdp)
                End If
            End If
        End Sub
    End Class

    Friend NotInheritable Class PeerLinkEndedClosure
        Public Reason As String
        Public Owner As ChatMaster.PeerLinkClosure

        ''' <summary>
        ''' Outcomes by state: if not connected and the reason is a hangup, the peer is kept,
        ''' because a newer attempt owns the entry. If not connected and the reason is anything
        ''' else, the peer is removed and the room switches to TeamTalk. If connected, the peer is
        ''' removed and its icon cleared. Then, for a non-hangup with other peers left, a "join" is
        ''' sent to re-link. Otherwise, when no peers are left, the call ends.
        ''' </summary>
        Friend Sub HandleLinkEnded()
            Dim peer As ChatMaster.P2PVideoRoomPeer = Nothing
            If Not Owner.RoomCall.Ended AndAlso Owner.RoomCall.Peers.TryGetValue(Owner.PeerName, peer) Then
                ' Only the exact strings "hangup" and "remote-hangup" count as a deliberate
                ' hang-up. Any other reason is treated as a failure or an interruption.
                Dim isHangUp As Boolean = Reason = "hangup" OrElse Reason = "remote-hangup"
                If Not peer.Connected Then
                    If isHangUp Then
                        ChatMaster.P2PVideoLog("room earlier link to " & Owner.PeerName & " ended (" & Reason & ") - newer attempt kept key=" & Owner.RoomCall.Key)
                        Return
                    End If
                End If
                Owner.RoomCall.Peers.Remove(Owner.PeerName)
                ChatMaster.P2PVideoLog("room link to " & Owner.PeerName & " ended (" & Reason & ") key=" & Owner.RoomCall.Key & " connected=" & CStr(peer.Connected))
                If peer.Connected Then
                    ChatMaster.RemoveP2PVideoRoomMemberIcon(Owner.RoomCall.Key, Owner.PeerName)
                End If
                If Not peer.Connected Then
                    ChatMaster.SwitchP2PVideoRoomToTeamTalk(Owner.RoomCall, "link to " & Owner.PeerName & " failed (" & Reason & ")")
                    Return
                End If
                ' With a non-hangup and no peers left, Interrupted is set before the call is ended
                ' further down. This marks that the last link dropped rather than being hung up.
                If Not isHangUp AndAlso Not Owner.RoomCall.HasPeer() Then
                    Owner.RoomCall.Interrupted = True
                End If
                If Not isHangUp AndAlso Owner.RoomCall.HasPeer() Then
                    ChatMaster.P2PVideoLog("room link to " & Owner.PeerName & " interrupted - re-linking key=" & Owner.RoomCall.Key)
                    ' The peer is re-linked by sending it a fresh "join" over the direct channel,
                    ' and the room stays open.
                    ChatMaster.SendP2PVideoRoomDirect(Owner.RoomCall, Owner.PeerName, "join", Nothing, Nothing)
                    Return
                End If
                If Not Owner.RoomCall.HasPeer() Then
                    ChatMaster.EndP2PVideoRoomCall(Owner.RoomCall, Owner.RoomCall.Key)
                End If
            End If
        End Sub
    End Class

    Friend NotInheritable Class VideoPopupClosure
        Public RoomKey As String
        Public RaiseTimer As System.Threading.Timer
        Public PopupEndHandler As Action
        Public PopupMuteHandler As Action(Of Boolean)
        Public RaisePopupHandler As MethodInvoker

        Friend Sub ShowPopup()
            Try
                Dim room As ChatMaster.P2PVideoRoomCall = ChatMaster.GetP2PVideoRoom(RoomKey)
                ' Returns early if the room is missing, has ended, or already has a shell, so each
                ' room gets at most one popup.
                If room Is Nothing OrElse room.Ended OrElse room.PopupShell IsNot Nothing Then
                    Return
                End If
                Dim shell As New OM.RD.RemoteDesktop()
                Dim toName As String = room.ToName
                Dim onEnd As Action
                If PopupEndHandler IsNot Nothing Then
                    onEnd = PopupEndHandler
                Else
                    ' The end and mute handlers are built once per closure and keyed by RoomKey,
                    ' so repeated calls hand the shell the same delegates.
                    PopupEndHandler = Sub() ChatMaster.OnP2PVideoRoomPopupEnd(RoomKey)
                    onEnd = PopupEndHandler
                End If
                Dim onMute As Action(Of Boolean)
                If PopupMuteHandler IsNot Nothing Then
                    onMute = PopupMuteHandler
                Else
                    PopupMuteHandler = Sub(muted As Boolean) ChatMaster.OnP2PVideoRoomPopupMute(RoomKey, muted)
                    onMute = PopupMuteHandler
                End If
                shell.PrepareP2PVideo(toName, onEnd, onMute)
                shell.ActivatePopup("", True, False, False, "")
                ' PopupShell is assigned only after PrepareP2PVideo and ActivatePopup return. If
                ' either throws, the catch logs the error and the room keeps no shell, so a later
                ' ShowPopup can try again.
                room.PopupShell = shell
                ChatMaster.P2PVideoLog("room popup shown (chat-form thread) key=" & RoomKey & " bounds=" & shell.P2PVideoPopupBounds())
            Catch ex As Exception
                OM.Common.Func.LogData("ShowP2PVideoRoomPopup.create", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Timer callback that brings the popup forward through RunOnChatForm. The raise delegate
        ''' looks the room up again when it runs, because the room may have ended or lost its shell
        ''' since the timer was armed.
        ''' </summary>
        Friend Sub OnRaiseTimer(ByVal state As Object)
            Dim key As String = RoomKey
            Dim raisePopup As MethodInvoker
            If RaisePopupHandler IsNot Nothing Then
                raisePopup = RaisePopupHandler
            Else
                RaisePopupHandler = Sub()
                                        Dim room As ChatMaster.P2PVideoRoomCall = ChatMaster.GetP2PVideoRoom(RoomKey)
                                        If room IsNot Nothing AndAlso Not room.Ended AndAlso room.PopupShell IsNot Nothing Then
                                            room.PopupShell.RaiseP2PVideoPopup()
                                        End If
                                    End Sub
                raisePopup = RaisePopupHandler
            End If
            ChatMaster.RunOnChatForm(key, raisePopup)
            ' Disposing the timer inside its own callback stops any further ticks, so the popup is
            ' raised at most once per timer.
            If RaiseTimer IsNot Nothing Then
                RaiseTimer.Dispose()
            End If
        End Sub
    End Class

    Friend NotInheritable Class VideoPopupCloseClosure
        Public Shell As OM.RD.RemoteDesktop

        ''' <summary>
        ''' The video is cleared before the popup is deactivated. The log lines between the steps
        ''' show which step was reached if one throws, and any exception is logged rather than
        ''' propagated.
        ''' </summary>
        Friend Sub ClosePopup()
            Try
                ChatMaster.P2PVideoLog("popup close: clearing")
                Shell.ClearP2PVideo()
                ChatMaster.P2PVideoLog("popup close: deactivating")
                Shell.DeActivatePopup()
                ChatMaster.P2PVideoLog("popup close: done")
            Catch ex As Exception
                OM.Common.Func.LogData("CloseP2PVideoRoomPopup", ex)
            End Try
        End Sub
    End Class

#Region "Event Handlers"
    Public Delegate Sub LoadUsersEventHandler()
    Public Delegate Sub NotificationMessageEventHandler(xArg As ExtendsChatArgs, ByVal message As String)
    Public Delegate Sub PMessageEventHandler(ByVal m As OM.Packet.protocol.client.Message)
    Public Delegate Sub SetStyleSheetEventHandler(wBrowser As WebBrowser)
#End Region
End Class

''' <summary>
''' Identifies an unread message by its ID and flags whether it is a file.
''' </summary>
Public Class UnreadMessageArg
    Public MessageID As String
    Public IsFile As Boolean
End Class
''' <summary>
''' Data holder for a selected message, with its parent details and file and forward flags. It has
''' no behaviour of its own.
''' </summary>
Public Class SelectMessageArg
    Public Property Content As String
    Public Property DisplayName As String
    Public Property MessageID As String
    Public Property OrgMessageID As String
    Public Property MessageDate As String
    Public Property ParentID As String
    Public Property ParentDate As String
    Public Property ParentName As String
    Public Property IsFile As Boolean
    Public Property IsHtml As Boolean
    Public Property IsValid As Boolean
    Public Property IsForward As Boolean
    Public Property FileDescription As String
    Public Property IsDriveFile As Boolean
    Public Property SharedFileSender As String
    Public Property OrgMessageDate As String
    Public Property CreatedName As String

End Class
