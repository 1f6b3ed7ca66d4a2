Namespace Packet

    ''' <summary>Message type codes (the mt attribute) of chat and notification messages.</summary>
    Public Enum MessagingType
        Chat = 2
        Notification = 18
    End Enum

End Namespace
