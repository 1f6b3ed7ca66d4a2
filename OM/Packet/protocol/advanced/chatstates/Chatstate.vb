Namespace Packet.protocol.advanced.chatstates

    ''' <summary>Chat state notification (http://jabber.org/protocol/chatstates); the element name is the state.</summary>
    Public Enum Chatstate
        None
        active
        composing
        paused
        inactive
        gone
        typing
    End Enum

End Namespace
