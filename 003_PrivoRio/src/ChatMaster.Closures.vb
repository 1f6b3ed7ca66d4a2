Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' State shared by the dial closures of a P2P video room (PeerDialClosure, PeerCandidatesClosure): the room
    ''' call (RoomCall) and the peer's name (PeerName).
    ''' </summary>
    Friend NotInheritable Class PeerDialTarget
        Public RoomCall As P2PVideoRoomCall
        Public PeerName As String
    End Class

    Partial Friend NotInheritable Class PeerLinkClosure
        ''' <summary>The room call the closures of one peer (PeerLinkClosure, PeerAnswerClosure, PeerLinkEndedClosure) act on.</summary>
        Public RoomCall As P2PVideoRoomCall
    End Class

    Partial Friend NotInheritable Class PeerDialClosure
        ''' <summary>The peer entry this dial attempt put in the room.</summary>
        Public Entry As P2PVideoRoomPeer
    End Class

End Class
