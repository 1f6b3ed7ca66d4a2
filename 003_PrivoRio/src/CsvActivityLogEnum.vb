''' <summary>
''' Zero-based positions of the six fields in an activity log CSV row.
''' </summary>
Enum CsvActivityLogEnum

    Type = 0
    MessageID = 1
    UserID = 2
    GroupChatKey = 3
    CreatedTime = 4
    Arg1 = 5

End Enum
