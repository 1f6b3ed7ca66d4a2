Namespace Packet

    ''' <summary>Message type codes (the mt attribute): requests answered by the server itself.</summary>
    Public Enum MessageFlag
        ServerMessage = 5
    End Enum

End Namespace
