Namespace File

    ''' <summary>Who a file goes to: one chat (user or room) or a group of users at once (FileTransfer.Init).</summary>
    Public Enum GroupType
        [Single] = 1
        Group = 2
    End Enum

End Namespace
