''' <summary>Where a file of a message was stored, and under which name when saving had to rename it.</summary>
Public Class MessageFileInfo
    Public Property FilePath As String
    Public Property OldFilename As String
    Public Property NewFilename As String
End Class
