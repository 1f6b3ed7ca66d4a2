''' <summary>
''' Zero-based positions of the eleven fields in a starred message CSV row.
''' </summary>
Enum CsvStarLogEnum

    MessageID = 0
    UserID = 1
    GroupChatKey = 2
    Type = 3 'send or receive
    CreatedTime = 4
    MessageCreatedTime = 5
    DisplayName = 6
    Message = 7
    IsGroupChat = 8
    IsChatRoom = 9
    IsFile = 10
End Enum
