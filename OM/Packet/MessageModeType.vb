Namespace Packet

    ''' <summary>Message type codes (the mt attribute) of chat-log requests.</summary>
    Public Enum MessageModeType
        old_chat_log = 15
        ''' <summary>The user's own data kept on the server (custom groups); cmd is a ManageDataCommand.</summary>
        ManageData = 20
    End Enum

End Namespace
