Namespace Packet.protocol.client

    ''' <summary>The show element of a presence (the user's status); NONE goes without the element.</summary>
    Public Enum ShowType
        NONE = -1
        away = 0
        chat
        dnd
        xa
        Offline
        mobile_online
        RemoteMobile
        invisible
        message
        Available
        Online
        ' Statuses of the status menu with no show value of their own (Stepped Out goes as xa).
        Lunch
        Meeting
    End Enum

End Namespace
