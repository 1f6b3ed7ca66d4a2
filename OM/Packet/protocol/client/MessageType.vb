Namespace Packet.protocol.client

    ''' <summary>The type attribute of a message. normal goes without the attribute; CType(4, MessageType) is command.</summary>
    Public Enum MessageType
        normal = -1
        [error] = 0
        chat = 1
        groupchat = 2
        headline = 3
        command = 4
        response
        notice
        offline_message
        Offline
        Request
        IQ
        message
        chats
        cHeadline
        privateMsg
        cIQStanza
        Typing
        Send
        SealedMessage
        Record
        Receive
        JSON
        Composing
        Admin
        plugin
        ManageData
        drive
    End Enum

End Namespace
