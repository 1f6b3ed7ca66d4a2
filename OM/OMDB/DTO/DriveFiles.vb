Namespace OMDB.DTO

    ''' <summary>A file shared in a chat room drive.</summary>
    Public Class DriveFiles
        Public Property DriveFileID As Long
        Public Property UserID As Long
        Public Property RoomKey As String
        Public Property FileKey As String
        Public Property FileName As String
        Public Property FilePath As String
        Public Property FileSize As Long?
        Public Property ModifiedDate As Date
        Public Property VersionKey As String
        Public Property CreatedBy As String
        Public Property CreatedByName As String
        Public Property RemoteServerID As Long?
        Public Property Role As String
    End Class

End Namespace
