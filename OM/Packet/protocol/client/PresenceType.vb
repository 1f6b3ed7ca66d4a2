Namespace Packet.protocol.client

    ''' <summary>The type attribute of a presence; available goes without the attribute.</summary>
    Public Enum PresenceType
        available = -1
        unavailable = 0
        none
        PersonalMessage
        Presence
        subscribe
        subscribed
        [error]
    End Enum

End Namespace
