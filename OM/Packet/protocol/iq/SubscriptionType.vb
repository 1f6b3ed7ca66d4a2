Namespace Packet.protocol.iq

    Public Enum SubscriptionType
        none
        [to]
        from
        both
        remove
    End Enum

End Namespace
