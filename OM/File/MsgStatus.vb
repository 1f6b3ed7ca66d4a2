Namespace File

    ''' <summary>Kinds of a file transfer (FileTransfer.Init's groupType): Normal is a file sent to one contact.</summary>
    Public NotInheritable Class MsgStatus
        Public Enum MsgType
            Normal = 1
        End Enum
    End Class

End Namespace
