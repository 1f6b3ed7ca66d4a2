''' <summary>
''' Numbers the details of a file transfer, zero to twelve, from sender key to reply message.
''' </summary>
Enum FILE_DETAIL

    FromKey = 0
    FromResource = 1
    FromDisplayname = 2
    SilentMode = 3
    CustomFoler = 4
    MessageID = 5
    ChatRoom = 6
    EncKey = 7
    OrgHash = 8
    RetryFile = 9
    CreatedTime = 10
    FileDescription = 11
    ReplyMessageID = 12

End Enum
