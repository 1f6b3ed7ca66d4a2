''' <summary>
''' Groups shared string constants, one code per reply message kind, stored as strings rather than
''' numbers.
''' </summary>
Public Class ReplyMessageType

    Public Const REPLY As String = ""
    Public Const FORWARD As String = "1"
    Public Const VIDEO_CONFERENCE As String = "2"
    Public Const DRIVE_FILE As String = "3"
    Public Const FILE_DESCRIPTION As String = "4"

End Class
