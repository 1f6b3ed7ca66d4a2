Namespace Packet

    ''' <summary>Command codes (the cmd attribute) of notification messages.</summary>
    Public Enum NotificationCommand
        Forum = 197
    End Enum

End Namespace
