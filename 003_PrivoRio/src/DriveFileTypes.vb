''' <summary>
''' Single-letter codes for drive file listing types and modes, plus a user-with-role pair.
''' </summary>
Public Class DriveFileTypes
    Public Const My As String = "M"
    Public Const All As String = "A"
End Class
Public Class DriveFileModes
    Public Const [DEFAULT] As String = "D"
    Public Const CHATROOM As String = "C"
End Class

Public Class SharedUser
    Public Property UserID As Long
    Public Property Role As String
End Class
