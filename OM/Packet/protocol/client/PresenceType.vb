Namespace Packet.protocol.client

    ''' <summary>The type attribute of a presence; available goes without the attribute.</summary>
    Public Enum PresenceType
        available = -1
        unavailable = 0
        none
        PersonalMessage
        subscribe
        subscribed
        [error]
        ''' <summary>The own presence sent with a new personal message: an ordinary available presence on the wire.</summary>
        Presence = available
    End Enum

End Namespace
