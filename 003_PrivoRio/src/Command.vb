''' <summary>The command codes ("cmd") of requests the client sends (with mt = MESSAGE_TYPE.Command unless noted).</summary>
Public Enum Command
    ''' <summary>A plug-in's message (mail, announcement) sent on for a user (mt 3 or 13).</summary>
    message = 8
    GroupChatChangeNotification = 86
    GetUserDetails = 93
End Enum
