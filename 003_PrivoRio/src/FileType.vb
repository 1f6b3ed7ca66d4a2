''' <summary>
''' Send = 0, so an unset FileType field reads as Send.
''' </summary>
Enum FileType

    Send = 0
    Receive = 1
    ''' <summary>A file the other side (or the drive) sent here: the receiving end.</summary>
    SendFile = Receive
    ''' <summary>A file received while offline and copied in: logged as received.</summary>
    Transferred = Receive

End Enum
