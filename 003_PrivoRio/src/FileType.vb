''' <summary>
''' Send = 0, so an unset FileType field reads as Send.
''' </summary>
Enum FileType

    Send = 0
    Receive = 1

End Enum
