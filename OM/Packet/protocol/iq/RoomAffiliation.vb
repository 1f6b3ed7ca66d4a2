Namespace Packet.protocol.iq

    Public Enum RoomAffiliation
        none
        outcast
        member
        admin
        owner
    End Enum

End Namespace
