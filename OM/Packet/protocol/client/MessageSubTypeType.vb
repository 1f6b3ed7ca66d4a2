Namespace Packet.protocol.client

    ''' <summary>Message type codes (the mt attribute) of the status requests sent to the server.</summary>
    Public Enum MessageSubTypeType
        statushistory = 16
        chatmode = 17
    End Enum

End Namespace
