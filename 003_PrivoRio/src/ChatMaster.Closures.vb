Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' State shared by the dial closures of a P2P video room (ir, PeerCandidatesClosure): the room
    ''' call (bhk) and the peer's name (bhl).
    ''' </summary>
    Friend NotInheritable Class im
        Public bhk As P2PVideoRoomCall
        Public bhl As String
    End Class

    Partial Friend NotInheritable Class iu
        ''' <summary>The room call the closures of one peer (iu, PeerAnswerClosure, PeerLinkEndedClosure) act on.</summary>
        Public bie As P2PVideoRoomCall
    End Class

    Partial Friend NotInheritable Class ir
        ''' <summary>The peer entry this dial attempt put in the room.</summary>
        Public bhu As P2PVideoRoomPeer
    End Class

End Class
