Namespace Packet.protocol.iq

    Public Enum RoomRole
        none
        visitor
        participant
        moderator
    End Enum

End Namespace
